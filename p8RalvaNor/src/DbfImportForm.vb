' Reads a desktop accounting package's FoxPro DBF tables and sends periods, project types,
' projects, accounts, balances and vouchers to the shared export class. OnLoadTree lists account
' sets, either from the DDCKDW master table or from one chosen data folder, and stores each set's
' row in its tree node. Selecting a node fills sID, wsFile and mDBName and then calls OnLoadYear
' and OnLoadPeriod, in that order. OnTranProc walks the checked nodes through GetNode and
' iniTranPar, and OnMyTranProc runs the export steps in a fixed order. Those steps share the
' connection string, the year folder sCat, the period range and the voucher grouping fields, so
' each must be set before the next step reads it.
Imports p8Form.clsForm
Imports System.ComponentModel
Imports System.IO
Imports CommLib.clsComm
Imports CommLib.clsFile
Imports CommLib.clsDirFile
Imports CommLib.ModPub
Imports CommLib.FoxProDb
Imports SysProg
Imports p8Form
Imports CommLib
Imports System.IO.Directory
Imports CommLib.DBExpand

Public Class DbfImportForm
    ''' <summary>
    ''' Settings object for this import; OnP8Start fills it before handing it to the base form, and
    ''' later code reads the account path, collect style, database type and query client from it.
    ''' </summary>
    Private mFormInfo As New clsForm

    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the account set being loaded or exported; columns 0, 1 and 2 hold ZtBh, ZtName and
    ''' Database, which become sID, wsFile and mDBName.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress, lPeriodCount As Integer
    Private lDays As Integer

    ''' <summary>
    ''' These three start from the shared globals and are reloaded in OnMyTranProc; OnLoadPeriod
    ''' also overwrites BegPeriod and EndPeriod from the data.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Written into each set row's DBType column; OnLoadTree replaces it with
    ''' mFormInfo.eDataBaseType before any rows are built.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_FoxProv

    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and then passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vItem As DataTable
    Private sItemValue As String

    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String
    Private mDBName As String = ""
    ''' <summary>
    ''' Empty in account-set mode; otherwise the set row's ZtName, which OnLoadDataFile makes the
    ''' full data folder. OnLoadYear and OnLoadPeriod branch on it.
    ''' </summary>
    Private wsFile As String = ""
    ''' <summary>
    ''' Set code taken from ZtBh; appended after "CW" to build the year folder name and used as the
    ''' B01 filter in OnLoadPeriod.
    ''' </summary>
    Private sID As String = ""

    ''' <summary>
    ''' sCode receives the last non-empty B01 read by OnLoadYear. sCat is the folder that holds the
    ''' current year's DBF tables; OnMyTranProc sets it, and OnTranAccount and OnTranGLVoucher use
    ''' it to test whether a table file exists.
    ''' </summary>
    Private sCode As String = "", sCat As String = ""
    ''' <summary>
    ''' Default voucher grouping mode, read from B13 of the yearly PZRQ table in OnMyTranProc.
    ''' </summary>
    Private CurGroupType As Integer
    ''' <summary>
    ''' Highest month whose Y column is not null; only months up to this one look up their own
    ''' grouping mode.
    ''' </summary>
    Private iLastPeriod As Integer
    ''' <summary>
    ''' Grouping mode for the period being built in OnTranGLVoucher; it starts from CurGroupType for
    ''' each period.
    ''' </summary>
    Private iGroupType As Integer

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The base is first called with Nothing and then with the filled settings. Account mode takes
    ''' the DDCKDW.DBF file itself (AcctUsePath False), data mode takes a folder (DataUsePath True),
    ''' and only the FoxPro type and financial export are offered.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_FoxProv}

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "DDCKDW.DBF"
        mFormInfo.AcctFileCaption = "当代软件帐套文件 (DDCKDW.DBF)"

        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = ""
        mFormInfo.DataFileCaption = "当代软件数据路径"
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Looks up the program's menu path. When it is found, that path becomes the account file and
    ''' the server text, and the result is a one-entry list holding a table with sName and sPara
    ''' keys. Otherwise the list is empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim x As New Hashtable
        Dim listresult As New ArrayList
        Dim sFile As String = ""
        Dim sPara() As String = {}, sValue() As String = {}

        sFile = clsComm.xOnGet_ProgramMenuItemPath("当代会计软件系统", "当代会计软件")
        If sFile <> "" Then
            mFormInfo.mAcctFile = sFile
            cobServer.Text = sFile

            sName = "当代软件4.1@(Dbbase)"
            x.Add("sName", sName)
            x.Add("sPara", sFile)
            listresult.Add(x)
        Else
        End If
        Return listresult
    End Function

    ''' <summary>
    ''' Accepts StartPara only when it names an existing file; an empty or missing path returns
    ''' False. Any runtime error jumps to L0, which returns whatever bReturn holds at that point.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0

        Dim bReturn As Boolean = False
        Select Case StartPara
            Case ""
            Case Else
                If System.IO.File.Exists(StartPara) Then
                    mFormInfo.mAcctFile = StartPara
                    cobServer.Text = StartPara
                    bReturn = True
                End If
        End Select

L0:
        Return bReturn

    End Function

    ''' <summary>
    ''' Builds the account-set table from the DDCKDW master table in the CKGL folder. That folder
    ''' lies under the path that GetParentPath gives when applied twice to the chosen file, and this
    ''' same base path is stored as Database in every row.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0

        Dim vData As New DataTable
        ' The return value is bound here to this column-less empty table. Reassigning vData later
        ' does not change that binding, so the early exit and the error path both return an empty
        ' table, and OnLoadTree then adds no nodes.
        OnLoadAcctFile = vData
        mFormInfo.mAcctFile = sFile

        Dim sSql As String, vAcct As DataTable, vNewRow As DataRow
        Dim i As Integer


        sFile = GetParentPath(clsFile.GetParentPath(sFile))

        Dim sConn As String = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile + "\CKGL", "", "", "", txtUID.Text, txtPWD.Text)

        ' The columns are the code, "code|name" and the name, ordered by code. For example, code
        ' 01 and name ABC give the display text "01|ABC", which iniTranPar later splits at the
        ' bar.
        sSql = "select CK01"
        sSql += ",CK01+'|'+CK02"
        sSql += ",CK02"
        sSql += " from DDCKDW order by CK01"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        vData = mFormInfo.MyP8Client.GetDataTable

        ' Column order matters: OnLoadTree reads index 5 (DispName) for the node text, and the
        ' tree-item handlers read indexes 0 to 2.
        vAcct = New DataTable
        vAcct.TableName = "AcctData"
        vAcct.Columns.Add("ZtBh")
        vAcct.Columns.Add("ZtName")
        vAcct.Columns.Add("Database")
        vAcct.Columns.Add("ServerName")
        vAcct.Columns.Add("DBType")
        vAcct.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vAcct.Columns.Add("DispName")

        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            MsgBox("当代财务软件帐套信息丢失!", MsgBoxStyle.Information)
            Exit Function
        Else
        End If

        For i = 0 To vData.Rows.Count - 1
            ' Rows with an empty code are skipped, so the set list can be shorter than the query
            ' result.
            If Not xFormat(vData.Rows(i).Item(0)) = "" Then
                vNewRow = vAcct.NewRow
                vNewRow("ZtBh") = xFormat(vData.Rows(i).Item(0))
                vNewRow("ZtName") = xFormat(vData.Rows(i).Item(2))
                vNewRow("Database") = sFile
                vNewRow("ServerName") = cobServer.Text
                vNewRow("DBType") = m_DataBaseType
                vNewRow("DispName") = xFormat(vData.Rows(i).Item(1))
                vAcct.Rows.Add(vNewRow)
            End If
        Next

        Return vAcct

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Data-folder mode builds at most one row. When the folder exists, ZtBh is the last two
    ''' characters of the name xGetFileNameWOExt gives for it; a name ending in CW01 yields 01,
    ''' which matches the yyyyCW+sID pattern. If the folder is missing, the table has columns but no
    ''' rows.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vAcct As DataTable, vNewRow As DataRow
        OnLoadDataFile = Nothing
        vAcct = New DataTable
        vAcct.TableName = "AcctData"
        vAcct.Columns.Add("ZtBh")
        vAcct.Columns.Add("ZtName")
        vAcct.Columns.Add("Database")
        vAcct.Columns.Add("ServerName")
        vAcct.Columns.Add("DBType")
        vAcct.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vAcct.Columns.Add("DispName")

        If System.IO.Directory.Exists(sFile) Then
            vNewRow = vAcct.NewRow
            vNewRow("ZtBh") = Microsoft.VisualBasic.Strings.Right(CommLib.clsComm.xGetFileNameWOExt(sFile), 2)
            ' ZtName keeps the full folder path, because the tree-item handlers copy column 1 into
            ' wsFile and OnLoadYear queries that folder directly.
            vNewRow("ZtName") = sFile
            vNewRow("Database") = sFile
            vNewRow("ServerName") = cobServer.Text
            vNewRow("DBType") = m_DataBaseType
            vNewRow("DispName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            mFormInfo.mAcctFile = sFile
            vAcct.Rows.Add(vNewRow)
        End If
        OnLoadDataFile = vAcct
    End Function

    ''' <summary>
    ''' The base is cleared with 0,0 first, then given the range of years actually present. Every
    ''' failure only shows a message and leaves the range cleared.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Call MyBase.OnLoadYear(0, 0)
        On Error GoTo L0

        Dim lFileYear As Long, lNowYear As Long, lFileYear2 As Integer, lFileYear3 As Integer
        Dim sSql As String = "", sCommand As String
        Dim vData As New DataTable
        Dim sCode1 As String, sCode2 As String
        sCode1 = ""
        sCode2 = ""

        sCommand = wsFile
        ' Taken when wsFile has no file-name part, as in account-set mode where wsFile is empty.
        ' Years are then found by probing for yyyyCW+sID folders next to the master data.
        If CommLib.clsComm.xGetFileNameWOExt(sCommand) = "" Then
            Me.txtCustName.Text = sCommand
            lNowYear = Microsoft.VisualBasic.Year(Now)
            lFileYear = -1
            lFileYear2 = 2200
            lFileYear3 = 1900
            ' Probes 201 years, from the current year minus 100 to plus 100, with the year padded
            ' to four digits. lFileYear starts at -1 and counts matches, so any match makes it
            ' non-negative. The sentinels 2200 and 1900 become the lowest and highest matching
            ' years.
            For i = lNowYear - 100 To lNowYear + 100
                sCode2 = CommLib.clsFile.GetParentPath(clsFile.GetParentPath(mFormInfo.mAcctFile)) + "\" + Microsoft.VisualBasic.Format(i, "0000") + "CW" + xFormat(sID)
                If Dir(sCode2, FileAttribute.Directory) <> "" Then
                    lFileYear = lFileYear + 1
                    If i < lFileYear2 Then lFileYear2 = i
                    If i > lFileYear3 Then lFileYear3 = i
                End If
            Next

            If lFileYear <> -1 Then
                Call MyBase.OnLoadYear(lFileYear2, lFileYear3)
                Exit Function
            Else
                MsgBox("该路径下的当代财务软件数据丢失!", MsgBoxStyle.Critical)
                Exit Function
            End If
        Else
            ' Data-folder mode: the chosen folder itself holds one year, identified by its
            ' PZRQyyyy.dbf file.
            lFileYear2 = 2200
            lFileYear3 = 1900
            m_sConn = xGetConntionString(ConfigData, _
                mFormInfo.eDataBaseType, _
                sCommand, "", "", "", _
                Me.txtUID.Text, _
                Me.txtPWD.Text)

            If Dir(sCommand, FileAttribute.Directory) = "" Then
                MsgBox("该当代数据存放路径不存在!", MsgBoxStyle.Critical)
                Exit Function
            End If

            lFileYear = 0
            lNowYear = Microsoft.VisualBasic.Year(Now)
            ' The loop runs upward and stops at the first hit, so if several PZRQ year files
            ' exist, the lowest year is used. A value of 0 after the loop means none was found.
            For i = lNowYear - 100 To lNowYear + 100
                If (Dir(sCommand + "\PZRQ" + Microsoft.VisualBasic.Format(i, "0000") + ".dbf")) <> "" Then
                    lFileYear = i
                    Exit For
                End If
            Next

            If lFileYear = 0 Then
                MsgBox("该路径没有当代财务软件数据!", MsgBoxStyle.Critical)
                Exit Function
            End If

            sSql = "Select B01,B02 from PZRQ" & Microsoft.VisualBasic.Format(lFileYear, "0000")

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSql
            vData = mFormInfo.MyP8Client.GetDataTable

            If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
                MsgBox("当代财务软件帐套信息丢失!", MsgBoxStyle.Information)
                Exit Function
            Else
            End If

            ' Every non-empty B01 row overwrites the last, so the last such row's B01 and B02 are
            ' kept; B02 then becomes the displayed customer name.
            For i As Integer = 0 To vData.Rows.Count - 1
                If Not xFormat(vData.Rows(i).Item(0)) = "" Then
                    sCode = Trim(xFormat(vData.Rows(i).Item(0)))
                    sCode2 = Trim(xFormat(vData.Rows(i).Item(1)))
                End If
            Next

            If sCode = "" Or sCode2 = "" Then
                MsgBox("该路径下的当代财务软件数据丢失!", MsgBoxStyle.Critical)
                Exit Function
            End If

            ' With the sentinels still at 2200 and 1900, both bounds become lFileYear, so the base
            ' receives a one-year range.
            If lFileYear <> 0 Then
                txtCustName.Text = sCode2
                If lFileYear < lFileYear2 Then lFileYear2 = lFileYear
                If lFileYear > lFileYear3 Then lFileYear3 = lFileYear
                MyBase.OnLoadYear(lFileYear2, lFileYear3)
            End If
        End If

        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Builds the period list for mFormInfo.iBegYear. It starts at the B04 value stored for this
    ''' set and always ends at 12, and the base is cleared first.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        Call MyBase.OnLoadPeriod(Nothing)

        Dim i As Integer, sSql As String = "", vData As New DataTable
        ''定义一个期间ArrayList
        Dim vPeriod As New ArrayList
        Dim tyear As Integer, tCode As String, tCode2 As String

        sSql = ""
        vData = New DataTable
        tCode = ""
        tCode2 = ""

        tyear = mFormInfo.iBegYear
        tCode = wsFile
        ' The folder choice mirrors OnLoadYear: account mode builds the yearCW+sID folder, and
        ' data mode uses wsFile as it is.
        If CommLib.clsComm.xGetFileNameWOExt(tCode) = "" Then
            tCode2 = CommLib.clsFile.GetParentPath(clsFile.GetParentPath(mFormInfo.mAcctFile)) + "\" + xFormat(tyear) + "CW" + xFormat(sID)
        Else
            tCode2 = tCode
        End If
        m_sConn = xGetConntionString(ConfigData, _
                mFormInfo.eDataBaseType, _
                tCode2, "", "", "", _
                Me.txtUID.Text, _
                Me.txtPWD.Text)
        If Dir(tCode2 + "\PZRQ" + Microsoft.VisualBasic.Format(tyear, "0000") + ".dbf") = "" Then
            MsgBox("该年度没有财务数据!", MsgBoxStyle.Information)
            Exit Function
        End If
        ' Single quotes in sID are doubled so the code stays inside the SQL string literal.
        sSql = "Select B04 from PZRQ" & Microsoft.VisualBasic.Format(tyear, "0000") & " Where b01='" & Replace(sID, "'", "''") & "'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        vData = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            MsgBox("当代财务软件帐套信息丢失!", MsgBoxStyle.Information)
            Exit Function
        Else
        End If

        ' The last non-empty B04 wins; the trimmed text is converted to Integer when it is
        ' assigned.
        For i = 0 To vData.Rows.Count - 1
            If Not xFormat(vData.Rows(i).Item(0)) = "" Then
                BegPeriod = Trim(xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iInteger))
            End If
        Next

        ' A zero or negative start becomes 1. For example, B04 = 4 gives nine periods, 4 through
        ' 12.
        If BegPeriod <= 0 Then BegPeriod = 1
        EndPeriod = 12

        For i = BegPeriod To EndPeriod
            vPeriod.Add(i)
        Next
        Call MyBase.OnLoadPeriod(vPeriod)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' Rebuilds the tree from either the master-table list or the single data folder, depending on
    ''' collect style; in data mode, vData carries the chosen folder path. Each node's Tag keeps its
    ''' DataRow for the later handlers.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0

        Dim vAcct As DataTable, vNewNode As TreeNode, i As Integer

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        vAcct = Nothing

        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            vAcct = Me.OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            vAcct = Me.OnLoadDataFile(vData)
        End If

        For i = 0 To vAcct.Rows.Count - 1
            ' Column 5 is DispName, so in account mode nodes show "code|name".
            vNewNode = TVItems.Nodes.Add(vAcct.Rows(i).Item(5))
            vNewNode.Tag = vAcct.Rows(i)
        Next

        TVItems.ExpandAll()

        ' Selecting the first set loads its years and periods right after the tree is filled.
        Me.OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Only DataRow tags are handled. sID, wsFile and mDBName must be set before the OnLoadYear and
    ''' OnLoadPeriod calls below, because both build their folders and queries from them.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            wsFile = If(mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct, "", CStr(vAcct(1)))
            sID = vAcct(0)
            txtCustName.Text = e.Text
            ' bolConWithServer chooses between the server text and the separate IP, instance and
            ' port boxes for the connection string.
            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = xGetConntionString(ConfigData, _
                    mFormInfo.eDataBaseType, _
                    mDBName, _
                    Me.txtIP.Text, _
                    Me.txtInstance.Text, _
                    Me.txtPort.Text, _
                    txtUID.Text, txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)

        Else

        End If

    End Sub

    ''' <summary>
    ''' Walks the tree recursively. A checked leaf whose Tag is a DataRow is processed through
    ''' iniTranPar; every other node is descended into. It returns True only when such a leaf sits
    ''' directly under e, and the recursive results are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim iNod As TreeNode
        For Each iNod In e.Nodes
            If iNod.Checked AndAlso iNod.Nodes.Count = 0 AndAlso iNod.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                Call iniTranPar(iNod)
            Else
                Call GetNode(iNod)
            End If
        Next
    End Function

    ''' <summary>
    ''' Prepares one checked set the same way OnLoadTreeItem does and then starts the base batch for
    ''' it. sCompanyName is the text after the first bar, so "01|ABC" gives "ABC"; text with no bar
    ''' is used whole.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct(2)
        wsFile = If(mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct, "", CStr(vAcct(1)))
        sID = vAcct(0)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, _
                                    mFormInfo.eDataBaseType, _
                                    mDBName, _
                                    Me.txtIP.Text, _
                                    Me.txtInstance.Text, _
                                    Me.txtPort.Text, _
                                    txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Input is checked first. The progress object is then created, stored in the settings and
    ''' given its step count before any node is processed, because every export step reports through
    ''' pAvi and checks xStoped.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim pStep As clsProStep

        If Not MyBase.OnCheckInput Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        pStep = New clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp)
        Call GetNode(TVItems)
        Call MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Runs the export steps for one set in the order they are listed. The first selected step that
    ''' fails ends the run, and the function returns False because tr is never assigned.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        Dim i As Integer
        Dim sSql As String = ""
        Dim vDr As DataTable = New DataTable, tr As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iLastPeriod = 0
        ' B13 is column index 12 and supplies CurGroupType. Y01..Y12 are scanned from the end, and
        ' the highest period whose column is not a database null becomes iLastPeriod. When there is no
        ' row, iLastPeriod stays 0.
        sSql = "Select Y01,Y02,Y03,Y04,Y05,Y06,Y07,Y08,Y09,Y10,Y11,Y12,B13 from PZRQ" & Microsoft.VisualBasic.Format(CurYear, "0000")
        ' When the account path is a file (account-set mode), the connection moves to the current
        ' year's yyyyCW+sID folder. Otherwise the connection built for the tree item stays in use.
        If File.Exists(mFormInfo.mAcctFile) Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, CommLib.clsFile.GetParentPath(clsFile.GetParentPath(mFormInfo.mAcctFile)) + "\" + Microsoft.VisualBasic.Format(CurYear, "0000") + "CW" + xFormat(sID), "", "", "", txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        vDr = mFormInfo.MyP8Client.GetDataTable

        ' A missing row only shows a message; CurGroupType keeps its previous value, and
        ' iLastPeriod stays 0.
        If IsNothing(vDr) OrElse vDr.Rows.Count = 0 Then
            MsgBox("CurGroupType 取值失败!", MsgBoxStyle.Information)
        Else
            CurGroupType = Trim(xFormat(vDr.Rows(0).Item(12), clsComm.iDataFormat.iInteger))
            For i = 12 To 1 Step -1
                If Not IsDBNull(vDr.Rows(0).Item(i - 1)) Then
                    iLastPeriod = i
                    Exit For
                End If
            Next
        End If

        tr = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file gets the period count EndPeriod - BegPeriod + 1; for periods 4 to 12
        ' that is 9.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
        Else
            pAvi.xAddStep()
            If File.Exists(mFormInfo.mAcctFile) Then
                sCat = CommLib.clsFile.GetParentPath(clsFile.GetParentPath(mFormInfo.mAcctFile)) + "\" + Microsoft.VisualBasic.Format(CurYear, "0000") + "CW" + xFormat(sID)
            Else
                sCat = mFormInfo.mAcctFile
            End If

            ' Each step runs only when CheckExportFile reports its type as selected. The order
            ' matters because OnTranProjectType resets iMaxProjectCount, which the later steps
            ' pass on.
            If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then '凭证
                If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

            End If
            mExportClass.OnExportOK()
            tr = True
        End If
        OnMyTranProc = tr
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim tr As Boolean, sSql As String
        sSql = ""
        tr = False

        ' Writes 12 monthly periods for CurYear. When the user has stopped the progress, it
        ' returns False without adding a step.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then

        Else
            If pAvi.xStoped Then
            Else
                pAvi.xAddStep()
                tr = True
            End If

        End If

        OnTranPeriod = tr
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim tr As Boolean, sSql As String
        sSql = ""
        tr = False

        iMaxProjectCount = 0

        ' Passes an empty SQL string and relies on the export class to produce the project-type
        ' file.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi) Then
        Else
            If pAvi.xStoped Then
            Else
                pAvi.xAddStep()
                tr = True
            End If

        End If

        OnTranProjectType = tr

    End Function

    Private Function OnTranProject() As Boolean
        Dim tr As Boolean, sSql As String
        sSql = ""
        tr = False


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi) Then
        Else
            If pAvi.xStoped Then
            Else
                pAvi.xAddStep()
                tr = True
            End If

        End If

        OnTranProject = tr

    End Function

    Private Function OnTranAccount() As Boolean
        On Error GoTo L0
        Dim i As Integer, tr As Boolean, sSql As String = "", tbname As String = ""
        tr = False
        ' The code keeps characters 1-4, 6-8 and 10-12 plus the last three of K01. For example,
        ' "1001.001.002.003" becomes "1001001002003". The same expression appears in every table
        ' query, so codes line up across files.
        sSql = "SELECT left(K01,4)+substr(K01,6,3)+substr(K01,10,3)+right(K01,3)　"
        ' The name is the deepest non-empty level, checked from A04 down to A01.
        sSql = sSql + ",iif(A04<>'',A04," & _
                       " iif(A03<>'',A03," & _
                       " iif(A02<>'',A02," & _
                       " A01)))"
        ''科目属性编码
        sSql = sSql + ",iif(A08='资产',1," & _
                 " iif(A08='负债',2," & _
                 " iif(A08='权益',3," & _
                 " iif(A08='成本',4," & _
                 " 5))))"
        ''科目方向编码
        sSql = sSql + ",iif(A08='资产' or A08='成本','01','-1')" & _
                 ",0"

        ' Looks for the newest pz11yymm table, where yy is the last two digits of the year,
        ' searching from EndPeriod down to BegPeriod. If none exists, i ends at BegPeriod - 1, and
        ' the check below reports the missing account file.
        For i = EndPeriod To BegPeriod Step -1
            tbname = "pz11" & Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Format(CurYear, "0000"), 2) & Microsoft.VisualBasic.Format(i, "00")
            If (Dir(sCat + "\" + tbname + ".dbf")) <> "" Then
                Exit For
            End If
        Next

        If i < BegPeriod Then
            Err.Description = "科目文件丢失!"
            GoTo L0
        End If
        sSql = sSql + " FROM " + tbname
        sSql = sSql & " Order By 1 "

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then
            Exit Function
        Else
            pAvi.xAddStep()
            Return True
        End If

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' With per-period balances, one query runs for each period from BegPeriod to EndPeriod;
    ''' otherwise a single query takes balances from the BegPeriod table. It returns False on any
    ''' export failure or user stop.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim i As Integer, tr As Boolean, j As Integer, sSql As String = ""
        Dim sStr As String = ""
        tr = False
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sStr = ""
                ' The selected columns are the code, the period number, the signed balance from
                ' earlier periods, a zero, the current period's two amount sums and two zeros.
                sSql = " select W.KMDM ," & i
                sSql = sSql & " ,SUM(iif(W.XZ='资产' or W.XZ='成本',W.JFJE-W.DFJE,W.DFJE-W.JFJE)) "
                sSql = sSql & " ,0 "

                sSql = sSql & " ,SUM(W.DYJFJE)" & _
                             " ,SUM(W.DYDFJE)" & _
                             " ,0,0 "

                ' sStr is still empty here; the inner union built below is appended after the
                ' loop, and the closing parenthesis is added with it.
                sSql = sSql & " from (" & sStr
                ' Tables for periods before i give their A13/A14 as JFJE/DFJE, which feed the
                ' balance. With BegPeriod 1 and i = 3, periods 01 and 02 make the balance and 03
                ' makes the current columns. When i = BegPeriod, this loop does not run, so the
                ' balance column is 0.
                For j = BegPeriod To i - 1
                    If sStr = "" Then
                        sStr = " SELECT left(K01,4)+substr(K01,6,3)+substr(K01,10,3)+right(K01,3) AS KMDM, "
                    Else
                        sStr = sStr & " union all SELECT left(K01,4)+substr(K01,6,3)+substr(K01,10,3)+right(K01,3) AS KMDM, "
                    End If
                    sStr = sStr & j
                    sStr = sStr & " ,A08 AS XZ"
                    sStr = sStr & " ,A13  AS JFJE"
                    sStr = sStr & " ,A14  AS DFJE"
                    sStr = sStr & " ,0 AS DYJFJE,0 AS DYDFJE"

                    sStr = sStr & " FROM pz11" & Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Format(CurYear, "0000"), 2) & Microsoft.VisualBasic.Format(j, "00")
                Next

                If sStr = "" Then
                    sStr = " SELECT left(K01,4)+substr(K01,6,3)+substr(K01,10,3)+right(K01,3) AS KMDM, "
                Else
                    sStr = sStr & " union all SELECT left(K01,4)+substr(K01,6,3)+substr(K01,10,3)+right(K01,3) AS KMDM, "
                End If
                ' Period i contributes only to the current-period columns; its JFJE and DFJE are
                ' zero so it is not counted in the balance.
                sStr = sStr & i
                sStr = sStr & " ,A08 AS XZ"
                sStr = sStr & " ,0 AS JFJE"
                sStr = sStr & " ,0 AS DFJE"

                sStr = sStr & " ,A13 AS DYJFJE"
                sStr = sStr & " ,A14 AS DYDFJE"
                sStr = sStr & _
                          " FROM pz11" & Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Format(CurYear, "0000"), 2) & Microsoft.VisualBasic.Format(i, "00")
                sStr = sStr & " ) W "
                sSql = sSql & sStr
                sSql = sSql & " GROUP BY W.KMDM"
                sSql = sSql & " order by 1"
                ' The sixth argument is False only for the first period's call and True for every
                ' later one.
                If Not mExportClass.xExport_ToFile(sExportPath, _
                                                    CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                                                    mFormInfo.MyP8Client, _
                                                    sSql, pAvi, i > BegPeriod) Then
                    GoTo L0
                End If
                If pAvi.xStoped Then
                    GoTo L0
                End If
            Next
            pAvi.xAddStep()

        Else

            ' The balance is A13 - A14 for asset and cost accounts and A14 - A13 for all others,
            ' read from the BegPeriod table only.
            sSql = "SELECT left(K01,4)+substr(K01,6,3)+substr(K01,10,3)+right(K01,3) "
            sSql = sSql + ",iif(A08='资产' or A08='成本',A13-A14,A14-A13) "
            sSql = sSql + ",0"
            sSql = sSql + " FROM pz11" & Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Format(CurYear, "0000"), 2) & Microsoft.VisualBasic.Format(BegPeriod, "00")
            sSql = sSql & " Order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) Then
                GoTo L0
            ElseIf pAvi.xStoped Then
                GoTo L0
            Else
                pAvi.xAddStep()
            End If
        End If
        tr = True
L0:
        OnTranGLBal = tr

    End Function

    ''' <summary>
    ''' Merges the pz12yymm voucher tables that exist in sCat, from BegPeriod to EndPeriod, into one
    ''' UNION ALL query; periods with no file are skipped. When none exist, nothing is exported and
    ''' the result is False.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim i As Integer, sSql As String = "", tr As Boolean
        Dim sSql3 As String = "", tableName As String = "", vData1 As DataTable
        vData1 = New DataTable
        tr = False

        For i = BegPeriod To EndPeriod

            tableName = "pz12" & Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Format(CurYear, "0000"), 2) & Microsoft.VisualBasic.Format(i, "00")
            If (Dir(sCat + "\" + tableName + ".dbf")) <> "" Then

                If sSql <> "" Then sSql = sSql & vbCrLf + " UNION ALL " + vbCrLf
                sSql = sSql & " SELECT A06"
                ' A05 is read as YYYYMMDD text: it becomes YYYY-MM-DD, and its characters 5-6 give
                ' the month column.
                sSql = sSql & _
                    ",left(A05,4)+'-'+substr(A05,5,2) +'-'+right(A05,2)"
                sSql = sSql & _
                    ",substr(A05,5,2)"
                iGroupType = CurGroupType
                ' Only months up to iLastPeriod look for their own PZRQyymm table. When that table
                ' has a row, its B13 replaces the default grouping for that period.
                If iLastPeriod > 0 And i <= iLastPeriod Then

                    If (Dir(sCat + "\PZRQ" + Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Format(CurYear, "0000"), 2) & Microsoft.VisualBasic.Format(i, "00") + ".dbf")) <> "" Then
                        sSql3 = "Select B13 from PZRQ" & Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Format(CurYear, "0000"), 2) & Microsoft.VisualBasic.Format(i, "00")
                        mFormInfo.MyP8Client.ConnectionString = m_sConn

                        mFormInfo.MyP8Client.CommandText = sSql3
                        vData1 = mFormInfo.MyP8Client.GetDataTable
                        If IsNothing(vData1) OrElse vData1.Rows.Count = 0 Then
                        Else
                            iGroupType = xFormat(vData1.Rows(0).Item(0), clsComm.iDataFormat.iInteger)
                        End If

                    End If
                End If
                ' Mode 0 puts every voucher under one type with its A06 number. The other modes
                ' take the label and number from the first non-zero of S06, F06 and Z06, and fall
                ' back to the single type and A06.
                If iGroupType = 0 Then
                    sSql = sSql & ",'通用'"
                    sSql = sSql & ",A06"
                ElseIf iGroupType = 1 Then
                    sSql = sSql & ",iif(S06<>0,'收',iif(F06<>0,'付',iif(Z06<>0,'转','通用')))"
                    sSql = sSql & ",iif(S06<>0,S06,iif(F06<>0,F06,iif(Z06<>0,Z06,A06)))"
                Else
                    sSql = sSql & ",iif(S06<>0,'现',iif(F06<>0,'银',iif(Z06<>0,'转','通用')))"
                    sSql = sSql & ",iif(S06<>0,S06,iif(F06<>0,F06,iif(Z06<>0,Z06,A06)))"
                End If

                sSql = sSql & ",A39"

                sSql = sSql & ",left(K01,4)+substr(K01,6,3)+substr(K01,10,3)+right(K01,3)"
                sSql = sSql & ",A07"
                sSql = sSql & ",A15"
                sSql = sSql & ",A16"
                sSql = sSql & ",0"
                sSql = sSql & ",0"
                sSql = sSql & ",''"
                sSql = sSql & ",A34"
                sSql = sSql & " FROM " + tableName
                sSql = sSql & " WHERE A06<>0"
            End If


        Next

        If sSql <> "" Then


            ' The positions refer to the date, the type label, the voucher number and A34, so
            ' vouchers are sorted by date, then type, then number, then A34.
            sSql = sSql & " order by 2,4,5,14"

            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then
            ElseIf pAvi.xStoped Then
            Else
                pAvi.xAddStep()
                tr = True
            End If

        End If

        OnTranGLVoucher = tr
    End Function

    ''' <summary>
    ''' Returns True when the selected export-type list contains the numeric value of the given
    ''' type.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return CommLib.DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

End Class
