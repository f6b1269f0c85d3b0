' Reads account sets from an accounting program's Access (.mdb) database and exports one account's
' periods, item types, items, accounts, balances and vouchers through the shared export class.
' OnP8Search and OnAutoSearch locate the program and its data file. OnLoadTree fills the tree with
' one node per account row from OnLoadAcctFile, and selecting a node sets AccountID and m_sConn,
' then loads years and periods. OnTranProc walks the tree, and for each checked account node
' iniTranPar resets the same fields before running the base batch transfer, so AccountID, m_sConn,
' CurYear, BegPeriod, EndPeriod and pAvi are shared state that the queries and export steps read.
' Queries are built by concatenating these values into SQL text, and most run through the client
' in mFormInfo, whose connection string and command text each call overwrites.
Option Explicit On

Imports System.IO
Imports CommLib

Public Class AccountSetImportForm
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Form settings handed to the base class in OnP8Start; its MyP8Client is shared by the queries
    ''' below, each of which sets ConnectionString and CommandText again before reading.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the account currently selected or being transferred: column 0 is the account ID, 2
    ''' the .mdb path and 5 the 'ID|name' display text, as built in OnLoadAcctFile.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These start from the globals; OnMyTranProc copies them again before each transfer, and
    ''' OnLoadPeriod overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Passed to the item, account, balance and voucher exports; OnMyTranProc and OnTranProjectType
    ''' both set it to 1.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Holds the .mdb file path taken from the Database column, which is passed where the
    ''' connection-string builder takes the database.
    ''' </summary>
    Private mDBName As String = ""

    ''' <summary>
    ''' Connection string for the current account, rebuilt in OnLoadTreeItem and iniTranPar;
    ''' OnLoadYear, OnLoadPeriod and OnGetOption use it, so one of those two must run first.
    ''' </summary>
    Private m_sConn As String

    ''' <summary>
    ''' Spliced unquoted into every WHERE clause, so the AccountID column is compared as a number.
    ''' </summary>
    Private AccountID As String


    ''' <summary>
    ''' Configures the form for one local .mdb file that holds both the account list and the data,
    ''' offering only the financial export and the Access database type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile

        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}

        m_DataBaseType = DBExpand.eDataBaseType.eDB_Access

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "*.mdb"
        mFormInfo.AcctFileCaption = "金财帐套文件 (*.mdb)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "数据文件 (*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Looks up the program's uninstall registry key by a wildcard name. When it is found, the
    ''' method returns a one-element list whose Hashtable holds DisplayName as sName and
    ''' InstallLocation as sPara; otherwise it returns an empty list.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim sName As String
        Dim sPara As String
        Dim arrReturn As ArrayList
        Dim MyClient As New Collections.Hashtable
        arrReturn = New ArrayList
        sPara = ""
        sName = ""
        'Check CAJCWin
        sName = clsComm.xGetUninstall("*金财*")
        If sName <> "" Then
            sPara = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "InstallLocation", ""))
            sName = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", ""))
            MyClient.Add("sName", sName)
            MyClient.Add("sPara", sPara)
            arrReturn.Add(MyClient)
        End If

        Return arrReturn
    End Function

    ''' <summary>
    ''' Looks in StartPara\DATA\ for the first subfolder and expects a file inside DATA named after
    ''' it with .mdb appended; for example, folder Acct01 gives StartPara\DATA\Acct01.mdb. Returns
    ''' True and fills mAcctFile and cobServer only when that file exists; any error jumps to the
    ''' end and returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_Renamed
        '自动搜索注册表失败，手工查找启动目录
        Dim sPath As String, sFile As String
        OnAutoSearch = False
        If StartPara <> "" Then
            sPath = StartPara & "\DATA\"
            sFile = Dir(sPath, vbDirectory)    ' 检索第一个条目。 
            Do While sFile <> ""   ' 开始循环。 
                '   忽略当前目录(.)和父目录(..)
                If sFile <> "." And sFile <> ".." Then
                    ' Only an entry whose attributes equal Directory exactly qualifies, so a
                    ' folder that is also hidden, read-only or archived is passed over.
                    If GetAttr(sPath & sFile) = vbDirectory Then
                        sPath = sPath & sFile & ".mdb"
                        Exit Do
                    End If
                End If
                sFile = Dir()   ' 检索下一个条目。 
            Loop
            ' If no folder was found, sPath still ends in DATA\, which is not a file, so nothing
            ' is set.
            If File.Exists(sPath) Then
                mFormInfo.mAcctFile = sPath
                cobServer.Text = sPath
                OnAutoSearch = True
            End If
        End If
Err_Renamed:
    End Function

    ''' <summary>
    ''' Returns one row per BaseAccountManage account with a non-empty ID. The return value is first
    ''' set to an empty table with no columns, so a missing file, an empty result or an error all
    ''' return that table instead of tblAcct.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo Err_Renamed
        Dim srcTable As DataTable
        Dim tblAcct As DataTable
        Dim conn As String
        Dim sSQL As String
        Dim i As Integer
        Dim myRow As DataRow
        srcTable = New DataTable
        OnLoadAcctFile = srcTable
        If Not File.Exists(sFile) Then Exit Function

        ' This connection uses the user and password typed on the form, not the stored account
        ' credentials.
        conn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

        sSQL = "SELECT AccountID"
        sSQL = sSQL & ",AccountName"
        ' The file path is selected as a literal third column with single quotes doubled, so every
        ' row carries the .mdb path that later becomes mDBName.
        sSQL = sSQL & ",'" & Replace(sFile, "'", "''") & "'"
        sSQL = sSQL & ",DefaultCurrency"
        sSQL = sSQL & " FROM BaseAccountManage"
        sSQL = sSQL & " Order By 1"


        mFormInfo.MyP8Client.ConnectionString = conn
        mFormInfo.MyP8Client.CommandText = sSQL
        srcTable = mFormInfo.MyP8Client.GetDataTable()

        tblAcct = New DataTable
        tblAcct.TableName = "AcctData"
        tblAcct.Columns.Add("ZtBh")
        tblAcct.Columns.Add("ZtName")
        tblAcct.Columns.Add("Database")
        tblAcct.Columns.Add("ServerName")
        tblAcct.Columns.Add("DBType")
        tblAcct.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        tblAcct.Columns.Add("DispName")

        If IsNothing(srcTable) OrElse srcTable.Rows.Count = 0 Then
            ModPub.MsgBox("无金财软件帐套信息!", MsgBoxStyle.Information, "")

            Exit Function
        End If
        For i = 0 To srcTable.Rows.Count - 1

            If clsComm.xFormat(srcTable.Rows(i).Item(0), clsComm.iDataFormat.iString) <> "" Then
                myRow = tblAcct.NewRow
                myRow.Item("ZtBh") = clsComm.xFormat(srcTable.Rows(i).Item(0), clsComm.iDataFormat.iString)
                myRow.Item("ZtName") = clsComm.xFormat(srcTable.Rows(i).Item(1), clsComm.iDataFormat.iString)
                myRow.Item("Database") = clsComm.xFormat(srcTable.Rows(i).Item(2), clsComm.iDataFormat.iString)
                myRow.Item("ServerName") = cobServer.Text
                myRow.Item("DBType") = m_DataBaseType
                ' DispName is 'ID|name', e.g. '001|Main'; OnLoadTree shows it as node text, and
                ' iniTranPar splits it on '|' to get the company name.
                myRow.Item("DispName") = clsComm.xFormat(srcTable.Rows(i).Item(0), clsComm.iDataFormat.iString) & "|" & clsComm.xFormat(srcTable.Rows(i).Item(1), clsComm.iDataFormat.iString)
                tblAcct.Rows.Add(myRow)
            End If
        Next
        OnLoadAcctFile = tblAcct
        Exit Function

Err_Renamed:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function
    ''' <summary>
    ''' Finds the first and last four-digit years in BaseAccountPeriod for the current account,
    ''' starting from the year of the StartDate option, and passes them to the base; with no rows,
    ''' both years stay 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBeginYear, iEndyear2 As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Herr_Renamed
        Dim myTable As DataTable
        Dim sSQL As String
        Dim ary As New ArrayList
        Dim i As Integer

        sSQL = ""

        sSQL = "Select distinct Left(AccountPeriod,4)"
        sSQL = sSQL & " from BaseAccountPeriod"
        sSQL = sSQL & " where AccountID =" & AccountID
        ' This is a string comparison. With StartDate '2019-01-01' the bound is '2019', and
        ' '201901' > '2019' holds because it is longer with the same prefix, so the start year's
        ' periods stay in while 2018xx periods drop out.
        sSQL = sSQL & " and AccountPeriod > '" & Strings.Left(OnGetOption("StartDate"), 4) & "'"
        sSQL = sSQL & " Order By 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        myTable = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(myTable) OrElse myTable.Rows.Count = 0 Then
            ModPub.MsgBox("无金财软件可用年度信息!", MsgBoxStyle.Critical, "")
        Else
            ' Rows are sorted, so the first and last rows give the range; the year strings convert
            ' implicitly to Integer.
            iBeginYear = myTable.Rows(0)(0)
            iEndyear2 = myTable.Rows(myTable.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(iBeginYear, iEndyear2)
        Exit Function
Herr_Renamed:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Loads the two-digit period numbers ('01', '02', ...) of mFormInfo.iBegYear and passes them
    ''' to the base, so it has to run after the years are loaded, as in OnLoadTreeItem.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo Err_Renamed
        MyBase.OnLoadPeriod(Nothing)
        Dim sSQL As String
        Dim myTable As DataTable
        Dim ary As New ArrayList
        Dim i As Integer
        myTable = Nothing

        CurYear = mFormInfo.iBegYear

        sSQL = "Select right(AccountPeriod,2)"
        sSQL = sSQL & " from BaseAccountPeriod"
        sSQL = sSQL & " where AccountID =" & AccountID
        ' The pattern 'YYYY%' matches that year's periods, e.g. CurYear 2020 matches '202001' to
        ' '202012', and right(...,2) keeps the month part.
        sSQL = sSQL & " and AccountPeriod like '" & CurYear & "%'"
        sSQL = sSQL & " Order By 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        myTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(myTable) OrElse myTable.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i = 0 To myTable.Rows.Count - 1
                ary.Add(myTable.Rows(i).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(ary)
        Exit Function
Err_Renamed:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' The sFile argument is only kept in m_sFile; accounts are read from mFormInfo.mAcctFile, and
    ''' each becomes a top-level node with its DataRow as Tag.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo Err_Renamed
        Dim i As Integer
        Dim myTable As DataTable

        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        myTable = Nothing

        m_sFile = sFile


        myTable = OnLoadAcctFile(mFormInfo.mAcctFile)
        For i = 0 To myTable.Rows.Count - 1
            ' Column 5 is DispName.
            Dim tmpNode As TreeNode = Me.TVItems.Nodes.Add(myTable.Rows(i)(5))
            tmpNode.Tag = myTable.Rows(i)
        Next

        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)

        Exit Sub
Err_Renamed:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Acts only on nodes tagged with an account DataRow. It sets AccountID, mDBName and m_sConn,
    ''' then loads years before periods because OnLoadPeriod reads mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            AccountID = vAcct(0)
            mDBName = vAcct(2)
            Me.txtCustName.Text = e.Text

            ' With bolConWithServer, the server and credentials stored in mFormInfo are used;
            ' otherwise the IP, instance and port boxes are used.
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth first: each checked leaf node tagged with a DataRow starts a transfer
    ''' through iniTranPar, and every other node is searched recursively. e is late bound, so both
    ''' the TreeView and a TreeNode work. The result is True only for a match directly under e,
    ''' since recursive results are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim M As TreeNode
        For Each M In e.Nodes
            If M.Checked AndAlso M.Nodes.Count = 0 AndAlso M.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(M)
            Else
                GetNode(M)
            End If

        Next
    End Function

    ''' <summary>
    ''' Makes the node's account current for a transfer by setting AccountID, mDBName, sCompanyName
    ''' and the shared connection, then runs the base batch transfer. Unlike OnLoadTreeItem, the
    ''' connection uses the server box and the typed user and password.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        AccountID = vAcct(0)
        mDBName = vAcct(2)
        ' For 'ID|name', the company name is the trimmed text after the first '|'; for example,
        ' '001| Main ' gives 'Main'.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' After the input checks, creates the progress bar that every export step reaches through
    ''' pAvi, sets its step count, transfers each checked account, then reports completion. pAvi
    ''' exists only after this has run.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If Not MyBase.OnCheckInput Then Exit Function
        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp())
        GetNode(Me.TVItems)

        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Refreshes the year and period range from the globals, writes the definition file, then
    ''' exports each selected part in turn. Any part that fails or is stopped returns False at once;
    ''' True comes only when every selected part finishes.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim blnOK As Boolean = False
        Me.CurYear = iCurYear
        Me.BegPeriod = iBegPeriod
        Me.EndPeriod = iEndPeriod

        sExportPath = Me.sTmpExportPath

        iExportInfo = mArrExportInfo
        iMaxProjectCount = 1
        blnOK = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, Me.sExportPath, mFormInfo.eDataBaseType, Me.iExportInfo, Me.EndPeriod - Me.BegPeriod + 1, CurYear, Me.BegPeriod, Me.EndPeriod) Then Exit Function
        pAvi.xAddStep()


        ' Export order is periods, item types, items, accounts, balances, then vouchers.
        ' iMaxProjectCount is set above as well as in OnTranProjectType, so it is 1 even if item
        ' types are skipped.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' CheckExportFile is tested first, so an unselected part is skipped without ending the
            ' chain.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            'ProjectType
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            'Project
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            'Accounts
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            'GLBal
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            'GLVoucher
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' The period file comes from xExportPeriod, using the month period type, the count 12 and
    ''' CurYear. Like each step below, this returns False on failure or when the progress reports
    ''' stopped, and adds one progress step only on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        sSQL = "SELECT right(AccountPeriod,2)"
        sSQL = sSQL & ",StartDate"
        sSQL = sSQL & ",EndDate"
        sSQL = sSQL & " FROM BaseAccountPeriod"

        sSQL = sSQL & " where AccountID =" & AccountID
        sSQL = sSQL & " and AccountPeriod like '" & CurYear & "%'"
        sSQL = sSQL & " order by 1"

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' cItemTypeID is selected twice, so each item type's code also serves as its name; '#' marks
    ''' no item type and is left out.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 1

        sSQL = "SELECT cItemTypeID,cItemTypeID"
        sSQL = sSQL & " FROM BaseItemType"
        sSQL = sSQL & " where AccountID =" & AccountID
        sSQL = sSQL & " and cItemTypeID<>'#'"
        sSQL = sSQL & " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        ' IsItem holds Access booleans (-1 for true), mapped to 1 or 0; '#' placeholder items are
        ' dropped, and only CurYear's items are kept.
        sSQL = "SELECT cItemTypeID,cItemCode,cItemName,ParentID,CurrLevel,iif(IsItem=-1,1,0)"
        sSQL = sSQL & " FROM BaseItem"
        sSQL = sSQL & " where AccountID =" & AccountID
        sSQL = sSQL & " and cItemCode<>'#'"
        sSQL = sSQL & " and cYear='" & CurYear & "'"
        sSQL = sSQL & " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim myTable As DataTable
        Dim sSQL As String = ""
        Dim sPrjTypes As String = ""

        OnTranAccount = False
        sSQL = "SELECT cAcctCode"
        sSQL = sSQL & ",cAcctName"
        sSQL = sSQL & ",cAcctClass"
        ' A balance side of '借' (debit) gives 1, anything else -1; the next two columns flag
        ' whether the account has an item type and give that type, with '#' meaning none.
        sSQL = sSQL & ",iif(cBalDC='借',1,-1)"
        sSQL = sSQL & ",iif(cItemTypeID <>'#',1,0)"
        sSQL = sSQL & ",iif(cItemTypeID <>'#',cItemTypeID,'')"
        sSQL = sSQL & " FROM AccSubject"
        sSQL = sSQL & " where AccountID =" & AccountID
        sSQL = sSQL & " and cYear = '" & CurYear & "'"
        sSQL = sSQL & " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function


    ''' <summary>
    ''' When OnIsZZGLBal holds, one query per period from BegPeriod to EndPeriod gives each
    ''' account's opening balance plus that period's debit and credit money and quantity. Otherwise,
    ''' a single query gives only the balances before BegPeriod, per account and item code.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim i As Integer
        OnTranGLBal = False
        Dim e As Integer

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSQL = "select a.cAcctCode"
                sSQL = sSQL & " ," & i
                ' Balance columns carry a period suffix: for i = 3, the opening balance is
                ' yAccBal02 and the movements are yAccD03 and yAccC03; period 1 reads yAccBal00.
                sSQL = sSQL & " ,b.yAccBal" & Format(i - 1, "00")
                sSQL = sSQL & " ,q.yQtyBal" & Format(i - 1, "00")
                sSQL = sSQL & " ,b.yAccD" & Format(i, "00")
                sSQL = sSQL & " ,b.yAccC" & Format(i, "00")
                sSQL = sSQL & " ,q.yQtyD" & Format(i, "00")
                sSQL = sSQL & " ,q.yQtyC" & Format(i, "00")
                sSQL = sSQL & " FROM ((AccSubject a"
                ' The inner join to BaseItem with c.IsItem = -1 keeps only accounts with an item
                ' type and their leaf items. The left joins allow either money or quantity to be
                ' missing, while the last WHERE condition drops rows that have neither.
                sSQL = sSQL & " inner join BaseItem    c on c.AccountID=a.AccountID and c.cYear = a.cYear and c.cItemTypeID=a.cItemTypeID"
                sSQL = sSQL & " )Left join AccMoney    b on b.AccountID=a.AccountID and b.cYear = a.cYear and b.cItemTypeID=a.cItemTypeID and b.cAcctCode=a.cAcctCode "
                sSQL = sSQL & " )Left join AccQuantity q on q.AccountID=a.AccountID and q.cYear = a.cYear and q.cItemTypeID=a.cItemTypeID and q.cAcctCode=a.cAcctCode "

                sSQL = sSQL & " Where a.AccountID = " & AccountID
                sSQL = sSQL & " and a.cYear = '" & CurYear & "'"
                sSQL = sSQL & " and c.IsItem =-1"
                sSQL = sSQL & " and (b.cItemCode = c.cItemCode or b.cItemCode is null)"
                sSQL = sSQL & " and (q.cItemCode = c.cItemCode or q.cItemCode is null)"
                sSQL = sSQL & " and (not b.cItemCode is null or not q.cItemCode is null)"
                sSQL = sSQL & " ORDER BY 1, 2"

                ' The sixth argument is False only for the first period (i = BegPeriod) and True
                ' for each later one; iMaxProjectCount is not passed in this branch.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            ' One progress step is added for the whole loop, the same as the single step of the
            ' other branch.
            pAvi.xAddStep()
        Else
            sSQL = "select a.cAcctCode"
            ' Item codes of '#' become empty text.
            sSQL = sSQL & " ,iif(c.cItemCode='#','',c.cItemCode)"
            sSQL = sSQL & " ,b.yAccBal" & Format(BegPeriod - 1, "00")
            sSQL = sSQL & " ,q.yQtyBal" & Format(BegPeriod - 1, "00")
            sSQL = sSQL & " FROM ((AccSubject a"
            sSQL = sSQL & " inner join BaseItem    c on c.AccountID=a.AccountID and c.cYear = a.cYear and c.cItemTypeID=a.cItemTypeID"
            sSQL = sSQL & " )Left join AccMoney    b on b.AccountID=a.AccountID and b.cYear = a.cYear and b.cItemTypeID=a.cItemTypeID and b.cAcctCode=a.cAcctCode "
            sSQL = sSQL & " )Left join AccQuantity q on q.AccountID=a.AccountID and q.cYear = a.cYear and q.cItemTypeID=a.cItemTypeID and q.cAcctCode=a.cAcctCode "

            sSQL = sSQL & " Where a.AccountID = " & AccountID
            sSQL = sSQL & " and a.cYear = '" & CurYear & "'"
            sSQL = sSQL & " and c.IsItem =-1"
            sSQL = sSQL & " and (b.cItemCode = c.cItemCode or b.cItemCode is null)"
            sSQL = sSQL & " and (q.cItemCode = c.cItemCode or q.cItemCode is null)"
            sSQL = sSQL & " and (not b.cItemCode is null or not q.cItemCode is null)"
            sSQL = sSQL & " ORDER BY 1, 2"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines for periods BegPeriod to EndPeriod of CurYear, joining headers, lines
    ''' and voucher types on the same account and year; the first column is always NULL.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        'GLVoucher
        sSQL = "SELECT NULL"
        sSQL = sSQL & ",m.cV_Date"
        sSQL = sSQL & ",right(m.AccountPeriod,2)"
        sSQL = sSQL & ",t.cV_TName"
        sSQL = sSQL & ",m.iVoucherNo"
        sSQL = sSQL & ",m.iAttachment"
        sSQL = sSQL & ",b.cAcctCode"
        sSQL = sSQL & ",iif(b.cItemTypeID<>'#',b.cItemCode,'')"
        sSQL = sSQL & ",b.cDigest"
        ' Each line has one amount: '借' (debit) fills the debit column and '贷' (credit) fills the
        ' credit column, leaving the other at 0; quantities follow the same rule.
        sSQL = sSQL & ",iif(b.cDC='借',b.yAmount,0)"
        sSQL = sSQL & ",iif(b.cDC='贷',b.yAmount,0)"
        sSQL = sSQL & ",iif(b.cDC='借',b.yQuantity,0)"
        sSQL = sSQL & ",iif(b.cDC='贷',b.yQuantity,0)"
        sSQL = sSQL & ",m.cPreparer"
        ' The line order key for page 2, row 5 is 205, which keeps page-then-row order as long as
        ' iRow stays below 100.
        sSQL = sSQL & ",b.iPage * 100 + b.iRow"
        sSQL = sSQL & " FROM (VoucherLst m"
        sSQL = sSQL & " Inner Join Vouchers as b on m.iVoucherNo = b.iVoucherNo and m.cV_Type = b.cV_Type and b.AccountPeriod = m.AccountPeriod "
        sSQL = sSQL & ")Inner Join VoucherType as t on m.cV_Type = t.cV_Type"

        ' Period bounds are the year plus a two-digit period, e.g. CurYear 2020 with periods 1 to
        ' 3 gives between '202001' and '202003'.
        sSQL = sSQL & " Where m.AccountPeriod between '" & CurYear & Format(BegPeriod, "00") & "' and '" & CurYear & Format(EndPeriod, "00") & "'"

        sSQL = sSQL & " and m.AccountID =" & AccountID
        sSQL = sSQL & " and b.AccountID =" & AccountID
        sSQL = sSQL & " and b.cYear = '" & CurYear & "'"

        sSQL = sSQL & " and t.AccountID =" & AccountID
        sSQL = sSQL & " and t.cYear = '" & CurYear & "'"

        ' Sorted by period, voucher type name, voucher number, then line order key.
        sSQL = sSQL & " order by 3,4,5,15"

        ' The sixth argument is left at its default here.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True

    End Function
    ''' <summary>
    ''' True when the export file type is among those selected in mclsExportFileType; the enum goes
    ''' through Val before the lookup.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function OnGetOption(ByVal sKey As String) As String
        ' The value is read from the BaseAccountManage row of the current AccountID. sKey is
        ' spliced in as a column name.
        Dim strSql As String = "select " & sKey & " from BaseAccountManage where AccountID =" & AccountID
        ' Runs on m_sConn, so an account must be selected first; gives empty text when there is no
        ' value or the query fails.
        Return GetSQLValues(m_sConn, strSql)
    End Function

    ''' <summary>
    ''' Runs a single-value query on its own P8Client built for m_DataBaseType, leaving the shared
    ''' client's connection and command text unchanged. Any error in the query or the conversion
    ''' returns empty text.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo Herr_Renamed
        Dim MyP8Client As New CommLib.P8Client(m_DataBaseType)
        Dim iTmp As String
        GetSQLValues = ""

        MyP8Client.ConnectionString = sConn
        MyP8Client.CommandText = sSQL
        iTmp = clsComm.xFormat(MyP8Client.GetValue.ToString, clsComm.iDataFormat.iString, Nothing)
        If iTmp <> "" Then
            GetSQLValues = iTmp
        Else
            GetSQLValues = ""
        End If
        Exit Function
Herr_Renamed:
        GetSQLValues = ""
    End Function

End Class
