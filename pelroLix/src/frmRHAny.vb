' Lists the account sets stored in one local database file and exports the financial data of the
' checked sets through a shared export class. OnP8Start configures the base form, and OnP8Search
' or OnAutoSearch locates the file. OnLoadTree calls OnLoadAcctFile to build one tree node per
' account set, with the set's DataRow in the node's Tag. Selecting a node copies that row into the
' shared fields, builds m_sConn and reloads years and periods. OnTranProc walks the checked leaves
' through GetNode, and iniTranPar resets the same shared fields for each set before the base batch
' runs. OnMyTranProc runs the export steps in a fixed order, each reading CurYear, BegPeriod,
' EndPeriod and m_AcctNo.
Imports SysProg.clsDBExpand
Imports SysProg.clsBaseClass
Imports CommLib
Imports CommLib.DBExpand
Imports p8Form
Imports SysProg
Imports SysProg.Diagnostics.Debug
Imports SysProg.Diagnostics.Trace
Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.Data
Imports System.Windows
Imports CommLib.clsExport

Public Class frmRHAny
    ''' <summary>
    ''' Holds the settings given to the base form, and its MyP8Client is the one query client for
    ''' every read here. Each query method sets ConnectionString and CommandText on it before
    ''' calling GetDataTable or passing it to the exporter.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These three start from shared values when the form is built. OnMyTranProc reads them again
    ''' at every run, and OnLoadPeriod also overwrites BegPeriod.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer = 1
    Private vItem As DataTable
    Private sItemValue As String
    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String
    Private mDBName As String = ""
    ''' <summary>
    ''' m_AcctNo is the account-set code inserted into every query. sKjrq holds the set's KJRQ text,
    ''' and OnLoadPeriod reads its first four characters as a year and its last two as a period.
    ''' </summary>
    Private m_AcctNo As String = ""
    Private sKjrq As String = ""

    ''' <summary>
    ''' The base start runs first with Nothing, then again with the filled mFormInfo. Only the
    ''' financial export and one database type are offered, and the account file is a fixed file
    ''' name chosen without a path.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_AnyWhere}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "rhcwdata6.db"
        mFormInfo.AcctFileCaption = "帐套文件 (rhcwdata6.db)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.db"
        mFormInfo.DataFileCaption = "数据文件(*.db)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list or a list with one Hashtable holding keys sName and sPara. A registry
    ''' directory must exist first; then the database file path from a second registry key must
    ''' exist too, and that path becomes sPara.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim vInfo As New Hashtable
        Dim vArr As New ArrayList
        Dim sDir As String = ""
        sDir = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\ODBC\ODBC.INI\rhcwdfbr6\zwxt", "Currentdirectory", "")
        If IO.Directory.Exists(sDir) = True Then
            sDir = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\ODBC\ODBC.INI\rhcwdata6", "DatabaseFile", "")
            If IO.File.Exists(sDir) = True Then
                sName = "瑞和帐务R6"
                vInfo.Add("sName", sName)
                vInfo.Add("sPara", sDir)
                vArr.Add(vInfo)
            End If
        End If
        Return vArr
    End Function

    ''' <summary>
    ''' Accepts StartPara only when it names an existing file, storing it both as the account file
    ''' and as the server box text. Any error jumps to L0, and the function then returns its default
    ''' of False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        OnAutoSearch = False
        If StartPara <> "" Then
            If IO.File.Exists(StartPara) = True Then
                mFormInfo.mAcctFile = StartPara
                cobServer.Text = StartPara
                Return True
            End If
        End If
        Return False
L0:
    End Function

    ''' <summary>
    ''' Connects to sFile and reads the account sets flagged d_bz='2', ordered by code. Each row
    ''' with a non-empty code is copied into an AcctData table. The column order matters: OnLoadTree
    ''' reads column 7 (DispName), and OnLoadTreeItem and iniTranPar read columns 0, 2 and 8.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As System.Data.DataTable
        On Error GoTo L0
        Dim dtData As New System.Data.DataTable
        OnLoadAcctFile = dtData
        Dim i As Integer
        Dim sConn, sSQL, sUID, sPWD As String

        ' An empty user or password box falls back to a default value. OnLoadTreeItem and
        ' iniTranPar repeat the same choice.
        If txtUID.Text = "" Then
            sUID = "<db-user>"
        Else
            sUID = txtUID.Text
        End If

        If txtPWD.Text = "" Then
            sPWD = "<db-password>"
        Else
            sPWD = txtPWD.Text
        End If

        sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", sUID, sPWD, "", "", "")
        sSQL = "select d_ztbm"
        sSQL = sSQL & ",d_ztm"
        sSQL = sSQL & ",d_kjrq"
        sSQL = sSQL & " from zwcl_bmbm"
        sSQL = sSQL & " Where d_bz='2'"
        sSQL = sSQL & " order by 1"


        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtData = mFormInfo.MyP8Client.GetDataTable
        Dim NewAcct As DataTable = New DataTable
        NewAcct.TableName = "AcctData"
        NewAcct.Columns.Add("ZtBh")
        NewAcct.Columns.Add("ZtName")
        NewAcct.Columns.Add("Database")
        NewAcct.Columns.Add("ServerName")
        NewAcct.Columns.Add("DBType")
        ' Typing the column as the enum lets the DBType cell hold the m_DataBaseType value
        ' directly.
        NewAcct.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        NewAcct.Columns.Add("UID")
        NewAcct.Columns.Add("PWD")
        NewAcct.Columns.Add("DispName")
        NewAcct.Columns.Add("KJRQ")
        ' When the query fails (Nothing) or finds no sets, a message is shown and the empty dtData
        ' table is returned, so the tree gets no nodes.
        If IsNothing(dtData) = True OrElse dtData.Rows.Count = 0 Then
            ModPub.MsgBox("无瑞软财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return OnLoadAcctFile
        End If
        For i = 0 To dtData.Rows.Count - 1
            ' Rows whose code formats to an empty string are skipped.
            If clsComm.xFormat(dtData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim rowData As DataRow = NewAcct.NewRow
                rowData("ZtBh") = clsComm.xFormat(dtData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                rowData("ZtName") = clsComm.xFormat(dtData.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)

                ' The file path goes into Database. OnLoadTreeItem and iniTranPar later pass it as
                ' the database name when building m_sConn.
                rowData("Database") = sFile
                rowData("ServerName") = cobServer.Text
                rowData("DBType") = m_DataBaseType
                rowData("UID") = "<db-user>"
                rowData("PWD") = "<db-password>"
                ' Code and name are joined with "|", so "A01" and "Sales" give "A01|Sales". This
                ' is the node text, and iniTranPar splits it on "|" to get the company name.
                rowData("DispName") = clsComm.xFormat(dtData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(dtData.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                rowData("KJRQ") = clsComm.xFormat(dtData.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                NewAcct.Rows.Add(rowData)
            End If
        Next
        Return NewAcct
' Any error in the steps above lands here and is reported. The function result is whatever was
' assigned to OnLoadAcctFile before the error.
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' The parameters are ignored. The year range is first cleared with (0, 0). The set's years are
    ''' then read in ascending order from tb_kmbmcd, and the first and last are passed on. For rows
    ''' Y1, Y2, Y3 the call is OnLoadYear(Y1, Y3).
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iStartY, iEndY As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        Dim SQL As String = "Select d_nf"
        SQL = SQL & " from tb_kmbmcd"
        ' Doubling single quotes keeps a code that contains an apostrophe inside the SQL literal.
        ' Every query built from m_AcctNo does the same.
        SQL = SQL & " where d_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
        SQL = SQL & " order by 1"

        ' Uses m_sConn, so OnLoadTreeItem or iniTranPar must have built it before this runs.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = SQL
        Dim dtData As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtData) = True OrElse dtData.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        ' The first and last rows are the smallest and largest years only because of the "order by
        ' 1".
        iStartY = CInt(dtData.Rows(0).Item(0))
        iEndY = CInt(dtData.Rows(dtData.Rows.Count - 1).Item(0))
        MyBase.OnLoadYear(iStartY, iEndY)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' arrPeriod is ignored. After clearing, the periods BegPeriod to 12 are offered. When the
    ''' form's start year equals the year part of sKjrq, BegPeriod comes from its last two
    ''' characters; otherwise it is 1. For example, matching years with "04" at the end give periods
    ''' 4 to 12.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim arr As New ArrayList
        Dim i As Integer
        Dim minyear As Integer = mFormInfo.iBegYear
        ' A sKjrq shorter than four characters or not numeric makes CLng raise, and the error goes
        ' to the message at L0.
        If minyear = CLng(Microsoft.VisualBasic.Left(sKjrq, 4)) Then
            BegPeriod = (CLng(clsComm.xFormat(Microsoft.VisualBasic.Right(sKjrq, 2), clsComm.iDataFormat.iInteger, Nothing, 0)))
        Else
            BegPeriod = 1
        End If
        For i = BegPeriod To 12
            arr.Add(i)
        Next i
        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    ''' <summary>
    ''' Clears the tree and remembers the file. It adds one top-level node per account set, labelled
    ''' with DispName and tagged with its row, expands all, then selects the first set.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo L0
        Dim i As Integer
        ' m_DataBaseType is captured here, before the rows are built. It fills their DBType cell
        ' and is also the dialect N2Z uses.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim data As DataTable = Nothing
        m_sFile = sFile
        data = OnLoadAcctFile(sFile)
        For i = 0 To data.Rows.Count - 1
            Dim nd As TreeNode = TVItems.Nodes.Add(data.Rows(i).Item(7))
            nd.Tag = data.Rows(i)
        Next i
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Reacts only to nodes tagged with a DataRow. It copies code, database and KJRQ into the
    ''' shared fields and builds m_sConn. It then loads years before periods, because OnLoadPeriod
    ''' compares against mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            m_AcctNo = vAcct.Item(0)
            sKjrq = vAcct.Item(8)
            txtCustName.Text = e.Text
            Dim sUID, sPWD As String

            If txtUID.Text = "" Then
                sUID = "<db-user>"
            Else
                sUID = txtUID.Text
            End If

            If txtPWD.Text = "" Then
                sPWD = "<db-password>"
            Else
                sPWD = txtPWD.Text
            End If

            ' With bolConWithServer set, the connection string gets only the database and
            ' credentials. Otherwise the IP, instance and port boxes are passed as well.
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", sUID, sPWD, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, sUID, sPWD, "", "", "")
            End If
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Searches depth-first through e.Nodes and calls iniTranPar for each checked leaf tagged with
    ''' a DataRow, in tree order. Unchecked or parent nodes are searched recursively. The result is
    ''' True when a match is found among e's direct children.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        GetNode = False
        For Each nd As TreeNode In e.Nodes
            ' A checked node that has children is not exported itself; only its leaves can be.
            If nd.Checked = True AndAlso nd.Nodes.Count = 0 AndAlso nd.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(nd)
            Else
                GetNode(nd)
            End If
        Next
        Return GetNode
    End Function
    ''' <summary>
    ''' Prepares one account set for export, just as OnLoadTreeItem does for a selected node. It
    ''' also sets sCompanyName and hands m_sConn to MyP8Client before the base OnTranBatch runs. The
    ''' fields are shared, so each set overwrites the previous one's values.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        m_AcctNo = vAcct.Item(0)
        sKjrq = vAcct.Item(8)
        ' "A01|Sales" yields "Sales"; text without "|" is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        Dim sUID, sPWD As String
        If txtUID.Text = "" Then
            sUID = "<db-user>"
        Else
            sUID = txtUID.Text
        End If

        If txtPWD.Text = "" Then
            sPWD = "<db-password>"
        Else
            sPWD = txtPWD.Text
        End If

        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", sUID, sPWD, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, sUID, sPWD, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Returns early when OnCheckInput fails. It creates the single-bar progress, shares it through
    ''' TranPgr and sizes its steps from clsProStep. It then runs every checked set through GetNode
    ''' and finishes with OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        ' pAvi must exist before GetNode runs, because every export step calls xAddStep and
        ' xStoped on it.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim MyClsProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(MyClsProStep.OnGetSetp, 0)
        GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Refreshes year, periods, path and the export list from shared values and writes the main
    ''' definition file. It then runs each selected step in a fixed order. The first failure or user
    ''' stop returns False, and OnExportOK is skipped.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolNeedRec As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()


        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            ' AndAlso skips the step for file types that are not selected, and a step returning
            ' False ends the run. The project-type step comes before the account, balance and
            ' voucher steps, which read iMaxProjectCount.
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not Me.OnTranPeriod() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not Me.OnTranProjectType() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not Me.OnTranProject() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not Me.OnTranAccount() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not Me.OnTranGLBal() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not Me.OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        ' Exports a monthly calendar of 12 periods for CurYear.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        ' Checking xStoped after each export lets a user stop end the chain with False; every step
        ' follows this pattern.
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Exports four constant rows that pair type codes 1 to 4 with Department, Employee, Customer
    ''' and Vendor. No table is read.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        ' iMaxProjectCount also starts at 1 where it is declared, so the account, balance and
        ' voucher exports get 1 when the project-type file is not selected.
        iMaxProjectCount = 1
        sSQL = sSQL & " SELECT '1','Department'"
        sSQL = sSQL & vbNewLine & " Union All " & vbNewLine
        sSQL = sSQL & " SELECT '2','Employee'"
        sSQL = sSQL & vbNewLine & " Union All" & vbNewLine
        sSQL = sSQL & " SELECT '3','Customer'"
        sSQL = sSQL & vbNewLine & " Union All" & vbNewLine
        sSQL = sSQL & " SELECT '4','Vendor'"
        ' The order by applies to the whole union.
        sSQL = sSQL & " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Exports all items under the same type codes as OnTranProjectType. Each row is: type, code,
    ''' name, an empty string, 1, 1. Departments, customers and vendors are filtered by account set
    ''' and year; employees only by year.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        sSQL = ""
        sSQL = sSQL & " select '1'"
        sSQL = sSQL & ",bmxx_bmbm"
        sSQL = sSQL & ",bmxx_bmmc"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " from rhzw_bmxx"
        sSQL = sSQL & " where bmxx_ztbm = '" & Replace(m_AcctNo, "'", "''") & "'"
        sSQL = sSQL & " and bmxx_nf=" & CurYear
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " select '2'"
        sSQL = sSQL & ",zyxi_zybm"
        sSQL = sSQL & ",zyxi_zymc"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " from rhzw_zyxi"
        sSQL = sSQL & " where zyxi_nf=" & CurYear
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " select '3'"
        sSQL = sSQL & ",d_khbm"
        sSQL = sSQL & ",d_khmc"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " from rhzw_khml"
        sSQL = sSQL & " where d_ztbm = '" & Replace(m_AcctNo, "'", "''") & "'"
        sSQL = sSQL & " and d_nf=" & CurYear
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " select '4'"
        sSQL = sSQL & ",d_gysbm"
        sSQL = sSQL & ",d_gysmc"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " from rhzw_gysml"
        sSQL = sSQL & " where d_ztbm = '" & Replace(m_AcctNo, "'", "''") & "'"
        sSQL = sSQL & " and d_nf=" & CurYear
        ' Sorted by type, then by item code.
        sSQL = sSQL & " order by 1,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Exports the account chart for the set and year. Each row is: code, name, category, +1 when
    ''' d_jhd='1' or else -1, a 1/0 flag for a non-null d_fzhs, and d_fzhs itself.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False
        sSQL = "SELECT d_kmbm"
        sSQL = sSQL & ",d_kmmc"
        sSQL = sSQL & ",d_kmlb"
        sSQL = sSQL & ",case when d_jhd='1' then 1 else -1 end"
        sSQL = sSQL & ",case when not d_fzhs is null then 1 else 0 end"
        sSQL = sSQL & ",d_fzhs"
        sSQL = sSQL & " FROM zwcl_kmzd"
        sSQL = sSQL & " where d_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
        sSQL = sSQL & " and d_nf =  " & CurYear
        sSQL = sSQL & " Order By 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Writes balances in one of two layouts chosen by OnIsZZGLBal. The first writes per-period
    ''' rows for BegPeriod to EndPeriod. The second writes account opening balances rolled forward
    ''' to BegPeriod, plus opening balances per department, employee, customer and vendor.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        Dim sSumQty_Beg As String = ""
        Dim sSumQty_YE As String = ""
        Dim i, j As Integer
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            ' One query per period. The flag argument i > BegPeriod is False only for the first,
            ' so periods 3 to 5 send False, True, True.
            For i = BegPeriod To EndPeriod
                sSumQty_Beg = ""
                sSumQty_YE = ""
                sSQL = "select a.d_kmbm,"
                sSQL = sSQL & CStr(i)
                For j = 1 To i - 1
                    ' Each step adds one period's movement as N2Z(debit) minus N2Z(credit). With
                    ' i = 3 this appends "+ jf01 - df01 + jf02 - df02", using
                    ' two-digit names such as d_jf01. Periods before BegPeriod are also added in
                    ' this branch.
                    sSumQty_Beg = sSumQty_Beg & " + " & N2Z("a.d_jf" & Format(j, "00")) & " - " & N2Z("a.d_df" & Format(j, "00"))
                    sSumQty_YE = sSumQty_YE & " + " & N2Z("a.d_jfsl" & Format(j, "00")) & " - " & N2Z("a.d_dfsl" & Format(j, "00"))
                Next j
                ' The beginning amount is N2Z(d_ncye) plus the accumulated movement; quantity is
                ' built the same way from d_ncsl. For i = 1 the loop adds nothing, so only the
                ' year-opening values remain.
                sSQL = sSQL & " ," & N2Z("a.d_ncye ") & sSumQty_Beg
                sSQL = sSQL & " ," & N2Z("a.d_ncsl ") & sSumQty_YE
                ' Then come the period's own debit, credit, debit quantity and credit quantity.
                sSQL = sSQL & " ,a.d_jf" & Format(i, "00")
                sSQL = sSQL & " ,a.d_df" & Format(i, "00")
                sSQL = sSQL & " ,a.d_jfsl" & Format(i, "00")
                sSQL = sSQL & " ,a.d_dfsl" & Format(i, "00")
                sSQL = sSQL & " FROM zwcl_kmzd a"
                sSQL = sSQL & " where a.d_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
                sSQL = sSQL & " and a.d_nf = " & CurYear
                sSQL = sSQL & " ORDER BY 1"
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1, "") = False Then Exit Function
                If pAvi.xStoped = True Then Exit Function
            Next i
            pAvi.xAddStep()
        Else
            ' A single union query: account-level rows with an empty item code, then one part each
            ' for department, employee, customer and vendor balances.
            sSQL = " select a.d_kmbm"
            sSQL = sSQL & " ,'' "
            sSQL = sSQL & " ,a.d_ncye "
            For j = 1 To BegPeriod - 1
                ' Each earlier period adds sign * (debit - credit), where sign is +1 when
                ' d_jhd='1'. With BegPeriod = 1 nothing is added and d_ncye is used as it stands.
                sSQL = sSQL & " + (case when a.d_jhd='1' then 1 else -1 end) * (isnull(a.d_jf" & Format(j, "00") & ",0) - isnull(a.d_df" & Format(j, "00") & ",0))"
            Next
            sSQL = sSQL & " ,a.d_ncsl"
            For j = 1 To BegPeriod - 1
                sSQL = sSQL & " + (case when a.d_jhd='1' then 1 else -1 end) * (isnull(a.d_jfsl" & Format(j, "00") & ",0)- isnull(a.d_dfsl" & Format(j, "00") & ",0))"
            Next
            sSQL = sSQL & " FROM zwcl_kmzd a"
            sSQL = sSQL & " where a.d_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
            sSQL = sSQL & " and a.d_nf = " & CurYear
            sSQL = sSQL & vbNewLine & " union all" & vbNewLine
            sSQL = sSQL & " select a.d_kmbm"
            sSQL = sSQL & " ,b.bmwl_bmbm"
            ' Department opening amounts and quantities are multiplied by the account's direction
            ' sign.
            sSQL = sSQL & " ,(case when a.d_jhd='1' then 1 else -1 end) * isnull(b.bmwl_ncje,0)"
            sSQL = sSQL & " ,(case when a.d_jhd='1' then 1 else -1 end) * isnull(b.bmwl_ncsl,0)"
            sSQL = sSQL & " FROM zwcl_kmzd a"
            sSQL = sSQL & " ,rhzw_bmwl b"
            sSQL = sSQL & " where a.d_kmbm = b.bmwl_kmbm"
            sSQL = sSQL & " and a.d_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
            sSQL = sSQL & " and a.d_nf = " & CurYear
            sSQL = sSQL & " and b.bmwl_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
            sSQL = sSQL & " and b.bmwl_nf = " & CurYear
            sSQL = sSQL & vbNewLine & " union all" & vbNewLine
            sSQL = sSQL & " select a.d_kmbm"
            sSQL = sSQL & " ,b.d_grbm"
            sSQL = sSQL & " ,(case when a.d_jhd='1' then 1 else -1 end) * sum(isnull(b.d_jfje,0) - isnull(b.d_dfje,0))"
            ' Quantity counts +1 times d_sl when the debit amount is zero or null, and -1 times
            ' otherwise, before the direction sign. A line with debit 0 and quantity 5 adds +5;
            ' debit 100 and quantity 5 adds -5.
            sSQL = sSQL & " ,(case when a.d_jhd='1' then 1 else -1 end) * sum((case when isnull(b.d_jfje,0) =0 then 1 else -1 end) * isnull(b.d_sl,0))"
            sSQL = sSQL & " FROM zwcl_kmzd a"
            sSQL = sSQL & " ,grwl_ncje b "
            sSQL = sSQL & " where a.d_kmbm = b.d_kmbm"
            sSQL = sSQL & " and a.d_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
            sSQL = sSQL & " and a.d_nf = " & CurYear
            sSQL = sSQL & " and b.d_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
            sSQL = sSQL & " and b.d_nf = " & CurYear
            ' a.d_jhd is grouped because it appears outside the aggregates.
            sSQL = sSQL & " group by a.d_kmbm,b.d_grbm,a.d_jhd"
            sSQL = sSQL & vbNewLine & " union all" & vbNewLine
            sSQL = sSQL & " select a.d_kmbm"
            sSQL = sSQL & " ,b.d_khbm"
            sSQL = sSQL & " ,(case when a.d_jhd='1' then 1 else -1 end) * sum(isnull(b.d_jfje,0) - isnull(b.d_dfje,0))"
            sSQL = sSQL & " ,(case when a.d_jhd='1' then 1 else -1 end) * sum((case when isnull(b.d_jfje,0) =0 then 1 else -1 end) * isnull(b.d_sl,0))"
            sSQL = sSQL & " FROM zwcl_kmzd a"
            sSQL = sSQL & " ,rhzw_khncje b"
            sSQL = sSQL & " where a.d_kmbm = b.d_kmbm"
            sSQL = sSQL & " and a.d_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
            sSQL = sSQL & " and a.d_nf = " & CurYear
            sSQL = sSQL & " and b.d_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
            sSQL = sSQL & " and b.d_nf = " & CurYear
            sSQL = sSQL & " group by a.d_kmbm,b.d_khbm,a.d_jhd"
            sSQL = sSQL & vbNewLine & " union all" & vbNewLine
            sSQL = sSQL & " select a.d_kmbm"
            sSQL = sSQL & " ,b.d_gysbm"
            sSQL = sSQL & " ,(case when a.d_jhd='1' then 1 else -1 end) * sum(isnull(b.d_jfje,0) - isnull(b.d_dfje,0))"
            sSQL = sSQL & " ,(case when a.d_jhd='1' then 1 else -1 end) * sum((case when isnull(b.d_jfje,0) =0 then 1 else -1 end) * isnull(b.d_sl,0))"
            sSQL = sSQL & " FROM zwcl_kmzd a"
            sSQL = sSQL & " ,rhzw_gysncsj b"
            sSQL = sSQL & " where a.d_kmbm = b.d_kmbm"
            sSQL = sSQL & " and a.d_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
            sSQL = sSQL & " and a.d_nf = " & CurYear
            sSQL = sSQL & " and b.d_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
            sSQL = sSQL & " and b.d_nf = " & CurYear
            sSQL = sSQL & " group by a.d_kmbm,b.d_gysbm,a.d_jhd"
            sSQL = sSQL & " ORDER BY 1, 2"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports voucher lines for the set and year whose date month lies between BegPeriod and
    ''' EndPeriod. The voucher category code is joined from zwcl_pzlb. The first column is always
    ''' NULL.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        sSQL = "SELECT NULL"
        sSQL = sSQL & ",m.d_rq"
        sSQL = sSQL & ",month(m.d_rq)"
        sSQL = sSQL & ",t.d_pzlbm"
        sSQL = sSQL & ",m.d_pzbh"
        sSQL = sSQL & ",m.d_fjs"
        sSQL = sSQL & ",m.d_kmbm"
        ' Each null code becomes '' so that one missing code does not null the whole
        ' concatenation. A line with only a customer code yields just that code.
        sSQL = sSQL & ",isnull(m.d_bmbm,'') + isnull(m.d_grbm,'') + isnull(m.d_khbm,'') + isnull(m.d_gysbm,'')"
        sSQL = sSQL & ",m.d_zy"
        sSQL = sSQL & ",m.d_jfje"
        sSQL = sSQL & ",m.d_dfje"
        ' Quantity goes to the debit side when the debit is non-zero and to the credit side when
        ' the credit is non-zero. If neither is non-zero it is 0.
        sSQL = sSQL & ",case when m.d_jfje <> 0 then m.d_sl else 0 end"
        sSQL = sSQL & ",case when m.d_dfje <> 0 then m.d_sl else 0 end"
        ' Looks up the preparer's name by d_rybh and falls back to the code when the name is null.
        ' With no matching row the column is null.
        sSQL = sSQL & ",(select isnull(d_name,m.d_zdy) from zwcl_xtyy where d_rybh= m.d_zdy)"
        sSQL = sSQL & " FROM zwcl_jzpz m"
        sSQL = sSQL & " ,zwcl_pzlb t"
        sSQL = sSQL & " where m.d_pzlbh = t.d_pzlbh"
        sSQL = sSQL & " and m.d_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
        sSQL = sSQL & " and m.d_nf = " & CurYear
        sSQL = sSQL & " and t.d_ztbm  = '" & Replace(m_AcctNo, "'", "''") & "'"
        sSQL = sSQL & " and t.d_nf = " & CurYear
        sSQL = sSQL & " and month(m.d_rq) between " & CStr(BegPeriod) & " and " & CStr(EndPeriod)
        ' Sorting by date, category, voucher number and line number keeps each voucher's lines
        ' together and in order.
        sSQL = sSQL & " order by m.d_rq,m.d_pzlbh,m.d_pzbh,m.d_pzflh"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' True when the file type is in the shared list of selected export file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Builds the null-to-default expression for the current database type, using "0" unless
    ''' another default is given.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
End Class
