' Reads accounting data sets from an Access file or a SQL Server instance, lists them as tree
' nodes and exports the checked ones through the shared export class. OnLoadTree chooses one of
' three loaders: the account-list file, a single Access file, or a scan of the server's databases.
' Each loader returns the same eight-column AcctData table, and each row becomes a node whose Tag
' is that DataRow. Selecting a node builds m_sConn and reloads years and periods. OnTranProc walks
' the checked leaves, and iniTranPar rebuilds the connection for each leaf before calling
' OnTranBatch. The SQL helpers pick their syntax from m_DBType, so a node must have been loaded
' before any query text is built.
Imports p8Form
Imports CommLib
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.Strings
Imports CommLib.clsExportTran
Imports CommLib.ModPub

Public Class frmGreen
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings object that is filled in OnP8Start and handed to the base form. Its MyP8Client is
    ''' the single client shared by every query here, and each loader overwrites its
    ''' ConnectionString before running a query.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""

    ''' <summary>
    ''' Row taken from the node currently being shown or exported. Its indexes 2, 3 and 4 are the
    ''' Database, ServerName and DBType columns of the AcctData layout.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc. Each export step checks xStoped after writing and
    ''' then calls xAddStep.
    ''' </summary>
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' Period range seeded from the shared values, copied again at the start of OnMyTranProc.
    ''' OnLoadPeriod also overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Last argument to the account, balance and voucher exports. OnTranProjectType resets it to 1.
    ''' </summary>
    Private iMaxProjectCount As Integer = 1
    Dim vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string of the selected account. OnLoadYear and OnLoadPeriod run their queries on
    ''' it, and iniTranPar rebuilds it for each exported account.
    ''' </summary>
    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String

    Private mDBName As String = ""
    ''' <summary>
    ''' Holds the row's DBType value as a string. MyIIf and NullToZero compare it with the Access
    ''' and SQL Server members and return an empty string for any other value.
    ''' </summary>
    Private m_DBType As String
    Private sServer As String = ""


    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The base start runs first with Nothing and again with the filled-in settings. Only Access
    ''' and SQL Server are offered, Access is the default, and m_DataBaseType takes a copy of that
    ''' choice.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer, _
                                                    DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "格林数据文件 (*.mdb)"
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Never assigns a result, so it returns False, the default for Boolean.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function
    ''' <summary>
    ''' Returns an empty list, so no sources are found automatically.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function
    ''' <summary>
    ''' Reads the account list from table DlNj in the given file, using the server and login fields.
    ''' Each row is mapped into the AcctData layout. The return value is first set to an empty
    ''' table, so a query with no rows, or an error, hands OnLoadTree a table with zero rows and no
    ''' nodes are added.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0

        OnLoadAcctFile = Nothing
        Dim vData As New DataTable
        OnLoadAcctFile = vData
        Dim sConn As String
        sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                        mFormInfo.eDataBaseType, sFile, _
                                                        cobServer.Text, _
                                                        "", _
                                                        "", _
                                                        txtUID.Text, txtPWD.Text, "", "", "")
        Dim sSQL As String = "select bh"
        sSQL += ",bh+'|'+mc"
        sSQL += ",DbName"
        ' Maps DbLx 0 to 0 and anything else to 1. This value goes into the DBType column and is
        ' later compared with eDB_Access and eDB_SQLServer.
        sSQL += ",IIf(DbLx=0," & 0 & "," & 1 & ")"
        sSQL += ",SvName"
        sSQL += ",User"
        sSQL += ",PassWord"
        sSQL += ",mc"
        sSQL += " from DlNj"
        sSQL += " order by bh"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        vData = mFormInfo.MyP8Client.GetDataTable()
        Dim newTable As New DataTable
        newTable.TableName = "AcctData"
        newTable.Columns.Add("ZtBh")
        newTable.Columns.Add("ZtName")
        newTable.Columns.Add("Database")
        newTable.Columns.Add("ServerName")
        newTable.Columns.Add("DBType")
        newTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        newTable.Columns.Add("DispName")
        newTable.Columns.Add("User")
        newTable.Columns.Add("PassWord")
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            MsgBox("无格林财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        Dim i As Integer
        ' Rows whose bh is blank are skipped. The indexes follow the select order: 0 is bh, 1 is
        ' bh|mc, 2 is DbName, 3 is the mapped type, 4 is SvName, 5 and 6 are the login, and 7 is
        ' mc. DispName keeps the "bh|mc" form, which iniTranPar splits to get the company name.
        For i = 0 To vData.Rows.Count - 1
            If clsComm.xFormat(vData.Rows(i).Item(0)) <> "" Then
                Dim MyDr As DataRow = newTable.NewRow
                MyDr.Item("ZtBh") = clsComm.xFormat(vData.Rows(i).Item(0))
                MyDr.Item("ZtName") = clsComm.xFormat(vData.Rows(i).Item(7))
                MyDr.Item("Database") = clsComm.xFormat(vData.Rows(i).Item(2))
                MyDr.Item("ServerName") = clsComm.xFormat(vData.Rows(i).Item(4))
                MyDr.Item("DBType") = clsComm.xFormat(vData.Rows(i).Item(3))
                MyDr.Item("DispName") = clsComm.xFormat(vData.Rows(i).Item(1))
                MyDr.Item("User") = clsComm.xFormat(vData.Rows(i).Item(5))
                MyDr.Item("PassWord") = clsComm.xFormat(vData.Rows(i).Item(6))
                newTable.Rows.Add(MyDr)
            End If
        Next
        OnLoadAcctFile = newTable

        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function
    ''' <summary>
    ''' Builds a one-row AcctData table for a single Access file. The row has code "1", takes its
    ''' name from the file name without extension, and stores the full path in Database. When the
    ''' file does not exist the function returns Nothing.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        OnLoadDataFile = Nothing
        Dim newTable As DataTable = Nothing '新表
        Dim MyDr As DataRow
        If Not IO.File.Exists(sFile) Then Exit Function
        newTable = New DataTable
        newTable.TableName = "AcctData"
        newTable.Columns.Add("ZtBh")
        newTable.Columns.Add("ZtName")
        newTable.Columns.Add("Database")
        newTable.Columns.Add("ServerName")
        newTable.Columns.Add("DBType")
        newTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        newTable.Columns.Add("DispName")
        newTable.Columns.Add("User")
        newTable.Columns.Add("PassWord")

        If IO.File.Exists(sFile) Then
            MyDr = newTable.NewRow
            MyDr.Item("ZtBh") = "1"
            MyDr.Item("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            MyDr.Item("Database") = sFile
            MyDr.Item("ServerName") = cobServer.Text
            MyDr.Item("DBType") = DBExpand.eDataBaseType.eDB_Access
            MyDr.Item("DispName") = clsComm.xGetFileNameWOExt(sFile)
            MyDr.Item("User") = ""
            MyDr.Item("PassWord") = ""
            newTable.Rows.Add(MyDr)
        End If

        ' Clearing mAcctFile makes OnLoadTreeItem and iniTranPar take the Database column as the
        ' file path instead of resolving ServerName against a list file.
        mFormInfo.mAcctFile = ""
        Return newTable
    End Function
    ''' <summary>
    ''' Connects to the master database of the server and lists the databases that are not in the
    ''' excluded set. It then keeps only those databases that contain a user table named Kmsz. Each
    ''' kept database becomes one account row, with the database name used as both name and display
    ''' text. Both the error path and the empty paths return Nothing.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        OnLoadAcctMore = Nothing

        Dim vData1 As DataTable = Nothing
        Dim vData As DataTable = Nothing
        Dim newTable As DataTable = Nothing '新表
        Dim sConn, SSql As String

        ' When bolConWithServer is set, the server comes from cobServer. Otherwise it comes from
        ' the IP, instance and port fields. The login fields are used in both cases.
        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                             mFormInfo.eDataBaseType, "master", _
                                                             cobServer.Text, _
                                                             "", _
                                                             "", _
                                                             txtUID.Text, _
                                                             txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                             mFormInfo.eDataBaseType, "master", _
                                                             txtIP.Text, txtInstance.Text, txtPort.Text, _
                                                             txtUID.Text, txtPWD.Text, "", "", "")
        End If

        SSql = ""
        SSql = " Select name "
        SSql &= " from sysdatabases "
        SSql &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        SSql &= " Order by name "

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = SSql

        vData = mFormInfo.MyP8Client.GetDataTable()

        SSql = ""
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            MsgBox("无格林财务数据库!", MsgBoxStyle.Information)
            Exit Function
        End If

        Dim i As Integer

        ' Builds one UNION ALL query over all candidate databases. For databases A and B it
        ' produces "select 'A' n1,... from [A].dbo.sysobjects where name ='Kmsz' and type ='U'
        ' union all select 'B' ...". A database without the table therefore contributes no row.
        ' Quotes and closing brackets are doubled so that odd names stay literals and identifiers.
        For i = 0 To vData.Rows.Count - 1
            If SSql <> "" Then SSql = SSql & Chr(13) & Chr(10) & " union all "
            SSql = SSql & " select '" & Replace(clsComm.xFormat(vData.Rows(i).Item(0)), "'", "''") & "' n1"
            SSql = SSql & ",'" & Replace(clsComm.xFormat(vData.Rows(i).Item(0)), "'", "''") & "' n2"
            SSql = SSql & ",'" & Replace(clsComm.xFormat(vData.Rows(i).Item(0)), "'", "''") & "' n3"
            ' Only the first column of this result is read below.
            SSql = SSql & ",'" & 1 & "' n4"
            SSql = SSql & " from [" & Replace(clsComm.xFormat(vData.Rows(i).Item(0)), "]", "]]") & "].dbo.sysobjects "
            SSql = SSql & " where name ='Kmsz' and type ='U'"
        Next
        If SSql <> "" Then
            ' The final ORDER BY sorts the whole union by database name.
            SSql = SSql & " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = SSql
        vData1 = mFormInfo.MyP8Client.GetDataTable()

        newTable = New DataTable
        newTable.TableName = "AcctData"
        newTable.Columns.Add("ZtBh")
        newTable.Columns.Add("ZtName")
        newTable.Columns.Add("Database")
        newTable.Columns.Add("ServerName")
        newTable.Columns.Add("DBType")
        newTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        newTable.Columns.Add("DispName")
        newTable.Columns.Add("User")
        newTable.Columns.Add("PassWord")

        If IsNothing(vData1) OrElse vData1.Rows.Count = 0 Then
            MsgBox("无格林财务数据库!", MsgBoxStyle.Information)
            Exit Function
        End If

        For i = 0 To vData1.Rows.Count - 1
            If clsComm.xFormat(vData1.Rows(i).Item(0)) <> "" Then
                Dim MyDr As DataRow = newTable.NewRow
                ' Codes are numbered by position in the result, so the third kept database gets
                ' "003". User and PassWord stay blank because the login text boxes are used when
                ' connecting.
                MyDr.Item("ZtBh") = Format((i + 1), "000")
                MyDr.Item("ZtName") = clsComm.xFormat(vData1.Rows(i).Item(0))
                MyDr.Item("Database") = clsComm.xFormat(vData1.Rows(i).Item(0))
                ' ServerName is taken from cobServer even when the connection was built from the
                ' IP fields.
                MyDr.Item("ServerName") = cobServer.Text
                MyDr.Item("DBType") = m_DataBaseType
                MyDr.Item("DispName") = clsComm.xFormat(vData1.Rows(i).Item(0))
                MyDr.Item("User") = ""
                MyDr.Item("PassWord") = ""
                newTable.Rows.Add(MyDr)
            End If
        Next
        OnLoadAcctMore = newTable
        Exit Function

L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function
    ''' <summary>
    ''' Reads the years in ztsx in ascending order. The first row's year and the last row's year are
    ''' passed to the base in that order; for years Y1 &lt; Y2 &lt; Y3 that is (Y1, Y3). The
    ''' customer name comes from the first row. When ztsx is empty the base receives (0, 0). The
    ''' local CurYear hides the field of the same name.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, _
                                  ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        Dim sSQL As String = ""
        Dim iMinYear As Integer = 0
        Dim CurYear As Integer = 0
        Dim vData As DataTable

        sSQL = "Select KjYear,mc"
        sSQL += " from ztsx"
        sSQL += " Order By 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vData = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            CurYear = vData.Rows(0).Item(0)
            iMinYear = vData.Rows(vData.Rows.Count - 1).Item(0)
            txtCustName.Text = vData.Rows(0).Item(1)
        End If

        MyBase.OnLoadYear(CurYear, iMinYear)
        Exit Function

L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function
    ''' <summary>
    ''' Loads the month numbers in Kjzq for mFormInfo.iBegYear and stores that year in the CurYear
    ''' field. If no periods are found, a message is shown and the base still receives an empty
    ''' list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim SSql As String = ""
        Dim rs As DataTable = New DataTable
        Dim arrList As ArrayList = New ArrayList
        Dim i As Integer

        CurYear = mFormInfo.iBegYear
        SSql = "Select yf,Qsrq,czrq"
        SSql += " from Kjzq"
        SSql += " where KjYear = " & CurYear
        SSql += " Order By 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = SSql
        rs = mFormInfo.MyP8Client.GetDataTable()

        If (IsNothing(rs)) OrElse rs.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            GoTo goout
        End If

        For i = 0 To rs.Rows.Count() - 1
            arrList.Add(rs.Rows(i)(0))
        Next
goout:

        MyBase.OnLoadPeriod(arrList)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function
    ''' <summary>
    ''' Clears the tree and refills it from one of three sources. In account-file mode, vData
    ''' replaces mAcctFile only if it names an existing file; otherwise the previous list file is
    ''' read. Outside that mode, Access loads a single data file and SQL Server scans the server.
    ''' Node text is column 5, DispName.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0

        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim vAcctInfo As DataTable = Nothing

        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            If IO.File.Exists(vData) Then mFormInfo.mAcctFile = vData
            vAcctInfo = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
                vAcctInfo = OnLoadDataFile(vData)
            Else
                vAcctInfo = OnLoadAcctMore()
            End If
        End If
        If IsNothing(vAcctInfo) Then Exit Sub
        For i As Integer = 0 To vAcctInfo.Rows.Count - 1
            Dim vObj As TreeNode = TVItems.Nodes.Add(vAcctInfo.Rows(i).Item(5))
            vObj.Tag = vAcctInfo.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Sub
    End Sub
    ''' <summary>
    ''' For a node tagged with a DataRow, builds m_sConn for that account and reloads years, then
    ''' periods. The years come first because OnLoadPeriod reads mFormInfo.iBegYear. Nodes tagged
    ''' with anything else are ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sDbPath As String
        Dim sExeFile As String = ""
        sDbPath = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            m_DBType = vAcct.Item(4)
            sServer = vAcct.Item(3)
            txtCustName.Text = e.Text
            ' In list-file mode, ServerName holds the data file. It is used as given if that file
            ' exists, otherwise it is taken relative to the list file's folder; for example, list
            ' "dir\list.mdb" with "a1.mdb" resolves to "dir\a1.mdb". In single-file mode the
            ' Database column already holds the path.
            If m_DBType = DBExpand.eDataBaseType.eDB_Access Then
                If mFormInfo.mAcctFile <> "" Then
                    If IO.File.Exists(clsComm.xFormat(sServer)) Then
                        sDbPath = clsComm.xFormat(sServer)
                    Else
                        sDbPath = clsFile.GetParentPath(mFormInfo.mAcctFile) & "\" & clsComm.xFormat(sServer)
                    End If
                Else
                    sDbPath = vAcct.Item(2)
                End If
                If sDbPath = "" Then Exit Sub
                ' The branch is chosen from the row's type, but the connection string is built
                ' with mFormInfo.eDataBaseType.
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                                            mFormInfo.eDataBaseType, _
                                                                            sDbPath, "", "", "", "", "", "", "", "")
            ElseIf m_DBType = DBExpand.eDataBaseType.eDB_SQLServer Then
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                                   mFormInfo.eDataBaseType, mDBName, _
                                                                   cobServer.Text, "", "", txtUID.Text, _
                                                                             txtPWD.Text, "", "", "")
                Else
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                                  mFormInfo.eDataBaseType, mDBName, _
                                                                  txtIP.Text, txtInstance.Text, txtPort.Text, _
                                                             txtUID.Text, txtPWD.Text, "", "", "")
                End If
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Recursively walks a TreeView or TreeNode through its late-bound Nodes collection. Every
    ''' checked leaf whose Tag is a DataRow is exported at once through iniTranPar. Any other node
    ''' is searched for children, so an unchecked leaf adds nothing and children under a checked
    ''' parent are still visited. The result is set to True only at the level where a match is
    ''' found.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim nd As TreeNode
        For Each nd In e.Nodes
            If nd.Checked AndAlso nd.Nodes.Count = 0 AndAlso _
                        nd.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(nd)
            Else
                GetNode(nd)
            End If
        Next
    End Function
    ''' <summary>
    ''' Repeats the connection logic of OnLoadTreeItem for one checked account, then runs
    ''' OnTranBatch against it. It does not reload years or periods; OnMyTranProc reads the period
    ''' range from the shared values instead.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        Dim sDbPath As String = ""
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        m_DBType = vAcct.Item(4)
        sServer = vAcct.Item(3)

        ' Takes the text after "|" as the company name, so "01|Main" gives "Main". Text without
        ' "|" is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If m_DBType = DBExpand.eDataBaseType.eDB_Access Then
            If mFormInfo.mAcctFile <> "" Then
                If IO.File.Exists(clsComm.xFormat(sServer)) Then
                    sDbPath = clsComm.xFormat(sServer)
                Else
                    sDbPath = clsFile.GetParentPath(mFormInfo.mAcctFile) & "\" & clsComm.xFormat(sServer)
                End If
            Else
                sDbPath = vAcct.Item(2)
            End If
            If sDbPath = "" Then Exit Function
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                                        mFormInfo.eDataBaseType, _
                                                                        sDbPath, "", "", "", "", "", "", "", "")
        ElseIf m_DBType = DBExpand.eDataBaseType.eDB_SQLServer Then
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                               mFormInfo.eDataBaseType, mDBName, _
                                                               cobServer.Text, "", "", txtUID.Text, _
                                                                           txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                              mFormInfo.eDataBaseType, mDBName, _
                                                              txtIP.Text, txtInstance.Text, txtPort.Text, _
                                                         txtUID.Text, txtPWD.Text, "", "", "")
            End If
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function
    ''' <summary>
    ''' After the input check passes, creates the progress bar with its step count and exports every
    ''' checked account in tree order. OnTranBatchOK is called once, after all accounts are done.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vSetp As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vSetp.OnGetSetp)
        GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Runs the export of one account. It writes the definition file for EndPeriod - BegPeriod + 1
    ''' periods (periods 3 to 5 give 3) and then each selected file type in a fixed order. The first
    ''' step that fails or is stopped returns False and skips OnExportOK. The steps run only when
    ''' the financial export info is selected.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, _
                                          sExportPath, _
                                          mFormInfo.eDataBaseType, _
                                          iExportInfo, _
                                          EndPeriod - BegPeriod + 1, CurYear, _
                                          BegPeriod, EndPeriod) Then Exit Function
        pAvi.xAddStep()
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            ' Project types run before accounts because OnTranProjectType sets iMaxProjectCount to
            ' 1; if PRJTYPE is not selected, the later exports get the field's value, which also
            ' starts at 1.
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
    ''' <summary>
    ''' Exports the period file for CurYear as monthly periods with 12 periods, reading through the
    ''' shared client.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""

        OnTranPeriod = False
        sSQL = "Select yf,Qsrq,czrq"
        sSQL += " from Kjzq"
        sSQL += " where KjYear = " & CurYear
        sSQL += " Order By 1"

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, _
                                          12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Writes one project type with code 'KH' and a fixed caption. DISTINCT collapses all kmsz rows
    ''' into one, so an empty kmsz yields no type.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""

        OnTranProjectType = False
        iMaxProjectCount = 1
        sSQL = " SELECT distinct 'KH'"
        sSQL &= ",'往来业务' from kmsz "
        sSQL &= " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
                                          mFormInfo.MyP8Client, sSQL, pAvi, , 1) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' Exports as projects the kmsz rows of CurYear with Wlz = 'W'. The code is the first 36
    ''' characters trimmed, a dash, then the rest. For example, a 40-character BH becomes its
    ''' trimmed first 36 characters, "-", and its last 4 characters. Every project is attached to
    ''' type 'KH'.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""

        sSQL = "select 'KH',"
        sSQL &= "rtrim(left(BH,36)) + '-' + right(BH,len(BH) - 36)"
        sSQL &= ",KMMC,'',1,1"

        sSQL &= " from kmsz"
        sSQL &= " where KjYear=" & CurYear
        sSQL &= " And Wlz='W'"

        sSQL &= " order by 1"

        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
                                           mFormInfo.MyP8Client, sSQL, pAvi, , 1) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    ''' <summary>
    ''' Exports as accounts the kmsz rows of CurYear whose Wlz is not 'W', so project rows are
    ''' excluded. Direction is 1 when Fx = 'Y' and -1 otherwise. Rows with Wlz = 'Y' are flagged and
    ''' linked to project type 'KH'; all other rows get an empty type.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""

        OnTranAccount = False

        sSQL = "SELECT BH"
        sSQL &= ",kmmc"
        sSQL &= ",LX"
        sSQL &= "," & MyIIf("Fx= 'Y'", "1", "-1")
        sSQL &= "," & MyIIf("Wlz= 'Y'", "1", "0")
        sSQL &= "," & MyIIf("Wlz= 'Y'", "'KH'", "''")


        sSQL &= " from kmsz"
        sSQL &= " where KjYear=" & CurYear
        sSQL &= " And Wlz<>'W'"
        sSQL &= " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
                                          mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""

        OnTranGLBal = False

        ' In per-period mode, one result set is written for each period from BegPeriod to
        ' EndPeriod. The loop variable holds a period number, not a year. The flag argument is
        ' False only for the first period.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For lBalYear As Integer = BegPeriod To EndPeriod
                sSQL = " select " & MyIIf("len(bh) > 36", _
                                                "rtrim(left(bh,36))", "bh")
                sSQL &= "," & lBalYear
                ' For period p the opening is the year opening plus debit minus credit of periods
                ' 1 to p-1; with p=3 that is ncjf-ncdf + jf01-df01 +
                ' jf02-df02.
                sSQL &= ",(" & NullToZero("ncjf") & " - " & NullToZero("ncdf")
                For i As Integer = 1 To lBalYear - 1
                    sSQL &= " + " & NullToZero("jf" & Format(i, "00")) & " - " & NullToZero("df" & Format(i, "00"))
                Next
                ' Multiplying by -1 when Fx is not 'Y' gives the balance the account's own sign.
                ' For example, ncjf 100, ncdf 0, jf01 50, df01 20 at period 2 with Fx 'N' gives
                ' (100 - 0 + 50 - 20) * -1 = -130.
                sSQL &= " ) * " & MyIIf("Fx= 'Y'", "1", "-1")
                sSQL &= ",(" & NullToZero("NcSwJf") & " - " & NullToZero("NcSwDf")
                For i As Integer = 1 To lBalYear - 1
                    sSQL &= " + " & NullToZero("JfSw" & Format(i, "00")) & " - " & NullToZero("DfSw" & Format(i, "00"))
                Next
                sSQL &= " ) * " & MyIIf("Fx= 'Y'", "1", "-1")
                ' After the two opening amounts come the period's own debit and credit, then the
                ' Sw debit and credit, all taken from the two-digit columns for that period.
                sSQL &= " ," & NullToZero("jf" & Format(lBalYear, "00"))
                sSQL &= " ," & NullToZero("df" & Format(lBalYear, "00"))
                sSQL &= " ," & NullToZero("JfSw" & Format(lBalYear, "00"))
                sSQL &= " ," & NullToZero("DfSw" & Format(lBalYear, "00"))
                sSQL &= " FROM kmsz"
                sSQL &= " WHERE KjYear=" & CurYear
                sSQL &= " order by 1,2"
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                    mFormInfo.MyP8Client, sSQL, pAvi, (lBalYear > BegPeriod), 1) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()

        Else
            ' In single-snapshot mode, one row per account carries the account code, the project
            ' code (or '' for codes of 36 characters or fewer), and the opening and Sw opening as
            ' of BegPeriod. When BegPeriod is 1 the loops add nothing and only the year-opening
            ' columns remain.
            sSQL = " select " & MyIIf("len(bh) > 36", _
                                            "rtrim(left(bh,36))", "bh")
            sSQL &= "," & MyIIf("len(bh) > 36", _
                                            "rtrim(left(BH,36)) + '-' + right(bh,len(bh) - 36)", "''")
            sSQL &= ",(" & NullToZero("ncjf") & " - " & NullToZero("ncdf")
            For i As Integer = 1 To BegPeriod - 1
                sSQL &= " + " & NullToZero("jf" & Format(i, "00")) & " - " & NullToZero("df" & Format(i, "00"))
            Next
            sSQL &= " ) * " & MyIIf("Fx= 'Y'", "1", "-1")

            sSQL &= ",(" & NullToZero("NcSwJf") & " - " & NullToZero("NcSwDf")
            For i As Integer = 1 To BegPeriod - 1
                sSQL &= " + " & NullToZero("JfSw" & Format(i, "00")) & " - " & NullToZero("DfSw" & Format(i, "00"))
            Next
            sSQL &= " ) * " & MyIIf("Fx= 'Y'", "1", "-1")
            sSQL &= " FROM kmsz"
            sSQL &= " WHERE KjYear=" & CurYear
            sSQL &= " order by 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                            mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports the voucher lines of CurYear whose period lies between BegPeriod and EndPeriod
    ''' inclusive. The voucher word comes from pzlb, matched on type number and year; the left join
    ''' keeps lines with no matching type, which then have a null word. The first column is always
    ''' NULL. The sort keys 2, 4, 5 and 15 are date, voucher word, voucher number and DyBh.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""

        OnTranGLVoucher = False

        sSQL = "SELECT NULL"
        sSQL &= ",v.Rq"
        sSQL &= ",v.Yf"
        sSQL &= ",t.PzZh"
        sSQL &= ",v.Pzbh"
        sSQL &= ",v.Fj"

        sSQL &= "," & MyIIf("len(v.bh) > 36", _
                            "rtrim(left(v.bh,36))", "v.bh")
        sSQL &= "," & MyIIf("len(v.bh) > 36", _
                                        "rtrim(left(v.BH,36)) + '-' + right(v.bh,len(v.bh) - 36)", "''")
        sSQL &= ",v.zy"
        sSQL &= ",v.jfje"
        sSQL &= ",v.dfje"
        sSQL &= ",v.JfSW"
        sSQL &= ",v.DfSW"
        sSQL &= ",v.zdr"
        sSQL &= ",v.DyBh"

        sSQL &= " FROM pz v "
        sSQL &= " Left Join pzlb t on v.Pzlbh=t.Xh and v.KjYear=t.KjYear"
        sSQL &= " WHERE v.KjYear=" & CurYear
        sSQL &= " and v.Yf between " & BegPeriod & " and " & EndPeriod
        sSQL &= " order by 2,4,5,15"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
            mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' True when the list of export-file types selected for this run contains the given type.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Returns a conditional expression in the syntax of the current account: iif(...) for Access
    ''' and CASE WHEN for SQL Server. For any other value of m_DBType it returns "".
    ''' </summary>
    Private Function MyIIf(ByVal Condition As String, ByVal TrueValue As String, ByVal FalseValue As String) As String
        MyIIf = ""
        If m_DBType = DBExpand.eDataBaseType.eDB_Access Then
            MyIIf = " iif(" & Condition & "," & TrueValue & "," & FalseValue & ")"
        ElseIf m_DBType = DBExpand.eDataBaseType.eDB_SQLServer Then
            MyIIf = " (case when " & Condition & " then " & TrueValue & " else " & FalseValue & " end)"
        End If
    End Function
    ''' <summary>
    ''' Builds a null-default expression through the library, using the form-level m_DataBaseType
    ''' rather than the row's m_DBType.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, _
                         Optional ByVal sDevalutValue As String = "0") As String
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
    ''' <summary>
    ''' Wraps a column so that null reads as 0. Access gets iif(IsNull(x),0,x), SQL Server gets
    ''' IsNull(x,0), and any other type gets "". The balance formulas depend on this so that one
    ''' null period does not make the whole sum null.
    ''' </summary>
    Private Function NullToZero(ByVal sField As String) As String
        NullToZero = ""
        If m_DBType = DBExpand.eDataBaseType.eDB_Access Then
            NullToZero = " iif(IsNull(" & sField & "),0," & sField & ")"
        ElseIf m_DBType = DBExpand.eDataBaseType.eDB_SQLServer Then
            NullToZero = " IsNull(" & sField & ",0)"
        End If
    End Function

End Class
