' Exports the financial data of Oracle account sets to files through the shared export class.
' OnLoadTree lists the sets, either from VAP.SA_BOOKSET_DBCFG or from the schemas in SYS.USER$, as
' tree nodes whose Tag holds a DataRow. Selecting a node builds m_sConn for that set and loads its
' years and periods. OnTranProc walks the checked leaves, rebuilds m_sConn for each one and starts
' the base batch. OnMyTranProc writes the define, period, project type, project, account, balance
' and voucher files in a fixed order, and shared fields carry the connection, the customer flag
' and the dimension count between these steps.
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsExportTran

Imports SysProg
Imports p8Form.frmP8Form

Imports System.Data
Imports System.Collections
Imports System.Net

Public Class frmWinFiOra
    Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the current account set, built from the node's VapNo and the login
    ''' fields in OnLoadTreeItem or iniTranPar. The year, period and export queries all run over it,
    ''' so it must be set before they run.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Schema of the current account set, copied from the VapNo column of the node's row each time
    ''' a node is selected or exported.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Row of the tree node last selected or exported, holding the columns built by OnLoadAcct or
    ''' OnLoadAcctMore.
    ''' </summary>
    Private vAcct As System.Data.DataRow
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private pAvi As clsProgress
    Private m_dbArr As ArrayList() = Nothing

    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String

    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Number of dimension columns passed to the project, account, balance and voucher exports;
    ''' OnMyTranProc sets it before they run.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level counter that OnTranGLBal uses as its period loop variable, while the other loops
    ''' declare their own local i.
    ''' </summary>
    Private i As Integer
    Private s As String
    Private sBegPeriod As String
    ''' <summary>
    ''' True when the connected schema owns a GL_GST table. OnMyTranProc sets it, and it decides
    ''' whether customer columns and rows go into the project, account and balance exports.
    ''' </summary>
    Private bCustomer As Boolean

    ''' <summary>
    ''' Calls the base start once with Nothing, then fills mFormInfo for an Oracle database source
    ''' with financial export only and passes it to the base start again.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = {eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle
        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New System.Collections.ArrayList
    End Function

    ''' <summary>
    ''' Sets the server to the local host name and stores a fixed default user id and password. The
    ''' loaders copy these defaults into the login fields when those fields are empty.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Dim sMsg As String = ""
        OnAutoSearch = False
        Dim Para As String
        Para = StartPara
        OnAutoSearch = False
        mFormInfo.AcctServer = Dns.GetHostName()

        mFormInfo.AcctUid = "vap"
        mFormInfo.AcctPwd = "vap"
        If sMsg <> "" Then
            OnAutoSearch = True
            Exit Function
        End If
L0:
        Exit Function

    End Function

    ''' <summary>
    ''' Reads the account set list with a connection that names no database, and copies each set
    ''' into an AcctData table together with the current server, login and database type. For BOOKNO
    ''' "001" and BOOKNAME "Main" the query gives "001", "001|Main", "VAP001" and "Main", which
    ''' become ZtBh, DispName, VapNo and ZtName. Returns Nothing when the query fails or finds no
    ''' sets.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0


        Dim Vdgv As DataTable = Nothing
        OnLoadAcct = Vdgv

        Dim ArrPara As ArrayList
        Dim strSQL As String
        Dim sConn As String

        Dim vdt As New DataTable()
        vdt.TableName = "AcctData"
        vdt.Columns.Add("ZtBh") '帐套编号
        vdt.Columns.Add("ZtName") '帐套名称
        vdt.Columns.Add("Database") '数据库名
        vdt.Columns.Add("ServerName") '数据库服务器名
        vdt.Columns.Add("DBType") '数据库类型
        vdt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vdt.Columns.Add("UID") '数据源
        vdt.Columns.Add("PWD") '数据源口令
        vdt.Columns.Add("DispName")
        vdt.Columns.Add("VapNo")
        Dim dtr As DataRow = vdt.NewRow()

        ' Empty login fields take the defaults from mFormInfo, so a fresh form connects with the
        ' host name and the default account.
        If Me.cobServer.Text = "" Then Me.cobServer.Text = Me.mFormInfo.AcctServer
        If Me.txtUID.Text = "" Then Me.txtUID.Text = Me.mFormInfo.AcctUid
        If Me.txtPWD.Text = "" Then Me.txtPWD.Text = Me.mFormInfo.AcctPwd

        ' With bolConWithServer only the server name is passed; otherwise IP, instance and port
        ' describe the endpoint. Each method that builds a connection repeats the same choice.
        If Me.bolConWithServer = True Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        strSQL = "SELECT BOOKNO"
        strSQL &= ",BOOKNO || '|' || BOOKNAME"
        strSQL &= ",'VAP' || BOOKNO"
        strSQL &= ",BOOKNAME" '帐套中文名
        strSQL &= " from VAP.SA_BOOKSET_DBCFG"
        strSQL &= " ORDER BY BOOKNO"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = strSQL
        Vdgv = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(Vdgv) OrElse Vdgv.Rows.Count = 0 Then
            ModPub.MsgBox("无帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        ' Rows whose number formats to an empty string are skipped, so a blank BOOKNO never
        ' becomes a tree node.
        For i As Integer = 0 To Vdgv.Rows.Count - 1
            If clsComm.xFormat(Vdgv.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                dtr = vdt.NewRow()
                dtr("ZtBh") = clsComm.xFormat(Vdgv.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                dtr("ZtName") = clsComm.xFormat(Vdgv.Rows(i).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                dtr("ServerName") = cobServer.Text
                dtr("DBType") = Me.m_DataBaseType
                dtr("UID") = txtUID.Text
                dtr("PWD") = txtPWD.Text
                dtr("DispName") = clsComm.xFormat(Vdgv.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                dtr("VapNo") = clsComm.xFormat(Vdgv.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                vdt.Rows.Add(dtr)
            End If
        Next

        Return vdt
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function


    ''' <summary>
    ''' Lists every database user in SYS.USER$ whose datats# is above zero as an account set,
    ''' numbered in query order: the first row gets ZtBh "001" and the twelfth gets "012". The user
    ''' name fills ZtName, DispName and VapNo, so the schema used later is the user itself. On an
    ''' error, or when no connection string was built, it jumps to the message box and returns the
    ''' table as filled so far.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo L1
        Dim ArrLoadAcct As New ArrayList
        Dim vdt As New DataTable()
        Dim Vdgv As DataTable = Nothing
        Dim sTmp As String = ""
        vdt.TableName = "AcctData"
        vdt.Columns.Add("ZtBh") '帐套编号
        vdt.Columns.Add("ZtName") '帐套名称
        vdt.Columns.Add("Database") '数据库名
        vdt.Columns.Add("ServerName") '数据库服务器名
        vdt.Columns.Add("DBType") '数据库类型
        vdt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vdt.Columns.Add("UID") '数据源
        vdt.Columns.Add("PWD") '数据源口令
        vdt.Columns.Add("DispName")
        vdt.Columns.Add("VapNo")
        Dim sConn As String = ""
        OnLoadAcctMore = vdt

        If Me.cobServer.Text = "" Then Me.cobServer.Text = Me.mFormInfo.AcctServer
        If Me.txtUID.Text = "" Then Me.txtUID.Text = Me.mFormInfo.AcctUid
        If Me.txtPWD.Text = "" Then Me.txtPWD.Text = Me.mFormInfo.AcctPwd

        If Me.bolConWithServer = True Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        sTmp = " Select name ,name name1,name name2,name name3 from SYS.USER$"
        sTmp &= " where datats#>0"
        sTmp &= " Order by name "
        Dim dtr As DataRow
        If sConn <> "" Then
            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = sTmp

            Vdgv = mFormInfo.MyP8Client.GetDataTable
        Else
            GoTo L1
        End If
        If Vdgv.Rows.Count > 0 Then
            For i As Integer = 0 To Vdgv.Rows.Count - 1
                dtr = vdt.NewRow()
                dtr("ZtBh") = Format$(i + 1, "000")
                dtr("ZtName") = clsComm.xFormat(Vdgv.Rows(i).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                dtr("ServerName") = cobServer.Text
                dtr("DBType") = Me.m_DataBaseType
                dtr("UID") = txtUID.Text
                dtr("PWD") = txtPWD.Text
                dtr("DispName") = clsComm.xFormat(Vdgv.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                dtr("VapNo") = clsComm.xFormat(Vdgv.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                vdt.Rows.Add(dtr)
            Next
        Else
            ModPub.MsgBox("无万能帐套！", MsgBoxStyle.Information, "")
        End If
        Exit Function
L1:

        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function

    End Function

    ''' <summary>
    ''' Calls the base with 0, 0 first, then reads the distinct FISNO values of SA_FIS_PERIOD over
    ''' m_sConn. Because they are sorted ascending, the first and last rows give the lowest and
    ''' highest years of the range. When no year is found, both values stay 0 and the base receives
    ''' 0, 0 again.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBegYear As Integer
        Dim iEndYear2 As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0

        Dim sSql As String
        sSql = "SELECT distinct FISNO"
        sSql &= " From SA_FIS_PERIOD "
        sSql &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim dtTemp As DataTable

        dtTemp = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtTemp) OrElse dtTemp.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else

            iBegYear = dtTemp.Rows(0).Item(0)
            iEndYear2 = dtTemp.Rows(dtTemp.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(iBegYear, iEndYear2)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Lists the PRDNO values for mFormInfo.iBegYear in ascending order and passes them to the
    ''' base. CurYear is also set here, so it follows the start year until OnMyTranProc resets it.
    ''' An empty result shows a message and passes an empty list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String
        Dim dtTemp As DataTable = Nothing
        Dim arrAllPeriod As New ArrayList
        CurYear = mFormInfo.iBegYear
        sSql = "select PRDNO"
        sSql &= ",StartDate"
        sSql &= ",EndDate"
        sSql &= " From SA_FIS_PERIOD"
        sSql &= " where FISNO=" & Val(CurYear)
        sSql &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql

        dtTemp = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtTemp) OrElse dtTemp.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i As Integer = 0 To dtTemp.Rows.Count - 1
                arrAllPeriod.Add(dtTemp.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(arrAllPeriod)
        Exit Function

L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function
    ''' <summary>
    ''' Rebuilds the tree from OnLoadAcct or OnLoadAcctMore according to m_eLoadType; any other load
    ''' type leaves vdt as Nothing and the tree empty. Column 7 is DispName, which becomes the node
    ''' text, and the whole DataRow goes into Tag so that selection and export can later read the
    ''' set's login and schema.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim vdt As DataTable = Nothing
        Dim i As Integer
        Dim sData As Object
        Dim iyt As TreeNode


        If Me.m_eLoadType = eLoadType.Acct Then
            vdt = OnLoadAcct()
        ElseIf Me.m_eLoadType = eLoadType.AcctMore Then
            vdt = OnLoadAcctMore()
        End If

        If IsNothing(vdt) Then Exit Sub
        For i = 0 To vdt.Rows.Count - 1
            sData = TVItems.Nodes.Add(vdt.Rows(i).Item(7))
            iyt = sData
            iyt.Tag = vdt.Rows(i)
        Next i
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub
    ''' <summary>
    ''' For a node tagged with a DataRow, stores the row, shows its ZtName and builds m_sConn for
    ''' its schema. It then loads years and periods, which depend on that connection. Nodes with any
    ''' other tag are ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = CType(e.Tag, System.Data.DataRow)
            ' VapNo holds the set's schema (e.g. "VAP001"), which fn_TBName puts before each table.
            mDBName = vAcct("VapNo")
            Me.txtCustName.Text = vAcct(1)
            If Me.cobServer.Text = "" Then Me.cobServer.Text = Me.mFormInfo.AcctServer
            If Me.txtUID.Text = "" Then Me.txtUID.Text = Me.mFormInfo.AcctUid
            If Me.txtPWD.Text = "" Then Me.txtPWD.Text = Me.mFormInfo.AcctPwd

            If Me.bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Walks the tree depth first. A checked node that has no children and a DataRow tag is
    ''' exported through iniTranPar; every other node is searched in turn. Sets are therefore
    ''' exported one by one in tree order, each reusing the shared connection fields.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each b As TreeNode In e.Nodes
            If b.Checked = True AndAlso b.Nodes.Count = 0 AndAlso _
                b.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                iniTranPar(b)
            Else

                GetNode(b)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one checked set for export. It takes VapNo as the schema and sets sCompanyName from
    ''' the node text after the '|', builds m_sConn and starts the base batch. For "001|Main" the
    ''' company name is "Main"; text without '|' is used whole after trimming.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = CType(e.Tag, System.Data.DataRow)
        mDBName = vAcct("VapNo")
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If Me.cobServer.Text = "" Then Me.cobServer.Text = Me.mFormInfo.AcctServer
        If Me.txtUID.Text = "" Then Me.txtUID.Text = Me.mFormInfo.AcctUid
        If Me.txtPWD.Text = "" Then Me.txtPWD.Text = Me.mFormInfo.AcctPwd

        If Me.bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call OnTranBatch()

    End Function
    Public Overrides Function OnTranProc() As Boolean
        ' Stops before any export when OnCheckInput fails. The double progress bar is created and
        ' stored in mFormInfo.TranPgr before the tree walk, because every export step calls pAvi.
        If Not OnCheckInput() Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBar, Me)
        Me.mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp(), 0)
        GetNode(Me.TVItems)
        Call OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Tells whether the given file type is in mclsExportFileType.mArrExportFileType; each export
    ''' in OnMyTranProc runs only when its type is in that list.
    ''' </summary>
    Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Copies the year, period range, export path and export info from the base before any query,
    ''' because the export methods read these fields.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        Me.m_dbArr = Nothing

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        Dim sSql As String
        Dim dtTemp As DataTable = Nothing

        ' count(*) over user_tables gives 1 when the connected schema owns GL_GST and 0 otherwise;
        ' formatted as a bit, it becomes bCustomer.
        sSql = "select count(*) "
        sSql &= "from user_tables"
        sSql &= " where table_name ='GL_GST'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql

        dtTemp = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtTemp) OrElse dtTemp.Rows.Count = 0 Then
            bCustomer = False
        Else
            bCustomer = clsComm.xFormat(dtTemp.Rows(0).Item(0), clsComm.iDataFormat.iBit, Nothing, 0)
        End If

        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file receives the number of exported periods, EndPeriod - BegPeriod + 1, so
        ' periods 1 to 12 give 12. If this step fails, nothing else is written.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' Customers are the only dimension, so the later exports read one dimension column even
        ' when the project types are not exported.
        Me.iMaxProjectCount = 1
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            ' Keep this order. OnTranProjectType sets iMaxProjectCount to 1, and the project,
            ' account, balance and voucher exports read it. If the project type file is not
            ' selected, they get the 1 set above.
            If Me.CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If Me.CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If Me.CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If Me.CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If Me.CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If Me.CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        ' An export that fails or is stopped returns False before this point, so OnExportOK runs
        ' only when none of them did.
        Call mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
    ''' <summary>
    ''' Writes the periods of CurYear as number, start date and end date, sorted by period, with one
    ''' dimension column. If a stop is requested on the progress bar, it returns False after the
    ''' file is written.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False

        sSql = "Select PRDNO"
        sSql &= ",StartDate"
        sSql &= ",EndDate"
        sSql &= " from SA_FIS_PERIOD"
        sSql &= " where FISNO = " & CStr(CurYear)
        sSql &= " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Writes a single customer type row coded 'W' when GL_GST has at least one row. DISTINCT folds
    ''' the constant rows into one, and an empty table gives no row.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        Me.iMaxProjectCount = 1
        sSql = "SELECT distinct 'W','往来核算'"
        sSql &= " from GL_GST"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Customers from GL_GST become projects of type 'W' with code UNO and name UNAME, and the
    ''' constants 1, 1 fill the two numeric fields. Without GL_GST an empty project file is written
    ''' instead.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""

        OnTranProject = False
        sSql = ""


        If Me.bCustomer Then
            sSql = "select 'W',UNO,'',1,1"
            sSql &= ",UNAME"
            sSql &= " from GL_GST"
            sSql &= " order by 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, Me.iMaxProjectCount, "") Then
                Exit Function
            End If
        Else
            If Not mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportProject, pAvi) Then
                Exit Function
            End If
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""

        OnTranAccount = False
        ' decode(baltype,...) turns 'D' into 1, 'C' into -1 and anything else into 1 as the
        ' balance direction. The next column is 1 when ATTACHSEG contains 'GST;', as in
        ' 'DEPT;GST;' where instr gives 6. It is 0 when instr gives 0 or when ATTACHSEG is null.
        sSql = "SELECT UNO"
        sSql &= ",UNAME"
        sSql &= ",ACATTR"
        sSql &= ",decode(baltype,'D',1,'C',-1,1)"
        sSql &= ",decode(nvl(instr(ATTACHSEG,'GST;'),0),0,0,1)"
        ' When customers exist, every account gets 'W' as its dimension type; otherwise the type
        ' is empty.
        If Me.bCustomer Then
            sSql &= ",'W'"
        Else
            sSql &= ",''"
        End If
        sSql &= " FROM GL_ACT"

        sSql &= " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, Me.iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False

        ' When clsFormExpand.OnIsZZGLBal holds for this form, one export is made per period with
        ' the current sSql. The append flag i > BegPeriod makes the first period create the file
        ' and later periods add to it, so periods 3 to 5 give False, True, True.
        If clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            For i = BegPeriod To EndPeriod
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod, 1, "") Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next
        Else
            ' Balances stored for period BegPeriod, one row per account, with a blank dimension.
            ' Amount and quantity are multiplied by the direction sign, so a credit account
            ' holding 500 is written as -500.
            sSql = "select b.uno"
            sSql &= ",' '"
            sSql &= ",b.amtbal * decode(a.baltype,'D',1,'C',-1,1)"
            sSql &= ",b.qtybal * decode(a.baltype,'D',1,'C',-1,1)"
            sSql &= " from gl_ac_bal b"
            sSql &= " ,gl_act a"
            sSql &= " Where b.uno = a.uno"
            sSql &= " and b.fisno=" & CurYear
            sSql &= " and b.prdno=" & BegPeriod
            If Me.bCustomer Then
                ' Adds customer balances from gl_detail_bal by splitting vid on its dots. The text
                ' before the first dot must match an account UNO, and the text between the first
                ' and second dots is the customer. For '1122.C001.x' the dots are at 5 and 10, so
                ' the customer is 4 characters from position 6, 'C001'. Rows are summed per
                ' account and customer.
                sSql &= " Union All"
                sSql &= " select a.uno"
                sSql &= " ,substr(b.vid,instr(b.vid,'.')+1,instr(b.vid,'.',1,2)-instr(b.vid,'.')-1)"
                sSql &= " ,sum(b.amtbal* decode(a.baltype,'D',1,'C',-1,1))"
                sSql &= " ,sum(b.qtybal* decode(a.baltype,'D',1,'C',-1,1))"

                sSql &= " from gl_detail_bal b"
                sSql &= " ,gl_act a"
                sSql &= " Where b.fisno =" & CurYear
                sSql &= " and b.prdno=" & BegPeriod
                sSql &= " and a.uno=substr(b.vid,1, instr(b.vid,'.')-1)"
                sSql &= " group by a.uno"
                sSql &= " ,substr(b.vid,instr(b.vid,'.')+1,instr(b.vid,'.',1,2)-instr(b.vid,'.')-1)"

                ' Without a second dot the length is negative, so substr gives null, and the
                ' length of null is not above 0. Such rows, and rows with an empty customer code,
                ' are dropped.
                sSql &= " having length(substr(b.vid,instr(b.vid,'.')+1,instr(b.vid,'.',1,2)-instr(b.vid,'.')-1))>0"
            End If
            sSql &= " ORDER BY 1, 2"
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, Me.iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLBal = True

    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""

        OnTranGLVoucher = False
        sSql = ""
        ' Columns are: an empty first field, date, period, voucher type name, voucher number,
        ' attachments, then account and customer split from vid as in the balance query. These are
        ' followed by summary, debit and credit amounts, debit and credit quantities, an empty
        ' field and the line number.
        sSql = " SELECT null"
        sSql &= " ,m.createdate"
        sSql &= " ,m.prdno"
        sSql &= " ,t.vtName"
        sSql &= " ,m.vchno"
        sSql &= " ,m.attach"
        sSql &= " ,substr(b.vid,1, instr(b.vid,'.')-1)"
        sSql &= " ,substr(b.vid,instr(b.vid,'.')+1,instr(b.vid,'.',1,2)-instr(b.vid,'.')-1)"

        sSql &= " ,b.ABSTRACT"
        sSql &= " ,b.amtdr"
        sSql &= " ,b.amtcr"
        sSql &= " ,b.qtydr"
        sSql &= " ,b.qtycr"
        sSql &= " ,''"
        sSql &= " ,b.lnno"
        sSql &= " from gl_voucher_head m"
        sSql &= " ,gl_voucher_line b"
        sSql &= " ,gl_voucher_type t"
        sSql &= " Where m.fisno = b.fisno"
        sSql &= " and m.prdno=b.prdno"
        sSql &= " and m.vtno=b.vtno"
        sSql &= " and m.vchno=b.vchno"
        sSql &= " and m.vtno=t.vtno"

        ' Heads and lines are joined on year, period, type and number and limited to CurYear and
        ' the selected periods. Order 2,3,4,5,15 sorts by date, period, type name, voucher number
        ' and then line number.
        sSql &= " And m.fisno=" & CurYear
        sSql &= " And m.prdno between " & BegPeriod & " and " & EndPeriod
        sSql &= " order by 2,3,4,5,15"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, Me.iMaxProjectCount, "") Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' For Oracle, prefixes the table with the schema, and adds the alias after a space when one is
    ''' given; with mDBName "VAP001", "GL_ACT" and "a" it returns "VAP001.GL_ACT a".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim sTmp As String
        If mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle Then
            sTmp = mDBName & "." & sTableName
        Else
            sTmp = sTableName
        End If
        If sAliasName <> "" Then
            sTmp &= " " & sAliasName
        End If
        Return sTmp
    End Function

End Class
