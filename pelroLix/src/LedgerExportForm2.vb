' Lists ledger databases on a database server as a tree and exports period, account, balance and
' voucher data for the companies checked in it. OnLoadTree builds the tree: OnLoadCorp finds the
' databases that contain a bacode table, and OnLoadAcct lists each database's company codes as
' child nodes. Selecting a node runs OnLoadTreeItem, which sets m_sConn and fills the year and
' period lists from monthlogb. OnTranProc walks the checked leaves through GetNode and iniTranPar,
' which point the shared client at each leaf's database and start a batch through OnTranBatch.
' OnMyTranProc and the OnTran* steps build their SQL from shared fields: m_BUKRS, CurYear,
' BegPeriod, EndPeriod and mDBName.
Option Strict Off
Option Explicit On

Imports CommLib
Imports p8Form.clsFormExpand
Imports CommLib.LngExpand
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports p8Form.clsMisc
Imports CommLib.clsComm
Imports System.IO

Public Class LedgerExportForm2
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Holds the shared database client, the chosen database type and the export settings; every
    ''' query in the form runs through its MyP8Client, so each method that sets ConnectionString
    ''' changes the target for all later queries.
    ''' </summary>
    Dim mFormInfo As p8Form.clsForm = New p8Form.clsForm
    Dim m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the currently selected ledger database, set by OnLoadTreeItem and
    ''' iniTranPar; OnLoadYear and OnGetPeriodCount read it.
    ''' </summary>
    Dim m_sConn As String = ""
    ''' <summary>
    ''' Database name of the current node; fn_TBName puts it before table names when the database is
    ''' Oracle.
    ''' </summary>
    Dim mDBName As String = ""

    ''' <summary>
    ''' DataRow from the Tag of the current tree node; column 0 is the code, 1 the name and 2 the
    ''' database name.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Copy of mFormInfo.eDataBaseType used when choosing SQL dialect branches; OnLoadTree copies
    ''' it again before building the tree.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType

    Dim pAvi As CommLib.clsProgress
    Dim m_dbArr() As ArrayList = Nothing

    Dim sBegDate As String
    Dim sEndDate As String
    Dim strDate As String    '单据日期过滤条件

    Dim CurYear, BegPeriod, EndPeriod As Integer

    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Passed as an argument to xExport_ToFile by the account, balance and voucher steps;
    ''' OnTranProjectType resets it to 0.
    ''' </summary>
    Dim iMaxProjectCount As Integer '最多项目辅助帐记录数
    Dim i As Integer

    Dim s, sBegPeriod As String
    Dim TmpData As DataTable

    Dim m_sDriver As String
    Dim sql As String = ""
    Dim iAcctCount As Integer = 0
    Dim SvAcct As New ArrayList
    Dim SCustName As New ArrayList
    Dim vProjKey As New ArrayList
    ''' <summary>
    ''' Company code put into every export filter; OnLoadTree leaves it at the last company code it
    ''' listed.
    ''' </summary>
    Dim m_BUKRS As String

#Region "WindowsAPI: System.Windows.Forms"
    '#############################################################################################################
    '
    ' Root Form Of System Click To Active System
    '
    '#############################################################################################################
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started once without form info and then again below, after the collect type,
        ' allowed database types, export info list and default type Sybase have been filled in.
        Call MyBase.OnP8Start(CType(Nothing, p8Form.clsForm))
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Oracle, CommLib.DBExpand.eDataBaseType.eDB_SQLServer, CommLib.DBExpand.eDataBaseType.eDB_Sybase}
        mFormInfo.IntArrExportInfo = New Integer() { _
         1 _
        }
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Sybase
        m_DataBaseType = mFormInfo.eDataBaseType
        Call MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list, so the form offers no search entries.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim vP8Search As New ArrayList
        Return vP8Search
    End Function

    ''' <summary>
    ''' Looks for StartPara\snsoft7\SnWorkSpace.txt, for example "C:\P" gives
    ''' "C:\P\snsoft7\SnWorkSpace.txt". If the file is found it is stored as AcctFile and shown in
    ''' cobServer, and True is returned. An empty StartPara, a missing file or any error leaves the
    ''' result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
10:     On Error GoTo L0
20:     OnAutoSearch = False
30:     If StartPara = "" Then Exit Function
        Dim sFile As String = StartPara & "\snsoft7\SnWorkSpace.txt"
40:     If System.IO.File.Exists(sFile) Then
50:         mFormInfo.AcctFile = sFile
60:         OnAutoSearch = True
70:         Me.cobServer.Text = sFile
80:     End If
L0:
    End Function

    ''' <summary>
    ''' Connects to the "master" database and asks xSQL_FindDB for the databases that hold a bacode
    ''' table. Each non-empty name becomes one row whose ZtBh, ZtName, Database and DispName all
    ''' carry that name. OnLoadTree reads DispName (column 7) for the node text, and the later
    ''' methods read Database (column 2).
    ''' </summary>
    Public Function OnLoadCorp() As DataTable
        On Error GoTo L0
10:     Dim sTmpConnString As String
        ' bolConWithServer chooses between the server name in cobServer and the separate IP,
        ' instance and port fields; the same choice is repeated wherever a connection string is
        ' built.
        If Me.bolConWithServer Then
            sTmpConnString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sTmpConnString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sTmpConnString

        SvAcct = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "bacode", 0)
        Dim iSvAcctCount As Long = CType(SvAcct.Item(0), DataTable).Rows.Count

        Dim OutData As New DataTable
        OutData.TableName = "AcctData"
        OutData.Columns.Add("ZtBh")
        OutData.Columns.Add("ZtName")
        OutData.Columns.Add("Database")
        OutData.Columns.Add("ServerName")
        OutData.Columns.Add("DBType")
        OutData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        OutData.Columns.Add("UID")
        OutData.Columns.Add("PWD")
        OutData.Columns.Add("DispName")

        ' If no database is found, a message is shown and an empty table is returned, so
        ' OnLoadTree adds no nodes.
        If iSvAcctCount > 0 Then
20:         For i As Integer = 0 To iSvAcctCount - 1
30:             If CType(SvAcct.Item(0), DataTable).Rows(i).Item(0) <> "" Then
40:                 Dim DataRow As DataRow = OutData.NewRow
50:                 DataRow.Item("ZtBh") = CType(SvAcct.Item(0), DataTable).Rows(i).Item(0)
60:                 DataRow.Item("ZtName") = CType(SvAcct.Item(0), DataTable).Rows(i).Item(0)
70:                 DataRow.Item("ServerName") = Me.cobServer.Text
80:                 DataRow.Item("Database") = CType(SvAcct.Item(0), DataTable).Rows(i).Item(0)
90:                 DataRow.Item("DBType") = m_DataBaseType
100:                DataRow.Item("UID") = Me.txtUID.Text
110:                DataRow.Item("PWD") = Me.txtPWD.Text
120:                DataRow.Item("DispName") = CType(SvAcct.Item(0), DataTable).Rows(i).Item(0)
130:                OutData.Rows.Add(DataRow)
140:            End If
150:        Next
160:    Else
170:        Call CommLib.ModPub.MsgBox("南北帐套数据库不存在!", MsgBoxStyle.Critical, "")
180:    End If
        Return OutData

' On an error the message is shown and Nothing is returned, so OnLoadTree then leaves the tree
' empty.
L0:
200:    CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Lists the company codes of one database: distinct bcode and bname rows whose flags have bit
    ''' value 4 set. For example, flags 6 gives 6 AND 4 = 4 and is kept, while flags 3 gives 0 and
    ''' is dropped. On Oracle the table is prefixed with the database from the node's Tag instead of
    ''' going through fn_TBName, because mDBName may still point at another database while the tree
    ''' is being built.
    ''' </summary>
    Public Function OnLoadAcct(ByVal e As System.Windows.Forms.TreeNode) As DataTable
        On Error GoTo L0
10:     sql = "select distinct bcode,bname "
20:     sql &= " from " & If(mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle, CType(e.Tag, DataRow)(2).ToString() & ".bcode", fn_TBName("bcode"))

30:     If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
40:         sql &= " where bitand(flags,4)= 4 "
50:     Else
60:         sql &= " where flags & 4 = 4 "
70:     End If
        ' Sorts by the first column, the company code.
        sql &= " order by 1"

        vAcct = e.Tag
        ' The database name is taken from column 2 of the node row, which OnLoadCorp filled with
        ' the database name.
        Dim sTmpDatabase As String = vAcct(2)

        Dim sTmpConnString As String
        If Me.bolConWithServer Then
            sTmpConnString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sTmpDatabase, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sTmpConnString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sTmpDatabase, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sTmpConnString
        mFormInfo.MyP8Client.CommandText = sql
        ' The shared client is switched to this database, so whatever connection it had before is
        ' replaced.
        Dim TmpData As DataTable = mFormInfo.MyP8Client.GetDataTable

        Dim OutData As New DataTable
        OutData.TableName = "AcctData"
        OutData.Columns.Add("ZtBh")
        OutData.Columns.Add("ZtName")
        OutData.Columns.Add("Database")
        OutData.Columns.Add("ServerName")
        OutData.Columns.Add("DBType")
        OutData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        OutData.Columns.Add("UID")
        OutData.Columns.Add("PWD")
        OutData.Columns.Add("DispName")

        ' Rows whose code formats to an empty string are skipped; each kept row stores the parent
        ' database at column 2, so a company node can find its database the same way a database
        ' node does.
        If TmpData.Rows.Count > 0 Then
160:        For i As Integer = 0 To TmpData.Rows.Count - 1
170:            If xFormat(TmpData.Rows(i).Item(0), iDataFormat.iString, Nothing, 0) <> "" Then
180:                Dim DataRow As DataRow = OutData.NewRow
190:                DataRow.Item("ZtBh") = xFormat(TmpData.Rows(i).Item(0), iDataFormat.iString, Nothing, 0)
200:                DataRow.Item("ZtName") = xFormat(TmpData.Rows(i).Item(1), iDataFormat.iString, Nothing, 0)
210:                DataRow.Item("ServerName") = Me.cobServer.Text
220:                DataRow.Item("Database") = sTmpDatabase
230:                DataRow.Item("DBType") = m_DataBaseType
240:                DataRow.Item("UID") = Me.txtUID.Text
250:                DataRow.Item("PWD") = Me.txtPWD.Text
260:                DataRow.Item("DispName") = xFormat(TmpData.Rows(i).Item(1), iDataFormat.iString, Nothing, 0)
270:                OutData.Rows.Add(DataRow)
280:            End If
290:        Next
300:    Else
310:    End If

        Return OutData
' On an error the message is shown and Nothing is returned, so OnLoadTree skips child nodes for
' that database.
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Clears the base year range first, then reads the distinct years of monthlogb that have
    ''' months above 0. Because the query sorts ascending, the first row gives the lowest year and
    ''' the last row the highest. If no rows come back, a message is shown and the range is passed
    ''' as 0 to 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iYearFrom, iYearTo As Integer
10:     MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
20:     sql = "select distinct year "
30:     sql &= " from " & fn_TBName("monthlogb")
        sql &= " where month >0"
        sql &= " order by 1"

        ' m_sConn must already have been set by OnLoadTreeItem or iniTranPar; this also leaves the
        ' client on that database for OnLoadPeriod.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        Dim TmpData As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(TmpData) OrElse TmpData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
70:         iYearFrom = TmpData.Rows(0).Item(0)
            iYearTo = TmpData.Rows(TmpData.Rows.Count - 1).Item(0)
        End If

60:     MyBase.OnLoadYear(iYearFrom, iYearTo)
        ' Leaves before the handler, so L0 runs only after an error.
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Fills the period list with the months above 0 that monthlogb holds for mFormInfo.iBegYear.
    ''' It sets no connection string, so it depends on the one left by OnLoadYear just before. When
    ''' nothing is found, an empty list is passed to the base after the message.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim TmpData As DataTable = Nothing
        Dim arr As New ArrayList

        CurYear = mFormInfo.iBegYear

        Dim strSQL As String = "select distinct month "
        strSQL = strSQL & " from " & fn_TBName("monthlogb")
        strSQL = strSQL & " where year = " & CurYear
        strSQL &= " and month >0"
        strSQL &= " order by 1"
        mFormInfo.MyP8Client.CommandText = strSQL

        TmpData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(TmpData) OrElse TmpData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For iPeriod As Integer = 0 To TmpData.Rows.Count - 1
                arr.Add(TmpData.Rows(iPeriod).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    ''' <summary>
    ''' Rebuilds the tree: one top node per database from OnLoadCorp, with one child per company
    ''' from OnLoadAcct. Each node's Tag holds its source DataRow. After the loop, m_BUKRS holds the
    ''' code of the last company listed, and OnSelectFristAcct loads years and periods for the first
    ''' account.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim DataTable As DataTable
        DataTable = Nothing

        '打开总账帐套
        Dim TmpData As DataTable = OnLoadCorp()
        ' OnLoadCorp returns Nothing after an error, so the tree stays empty.
        If IsNothing(TmpData) Then Exit Sub
        m_BUKRS = ""
        For i As Integer = 0 To TmpData.Rows.Count - 1
            Dim sNode As TreeNode = TVItems.Nodes.Add(TmpData.Rows(i).Item(7))
            sNode.Tag = TmpData.Rows(i)
            DataTable = OnLoadAcct(sNode)
            ' A database with no companies, or whose company query failed, keeps its node but gets
            ' no children and is not expanded.
            If IsNothing(DataTable) OrElse DataTable.Rows.Count = 0 Then Continue For

            TmpData.TableName = ""
            For j As Integer = 0 To DataTable.Rows.Count - 1
                ' Child text is the company name from column 1; the tag row keeps the code at
                ' column 0 and the database at column 2.
                Dim ssNode As TreeNode = sNode.Nodes.Add(DataTable.Rows(j).Item(1))
                ssNode.Tag = DataTable.Rows(j)
                m_BUKRS = DataTable.Rows(j).Item(0)
            Next
            sNode.Expand()
        Next

        '初次点击自动加载第一个账套的年份和期间
        Me.OnSelectFristAcct(TVItems)

        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    ''' <summary>
    ''' Both database nodes and company nodes carry DataRow tags, so either one selects its database
    ''' through column 2. Column 1 is shown as the customer name: the database name for a top node,
    ''' the company name for a child.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            Me.txtCustName.Text = vAcct(1)

            If Me.bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            '加载帐号以后,加载年度,期间
            Call Me.OnLoadYear(0, 0)
            ' OnLoadYear must run first, because it points the client at m_sConn, which this call
            ' reuses.
            Call Me.OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub


    ''' <summary>
    ''' Returns a two-item list: the number of periods in TmpYear and the first period number. For
    ''' example, months 4 to 12 give [9, 4]. When no months are found, a message is shown and the
    ''' default [12, 1] is returned.
    ''' </summary>
    Public Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList
        Dim TmpCount As Integer
        Dim iBegPeriod As Integer
        Dim BegEndPeriod As New ArrayList
        Dim BegPeriod As ArrayList
        Dim strSQL As String
        Dim TmpData As DataTable = Nothing
        Dim MRCount As New ArrayList

        BegEndPeriod.Add(12)
        BegEndPeriod.Add(1)

        ' BegPeriod refers to the same list object as BegEndPeriod, so the Clear and Add calls
        ' below change the list that is returned.
        BegPeriod = BegEndPeriod

        strSQL = "select distinct month "
        strSQL = strSQL & " from " & fn_TBName("monthlogb")
        strSQL = strSQL & " where year = " & TmpYear
        strSQL &= " and month >0"
        strSQL &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL

        TmpData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(TmpData) OrElse TmpData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            TmpCount = TmpData.Rows.Count
            iBegPeriod = TmpData.Rows(0).Item(0)
            BegEndPeriod.Clear()
            BegEndPeriod.Add(TmpCount)
            BegEndPeriod.Add(iBegPeriod)
            BegPeriod = BegEndPeriod
        End If
        Return BegPeriod
    End Function

    '获得最底层结点
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim OneNode As TreeNode
        GetNode = False
        For Each OneNode In e.Nodes
            If OneNode.Checked AndAlso OneNode.Nodes.Count = 0 AndAlso OneNode.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(OneNode)
            Else
                GetNode(OneNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Makes one leaf the current export target. It sets vAcct and mDBName from the leaf row and
    ''' takes the company name from the node text after "|", or the whole trimmed text. For example,
    ''' "01 | Head" gives "Head". It then builds m_sConn, points the client at it and starts a batch
    ''' for this leaf.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        ' m_BUKRS takes the leaf's code only when it is already non-empty; OnLoadTree leaves it
        ' non-empty whenever any company was listed.
        If m_BUKRS <> "" Then
            m_BUKRS = vAcct(0)
        End If

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If Me.bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        ' The client is set before OnTranBatch, so every export query of this batch runs against
        ' the leaf's database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.OnTranBatch()
    End Function

#End Region

#Region "Tran ProcessLine: 附加的处理过程 "
    ''' <summary>
    ''' Stops when OnCheckInput fails. Otherwise it creates a one-bar progress object, shares it
    ''' through TranPgr and sizes its steps with clsProStep. Each checked leaf then starts its own
    ''' batch during the tree walk, and OnTranBatchOK runs once after all of them.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Me.OnCheckInput = False Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim ProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(ProStep.OnGetSetp, 0)
        Call GetNode(TVItems)
        Call Me.OnTranBatchOK()
    End Function

#End Region '附加的处理过程

#Region "Tran Process Sub: 转出数据处理过程 "

    ''' <summary>
    ''' True when the numeric value of the file type is in the list of selected export file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Copies the year, period range, export path and info list from the base into the fields the
    ''' OnTran* steps read. It then writes the define file with the period count EndPeriod -
    ''' BegPeriod + 1; for example, periods 3 to 5 give 3. Any step that fails ends the method with
    ''' False before OnExportOK runs.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
30:     m_dbArr = Nothing

40:     CurYear = Me.iCurYear
50:     BegPeriod = Me.iBegPeriod
60:     EndPeriod = Me.iEndPeriod
70:     sExportPath = Me.sTmpExportPath
80:     iExportInfo = Me.mArrExportInfo

        OnMyTranProc = False

160:    pAvi.xSetTipText("正在创建主文件...")

200:    If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function

        ' One progress step for the define file; each export step below adds its own step.
        pAvi.xAddStep()
        '////////////////////////////////////////账户信息/////////////////////////////'////////////////
210:    'Main Information
        ' The data files are written only when financial info is selected, and only for the
        ' selected file types, in the order period, project type, project, account, balance and
        ' voucher.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
1000:   Call mExportClass.OnExportOK()
1010:   OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Exports one row per month above 0 in the month table: the month, its start date and its end
    ''' date. The start uses year CurYear + byear, month bmonth or the month itself, and day bday or
    ''' 1. For example, month 3 with null offsets starts on the 1st of March of CurYear.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String
291:    OnTranPeriod = False
        ' The Oracle branch builds yyyymmdd text with to_char and to_date; when eday is null,
        ' last_day gives the end of the month.
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
311:        sSql = "SELECT month"
            sSql &= ",to_date("
            sSql &= "   to_Char(" & CurYear & " + nvl(byear,0),'0000')"
            sSql &= "   || to_char(nvl(bmonth,month),'00')"
            sSql &= "   || to_char(nvl(bday,1),'00')"
            sSql &= "   ,'yyyymmdd')"
            sSql &= ",case when eday is null then"
            sSql &= "   last_day(to_date("
            sSql &= "       to_Char(" & CurYear & " + nvl(eyear,0),'0000')"
            sSql &= "       ||to_char(nvl(emonth,month),'00')"
            sSql &= "   ,'yyyymm'))"
            sSql &= " else"
            sSql &= "   to_date("
            sSql &= "       to_char(" & CurYear & " + nvl(eyear,0),'0000')"
            sSql &= "       ||to_char(nvl(emonth,month),'00')"
            sSql &= "       ||to_char(eday,'00')"
            sSql &= "   ,'yyyymmdd')"
            sSql &= " end"
        Else
321:        sSql = "SELECT month"
            ' The non-Oracle branch builds y-m-d text for convert; when eday is null, it moves to
            ' the 1st of the next month and subtracts 1, which removes one day from a datetime.
            ' For month 2, that gives the 1st of March minus one day, the last day of February.
            sSql &= ",convert(datetime,"
            sSql &= "   convert(varchar(4), " & CurYear & " + isnull(byear,0) )"
            sSql &= "   +'-'+ convert(varchar(2),isnull(bmonth,month))"
            sSql &= "   +'-'+ convert(varchar(2),isnull(bday,1))"
            sSql &= " )"
            sSql &= ",case when eday is null then"
            sSql &= "   dateadd(mm,1,"
            sSql &= "   convert(datetime,"
            sSql &= "     convert(varchar(4), " & CurYear & " + isnull(eyear,0))"
            sSql &= "     +'-'+ convert(varchar(2),isnull(emonth,month))"
            sSql &= "     +'-01')"
            sSql &= "   ) -1"
            sSql &= " else"
            sSql &= "   convert(datetime,"
            sSql &= "     convert(varchar(4), " & CurYear & " + isnull(eyear,0))"
            sSql &= "     +'-'+ convert(varchar(2),isnull(emonth,month))"
            sSql &= "     +'-'+ convert(varchar(2),eday )"
            sSql &= "   )"
            sSql &= " end"
        End If
331:    sSql &= " From " & fn_TBName("month")
        sSql &= " where month >0"
341:    sSql &= " Order by 1 "

351:    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        ' The step also fails if the user stopped the progress.
        If pAvi.xStoped Then Exit Function
371:    pAvi.xAddStep()

        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Resets iMaxProjectCount to 0 for the later steps and passes an empty query to the export
    ''' class for the project type file.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String
        OnTranProjectType = False
421:    iMaxProjectCount = 0
        sSql = ""
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Passes an empty query to the export class for the project file.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String
        OnTranProject = False
        sSql = ""
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    ''' <summary>
    ''' Exports code, name, type and balance direction for the accounts that bacode links to the
    ''' current company, with a constant 0 as the fifth column.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String
        OnTranAccount = False
160:    sSql = "SELECT a.ACODE"
        sSql &= ",a.ANAME"
180:    sSql &= ",a.TYPE"
        sSql &= ",a.DC"
        sSql &= ",0"
260:    sSql &= " FROM  " & fn_TBName("ACODE a")
        sSql &= " ," & fn_TBName("bacode b")
        sSql &= " where b.acode=a.acode"
        ' Single quotes in the company code are doubled for the SQL literal, so O'B becomes O''B.
        sSql &= " and b.bcode= '" & Replace(m_BUKRS, "'", "''") & "'"
        sSql &= " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' Exports balances in one of two ways, chosen by OnIsZZGLBal. In the per-period way, one query
    ''' runs for each period i from BegPeriod to EndPeriod. Each query takes opening figures from
    ''' month i - 1, so period 1 reads month 0, and debit and credit totals from month i. The outer
    ''' query sums by account, and MAX(month) yields i.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String
        OnTranGLBal = False
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
10:             sSql = "SELECT acode,MAX(month),SUM(qcye),SUM(qcsl),SUM(ljjfje),SUM(ljdfje),SUM(ljjfsl),SUM(ljdfsl) "
                ' The first part rolls child balances up into each parent account. A child's
                ' balance is negated when its direction differs from the parent's; for example, a
                ' child with dc -1 under a parent with dc 1 adds -balance.
                sSql &= "  FROM ( "
30:             sSql &= "  SELECT a.acode as acode,"
                sSql &= i & " as month "
                sSql &= ", SUM(b.rmbbalance * case when k.dc=a.dc then 1 else -1 end) as qcye"
                sSql &= ", SUM(b.qtybalance * case when k.dc=a.dc then 1 else -1 end) as qcsl"
                sSql &= ", 0 ljjfje"
                sSql &= ", 0 ljdfje"
                sSql &= ", 0 ljjfsl"
                sSql &= ", 0 ljdfsl"

180:            sSql &= "  FROM " & fn_TBName("balance b")
                ' acode appears twice: k is the account the balance row belongs to, and a is the
                ' account it is reported under.
                sSql &= "," & fn_TBName("acode a")
                sSql &= "," & fn_TBName("acode k")

220:            sSql &= " where b.year= " & CurYear
240:            sSql &= " and b.bcode= '" & Replace(m_BUKRS, "'", "''") & "'"
250:            sSql &= " and b.month=" & i - 1
260:            sSql &= " and b.acode=k.acode"
                ' a matches k when k's code begins with a's code: with a.acode "1001", k.acode
                ' "100101" cut to length 4 gives "1001". The parent matches itself as well.
                sSql &= " and a.acode = " & xSQL_SubString(m_DataBaseType, "k.acode", 1, xSQL_Len(m_DataBaseType, "a.acode"))
380:            sSql &= " GROUP BY a.acode,b.month  "
                ' The second part takes opening balances of accounts with levl above 0 directly,
                ' with the LIKE filter matching every company code that starts with m_BUKRS; for
                ' example, "01" also matches "0101".
                sSql &= " UNION all"
390:            sSql &= "  SELECT a.acode as acode,"
                sSql &= i & " as month "
                sSql &= " ,SUM(b.rmbbalance) as qcye"
                sSql &= ", SUM(b.qtybalance) as qcsl"
                sSql &= ", 0 ljjfje"
                sSql &= ", 0 ljdfje"
                sSql &= ", 0 ljjfsl"
                sSql &= ", 0 ljdfsl"
400:            sSql &= "  FROM " & fn_TBName("balance b")
                sSql &= "," & fn_TBName("acode a")
410:            sSql &= " where b.year= " & CurYear
420:            sSql &= " and b.bcode like  '" & Replace(m_BUKRS, "'", "''") & "%'"
440:            sSql &= " and b.month=" & i - 1
480:            sSql &= " and a.acode=b.acode"
                If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
490:                sSql &= " and (nvl(a.levl,0)>0"
500:                sSql &= ")"
                Else
510:                sSql &= " and (isnull(a.levl,0)>0"
520:                sSql &= ")"
                End If
530:            sSql &= " GROUP BY a.acode"

540:            sSql &= " union all"

560:            sSql &= "  SELECT a.acode as acode,"
                ' The third part, for month i, rolls debit and credit amounts and quantities up to
                ' parent accounts as the first part does, but without changing signs.
                sSql &= i & " as month "
                sSql &= ", 0 as qcye"
                sSql &= ", 0 as qcsl"
                sSql &= ", SUM(rmbdebit) ljjfje"
                sSql &= ", SUM(rmbcredit) ljdfje"
                sSql &= ", SUM(qtydebit) ljjfsl"
                sSql &= ", SUM(qtycredit) ljdfsl"

600:            sSql &= "  FROM " & fn_TBName("balance b")
                sSql &= "," & fn_TBName("acode a")
                sSql &= "," & fn_TBName("acode k")

640:            sSql &= " where b.year= " & CurYear
660:            sSql &= " and b.bcode= '" & Replace(m_BUKRS, "'", "''") & "'"
780:            sSql &= " and b.month=" & i
800:            sSql &= " and b.acode=k.acode"
810:            sSql &= " and a.acode = " & xSQL_SubString(m_DataBaseType, "k.acode", 1, xSQL_Len(m_DataBaseType, "a.acode"))
815:            sSql &= " GROUP BY a.acode  "
                sSql &= " UNION all"
870:            sSql &= "  SELECT a.acode as acode,"
                ' The fourth part takes the month-i debit and credit of accounts with levl above 0
                ' directly, using the same prefix match on the company code.
                sSql &= i & " as month "
                sSql &= " ,0 as qcye"
                sSql &= ", 0 as qcsl"
                sSql &= ", SUM(rmbdebit) ljjfje"
                sSql &= ", SUM(rmbcredit) ljdfje"
                sSql &= ", SUM(qtydebit) ljjfsl"
                sSql &= ", SUM(qtycredit) ljdfsl"

880:            sSql &= "  FROM " & fn_TBName("balance b")
                sSql &= "," & fn_TBName("acode a")

890:            sSql &= " where b.year= " & CurYear
910:            sSql &= " and b.bcode like '" & Replace(m_BUKRS, "'", "''") & "%'"
1050:           sSql &= " and b.month=" & i
1090:           sSql &= " and a.acode=b.acode"
                If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
1100:               sSql &= " and (nvl(a.levl,0)>0"
1110:               sSql &= ")"

                Else
1120:               sSql &= " and (isnull(a.levl,0)>0"
1130:               sSql &= ")"
                End If
1140:           sSql &= " GROUP BY a.acode"
                ' The four parts are combined in a derived table aa and grouped by acode, so each
                ' account gives one row per period.
                sSql &= ") aa"
                sSql &= vbCrLf & " group by acode order by 1"
1160:           If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod, 1, "") Then Exit Function
                ' Passes True for every period after the first, so only the first query of the
                ' loop is exported with False in that argument.
                If pAvi.xStoped Then Exit Function
            Next
        Else
20:         sSql = " SELECT acode,SUM(ye),SUM(sl) from ("
            ' The single-query way exports only the opening balance and quantity before BegPeriod,
            ' from month BegPeriod - 1, as acode and two sums. It uses the same signed parent
            ' roll-up plus the direct balances of accounts with levl above 0.
            sSql &= " SELECT a.acode"
            sSql &= ",SUM(b.rmbbalance * " & xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ") as ye"
            sSql &= ",SUM(b.qtybalance * " & xSQL_Case(m_DataBaseType, "k.dc=a.dc", "1", "-1") & ") as sl"
60:         sSql &= " FROM " & fn_TBName("balance b")
            sSql &= "," & fn_TBName("acode a")
            sSql &= "," & fn_TBName("acode k")

90:         sSql &= " where b.year= " & CurYear
110:        sSql &= " and b.bcode= '" & Replace(m_BUKRS, "'", "''") & "'"
130:        sSql &= " and b.month=" & BegPeriod - 1
140:        sSql &= " and b.acode=k.acode"
            sSql &= " and a.acode = " & xSQL_SubString(m_DataBaseType, "k.acode", 1, xSQL_Len(m_DataBaseType, "a.acode"))

170:        sSql &= " GROUP BY a.acode"
            ' Line breaks around the UNION change nothing in the query text.
            sSql &= vbCrLf & " union all" & vbCrLf
            sSql &= " SELECT a.acode"
            sSql &= ",sum(b.rmbbalance) as ye"
            sSql &= ",sum(b.qtybalance) as sl"
            sSql &= " FROM " & fn_TBName("balance b")
            sSql &= " ," & fn_TBName("acode a")
230:        sSql &= " Where year= " & CurYear
            sSql &= " and b.bcode like '" & Replace(m_BUKRS, "'", "''") & "%'"

320:        sSql &= " and month=" & BegPeriod - 1
350:        sSql &= " and a.acode=b.acode"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
                sSql &= " and (nvl(a.levl,0)>0"
                sSql &= ")"
            Else
                sSql &= " and (isnull(a.levl,0)>0"
430:            sSql &= ")"
            End If
            sSql &= " group by a.acode) aa"
            sSql &= vbCrLf & " group by acode order by 1"

460:        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If
        ' Only one progress step is added, however many periods the loop wrote.
        pAvi.xAddStep()

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines for the current company and year within BegPeriod to EndPeriod
    ''' inclusive. Each line has the date, period, type name, number, attachment count field,
    ''' account, explanation, and debit and credit amounts and quantities, followed by the preparer.
    ''' The first column is NULL.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String
        OnTranGLVoucher = False

        sSql = ""

        ' The debit columns take b.rmb and b.qty when vdc is 1, and the credit columns take them
        ' when vdc is -1; the other side gets 0.
        sSql = "SELECT NULL"
        sSql &= ",m.vdate"
        sSql &= ",m.month"
        sSql &= ",t.vname"
        sSql &= ",m.vno"
        sSql &= ",m.vappendix"
        sSql &= ",b.acode"
        sSql &= ",b.expl"
60:     sSql &= "," & xSQL_Case(m_DataBaseType, "b.vdc = 1", "b.rmb", "0")
70:     sSql &= "," & xSQL_Case(m_DataBaseType, "b.vdc =-1", "b.rmb", "0")
80:     sSql &= "," & xSQL_Case(m_DataBaseType, "b.vdc = 1", "b.qty", "0")
90:     sSql &= "," & xSQL_Case(m_DataBaseType, "b.vdc =-1", "b.qty", "0")
120:    sSql &= ",m.vPrepare"
        sSql &= " from " & fn_TBName("hvoucher m")
        ' Each header joins its lines through m.id = b.hid.
        sSql &= " inner join " & fn_TBName("ivoucher b") & " on m.id=b.hid "
        ' A left join keeps vouchers whose type has no row in vtype; their type name comes out
        ' NULL.
        sSql &= " left join " & fn_TBName("vtype t") & " on m.vtype=t.vtype "
        sSql &= " Where m.bcode = '" & Replace(m_BUKRS, "'", "''") & "'"
        sSql &= " and m.year =" & CurYear
        sSql &= " and ( m.month between " & BegPeriod & " and " & EndPeriod & ") "

        ' Lines are ordered by period, voucher type, voucher number and line number within the
        ' voucher.
        sSql &= " Order by m.month,m.vtype,m.vno,b.ino"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
150:    If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

#End Region

    ''' <summary>
    ''' Reads PROPERTY from BFIELD for the field named by the lower-cased key plus "code"; for
    ''' example, "Dept" looks up "deptcode". The first row's value is formatted as an integer. No
    ''' rows, or an error through L0, gives 0.
    ''' </summary>
    Private Function fn_Property(ByVal tbKey As String) As Long
        On Error GoTo L0
        Dim strSQL As String
        Dim TmpData As New DataTable
10:     fn_Property = 0
20:     strSQL = "select PROPERTY"
        strSQL = strSQL & " from " & fn_TBName("BFIELD")
        strSQL = strSQL & " where FIELDNAME = '" & Replace(LCase(tbKey), "'", "''") & "code'"
        strSQL = strSQL & " Order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL
50:     TmpData = mFormInfo.MyP8Client.GetDataTable
60:     If IsNothing(TmpData) OrElse TmpData.Rows.Count = 0 Then Return 0
        Return xFormat(TmpData.Rows(0).Item(0), iDataFormat.iInteger, Nothing, 0)

L0:
    End Function

    ''' <summary>
    ''' On Oracle the name is prefixed with mDBName and a dot, so "acode a" becomes "X.acode a" when
    ''' mDBName is X; other databases use the name as given. Callers mostly put the alias inside
    ''' sTableName, and a separate sAliasName is appended after a space.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

End Class
