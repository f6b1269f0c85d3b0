' Reads a desktop finance program's Access files, lists the account sets they hold and exports
' each checked set's periods, counterparties, accounts, balances and vouchers through the shared
' export class. OnP8Start sets the form to take either the set list file ZT.MDB or one year's data
' file. OnLoadTree fills the tree from the zt table or from the data file's folder path, and
' OnLoadTreeItem loads the selected set's years and months. OnTranProc walks the checked nodes;
' iniTranPar copies each node's row into the shared fields (mSystemPath, BZ, sID and the
' connection) and calls OnTranBatch. OnMyTranProc opens the year's ly.mdb and runs the exports in
' a fixed order, switching to the year's funds.mdb (SubConn) for fund queries and back afterwards.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsFile
Imports CommLib.ModPub
Imports CommLib.clsFormExpand
Imports CommLib.clsExportTran
Imports CommLib.DBExpand
Imports System.IO
Imports SysProg
Imports System.Data.Odbc
Imports p8Form
Public Class frmShenQuanAcc : Inherits p8Form.frmP8Form
    Dim mFormInfo As New clsForm
    Dim m_sFile As String = ""
    Dim vAcct As DataRow
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' Taken from the globals when the form is built, then read again from them at the start of
    ''' every OnMyTranProc run.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
    ''' <summary>
    ''' Refreshed from mArrExportInfo in OnMyTranProc; the finance exports run only when it contains
    ''' iExportInfo_Fin.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo
    Dim iMaxProjectCount As Integer
    Dim vItem As DataTable
    Dim sItemValue As String
    Dim m_sConn As String
    Dim BegDate As String
    Dim EndDate As String
    Dim mDBName As String = ""
    ''' <summary>
    ''' Rows built from the set list file carry the literal 'T' from the zt query, and rows built
    ''' from a data file carry "". This decides how mSystemPath is built from wsFile.
    ''' </summary>
    Dim BZ As String = ""
    Dim wsFile As String = ""
    ''' <summary>
    ''' Folder that holds one sub-folder per year, each with its own ly.mdb and, when present,
    ''' funds.mdb.
    ''' </summary>
    Dim mSystemPath As String
    Dim sID As String = ""
    Dim BeginUseDate As String = ""
    ''' <summary>
    ''' Connection to the year's funds.mdb, or "" when that file is missing. The fund-level queries
    ''' use it.
    ''' </summary>
    Dim SubConn As String = ""
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The base is first called with Nothing and then, at the end, with the filled settings.
        ' The settings allow only local files, only the finance export and only Access.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Access}

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "ZT.MDB"
        mFormInfo.AcctFileCaption = "神犬财务帐套文件 (ZT.MDB)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "神犬数据文件 (*.MDB)"

        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns zero or one candidate, a Hashtable with sName and sPara. It is built only when the
    ''' program's menu entry is found and a System\zt.mdb exists beside the folder GetParentPath
    ''' gives for it. The path is also stored as the set file.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim sPara As String
        Dim oRow As New Hashtable
        Dim arrServer As New ArrayList
        sPara = ""
        sPara = xOnGet_ProgramMenuItemPath("吉联商软\公路养护", "神犬财务2.0公路养护单机版")
        If sPara <> "" Then
            sPara = GetParentPath(sPara) & "\System\zt.mdb"
            If File.Exists(sPara) Then
                mFormInfo.mAcctFile = sPara
                sName = "神犬财务2.0@(Access)"
                oRow.Add("sName", sName)
                oRow.Add("sPara", sPara)
                arrServer.Add(oRow)
            End If
        End If
        Return arrServer
    End Function
    ''' <summary>
    ''' True only when StartPara names an existing file. That path becomes the set file and the
    ''' server box text. Any error jumps to errHand and leaves the result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo errHand
        Dim sPara As String = ""
        OnAutoSearch = False
        If StartPara <> "" Then
            sPara = StartPara
            If File.Exists(sPara) Then
                mFormInfo.mAcctFile = sPara
                cobServer.Text = sPara
                OnAutoSearch = True
            End If
        End If
errHand:
    End Function
    ''' <summary>
    ''' Lists the account sets in the zt table of the set file. It returns a table whose column
    ''' order matters: 0 ZtBh, 2 Database, 5 DispName, 6 BeginUseDate, 7 BZ and 8 SFile are read by
    ''' index in OnLoadTree, OnLoadTreeItem and iniTranPar.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo errHand
        Dim ztDT As New DataTable
        ' The return value is fixed to this first, still empty table. An empty or missing zt
        ' result, or an error, hands back an empty table rather than Nothing.
        OnLoadAcctFile = ztDT
        Dim Sqlstr As String
        Dim connstr As String
        Dim dt As DataTable

        connstr = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", txtUID.Text, txtPWD.Text)

        Sqlstr = "SELECT ztNumber"
        Sqlstr = Sqlstr & ",ztNumber + '(' +ztName + ')'"
        ' The file path is put into each result row as a text literal, with single quotes doubled
        ' so a path such as C:\O'Brien\zt.mdb stays valid SQL. It comes back as column 2 and ends
        ' up in SFile.
        Sqlstr = Sqlstr & ",'" & Replace(sFile, "'", "''") & "'"
        ' The query columns are 0 number, 1 "number(name)", 2 path, 3 and 4 bwNumber/bwName, 5
        ' BeginUseDate, 6 AYBeginMonth, 7 ztName and 8 the 'T' marker. The loop below reads these
        ' by index.
        Sqlstr = Sqlstr & ",bwNumber,bwName,BeginUseDate,AYBeginMonth,ztName,'T' "
        Sqlstr = Sqlstr & " From zt "
        Sqlstr = Sqlstr & " Order By ztNumber "

        mFormInfo.MyP8Client.ConnectionString = connstr
        mFormInfo.MyP8Client.CommandText = Sqlstr

        ztDT = mFormInfo.MyP8Client.GetDataTable

        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(eDataBaseType)

        dt.Columns.Add("DispName")
        dt.Columns.Add("BeginUseDate")
        dt.Columns.Add("BZ")
        dt.Columns.Add("SFile")

        ' An empty or failed zt read shows a message and returns the empty table from the top of
        ' the function.
        If IsNothing(ztDT) = True OrElse ztDT.Rows.Count = 0 Then
            MsgBox("神犬ERP财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Exit Function
        End If
        Dim Irow As Integer
        Dim vAcct As DataRow

        For Irow = 0 To ztDT.Rows.Count - 1
            ' Rows with a blank set number are skipped, so the tree can have fewer nodes than zt
            ' has rows.
            If xFormat(ztDT.Rows(Irow).Item(0)) <> "" Then
                vAcct = dt.NewRow()
                vAcct("ZtBh") = xFormat(ztDT.Rows(Irow).Item(0))
                vAcct("ZtName") = xFormat(ztDT.Rows(Irow).Item(7))
                vAcct("Database") = sFile
                vAcct("ServerName") = cobServer.Text
                vAcct("DBType") = m_DataBaseType
                vAcct("DispName") = xFormat(ztDT.Rows(Irow).Item(1))
                vAcct("BeginUseDate") = xFormat(ztDT.Rows(Irow).Item(5))

                vAcct("BZ") = xFormat(ztDT.Rows(Irow).Item(8))
                vAcct("SFile") = xFormat(ztDT.Rows(Irow).Item(2))
                dt.Rows.Add(vAcct)
            End If
        Next
        Return dt
errHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Builds a single-row set list from a data file's location. The file is expected to sit in a
    ''' year folder inside a ZT-prefixed set folder. It returns Nothing when a folder is missing or
    ''' a name cannot be found, and an empty table when the file itself does not exist.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim lAscii As Long, lPostion As Long

        Dim sDir As String, sZtNumber As String, sBeginDate As String
        OnLoadDataFile = Nothing
        sDir = GetParentPath(sFile)
        If Not Directory.Exists(sDir) Then Exit Function
        '获取当前的日期目录
        lPostion = 0
        ' This scans back to the last backslash to take the innermost folder name. For
        ' D:\Data\ZT001\2020 the name is 2020, so the start date becomes 2020-01-01.
        lAscii = Len(sDir)
        While lAscii >= 1
            If Mid(sDir, lAscii, 1) = "\" Then
                lPostion = lAscii : Exit While
            End If
            lAscii = lAscii - 1
        End While
        If lPostion = 0 Then Exit Function
        sBeginDate = Trim(Mid(sDir, lPostion + 1)) & "-01-01"
        sDir = GetParentPath(sDir)
        If Not Directory.Exists(sDir) Then Exit Function
        '获取帐套编号
        lPostion = 0
        lAscii = Len(sDir)
        While lAscii >= 1
            If Mid(sDir, lAscii, 1) = "\" Then
                lPostion = lAscii : Exit While
            End If
            lAscii = lAscii - 1
        End While
        If lPostion = 0 Then Exit Function
        ' The next folder up gives the set number. Its name is upper-cased and every "ZT" is
        ' removed, so ZT001 becomes 001. A folder named just ZT yields "" and ends the function.
        sZtNumber = Replace(UCase(Trim(Mid(sDir, lPostion + 1))), "ZT", "")
        If sZtNumber = "" Then Exit Function
        Dim dt As DataTable = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(eDataBaseType)

        dt.Columns.Add("DispName")
        dt.Columns.Add("BeginUseDate")
        dt.Columns.Add("BZ")
        dt.Columns.Add("SFile")
        If sFile = "" Then sFile = mFormInfo.DataFile
        Dim vAcct As DataRow
        If File.Exists(sFile) Then
            vAcct = dt.NewRow()
            vAcct("ZtBh") = sZtNumber
            vAcct("ZtName") = xGetFileNameWOExt(sFile)
            vAcct("Database") = sFile
            vAcct("ServerName") = cobServer.Text
            vAcct("DBType") = m_DataBaseType
            vAcct("DispName") = sZtNumber
            vAcct("BeginUseDate") = sBeginDate
            ' An empty BZ makes OnLoadYear and iniTranPar use the folder two levels above the file
            ' as mSystemPath. For D:\Data\ZT001\2020\ly.mdb that is D:\Data\ZT001, which holds the
            ' year folders.
            vAcct("BZ") = ""
            vAcct("SFile") = sFile
            dt.Rows.Add(vAcct)
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Finds the range of consecutive years that have a ly.mdb under mSystemPath, starting at the
    ''' year of the set's start date. It passes that range to the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo errHand
        Dim i As Long
        Dim k As Long
        Dim lStartYear As Integer
        Dim lEndYear As Integer
        Dim j As Integer
        Dim sFile As String

        ' For set-list rows, wsFile is the set file, such as C:\App\System\zt.mdb, so the year
        ' folders are under C:\App\Data\ZT plus the set number. mSystemPath is left unchanged when
        ' wsFile is empty.
        If wsFile <> "" Then
            If BZ = "T" Then
                mSystemPath = GetParentPath(GetParentPath(wsFile))
                mSystemPath = mSystemPath & "\Data\ZT" & sID
            Else
                mSystemPath = GetParentPath(GetParentPath(wsFile))
            End If

        End If

        ' With no start date, i stays 0, the first probe looks for a folder named 0, and no year
        ' is found.
        If BeginUseDate <> "" Then
            i = Year(xFormat(BeginUseDate, iDataFormat.iDate))
        End If


        ' j is an Integer flag, where False is 0 and True is -1. k counts the years found, minus
        ' one, and the start and end bounds begin beyond any real year.
        j = False
        k = -1
        lEndYear = 1900
        lStartYear = 2200

        ' The scan stops at the first missing year. With folders 2018, 2019 and 2021 and a start
        ' in 2018, the range is 2018 to 2019 and 2021 is never reached.
        While Not j
            sFile = mSystemPath & "\" & i & "\" & "ly.mdb"
            If File.Exists(sFile) Then
                k = k + 1
                If i < lStartYear Then
                    lStartYear = i
                End If

                If i > lEndYear Then
                    lEndYear = i
                End If
            Else
                j = True
            End If
            i = i + 1
        End While

        If k = -1 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        End If

        ' When nothing was found, the base still receives the unchanged bounds 2200 and 1900,
        ' after the message.
        MyBase.OnLoadYear(lStartYear, lEndYear)
        Exit Function
errHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function
    ''' <summary>
    ''' Always offers months 1 to 12, whatever year is chosen. It also resets the form's BegPeriod
    ''' and EndPeriod, which OnMyTranProc later takes again from the globals.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo errHand
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer = mFormInfo.iBegYear
        Dim arr As New ArrayList
        BegPeriod = 1
        EndPeriod = 12
        For i = BegPeriod To EndPeriod
            arr.Add(i)
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
errHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo errHand
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        m_sFile = sFile
        ' The collect style picks the source. The set file gives one node per zt row, and a data
        ' file gives at most one node.
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            dt = OnLoadAcctFile(CStr(sFile))
        Else
            dt = OnLoadDataFile(CStr(sFile))
        End If
        Dim i As Integer
        Dim node As TreeNode
        For i = 0 To dt.Rows.Count - 1
            ' Column 5 is DispName. The whole DataRow is kept in Tag for OnLoadTreeItem and
            ' iniTranPar. If OnLoadDataFile returned Nothing, this line raises an error, which
            ' errHand shows as a message.
            node = TVItems.Nodes.Add(dt.Rows(i).Item(5))
            node.Tag = dt.Rows(i)
        Next
        TVItems.ExpandAll()
        Me.OnSelectFristAcct(TVItems)
        Exit Sub
errHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Sub
    End Sub
    ''' <summary>
    ''' Handles a clicked set. It copies the row fields by column index into the shared fields,
    ''' points the client at the row's Database file and reloads the years and months for that set.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            BZ = vAcct(7)
            wsFile = vAcct(8)
            sID = vAcct(0)
            BeginUseDate = vAcct(6)
            Me.txtCustName.Text = e.Text
            '此处写连接逻辑
            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)
        Else
        End If
    End Sub
    ''' <summary>
    ''' Walks the tree depth first. Every checked leaf whose Tag is a DataRow is handed to
    ''' iniTranPar, so checked sets run one after another in tree order. The result is True only
    ''' when a direct child matched; results of the nested calls are not combined.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim vValue As TreeNode
        For Each vValue In e.Nodes
            If vValue.Checked AndAlso vValue.Nodes.Count = 0 AndAlso vValue.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vValue)
            Else
                GetNode(vValue)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one checked set for export and runs it. It sets the same shared fields as
    ''' OnLoadTreeItem and also always rebuilds mSystemPath and the company name, before OnTranBatch
    ''' runs.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        BZ = vAcct(7)
        wsFile = vAcct(8)
        sID = vAcct(0)
        BeginUseDate = vAcct(6)
        ' The set's folder, as OnLoadYear finds it for a clicked set.
        mSystemPath = GetParentPath(GetParentPath(wsFile))
        If BZ = "T" Then mSystemPath = mSystemPath & "\Data\ZT" & sID
        ' The company name is the text after the first "|" when there is one, so "001 | Road Co"
        ' gives "Road Co". Otherwise it is the whole trimmed node text.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function
    ''' <summary>
    ''' Stops when the input check fails. Otherwise it creates the single-bar progress shared by all
    ''' exports, sets its step count, runs every checked set through GetNode and then calls
    ''' OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim cStep As New clsProStep(Me)
        pAvi.xSetProgressStep(cStep.OnGetSetp)
        GetNode(Me.TVItems)
        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Runs the export for the current set and year. It reads the year, months, export path and
    ''' export choices from the globals, then opens that year's files under mSystemPath.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False
        ' Without a funds.mdb for the year, SubConn is "". The fund-level opening balances in
        ' OnTranGLBal are then skipped.
        If File.Exists(mSystemPath & "\" & CurYear & "\funds.mdb") Then
            SubConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mSystemPath & "\" & CurYear & "\funds.mdb", "", "", "", txtUID.Text, txtPWD.Text)
        Else
            SubConn = ""
        End If
        ' The set's data of the year is its ly.mdb (the set file holds only the list of sets).
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mSystemPath & "\" & CurYear & "\ly.mdb", "", "", "", txtUID.Text, txtPWD.Text)
        mFormInfo.MyP8Client.ConnectionString = m_sConn


        pAvi.xSetTipText("正在创建主文件...")
        ' The define file gets the number of months, EndPeriod - BegPeriod + 1. For months 3 to 5
        ' that is 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod) = False Then Exit Function
        pAvi.xAddStep()
        ' Counterparties are the only dimension, so the later exports read one dimension column
        ' even when the project types are not exported.
        iMaxProjectCount = 1
        ' The order is periods, counterparty type, counterparties, accounts, balances and
        ' vouchers. Each runs only when its file type is chosen. The first one that returns False
        ' stops the run, leaving OnMyTranProc False and OnExportOK uncalled.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function


            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True

    End Function
    ''' <summary>
    ''' Writes 12 monthly periods for CurYear. It returns False on a failed export or when progress
    ''' was stopped.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(sExportPath, ClsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    '项目类型导出
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        ' Account and balance exports pass iMaxProjectCount. OnMyTranProc sets the same value
        ' before the exports, so it is also 1 when the project type export is not chosen.
        iMaxProjectCount = 1
        '添加往来科目根节点
        sSql = "SELECT distinct 'C'"
        ' DISTINCT over constants gives exactly one type row, 'C', when l_subject has any row, and
        ' none when it is empty.
        sSql = sSql & ",'往来单位'"
        sSql = sSql & " FROM l_subject"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Lists each distinct counterparty Number from the year's funds.mdb as a project of type 'C',
    ''' ordered by number.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False
        sSql = ""
        sSql = "Select  distinct 'C', Number"
        sSql = sSql & ",Name "
        sSql = sSql & ",''"
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " From l_accountFund "


        sSql = sSql & " Order by Number"


        ' The query needs the funds.mdb connection. m_sConn is put back only after a successful
        ' export; on an early exit the caller stops the whole run anyway.
        mFormInfo.MyP8Client.ConnectionString = SubConn
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
        mFormInfo.MyP8Client.ConnectionString = m_sConn
    End Function
    ''' <summary>
    ''' Exports the accounts in use, ordered by code, in the iExportAccount2 layout, with one
    ''' dimension column (iMaxProjectCount).
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False
        sSql = "SELECT subjectNumber"
        sSql = sSql & ",subjectName"
        ' The account class is the first digit of the code, and the direction is -1 for
        ' credit-side accounts (loanTag) and 1 otherwise.
        sSql = sSql & ",left(subjectNumber,1)"
        sSql = sSql & ",iif(loanTag,-1,1)"
        sSql = sSql & ",1"
        ' Special subjects 254 and 255 are flagged with 1. These are the same subjects whose
        ' counterparty-level balances are added in OnTranGLBal.
        sSql = sSql & ",iif(specialSubject=254 or specialSubject=255,1,0) "
        ' The parent code drops the last codeLen characters. For 100201 with codeLen 2 it is 1002.
        sSql = sSql & ",left(subjectNumber,len(subjectNumber)-codeLen)"
        ' The level comes from subjectStruct, whose digits are segment lengths. Level i matches
        ' when the code length equals the sum of the first i digits. With 4222, a 4-character code
        ' is level 1, a 6-character code level 2 and an 8-character code level 3, up to 10 levels.
        sSql = sSql & ",switch("
        For i As Integer = 1 To 10
            If i > 1 Then sSql = sSql & ","
            sSql = sSql & "Len(subjectNumber)="
            For j As Integer = 1 To i
                If j > 1 Then sSql = sSql & "+"
                sSql = sSql & "Val(Mid(subjectStruct, " & j & ", 1)) "
            Next
            sSql = sSql & "," & i
        Next
        sSql = sSql & ")"
        ' isSubordinate is shifted by one before export.
        sSql = sSql & ",isSubordinate+1"
        sSql = sSql & " FROM l_subject"
        sSql = sSql & " where isUse=1"


        sSql = sSql & " Order By subjectNumber "
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' Writes balances in one of two layouts, chosen by OnIsZZGLBal. One layout writes per-month
    ''' rows with opening balance and movements. The other writes the opening balance at BegPeriod,
    ''' plus counterparty-level balances for the special subjects.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim strSqlMonth As String = ""
        OnTranGLBal = False
        Dim strSqlMonthYF As String = ""
        Dim strSqlMonthYK As String = ""
        If OnIsZZGLBal(mFormInfo) = True Then '中间表
            For j As Integer = BegPeriod To EndPeriod
                ' Per month j, the outer query sums two inner parts by code. One part holds month
                ' j's net debit minus credit, put in the debit or the credit column by the account
                ' side. The other holds the signed net of all months before j as the opening
                ' amount.
                sSql = "SELECT CODE,MAX(R_MONTH),SUM(QCJE),SUM(QCSL),SUM(LJJFJE),SUM(LJDFJE),SUM(LJJFSL),SUM(LJDFSL) "
                sSql = sSql & "  FROM ( "
                sSql = sSql & "  SELECT z.subjectNumber AS CODE,"
                sSql = sSql & j & " AS R_MONTH "
                sSql = sSql & ", 0 AS QCJE"
                sSql = sSql & ", 0 AS QCSL"
                sSql = sSql & ", SUM(iif(m.loanTag,0,(z.debitBwAddup-z.loanBwAddup))) AS LJJFJE"
                sSql = sSql & ", SUM(iif(m.loanTag,(z.debitBwAddup-z.loanBwAddup),0)) AS LJDFJE"
                sSql = sSql & ", 0 AS LJJFSL"
                sSql = sSql & ", 0 AS LJDFSL"
                sSql = sSql & " FROM  l_subjectAddUp z inner join l_subject m on z.subjectNumber=m.subjectNumber "
                sSql = sSql & " Where  z.debitBwAddup<>z.loanBwAddup "
                sSql = sSql & " and m.isUse=1  and z.month=" & j
                sSql = sSql & " Group BY z.subjectNumber "
                sSql = sSql & " UNION ALL"
                sSql = sSql & "  SELECT z.subjectNumber AS CODE,"
                sSql = sSql & j & " AS R_MONTH "
                sSql = sSql & ", sum((z.debitBwAddup-z.loanBwAddup)*iif(m.loanTag,-1,1)) AS QCJE "
                sSql = sSql & ", 0 AS QCSL"
                sSql = sSql & ", 0 AS LJJFJE"
                sSql = sSql & ", 0 AS LJDFJE"
                sSql = sSql & ", 0 AS LJJFSL"
                sSql = sSql & ", 0 AS LJDFSL"
                sSql = sSql & " FROM l_subjectAddUp z inner join l_subject m on z.subjectNumber=m.subjectNumber "
                sSql = sSql & " Where  z.debitBwAddup<>z.loanBwAddup and m.isUse=1 "


                sSql = sSql & " and z.month< " & j
                sSql = sSql & " Group BY z.subjectNumber ) A "
                sSql = sSql & vbCrLf & " GROUP BY  CODE order by 1"
                ' The append flag is False only for the first month. For months 3 to 5, month 3
                ' starts the file and months 4 and 5 are added to it. Progress moves one step only
                ' after the whole loop.
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, j > BegPeriod, 1) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' The opening balance is the net of months before BegPeriod, with the sign turned for
            ' credit-side accounts (loanTag). Rows with zero net movement are left out.
            sSql = "SELECT z.subjectNumber"
            sSql = sSql & ",''"
            sSql = sSql & ",sum((z.debitBwAddup-z.loanBwAddup)*iif(m.loanTag,-1,1))"
            sSql = sSql & ",0 "
            sSql = sSql & " FROM l_subjectAddUp z inner join l_subject m on z.subjectNumber=m.subjectNumber"
            sSql = sSql & " Where z.month<" & BegPeriod
            sSql = sSql & " and z.debitBwAddup<>z.loanBwAddup"
            sSql = sSql & " and m.isUse=1"
            sSql = sSql & " Group BY z.subjectNumber"
            sSql = sSql & " ORDER BY z.subjectNumber"
            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            ' The funds.mdb rows get their account side from ly.mdb through Access's IN clause.
            ' Only nonzero balances of special subjects 254 and 255 are appended, per subject and
            ' counterparty.
            If SubConn <> "" Then
                sSql = "SELECT z.SubjectCode"
                sSql = sSql & ",z.Number"
                sSql = sSql & ",sum((z.LastIssueBorrow-z.LastIssueSend)*iif(m.loanTag,-1,1))"
                sSql = sSql & ",0 "
                sSql = sSql & " FROM l_accountFund z " & _
                             " inner join (select subjectNumber, loanTag from l_subject in """ & mSystemPath & "\" & CurYear & "\ly.mdb"") m" & _
                             " on z.SubjectCode=m.subjectNumber "

                sSql = sSql & " Where z.SpecialSubject=254 or z.SpecialSubject=255"
                sSql = sSql & " Group BY z.SubjectCode, z.Number"
                sSql = sSql & " Having sum((z.LastIssueBorrow-z.LastIssueSend)*iif(m.loanTag,-1,1))<> 0"
                sSql = sSql & " ORDER BY z.SubjectCode, z.Number"
                mFormInfo.MyP8Client.ConnectionString = SubConn
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, True, iMaxProjectCount) Then Exit Function
                If pAvi.xStoped Then Exit Function
                pAvi.xAddStep()
                mFormInfo.MyP8Client.ConnectionString = m_sConn
            End If
            sSql = ""
            ' Voucher tables l_pz2 up to l_pz(BegPeriod-1) are joined with UNION ALL to add the
            ' counterparty movements of special subjects. For BegPeriod 4 these are l_pz2 and
            ' l_pz3. For BegPeriod 2 or less no query runs, but the progress step is still added.
            For j As Integer = 2 To BegPeriod - 1
                If sSql = "" Then
                    sSql = " SELECT p.subjectNumber"
                Else
                    sSql = sSql & " UNION ALL SELECT p.subjectNumber"
                End If
                ' The counterparty is acceptNumber, or payNumber when acceptNumber is empty. The
                ' amount is signed by both the account side and the entry side.
                sSql = sSql & ",iif(p.acceptNumber='',p.payNumber,p.acceptNumber)"
                sSql = sSql & ",sum(iif(m.loanTag,-1,1)*iif(p.loanTag,-1,1)*p.naturalMoney)"
                sSql = sSql & ",0 "
                sSql = sSql & " FROM l_pz" & j & " p inner join l_subject m"
                sSql = sSql & " on p.subjectNumber=m.subjectNumber"
                sSql = sSql & " Where m.specialSubject=254 or m.specialSubject=255"
                sSql = sSql & " Group BY p.subjectNumber,p.acceptNumber,p.payNumber"
            Next
            If sSql <> "" Then
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, True, iMaxProjectCount) Then Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports every voucher line of months BegPeriod to EndPeriod in one query, with one SELECT
    ''' per monthly table l_pzN joined by UNION ALL.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        sSql = ""
        For j As Integer = BegPeriod To EndPeriod
            If sSql = "" Then
                sSql = " SELECT null "
            Else
                sSql = sSql & " UNION ALL SELECT null "
            End If
            sSql = sSql & ",p.makeDate"
            sSql = sSql & ",format(p.makeDate,'MM')"
            sSql = sSql & ",p.warrantType"
            sSql = sSql & ",left(cstr(p.warrantNumber),len(cstr(p.warrantNumber))-3)"
            sSql = sSql & ",p.followBill"
            sSql = sSql & ",p.subjectNumber"
            sSql = sSql & ",iif(p.acceptNumber='',p.payNumber,p.acceptNumber)"
            sSql = sSql & ",p.brief"
            sSql = sSql & ",iif(p.loanTag,0,p.naturalMoney)"
            sSql = sSql & ",iif(p.loanTag,p.naturalMoney,0)"
            sSql = sSql & ",0"
            sSql = sSql & ",0"
            sSql = sSql & ",''"
            sSql = sSql & ",iif(p.auditName<>'',1,0) "
            sSql = sSql & ",right(cstr(p.warrantNumber),3)"
            sSql = sSql & " FROM l_pz" & j & " p"
        Next
        ' Rows are sorted by date, voucher type, voucher number and line. The last two are text
        ' columns.
        sSql = sSql & " Order by 2,4,5,16"
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' True when the file type, turned into a number, is among the export file types chosen on the
    ''' form.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Wraps a field in the database-specific null test from xSQL_IsNull, with the default value
    ''' "0".
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        N2Z = xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
End Class
