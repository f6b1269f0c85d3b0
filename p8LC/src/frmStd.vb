' Lists the ledgers of accounting databases and exports a chosen ledger's data to files through
' mExportClass. OnLoadTree fills TVItems from an ini file, a gsdbztxx catalog, a server scan or an
' Anywhere data file. Selecting a node runs OnLoadTreeItem, which calls OnLoadYear and then
' OnLoadPeriod. OnTranProc starts a background worker whose WorkProc sets vAcct and sCompanyName
' for each checked node before calling OnTranBatch, and OnMyTranProc routes to the OnTranProcV8 or
' OnTranProcV5 step list. LC_Owner and OnLoadPeriod must run before the query helpers, which read
' the m_sConn, m_sOwner, m_strYear and mLC_Version they leave in fields.
Imports CommLib.DBExpand
Imports p8Form.ProgStepManage
Imports CommLib
Imports CommLib.clsComm

''' <summary>
''' Keeps per-ledger state in fields rather than passing it between methods, so the order in which
''' OnLoadYear, OnLoadPeriod and OnMyTranProc run decides which connection, owner and year suffix
''' every later query uses.
''' </summary>
Public Class frmStd

    Inherits p8Form.frmP8Form

#Region "变量定义"
    ''' <summary>
    ''' Form settings handed to the base in OnP8Start. Its MyP8Client is the shared command object
    ''' most export steps query through. OnLoadAcctFile overwrites its eDataBaseType for every row
    ''' it adds, so after that loader it holds the type of the last ledger read.
    ''' </summary>
    Private mFormInfo As p8Form.clsForm = New p8Form.clsForm

    ''' <summary>
    ''' Row of the ledger being processed, laid out as ZtBh, ZtName, Database, ServerName, DBType,
    ''' UID, PWD, DispName. OnLoadYear and OnMyTranProc read it by position: item 0 goes to LC_Owner
    ''' as the ledger code, item 2 as the database name and item 3 as the server. The column order
    ''' in the loaders must therefore stay as it is.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress helper that OnTranProc creates anew for each run. Every export step checks its
    ''' Stoped flag after writing and then calls AddStep once, and OnMyTranProc counts the define
    ''' file as one more step.
    ''' </summary>
    Dim TranPgr As SysProg.AsyncHelper
    ''' <summary>
    ''' lDays holds the ZW_LSYJRQ option for the selected year. OnLoadPeriod reads it and passes it
    ''' as the day argument to the begin and end date helpers when it generates the twelve month
    ''' periods.
    ''' </summary>
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the global selection when the form is built.
    ''' OnMyTranProc reloads them from the same globals before each export, so the queries use the
    ''' values current at export time.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Database type that picks the SQL dialect. Oracle gets || concatenation, from dual on
    ''' constant selects and (+) outer joins; the other engines get +, no FROM and *=. OnLoadTree
    ''' copies it from mFormInfo, and OnLoadYear replaces it with the selected row's DBType.
    ''' </summary>
    Dim m_DataBaseType As eDataBaseType
    '造数据区
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of project columns that the account, balance and voucher exports produce and pass to
    ''' xExport_ToFile. It is 8 on the OnTranProcV8 path and 4 on the OnTranProcV5 path.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    '固定参数
    Dim m_sConn As String
    Dim m_DataConn As String
    Dim BegDate As String
    Dim EndDate As String
    Dim m_Curdbname As String
    Private m_PK_Corp As String = ""

    Private vProj As Object
    ''' <summary>
    ''' Schema or user prefix for table names, found by LC_Owner. When it is empty, fn_TBName and
    ''' LC_Option use bare table names.
    ''' </summary>
    Private m_sOwner As String
    ''' <summary>
    ''' Ledger version number parsed by LC_Version. A value above 6 selects the LSKJQJ period table,
    ''' the V8 export path and all four export categories. A value of 9 or more switches the
    ''' department source to ZWBMZD, and 10 or more changes the buy and sale invoice steps.
    ''' </summary>
    Private mLC_Version As Double
    ''' <summary>
    ''' Year suffix for table names, set in OnLoadPeriod. It is empty when the selected year equals
    ''' i_LastYear and holds the year's digits otherwise. fn_TBName appends it to every table except
    ''' LSCONF, and LC_Option checks it to decide whether to read the year-suffixed LSCONF.
    ''' </summary>
    Private m_strYear As String
    ''' <summary>
    ''' Bounds of the ledger's year range, set by OnLoadYear. OnLoadPeriod compares the selected
    ''' year with them to choose the table suffix and to decide whether the start month comes from
    ''' an option.
    ''' </summary>
    Private i_LastYear, i_FirstYear As Long
    ''' <summary>
    ''' Begin and end dates as yyyyMMdd text, set by OnTranProcV8 from dPeriod or by OnTranProcV5
    ''' from computed dates. The inventory list, invoice, wage and older voucher queries compare
    ''' date columns with BETWEEN on these strings. Text order matches date order only while both
    ''' sides use the same fixed yyyyMMdd width.
    ''' </summary>
    Private sBegDate As String
    Private sEndDate As String
    ''' <summary>
    ''' Period table filled by OnLoadPeriod. Item 1 of each row is the period's begin date and item
    ''' 2 its end date, both as yyyyMMdd text. Its rows are in the same order as the period list
    ''' handed to the base.
    ''' </summary>
    Private dPeriod As DataTable
    ''' <summary>
    ''' True when ZWKMZD has both the zwkmzd_js and zwkmzd_mx columns, which OnMyTranProc checks. It
    ''' adds parent code, level and detail columns to the V8 account query, selects the
    ''' iExportAccount2 file type and is passed to xExportDefineFile as 1.
    ''' </summary>
    Private bIsAll As Boolean = False
#End Region

    Public Sub New()

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' Calls the base once with Nothing, fills mFormInfo, then calls the base again with it, so
    ''' every setting must be in place before the second call. It declares four database types and
    ''' four export categories, with SQL Server as the default type, lscw.ini as the ledger file and
    ''' *.db as the Anywhere data file.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        Me.mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        Me.mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_Oracle, eDataBaseType.eDB_Sybase, eDataBaseType.eDB_AnyWhere}
        Me.mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin, eExportInfo.iExportInfo_FA, eExportInfo.iExportInfo_Wag, eExportInfo.iExportInfo_Inv}
        Me.mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer
        Me.mFormInfo.AcctUsePath = False
        Me.mFormInfo.AcctFile = "lscw.ini"
        Me.mFormInfo.AcctFileCaption = "浪潮软件帐套文件(lscw.ini)"
        Me.mFormInfo.DataUsePath = False
        Me.mFormInfo.DataFile = "*.db"
        Me.mFormInfo.DataFileCaption = "浪潮Anywhere数据文件(*.db)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Looks for the installed product in three HKEY_LOCAL_MACHINE keys: the product key and its
    ''' V9.0 and V9.1 subkeys. For each key whose ProductName1 is not empty, it adds a Hashtable
    ''' holding sName and sPara, the ProductPath1 value. The list therefore has zero to three
    ''' entries, in that key order.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim ht As New Hashtable
        Dim list As New ArrayList, sPara As String
        sPara = ""
        sName = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
            "SOFTWARE\Genersoft", "ProductName1", "")

        If sName <> "" Then
            sPara = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                "SOFTWARE\Genersoft", "ProductPath1", "")
            ht.Add("sName", sName)
            ht.Add("sPara", sPara)
            list.Add(ht)

        End If

        sName = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
            "SOFTWARE\Genersoft\V9.0", "ProductName1", "")

        If sName <> "" Then
            sPara = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                "SOFTWARE\Genersoft\V9.0", "ProductPath1", "")
            ' Each hit needs a fresh Hashtable. Reusing ht would add the same object to the list
            ' twice, and Add would throw on the sName key that already exists.
            ht = New Hashtable
            ht.Add("sName", sName)
            ht.Add("sPara", sPara)
            list.Add(ht)

        End If
        'V9.1
        sName = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
            "SOFTWARE\Genersoft\V9.1", "ProductName1", "")

        If sName <> "" Then
            sPara = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                "SOFTWARE\Genersoft\V9.1", "ProductPath1", "")
            ht = New Hashtable
            ht.Add("sName", sName)
            ht.Add("sPara", sPara)
            list.Add(ht)

        End If

        Return list

    End Function

    '自动逐级查找帐套文件
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Checks only the StartPara folder itself for lscw.ini. When the file is found, it stores
        ' the full path as the ledger file, shows it in cobServer and returns True. An empty
        ' StartPara returns False at once, and any error jumps to L0 with the result still False
        ' unless the file was already recorded.
        On Error GoTo L0
        Dim RetVal As Boolean = False

        If StartPara = "" Then Return RetVal

        Dim file As String = StartPara & "\lscw.ini"

        If System.IO.File.Exists(file) Then
            Me.mFormInfo.mAcctFile = file
            RetVal = True
            Me.cobServer.Text = file

        End If
L0:
        Return RetVal

    End Function


#Region "帐套处理函数"

    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)

        Dim iDBs As New ArrayList

        MyBase.OnTranTableProc(iDBs, v)

    End Sub

    ''' <summary>
    ''' Builds the AcctData table from the ini file. Only sections whose name starts with SQLCA, in
    ''' any letter case, are read, and only those with both ZtName and DBMS filled become rows. An
    ''' empty path returns Nothing, and a missing file also returns Nothing after a message. When no
    ''' section qualifies, it shows a message and returns the empty table.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable

        Dim mDt As DataTable = Nothing
        If sFile = "" Then Return mDt

        If Not System.IO.File.Exists(sFile) Then
            MsgBox("浪潮数据库配置文件丢失!", MsgBoxStyle.Critical, "")
            Return mDt
        End If

        Dim sBYFType, sFCode, sFName, sFDBName As String

        Dim AcctName As Object = Nothing

        ' Fills AcctName with the ini section names; the loop below walks it from LBound to
        ' UBound.
        xReadProFileSectionNames(sFile, AcctName)

        Dim i64Co As Long = 0 '可显示的帐套数量

        Dim mDt1 As DataTable = New DataTable
        mDt1.TableName = "AcctData"
        mDt1.Columns.Add("ZtBh")
        mDt1.Columns.Add("ZtName")
        mDt1.Columns.Add("Database")
        mDt1.Columns.Add("ServerName")
        mDt1.Columns.Add("DBType")
        mDt1.Columns("DBType").DataType = GetType(eDataBaseType)
        mDt1.Columns.Add("UID")
        mDt1.Columns.Add("PWD")
        mDt1.Columns.Add("DispName")

        Dim iRow As DataRow
        Dim i64T As Long
        For i64T = LBound(AcctName) To UBound(AcctName)

            If UCase(Strings.Left(AcctName(i64T), 5)) <> "SQLCA" Then
                GoTo goToNextAcct
            End If

            '帐套编号
            sFCode = Trim(xReadProFile(sFile, AcctName(i64T), "ZtBh"))
            ' Without a ZtBh key, the code is the section name minus its first five characters, so
            ' section SQLCA01 gives code 01.
            If sFCode = "" Then
                sFCode = AcctName(i64T)
                sFCode = Strings.Right(sFCode, Len(sFCode) - 5)
            End If

            '帐套名称
            sFName = Trim(xReadProFile(sFile, AcctName(i64T), "ZtName"))

            '帐套数据库服务器
            sFDBName = Trim(xReadProFile(sFile, AcctName(i64T), "ServerName"))

            sBYFType = Trim(xReadProFile(sFile, AcctName(i64T), "DBMS"))

            Dim vDBName As String
            vDBName = Trim(xReadProFile(sFile, AcctName(i64T), "Database"))

            If sFName <> "" And sBYFType <> "" Then

                iRow = mDt1.NewRow

                iRow("ZtBh") = sFCode
                iRow("ZtName") = sFName
                iRow("ServerName") = sFDBName
                iRow("Database") = vDBName

                Dim sDatabaseType As String
                ' The first three letters of DBMS, upper-cased, pick the type: SYC is Sybase, ORA
                ' Oracle, MSS SQL Server and anything else Anywhere. Each branch also writes a
                ' fixed default login for that type into UID and PWD and sets
                ' mFormInfo.eDataBaseType.
                sDatabaseType = UCase(Strings.Left(sBYFType, 3))

                If sDatabaseType = "SYC" Then
                    iRow("DBType") = eDataBaseType.eDB_Sybase
                    mFormInfo.eDataBaseType = eDataBaseType.eDB_Sybase
                    iRow("UID") = "sa"
                    iRow("PWD") = ""
                ElseIf sDatabaseType = "ORA" Then
                    iRow("DBType") = eDataBaseType.eDB_Oracle
                    mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle
                    iRow("UID") = "system"
                    iRow("PWD") = "manager"
                ElseIf sDatabaseType = "MSS" Then
                    iRow("DBType") = eDataBaseType.eDB_SQLServer
                    mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer
                    iRow("UID") = "sa"
                    iRow("PWD") = ""
                Else
                    iRow("DBType") = eDataBaseType.eDB_AnyWhere
                    mFormInfo.eDataBaseType = eDataBaseType.eDB_AnyWhere
                    iRow("UID") = "dba"
                    iRow("PWD") = "sql"
                End If

                ' DispName is code|name followed by the type name in brackets, or just the name
                ' when there is no code. Code 01 with name N gives 01|N (type). WorkProc and
                ' OnLoadTreeItem later take the trimmed text after the bar, N (type), as the
                ' company name.
                iRow("DispName") = IIf(sFCode <> "", sFCode & "|" & sFName, sFName) & " (" & xGetDatabaseTypeName(CInt(iRow("DBType"))) & ")"

                i64Co = i64Co + 1

                mDt1.Rows.Add(iRow)
            End If
goToNextAcct:
        Next

        mDt = mDt1

        If i64Co = 0 Then
            MsgBox("无可用帐套信息!", MsgBoxStyle.Critical, "")
        End If

        Return mDt
    End Function

    ''' <summary>
    ''' Builds AcctData by scanning the server for databases. It calls xSQL_FindDB with LSCONF and
    ''' reads the first result as a table whose first column holds database names. Each name goes
    ''' through LC_Owner with an empty ledger code, and the company name comes from that database's
    ''' CW_SYDWMC option.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim dtTmp As New ArrayList

        Dim mDt1 As DataTable = New DataTable
        mDt1.TableName = "AcctData"
        mDt1.Columns.Add("ZtBh")
        mDt1.Columns.Add("ZtName")
        mDt1.Columns.Add("Database")
        mDt1.Columns.Add("ServerName")
        mDt1.Columns.Add("DBType")
        mDt1.Columns("DBType").DataType = GetType(eDataBaseType)
        mDt1.Columns.Add("UID")
        mDt1.Columns.Add("PWD")
        mDt1.Columns.Add("DispName")

        Dim mDt As DataTable = mDt1

        dtTmp = xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "LSCONF", 0)

        If CType(dtTmp(0), DataTable).Rows.Count = 0 Then
            MsgBox("无可用帐套信息!", MsgBoxStyle.Critical, "")
        Else
            Dim iRow As DataRow
            Dim i As Integer

            For i = 0 To CType(dtTmp(0), DataTable).Rows.Count - 1

                ' LC_Owner opens the database and sets m_sConn, m_sOwner and mLC_Version for it.
                ' The first database it cannot open ends the scan, and the rows already added are
                ' kept.
                If Not LC_Owner("", cobServer.Text, CType(dtTmp(0), DataTable).Rows(i).Item(0)) Then Exit For

                sCompanyName = LC_Option("CW_SYDWMC", 0)

                iRow = mDt1.NewRow
                ' No ledger code is stored, so DispName has no bar and the whole node text later
                ' becomes the company name.
                iRow("ZtBh") = ""
                iRow("ZtName") = sCompanyName
                iRow("ServerName") = cobServer.Text

                iRow("Database") = CType(dtTmp(0), DataTable).Rows(i).Item(0)

                iRow("DBType") = m_DataBaseType
                iRow("UID") = txtUID.Text
                iRow("PWD") = txtPWD.Text

                iRow("DispName") = sCompanyName

                mDt1.Rows.Add(iRow)

            Next

            mDt = mDt1

        End If

        Return mDt
    End Function

    ''' <summary>
    ''' Builds AcctData from an Anywhere data file; any other database type gets an empty table. If
    ''' the file holds a gsdbztxx ledger list, each ledger with a non-empty code becomes a row whose
    ''' server and database are the file path. Otherwise the file gives a single row named after the
    ''' file without its extension.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable

        Dim mDt As DataTable = New DataTable
        Dim mDt1 As DataTable = Nothing
        mDt1 = New DataTable
        mDt1.TableName = "AcctData"
        mDt1.Columns.Add("ZtBh")
        mDt1.Columns.Add("ZtName")
        mDt1.Columns.Add("Database")
        mDt1.Columns.Add("ServerName")
        mDt1.Columns.Add("DBType")
        mDt1.Columns("DBType").DataType = GetType(eDataBaseType)
        mDt1.Columns.Add("UID")
        mDt1.Columns.Add("PWD")
        mDt1.Columns.Add("DispName")

        If m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
            ' LC_V8Anywhere tells the two file layouts apart by checking whether gsdbztxx can be
            ' queried.
            If LC_V8Anywhere(sFile) Then
                m_sConn = xGetConntionString(ConfigData, m_DataBaseType, sFile, _
                    "", "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Dim sTmp As String

                sTmp = "Select gsdbztxx_ztbh,gsdbztxx_ztmc,gsdbztxx_base"
                sTmp = sTmp & " from gsdbztxx"
                sTmp = sTmp & " order by gsdbztxx_ztbh"

                Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
                Me.mFormInfo.MyP8Client.CommandText = sTmp
                mDt = Me.mFormInfo.MyP8Client.GetDataTable
                Dim iRow As DataRow
                iRow = Nothing
                Dim i As Integer
                For i = 0 To mDt.Rows.Count - 1
                    If clsComm.xFormat(mDt.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then

                        iRow = mDt1.NewRow
                        iRow("ZtBh") = clsComm.xFormat(mDt.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                        iRow("ZtName") = clsComm.xFormat(mDt.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                        iRow("ServerName") = sFile
                        iRow("Database") = sFile
                        iRow("DBType") = m_DataBaseType
                        iRow("UID") = Me.txtUID.Text
                        iRow("PWD") = Me.txtPWD.Text

                        iRow("DispName") = clsComm.xFormat(mDt.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(mDt.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)

                        mDt1.Rows.Add(iRow)
                    End If
                Next
            Else
                m_sConn = xGetConntionString(ConfigData, m_DataBaseType, sFile, _
                    "", "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")

                Dim sCompanyName As String
                ' LC_Option reads CW_SYDWMC through the m_sConn just built for the file. An empty
                ' answer leaves DispName as the bare file name.
                sCompanyName = LC_Option("CW_SYDWMC", 0)
                Dim iRow As DataRow

                iRow = mDt1.NewRow
                iRow("ZtBh") = ""
                iRow("ZtName") = clsComm.xGetFileNameWOExt(sFile)
                iRow("ServerName") = ""
                iRow("Database") = sFile
                iRow("DBType") = m_DataBaseType
                iRow("UID") = Me.txtUID.Text
                iRow("PWD") = Me.txtPWD.Text

                iRow("DispName") = IIf(sCompanyName <> "", clsComm.xGetFileNameWOExt(sFile) + "|" + sCompanyName, clsComm.xGetFileNameWOExt(sFile))

                mDt1.Rows.Add(iRow)
            End If
        End If

        mDt = mDt1

        Return mDt
    End Function

    ''' <summary>
    ''' Lists ledgers from the gsdbztxx catalog on a server. The catalog database is system for
    ''' Oracle and cwmaster for SQL Server and Sybase. bolConWithServer decides whether to connect
    ''' by the server name in cobServer or by IP, instance and port. Rows with an empty code are
    ''' skipped, Database takes gsdbztxx_base, and every row copies the login boxes' values.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        Dim mDt As New DataTable
        Dim sSQL As String = ""

        Dim sCorpDB As String = ""
        Select Case m_DataBaseType
            Case eDataBaseType.eDB_Oracle
                sCorpDB = "system"
            Case eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_Sybase
                sCorpDB = "cwmaster"
        End Select

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, m_DataBaseType, sCorpDB, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sCorpDB, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        sSQL = "Select gsdbztxx_ztbh,gsdbztxx_ztmc,gsdbztxx_base"
        sSQL = sSQL & " from gsdbztxx"
        sSQL = sSQL & " order by gsdbztxx_ztbh"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        mDt = mFormInfo.MyP8Client.GetDataTable

        Dim mDt1 As New DataTable
        mDt1.TableName = "AcctData"
        mDt1.Columns.Add("ZtBh")
        mDt1.Columns.Add("ZtName")
        mDt1.Columns.Add("Database")
        mDt1.Columns.Add("ServerName")
        mDt1.Columns.Add("DBType")
        mDt1.Columns("DBType").DataType = GetType(eDataBaseType)
        mDt1.Columns.Add("UID")
        mDt1.Columns.Add("PWD")
        mDt1.Columns.Add("DispName")

        Dim iRow As DataRow
        Dim i As Integer
        For i = 0 To mDt.Rows.Count - 1
            If clsComm.xFormat(mDt.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                iRow = mDt1.NewRow
                iRow("ZtBh") = clsComm.xFormat(mDt.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("ZtName") = clsComm.xFormat(mDt.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("ServerName") = cobServer.Text
                iRow("Database") = clsComm.xFormat(mDt.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                iRow("DBType") = m_DataBaseType
                iRow("UID") = txtUID.Text
                iRow("PWD") = txtPWD.Text

                iRow("DispName") = clsComm.xFormat(mDt.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(mDt.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)

                mDt1.Rows.Add(iRow)
            End If
        Next

        Return mDt1
    End Function

    ''' <summary>
    ''' Starts an export run. If OnCheckInput fails, it stops before changing anything. Otherwise it
    ''' disables the form, wires a new progress helper to WorkProc and CompleteProc, shares it
    ''' through mFormInfo.TranPgr and starts the worker. It returns without waiting, so the outcome
    ''' is reported only through CompleteProc.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If Not OnCheckInput() Then Exit Function

        Me.EnableTranStatus(False)

        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' Sets the progress length from GetStep before the worker runs, because the steps call
        ' AddStep as they finish.
        TranPgr.SetProgressStep(GetStep(Me), 0)
        Me.mFormInfo.TranPgr = TranPgr

        TranPgr.RunWorkerAsync()

    End Function

    ''' <summary>
    ''' Runs on the worker thread. For every checked top-level node in TVItems, it sets vAcct from
    ''' the node's tag and sCompanyName from its text, then calls OnTranBatch, so nodes are handled
    ''' one at a time in tree order. An exception ends the loop and its message goes into e.Result.
    ''' The progress helper is disposed in every case.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim i As Integer
            For i = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes.Item(i).Checked Then

                    vAcct = IIf(IsNothing(TVItems.Nodes.Item(i).Tag), "", TVItems.Nodes.Item(i).Tag)
                    ' Text with a bar has the form code|name, and only the part after the first
                    ' bar is kept as the company name. Text without a bar is used whole.
                    If InStr(TVItems.Nodes.Item(i).Text, "|") > 0 Then
                        '帐套名称
                        sCompanyName = Trim(Split(TVItems.Nodes.Item(i).Text, "|")(1))
                    Else
                        sCompanyName = Trim(TVItems.Nodes.Item(i).Text)
                    End If

                    OnTranBatch()
                End If
            Next
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Re-enables the form first, so the controls come back even after a failure. A non-empty
    ''' Result holds the message caught in WorkProc; it is shown in place of calling OnTranBatchOK.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Me.EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Rebuilds the ledger tree. With the account-file collect style it reads the ini file,
    ''' preferring vData when that file exists over the path kept in mAcctFile. Otherwise Anywhere
    ''' reads the data file, Sybase scans the server, and the other types use m_eLoadType to choose
    ''' between the catalog list and the server scan. Each row becomes a top-level node that shows
    ''' DispName and holds the DataRow as its tag.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)

        On Error GoTo L0
        MyBase.OnLoadTree(Nothing)
        Dim mDt As DataTable 'AcctData
        Dim fname2 As String = ""

        ' Copied before any loader runs, because OnLoadDataFile, OnLoadAcct and LC_Owner read
        ' m_DataBaseType rather than mFormInfo.
        m_DataBaseType = mFormInfo.eDataBaseType


        TVItems.Nodes.Clear()
        mDt = Nothing

        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            If System.IO.File.Exists(vData) Then
                mFormInfo.mAcctFile = vData
            End If
            mDt = OnLoadAcctFile(mFormInfo.mAcctFile)

        Else
            If m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
                mDt = OnLoadDataFile(vData)
            Else


                If m_DataBaseType = eDataBaseType.eDB_Sybase Then
                    mDt = OnLoadAcctMore()

                Else
                    If m_eLoadType = eLoadType.Acct Then  '文件
                        mDt = OnLoadAcct()
                    ElseIf m_eLoadType = eLoadType.AcctMore Then   '新版
                        mDt = OnLoadAcctMore()
                    End If

                End If
            End If

        End If

        Dim i As Integer = 0
        ' If no loader ran or the loader returned Nothing, reading mDt.Rows raises an error, and
        ' On Error sends control to L0, which shows the message.
        For i = 0 To mDt.Rows.Count - 1
            Dim e1 As TreeNode = TVItems.Nodes.Add(fname2, mDt.Rows(i).Item(7))
            e1.Tag = mDt.Rows(i)
        Next

        '全部展开，选择帐套
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)


        ' Leaves before L0 so the message box appears only on the error path.
        Return

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub

    ''' <summary>
    ''' Makes the clicked node the current ledger: vAcct takes its DataRow and sCompanyName the text
    ''' after the bar. OnLoadYear runs before OnLoadPeriod because the period load relies on
    ''' i_FirstYear, i_LastYear, m_sConn and mLC_Version, which the year load sets through LC_Owner.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        MyBase.OnLoadTreeItem(Nothing)
        Dim ZTData As DataRow

        ZTData = e.Tag
        vAcct = ZTData

        If InStr(e.Text, "|") > 0 Then
            '帐套名称
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)
        Return
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")


    End Sub

    ''' <summary>
    ''' Opens the ledger in vAcct and works out its year range. The login boxes are filled only when
    ''' txtUID is empty: Anywhere and Oracle get fixed defaults, and other types take the row's UID
    ''' and PWD. Once LC_Owner succeeds, MyP8Client is replaced by a new client for this database
    ''' type on m_sConn. Every path returns False; the range reaches the base through
    ''' MyBase.OnLoadYear.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        MyBase.OnLoadYear(0, 0)
        Dim sServer As String
        Dim sDBName, sOwner As String
        Dim sUID As String, sPwd As String

        sDBName = vAcct.Item(0)
        sOwner = vAcct.Item(2)
        sServer = vAcct.Item(3)
        m_DataBaseType = vAcct.Item(4)
        sUID = vAcct.Item(5)
        sPwd = vAcct.Item(6)


        If Me.txtUID.Text = "" Then
            If m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
                Me.txtUID.Text = "dba"
                Me.txtPWD.Text = "sql"
            Else
                If m_DataBaseType = eDataBaseType.eDB_Oracle Then
                    Me.txtUID.Text = "system"
                    Me.txtPWD.Text = "manager"
                Else
                    Me.txtUID.Text = sUID
                    Me.txtPWD.Text = sPwd
                End If
            End If
        End If

        If Not LC_Owner(sDBName, sServer, sOwner) Then Exit Function

        mFormInfo.MyP8Client = New CommLib.P8Client(m_DataBaseType)
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        sCompanyName = LC_Option("CW_SYDWMC", 0)

        ' Each year is the first four characters of an option read as a number, and a missing
        ' option becomes 0 through Val. The end year falls back from ZW_KJRQ to ZW_KJND. If either
        ' year is still 0, both are reread from ZW_QSDATE and ZW_LSCWRQ.
        iBegYear = Val(Strings.Left(LC_Option("ZW_CSNDQJ", 0), 4))
        iEndYear = Val(Strings.Left(LC_Option("ZW_KJRQ", 0), 4))

        If iEndYear = 0 Then
            iEndYear = Val(Strings.Left(LC_Option("ZW_KJND", 0), 4))
        End If

        If iBegYear = 0 Or iEndYear = 0 Then
            iBegYear = Val(Strings.Left(LC_Option("ZW_QSDATE", 0), 4))
            iEndYear = Val(Strings.Left(LC_Option("ZW_LSCWRQ", 0), 4))
        End If


        ' Kept for OnLoadPeriod, which compares the selected year against these two bounds.
        i_LastYear = iEndYear
        i_FirstYear = iBegYear

        MyBase.OnLoadYear(iBegYear, iEndYear)

        Return False

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return False

    End Function

    ''' <summary>
    ''' Builds the period list and dPeriod for mFormInfo.iBegYear, returning early when that year is
    ''' 0. Versions above 6 read LSKJQJ. Older ledgers get twelve generated months whose dates come
    ''' from xOnGetBegDate and xOnGetEndDate with the ZW_LSYJRQ day. The period ids go to the base
    ''' and the rows to dPeriod in the same order, which OnTranProcV8 relies on when it reads
    ''' dPeriod by combo box index.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0

        MyBase.OnLoadPeriod(Nothing)


        Dim iYear As Integer
        Dim lYear, CurMonth, iCurDay As Long
        Dim dtYear As DataTable

        Dim i As Integer
        Dim strSQL As String

        dtYear = New DataTable
        Dim arrData As New ArrayList


        iYear = mFormInfo.iBegYear
        lYear = iYear

        If iYear = 0 Then Exit Function

        ' IIf yields either an empty string or the year number, and the year becomes its digits
        ' when stored in the string field.
        m_strYear = IIf(iYear = Me.i_LastYear, "", iYear)

        ' Only in the ledger's first year does the start month come from an option. Characters 5
        ' and 6 of the value are the month, so a value with 03 in those places starts the list at
        ' period 03. Any other year, or an unreadable value, starts at month 1.
        If lYear = i_FirstYear Then
            If mLC_Version > 6 Then
                CurMonth = Val(Mid(LC_Option("ZW_CSNDQJ", 0), 5, 2))
            Else
                CurMonth = Val(Mid(LC_Option("ZW_QSDATE", 0), 5, 2))
            End If
        End If

        If CurMonth = 0 Then CurMonth = 1
        If iCurDay = 0 Then iCurDay = 12

        If mLC_Version > 6 Then
            strSQL = "select LSKJQJ_QJBH "

            If Me.m_DataBaseType = eDataBaseType.eDB_Oracle Then
                ' Prefixes the four-digit year to LSKJQJ_QSRQ and LSKJQJ_JSRQ. The results become
                ' the begin and end date text that OnTranProcV8 later copies into sBegDate and
                ' sEndDate.
                strSQL = strSQL & ",'" & lYear & "' || LSKJQJ_QSRQ"
                strSQL = strSQL & ",'" & lYear & "' || LSKJQJ_JSRQ"
            Else
                strSQL = strSQL & ",'" & lYear & "' + LSKJQJ_QSRQ"
                strSQL = strSQL & ",'" & lYear & "' + LSKJQJ_JSRQ"
            End If
            strSQL = strSQL & " from " + Me.fn_TBName("LSKJQJ")
            ' Periods are compared as text, so the month is padded to two digits: month 3 becomes
            ' 03, matching ids stored as two-character strings.
            strSQL = strSQL & " where LSKJQJ_QJBH >= '" & Format(CurMonth, "00") & "'"

            Me.mFormInfo.MyP8Client.CommandText = strSQL
            Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
            dtYear = Me.mFormInfo.MyP8Client.GetDataTable()

            ' If the year has no period rows, the load stops with a message and dPeriod keeps its
            ' previous contents.
            If IsNothing(dtYear) OrElse dtYear.Rows.Count = 0 Then
                MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
                Exit Function
            End If

            dPeriod = New DataTable()
            dPeriod = dtYear

            For i = 0 To dtYear.Rows.Count - 1
                arrData.Add(dtYear.Rows(i).Item(0))
            Next
        Else
            lDays = Val(LC_Option("ZW_LSYJRQ", iYear))

            dPeriod = New DataTable()
            dPeriod.Columns.Add("iMonth")
            dPeriod.Columns.Add("iBegPeriod")
            dPeriod.Columns.Add("iEndPeriod")

            ' The old layout has no period table, so months 1 to 12 are listed. Their begin and
            ' end dates are formatted as yyyyMMdd in the same column positions OnTranProcV8 reads.
            For i = 1 To 12
                arrData.Add(i)
                Dim iRow As DataRow

                iRow = dPeriod.NewRow
                iRow("iMonth") = i
                iRow("iBegPeriod") = CDate(clsComm.xOnGetBegDate(iYear, i, lDays)).ToString("yyyyMMdd")
                iRow("iEndPeriod") = CDate(clsComm.xOnGetEndDate(iYear, i, lDays)).ToString("yyyyMMdd")

                dPeriod.Rows.Add(iRow)
            Next

        End If
        MyBase.OnLoadPeriod(arrData)

        Return False

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return False

    End Function


#End Region

#Region "导出文件区"


    ''' <summary>
    ''' Writes the period file for CurYear through xExportPeriod. Like each step below, it returns
    ''' False when the export call fails or the user has stopped the run. Otherwise it advances the
    ''' progress by one step and returns True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim msg As String = ""
        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodAcct, _
            12, 0, CurYear, TranPgr, Me.mFormInfo.MyP8Client) Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Sets iMaxProjectCount to 8, the width the account, balance and voucher steps use.
    ''' OnTranProcV8 sets it too, so those steps get 8 when this step is skipped.
    ''' </summary>
    Private Function OnTranProjectTypeV8() As Boolean
        ' Errors in this step are skipped under On Error Resume Next. It lists the project
        ' categories from ZWXMLB as P plus the category code, then adds C, D and E rows. Each of
        ' those is a SELECT distinct of constants, so the letter appears once when its source
        ' table has rows and not at all when the table is empty. Version 9 or later takes
        ' departments from ZWBMZD, earlier versions from ZWBMZD_BASE.
        On Error Resume Next
        Dim msg As String = ""
        OnTranProjectTypeV8 = False
        iMaxProjectCount = 8

        '1.定义辅助核算项目类别
        msg = ""
        ' Oracle joins strings with || and the other engines with +; the same split recurs in the
        ' queries below.
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            msg = msg & " SELECT 'P'||ZWXMLB_LBBH"
        Else
            msg = msg & " SELECT 'P'+ZWXMLB_LBBH"
        End If
        msg = msg & ",ZWXMLB_LBMC"
        msg = msg & " from " + Me.fn_TBName("ZWXMLB")
        msg = msg & " union all"

        '2.定义三种辅助核算项目-往来单位、部门、个人
        If m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
            msg = msg & " SELECT distinct 'C','Customer'"
            msg = msg & " from " + Me.fn_TBName("ZWWLDW")
            msg = msg & " union all"
            If mLC_Version > 9 Or mLC_Version = 9 Then
                msg = msg & " SELECT distinct 'D','Department'"
                msg = msg & " from " + Me.fn_TBName("ZWBMZD")
            Else
                msg = msg & " SELECT distinct 'D','Department'"
                msg = msg & " from " + Me.fn_TBName("ZWBMZD_BASE")
            End If
            msg = msg & " union all"
            msg = msg & " SELECT distinct 'E','Employee'"
            msg = msg & " from " + Me.fn_TBName("ZWZGZD")
        Else
            msg = msg & " SELECT distinct 'C','Customer'"
            msg = msg & " from " + Me.fn_TBName("ZWWLDW")
            msg = msg & " union all"
            If mLC_Version > 9 Or mLC_Version = 9 Then
                msg = msg & " SELECT distinct 'D','Department'"
                msg = msg & " from " + Me.fn_TBName("ZWBMZD")
            Else
                msg = msg & " SELECT distinct 'D','Department'"
                msg = msg & " from " + Me.fn_TBName("ZWBMZD_BASE")
            End If
            msg = msg & " union all"
            msg = msg & " SELECT distinct 'E','Employee'"
            msg = msg & " from " + Me.fn_TBName("ZWZGZD")

        End If
        msg = msg & " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
            mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranProjectTypeV8 = True
    End Function

    ''' <summary>
    ''' Exports the project list as type letter, code, name, parent code, level and detail flag.
    ''' Customers (C) and employees (E) are flat rows with an empty parent, level 1 and detail 1.
    ''' Departments (D) join LSBMZD to the department table and derive their parent from ZW_BMSTRU.
    ''' Projects (P) derive their parent from ZW_ZXSTRU. Errors are skipped under On Error Resume
    ''' Next.
    ''' </summary>
    Private Function OnTranProjectV8() As Boolean
        On Error Resume Next
        Dim msg As String = ""
        OnTranProjectV8 = False

        '2.核算项目对照表

        '2.1.定义往来单位
        msg = ""
        msg = msg & " SELECT 'C'"
        msg = msg & ",ZWWLDW_DWBH"
        msg = msg & ",ZWWLDW_DWMC"
        msg = msg & ",''"
        msg = msg & ",'1'"
        msg = msg & ",1"
        msg = msg & " FROM  " + Me.fn_TBName("ZWWLDW")
        msg = msg & " union all"
        '2.2.定义部门
        msg = msg & " SELECT 'D'"
        msg = msg & ",b.LSBMZD_BMBH"

        msg = msg & ",b.LSBMZD_BMMC"
        ' xGetParentCode turns the code column and the structure option into a SQL expression for
        ' the parent code. The structure is read once, while the query is built.
        msg = msg & "," & xGetParentCode(m_DataBaseType, "b.LSBMZD_BMBH", LC_Option("ZW_BMSTRU", 0), "")

        msg = msg & ",b.LSBMZD_JS"
        msg = msg & ",z.ZWBMZD_MX"
        If mLC_Version > 9 Or mLC_Version = 9 Then
            msg = msg & " FROM  " + Me.fn_TBName("ZWBMZD", " z")
        Else
            msg = msg & " FROM  " + Me.fn_TBName("ZWBMZD_BASE", " z")
        End If
        msg = msg & "," + Me.fn_TBName("LSBMZD", "b")
        msg = msg & " where b.LSBMZD_BMBH = z.ZWBMZD_BMBH"

        '2.3.定义个人
        msg = msg & " union all"
        msg = msg & " SELECT 'E'"
        msg = msg & ",ZWZGZD_ZGBH"
        msg = msg & ",ZWZGZD_ZGXM"
        msg = msg & ",''"
        msg = msg & ",'1'"
        msg = msg & ",1"
        msg = msg & " FROM  " + Me.fn_TBName("ZWZGZD")

        msg = msg & " union all"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            msg = msg & " SELECT 'P'||ZWHSXM_LBBH"
        Else
            msg = msg & " SELECT 'P'+ZWHSXM_LBBH"
        End If
        msg = msg & ",ZWHSXM_XMBH"
        msg = msg & ",ZWHSXM_XMMC"
        msg = msg & "," & xGetParentCode(m_DataBaseType, "ZWHSXM_XMBH", LC_Option("ZW_ZXSTRU", 0), "")
        msg = msg & ",ZWHSXM_JS"
        msg = msg & ",ZWHSXM_MX"
        msg = msg & " FROM  " + Me.fn_TBName("ZWHSXM")
        msg = msg & " ORDER BY 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
            mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranProjectV8 = True
    End Function

    ''' <summary>
    ''' Exports the chart of accounts with one row per account. Each row holds the code, name,
    ''' attribute, balance direction as 1 or -1, the number of auxiliary dimensions, then eight
    ''' project-type columns. The dimension count adds 1 for each of the DWWL, GRWL and BMHS flags,
    ''' plus the account's ZWKMZX rows when ZWKMZD_ZXHS is 1. Errors are skipped under On Error
    ''' Resume Next.
    ''' </summary>
    Private Function OnTranAccountV8() As Boolean
        On Error Resume Next

        Dim i, j As Integer
        Dim msg As String = ""
        OnTranAccountV8 = False
        Dim bolUseAcctAssCode As Boolean
        bolUseAcctAssCode = False


        ' Only some ledgers have ZWKMZX_XMNM. When it is present, the ZWKMZX subqueries keep only
        ' the rows whose XMNM is *.
        bolUseAcctAssCode = fn_FieldExist("ZWKMZX", "ZWKMZX_XMNM")


        '起始科目分录
        msg = "SELECT a.ZWKMZD_KMBH"
        msg = msg & ",a.ZWKMZD_KMMC"
        msg = msg & ",a.ZWKMZD_SX"
        msg = msg & ",case when a.ZWKMZD_YEFX='1' then 1 else -1 end"
        msg = msg & ",case when a.ZWKMZD_DWWL='1' then 1 else 0 end "
        msg = msg & "+case when a.ZWKMZD_GRWL='1' then 1 else 0 end "
        msg = msg & "+case when a.ZWKMZD_BMHS='1' then 1 else 0 end "
        msg = msg & "+ ( select count(*) "
        msg = msg & " from " + Me.fn_TBName("ZWKMZX")
        msg = msg & " where ZWKMZX_KMBH= a.ZWKMZD_KMBH"

        If bolUseAcctAssCode Then
            msg = msg & " and ZWKMZX_XMNM='*'"
        End If

        msg = msg & " and a.ZWKMZD_ZXHS='1'"
        msg = msg & ") "
        msg = msg & ",case when a.ZWKMZD_DWWL='1' then 'C' else NULL end "
        msg = msg & ",case when a.ZWKMZD_GRWL='1' then 'E' else NULL end "
        msg = msg & ",case when a.ZWKMZD_BMHS='1' then 'D' else NULL end "

        Dim dt1 As New DataTable
        Dim msg1 As String = ""
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            msg1 = msg1 & " SELECT ZWXMLB_LBBH"
        Else
            msg1 = msg1 & " SELECT ZWXMLB_LBBH"
        End If

        msg1 = msg1 & " from " + Me.fn_TBName("ZWXMLB")
        mFormInfo.MyP8Client.CommandText = msg1
        dt1 = mFormInfo.MyP8Client.GetDataTable

        i = 0
        ' Adds one column per ZWXMLB category, up to five. Column i, counting from 0, holds P plus
        ' that category's code when the account has a ZWKMZX row for it at position i, and NULL
        ' otherwise.
        For i = 0 To dt1.Rows.Count - 1
            If i = 5 Then Exit For
            msg = msg & ",("
            If m_DataBaseType = eDataBaseType.eDB_Oracle Then
                msg = msg & " select 'P' || ZWKMZX_LBBH "
            Else
                msg = msg & " select 'P' + ZWKMZX_LBBH "
            End If
            msg = msg & " from " + Me.fn_TBName("ZWKMZX")
            msg = msg & " where ZWKMZX_KMBH= a.ZWKMZD_KMBH"
            msg = msg & " and ZWKMZX_XMSX= '" & i & "' and ZWKMZX_LBBH = '" & clsComm.xFormat(dt1.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"

            If bolUseAcctAssCode Then
                msg = msg & " and ZWKMZX_XMNM='*'"
            End If

            msg = msg & " and a.ZWKMZD_ZXHS='1'"

            msg = msg & ")"
        Next

        ' Pads the project columns to iMaxProjectCount. After the loop, i is the number of
        ' category columns, and C, E and D take three more, so this adds iMaxProjectCount - i - 3
        ' blanks. With 8 and two categories, j runs 0 to 2, giving 3 + 2 + 3 = 8. Five categories
        ' add nothing, and none add five blanks.
        For j = 0 To iMaxProjectCount - i - 4
            msg = msg & ",''"
        Next

        ' The parent is the account one level up whose code is a prefix of this one. Code 10102 at
        ' level 3 finds 101 at level 2 through LIKE '101%'.
        If bIsAll Then
            If m_DataBaseType = eDataBaseType.eDB_Oracle Then
                msg = msg & ",(select zwkmzd_kmbh from " + Me.fn_TBName("ZWKMZD", "z") + "  where a.zwkmzd_kmbh like z.zwkmzd_kmbh||'%' and a.zwkmzd_js=z.zwkmzd_js+1) "
            Else
                msg = msg & ",(select zwkmzd_kmbh from " + Me.fn_TBName("ZWKMZD", "z") + "  where a.zwkmzd_kmbh like z.ZWKMZD_kmbh+'%' and a.zwkmzd_js=z.zwkmzd_js+1) "
            End If

            msg = msg & ",a.zwkmzd_js"
            msg = msg & ",a.zwkmzd_mx"
        End If
        msg = msg & " FROM  " + Me.fn_TBName("ZWKMZD", "a")
        msg = msg & " Order by a.ZWKMZD_KMBH"

        If Not mExportClass.xExport_ToFile(sExportPath, IIf(bIsAll, clsExportTran.eExportFileType.iExportAccount2, clsExportTran.eExportFileType.iExportAccount), _
            mFormInfo.MyP8Client, msg, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranAccountV8 = True
    End Function

    ''' <summary>
    ''' Exports opening balances. When OnIsZZGLBal holds, it writes one row per account for each
    ''' period from BegPeriod to EndPeriod, working the opening value back from ZWKMJE. For example,
    ''' DQYE 100, JFFS 30 and DFFS 10 give 100 - 30 + 10 = 80 for direction 1 and -80 otherwise. In
    ''' the other case it sums LC_GET_BAL by account and project columns, drops zero lines and
    ''' removes the temporary source. Errors are skipped.
    ''' </summary>
    Private Function OnTranGLBalV8() As Boolean
        On Error Resume Next

        Dim msg As String = ""
        Dim i As Integer
        OnTranGLBalV8 = False

        If clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            '加载期初余额,生成临时查询语句（用于传到脚本文件中查询期初）
            For i = BegPeriod To EndPeriod
                msg = " SELECT  a.ZWKMZD_KMBH fAcctCode"
                msg = msg & "," & i 'fPeriod
                msg = msg & ",case when a.ZWKMZD_YEFX='1' "
                msg = msg & " then b.ZWKMJE_DQYE - b.ZWKMJE_JFFS + b.ZWKMJE_DFFS "
                msg = msg & " else b.ZWKMJE_JFFS - b.ZWKMJE_DQYE - b.ZWKMJE_DFFS "
                msg = msg & " end fAmt"
                msg = msg & ",0 fQty"
                msg = msg & ",b.ZWKMJE_JFFS"
                msg = msg & ",b.ZWKMJE_DFFS"
                msg = msg & ",0"
                msg = msg & ",0"
                msg = msg & " from " + Me.fn_TBName("ZWKMZD") + " a "
                msg = msg & " ," + Me.fn_TBName("ZWKMJE") + " b "
                msg = msg & " Where a.ZWKMZD_KMBH=b.ZWKMJE_KMBH "
                msg = msg & " and b.ZWKMJE_KJND='" & Format(CurYear, "0000") & "'"
                msg = msg & " and b.ZWKMJE_KJQJ='" & Format(i, "00") & "'"
                ' The first period creates the file and later periods append to it, so all periods
                ' land in one file counted as a single progress step.
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                        Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                        Me.mFormInfo.MyP8Client, msg, TranPgr, True, 1, "") Then Exit Function
                End If
            Next
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        Else
            ' Grouping and ordering both cover fAcctCode and fProj1 to fProjN, so with
            ' iMaxProjectCount 8 the select lists nine key columns before the two sums.
            msg = "select fAcctCode"
            For i = 1 To iMaxProjectCount
                msg = msg & ",fProj" & i
            Next
            msg = msg & ",sum(fAmt)"
            msg = msg & ",sum(fQty)"
            msg = msg & " from  " & LC_GET_BAL(CurYear, BegPeriod, iMaxProjectCount)
            msg = msg & " group by fAcctCode"
            For i = 1 To iMaxProjectCount
                msg = msg & ",fProj" & i
            Next
            ' Accounts whose amount and quantity both total zero are left out.
            msg = msg & " having sum(fAmt)<>0 or sum(fQty)<>0"
            msg = msg & " order by fAcctCode"
            For i = 1 To iMaxProjectCount
                msg = msg & ",fProj" & i
            Next

            '导期初余额
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                Me.mFormInfo.MyP8Client, msg, TranPgr, False, iMaxProjectCount, "") Then Exit Function
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()

            '删除临时表
            LC_DROP_BAL()

        End If

        OnTranGLBalV8 = True
    End Function

    ''' <summary>
    ''' Exports voucher lines for CurYear between BegPeriod and EndPeriod, leaving out vouchers
    ''' whose ZWPZK_ZFF is not 0. Each ZWPZFL entry is joined to its header, its voucher type and,
    ''' through LC_GET_FZYS, its auxiliary rows, so an entry with several auxiliary rows yields
    ''' several lines. Errors are skipped under On Error Resume Next.
    ''' </summary>
    Private Function OnTranGLVoucherV8() As Boolean
        On Error Resume Next
        Dim i As Integer
        Dim msg As String = ""
        OnTranGLVoucherV8 = False


        msg = "SELECT p.ZWPZK_PZNM"
        msg = msg & "," & LC_Date("p.ZWPZK_PZRQ")
        msg = msg & ",p.ZWPZK_KJQJ"
        msg = msg & ",t.ZWPZLX_LXMC"
        ' The voucher number is the four characters of ZWPZK_PZBH that follow the type prefix.
        ' With a two-character ZWPZLX_PZZ, the substring starts at position 3.
        msg = msg & "," & xSQL_SubString(m_DataBaseType, "p.ZWPZK_PZBH", xSQL_Len(m_DataBaseType, "t.ZWPZLX_PZZ") & " + 1", 4)
        msg = msg & ",p.ZWPZK_FJZS"
        msg = msg & ",f.ZWPZFL_KMBH"
        msg = msg & ",y.ZWFZYS_DWBH"
        msg = msg & ",y.ZWFZYS_ZGBH"
        msg = msg & ",y.ZWFZYS_BMBH"

        For i = 1 To 5
            msg = msg & ",y.ZWHSXM_XMBH" & i
        Next
        msg = msg & ",f.ZWPZFL_ZY"
        ' ZWPZFL_JZFX 1 fills the first amount column and 2 the second. The auxiliary row's amount
        ' is used when a row exists, otherwise the entry's own amount; the two quantity columns
        ' follow the same rule.
        msg = msg & "," & xSQL_Case(m_DataBaseType, New String() {"f.ZWPZFL_JZFX = '1'", xSQL_Case(m_DataBaseType, New String() {"y.ZWFZYS_YSBH is null", "f.ZWPZFL_JE", "y.ZWFZYS_JE"}), "0"})
        msg = msg & "," & xSQL_Case(m_DataBaseType, New String() {"f.ZWPZFL_JZFX = '2'", xSQL_Case(m_DataBaseType, New String() {"y.ZWFZYS_YSBH is null", "f.ZWPZFL_JE", "y.ZWFZYS_JE"}), "0"})
        msg = msg & "," & xSQL_Case(m_DataBaseType, New String() {"f.ZWPZFL_JZFX = '1'", xSQL_Case(m_DataBaseType, New String() {"y.ZWFZYS_YSBH is null", "f.ZWPZFL_SL", "y.ZWFZYS_SL"}), "0"})
        msg = msg & "," & xSQL_Case(m_DataBaseType, New String() {"f.ZWPZFL_JZFX = '2'", xSQL_Case(m_DataBaseType, New String() {"y.ZWFZYS_YSBH is null", "f.ZWPZFL_SL", "y.ZWFZYS_SL"}), "0"})
        msg = msg & ",p.ZWPZK_ZDR "
        msg = msg & ",f.ZWPZFL_FLBH"
        msg = msg & ",y.ZWFZYS_YSBH"

        msg = msg & " FROM " + Me.fn_TBName("ZWPZFL", "f")
        msg = msg & " left join " + Me.fn_TBName("ZWPZK", "p")
        msg = msg & " on p.ZWPZK_PZNM=f.ZWPZFL_PZNM"
        msg = msg & " left join " + Me.fn_TBName("ZWPZLX", "t")
        msg = msg & " on p.ZWPZK_LXBH=t.ZWPZLX_LXBH"

        msg = msg & " left join " & LC_GET_FZYS("y")
        msg = msg & " on f.ZWPZFL_PZNM=y.ZWFZYS_PZNM and f.ZWPZFL_FLNM=y.ZWFZYS_FLNM"

        msg = msg & " where p.ZWPZK_KJND='" & Format(CurYear, "0000") & "' "
        msg = msg & " and p.ZWPZK_KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        msg = msg & " and p.ZWPZK_ZFF='0'"

        '增加科目方向，去掉汇总
        msg = msg & " Order by p.ZWPZK_PZNM,f.ZWPZFL_FLBH,y.ZWFZYS_YSBH"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        '删除临时表
        LC_DROP_FZYS()

        OnTranGLVoucherV8 = True
    End Function

    ''' <summary>
    ''' Exports LSWLLB category codes and names, ordered by code, as the ICCate file.
    ''' </summary>
    Private Function OnTranICCate() As Boolean
        Dim msg As String = ""
        OnTranICCate = False

        msg = "SELECT LSWLLB_LBBH"
        msg = msg & ",LSWLLB_LBMC"
        msg = msg & " FROM " + fn_TBName("LSWLLB")
        msg = msg & " Order by LSWLLB_LBBH"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICCate, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranICCate = True
    End Function

    ''' <summary>
    ''' Exports four fixed types coded 1 to 4. Each SELECT of constants needs from dual on Oracle
    ''' and has no FROM on the other engines.
    ''' </summary>
    Private Function OnTranICType() As Boolean
        Dim msg As String = ""
        OnTranICType = False

        msg = "SELECT '1' fCode,'原材料' fName" & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " UNION ALL SELECT '2','半成品'" & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " UNION ALL SELECT '3','产成品'" & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " UNION ALL SELECT '4','劳务费用'" & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICType, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranICType = True
    End Function


    ''' <summary>
    ''' Exports LSWLZD items with their unit name. The inner join to JSJLDW leaves out items whose
    ''' unit code has no match.
    ''' </summary>
    Private Function OnTranICItem() As Boolean
        Dim msg As String = ""
        OnTranICItem = False

        msg = "SELECT w.LSWLZD_WLBH"
        msg = msg & ",w.LSWLZD_WLMC"
        msg = msg & ",w.LSWLZD_LBBH"
        msg = msg & ",w.LSWLZD_WLXZ"
        msg = msg & ",w.LSWLZD_GGXH"
        msg = msg & ",j.JSJLDW_DWMC"
        msg = msg & ",w.LSWLZD_JHDJ"
        msg = msg & ",0"
        msg = msg & ",0"
        ' Maps LSWLZD_JJFF to the exported codes: 6 to 1, 2 to 2, 1 to 3, 3 to 4, 4 to 5, 5 to 6,
        ' and any other value to 2.
        msg = msg & ",case "
        msg = msg & " when w.LSWLZD_JJFF = '6' then 1"
        msg = msg & " when w.LSWLZD_JJFF = '2' then 2"
        msg = msg & " when w.LSWLZD_JJFF = '1' then 3 "
        msg = msg & " when w.LSWLZD_JJFF = '3' then 4"
        msg = msg & " when w.LSWLZD_JJFF = '4' then 5"
        msg = msg & " when w.LSWLZD_JJFF = '5' then 6"
        msg = msg & " else 2 end"
        msg = msg & " FROM " + fn_TBName("LSWLZD") + " w"
        msg = msg & "," + fn_TBName("JSJLDW") + " j"
        msg = msg & " Where j.JSJLDW_DWDM = w.LSWLZD_JLDW"
        msg = msg & " Order by w.LSWLZD_WLBH"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICItem, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranICItem = True
    End Function

    ''' <summary>
    ''' Exports stocks with LSCKZD_MX = 1, naming each as code-name, so code 01 with name N shows as
    ''' 01-N.
    ''' </summary>
    Private Function OnTranICStock() As Boolean
        Dim msg As String = ""
        OnTranICStock = False

        msg = "SELECT LSCKZD_CKBH"
        If Me.m_DataBaseType = eDataBaseType.eDB_Oracle Then
            msg = msg & ",LSCKZD_CKBH || '-' || LSCKZD_CKMC"
        Else
            msg = msg & ",LSCKZD_CKBH + '-' + LSCKZD_CKMC"
        End If
        msg = msg & " FROM " + fn_TBName("LSCKZD")
        msg = msg & " Where LSCKZD_MX=1"
        msg = msg & " Order by LSCKZD_CKBH "

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICStock, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranICStock = True
    End Function

    ''' <summary>
    ''' Exports ten fixed business types. Codes F to J carry fInvTypeID 0 and codes N to R carry 1,
    ''' and Oracle again needs from dual on each constant SELECT.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean
        Dim msg As String = ""
        OnTranICBussType = False

        msg = "SELECT 'F' fCode, '金额调整单' fName, 0 fInvTypeID " & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " UNION ALL SELECT 'G','采购入库单',0" & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " UNION ALL SELECT 'H','盘盈入库单',0" & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " UNION ALL SELECT 'I','其他入库单',0" & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " UNION ALL SELECT 'J','生产入库单',0" & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " UNION ALL SELECT 'N','销售出库单',1" & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " UNION ALL SELECT 'O','生产领料单',1" & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " UNION ALL SELECT 'P','盘亏出库单',1" & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " UNION ALL SELECT 'Q','其他出库单',1" & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " UNION ALL SELECT 'R','金额调整单',1" & IIf(Me.m_DataBaseType = eDataBaseType.eDB_Oracle, " from dual", "")
        msg = msg & " Order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBussType, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranICBussType = True
    End Function

    ''' <summary>
    ''' Exports KCCKYE balances per period and item, summed over stocks. The opening figures are the
    ''' period's closing values with its JF movement removed and DF movement added back: closing
    ''' quantity 50, JFSL 20 and DFSL 5 give 50 - 20 + 5 = 35. KCCYYE joins on year, period, stock
    ''' and item, and SUM ignores the NULLs from rows without a match.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim msg As String = ""
        OnTranICBal = False

        '无年初成本余额数据
        msg = "SELECT k.KCCKYE_KJQJ"
        msg = msg & ",k.KCCKYE_WLBH"
        msg = msg & ",sum(k.KCCKYE_SLYE-k.KCCKYE_JFSL+k.KCCKYE_DFSL)"
        msg = msg & ",sum(k.KCCKYE_JEYE-k.KCCKYE_JFJE+k.KCCKYE_DFJE)"
        msg = msg & ",sum(k.KCCKYE_JSLJ)"
        msg = msg & ",sum(k.KCCKYE_JFLJ)"
        msg = msg & ",sum(k.KCCKYE_DSLJ)"
        msg = msg & ",sum(k.KCCKYE_DFLJ)"
        msg = msg & ",sum(k.KCCKYE_JFSL)"
        msg = msg & ",sum(k.KCCKYE_JFJE)"
        msg = msg & ",sum(k.KCCKYE_DFSL)"
        msg = msg & ",sum(k.KCCKYE_DFJE)"
        msg = msg & ",sum(k.KCCKYE_SLYE)"
        msg = msg & ",sum(k.KCCKYE_JEYE)"
        msg = msg & ",sum(c.KCCYYE_JEYE-c.KCCYYE_JFJE+c.KCCYYE_DFJE)"
        msg = msg & ",sum(c.KCCYYE_JFLJ)"
        msg = msg & ",sum(c.KCCYYE_DFLJ)"
        msg = msg & ",sum(c.KCCYYE_JFJE)"
        msg = msg & ",sum(c.KCCYYE_DFJE)"
        msg = msg & ",sum(c.KCCYYE_JEYE)"

        msg = msg & " FROM " + fn_TBName("KCCKYE") + " k "
        msg = msg & " left join " + fn_TBName("KCCYYE") + " c on k.KCCKYE_KJND=c.KCCYYE_KJND and k.KCCKYE_KJQJ = c.KCCYYE_KJQJ and k.KCCKYE_CKBH = c.KCCYYE_CKBH and k.KCCKYE_WLBH = c.KCCYYE_WLBH"

        msg = msg & " Where k.KCCKYE_KJND = '" & CurYear & "'"
        msg = msg & " And k.KCCKYE_KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"


        msg = msg & " GROUP BY k.KCCKYE_KJQJ,k.KCCKYE_WLBH "

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBal, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranICBal = True
    End Function

    ''' <summary>
    ''' Exports inbound and outbound lines dated between sBegDate and sEndDate as one union of
    ''' sixteen columns. The output is ordered by document type, document number, date and line
    ''' number. Inbound lines carry KCRKD2_JHDJ and KCRKD2_JHJE and take the partner name from
    ''' ZWWLDW. Outbound lines have zeros there and their own KCCKD1_DWMC.
    ''' </summary>
    Private Function OnTranICList() As Boolean
        Dim msg As String = ""
        OnTranICList = False

        msg = "SELECT NULL"

        msg = msg & ",m.KCRKD1_PJLX"
        msg = msg & ",m.KCRKD1_SJDH"
        msg = msg & "," & LC_Date("m.KCRKD1_DJRQ")

        msg = msg & ",m.KCRKD1_CKBH"
        msg = msg & ",''"
        msg = msg & ",c.ZWWLDW_DWMC"

        msg = msg & ",b.KCRKD2_WLBH"
        msg = msg & ",b.KCRKD2_DJ"
        msg = msg & ",b.KCRKD2_SSSL"
        msg = msg & ",b.KCRKD2_JE"
        msg = msg & ",b.KCRKD2_JHDJ"
        msg = msg & ",b.KCRKD2_JHJE"
        msg = msg & ",m.KCRKD1_BZ"
        msg = msg & ",m.KCRKD1_LRXM"
        msg = msg & ",b.KCRKD2_FLBH"
        msg = msg & " FROM " + fn_TBName("KCRKD2") + " b "
        msg = msg & " left join " + fn_TBName("KCRKD1") + " m on m.KCRKD1_PJLX=b.KCRKD2_PJLX and m.KCRKD1_LSBH=b.KCRKD2_LSBH"
        msg = msg & " left join " + fn_TBName("ZWWLDW") + " c on m.KCRKD1_DWBH=c.ZWWLDW_DWBH"
        msg = msg & " Where 1=1"
        msg = msg & " and (m.KCRKD1_DJRQ BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"

        msg = msg & " Union ALL"

        msg = msg & " SELECT NULL"

        msg = msg & ",m.KCCKD1_PJLX"
        msg = msg & ",m.KCCKD1_SJDH"
        msg = msg & "," & LC_Date("m.KCCKD1_DJRQ")

        msg = msg & ",m.KCCKD1_CKBH"
        msg = msg & ",''"
        msg = msg & ",m.KCCKD1_DWMC"

        msg = msg & ",b.KCCKD2_WLBH"
        msg = msg & ",b.KCCKD2_DJ"
        msg = msg & ",b.KCCKD2_SL"
        msg = msg & ",b.KCCKD2_JE"
        msg = msg & ",0"
        msg = msg & ",0"
        msg = msg & ",m.KCCKD1_BZ"
        msg = msg & ",m.KCCKD1_LRXM"
        msg = msg & ",b.KCCKD2_FLBH"
        msg = msg & " FROM " + fn_TBName("KCCKD1") + " m "
        msg = msg & ", " + fn_TBName("KCCKD2") + " b "
        msg = msg & " Where m.KCCKD1_PJLX=b.KCCKD2_PJLX"
        msg = msg & " And   m.KCCKD1_LSBH=b.KCCKD2_LSBH"
        msg = msg & " and  (m.KCCKD1_DJRQ BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"

        msg = msg & " ORDER BY 2,3,4,16"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICList, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()


        OnTranICList = True
    End Function

    ''' <summary>
    ''' For versions below 10, exports CGFP lines dated between sBegDate and sEndDate. The inner
    ''' joins to item, unit, currency, CGFPLB and partner drop lines lacking any of those matches.
    ''' Lines are ordered by date, serial and line number.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean
        Dim msg As String = ""
        OnTranIC_Buy = False

        If mLC_Version >= 10 Then
        Else
            msg = ""
            msg = "SELECT NULL"
            msg = msg & "," & LC_Date("m.CGFP1_DJRQ")
            msg = msg & ",p.CGFPLB_LBMC"
            msg = msg & ",m.CGFP1_LSBH"
            msg = msg & ",m.CGFP1_SJDH"
            msg = msg & ",d.ZWWLDW_DWMC"
            msg = msg & ",c.LSWBZD_BM"
            msg = msg & ",m.CGFP1_HL"
            msg = msg & ",b.CGFP2_WLBH"
            msg = msg & ",b.CGFP2_SL"
            msg = msg & ",u.JSJLDW_DWMC"
            msg = msg & ",b.CGFP2_HSDJ"
            msg = msg & ",b.CGFP2_YBHSJE"
            msg = msg & ",1"
            msg = msg & ",b.CGFP2_JXSL"
            msg = msg & ",b.CGFP2_YBJXSE"
            msg = msg & ",m.CGFP1_BZ"
            msg = msg & ",''"
            msg = msg & ",m.CGFP1_LRXM"
            msg = msg & " FROM " + fn_TBName("CGFP1") + " m"
            msg = msg & "," + fn_TBName("CGFP2") + " b"
            msg = msg & "," + fn_TBName("LSWLZD") + " i"
            msg = msg & "," + fn_TBName("JSJLDW") + " u"
            msg = msg & "," + fn_TBName("LSWBZD") + " c"
            msg = msg & "," + fn_TBName("CGFPLB") + " p"
            msg = msg & "," + fn_TBName("ZWWLDW") + " d"
            msg = msg & " where m.CGFP1_LSBH=b.CGFP2_LSBH"
            msg = msg & " and b.CGFP2_WLBH=i.LSWLZD_WLBH"
            msg = msg & " and i.LSWLZD_JLDW=u.JSJLDW_DWDM"
            msg = msg & " and m.CGFP1_WBBH=c.LSWBZD_WBBH"
            msg = msg & " and m.CGFP1_LBBH=p.CGFPLB_LBBH"
            msg = msg & " and m.CGFP1_DWBH=d.ZWWLDW_DWBH"
            msg = msg & " and (m.CGFP1_DJRQ BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"


            msg = msg & " Order by m.CGFP1_DJRQ, m.CGFP1_LSBH,b.CGFP2_FLH"
        End If
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Buy, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranIC_Buy = True
    End Function

    ''' <summary>
    ''' For versions below 10, exports XSFP lines dated between sBegDate and sEndDate, leaving out
    ''' invoices whose XSFP_ZFBZ is not 0. The inner joins to item, unit, currency and XSFPZL drop
    ''' unmatched lines, and the partner name comes from the invoice row itself.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean
        Dim msg As String = ""
        OnTranIC_Sale = False


        If mLC_Version >= 10 Then

        Else

            msg = ""
            msg = "SELECT NULL"
            msg = msg & "," & LC_Date("m.XSFP_ZDRQ")
            msg = msg & ",p.XSFPZL_ZLMC"
            msg = msg & ",m.XSFP_FPLS"
            msg = msg & ",m.XSFP_FPBH"
            msg = msg & ",m.XSFP_DWMC"
            msg = msg & ",c.LSWBZD_BM"
            msg = msg & ",m.XSFP_HL"
            msg = msg & ",b.XSFPMX_WLBH"
            msg = msg & ",b.XSFPMX_ZSL"
            msg = msg & ",u.JSJLDW_DWMC"
            msg = msg & ",b.XSFPMX_ZHSJ"
            msg = msg & ",b.XSFPMX_YHSE"
            msg = msg & ",1"
            msg = msg & ",b.XSFPMX_SL"
            msg = msg & ",b.XSFPMX_SE"
            msg = msg & ",m.XSFP_BZ"
            msg = msg & ",m.XSFP_YLSH"
            msg = msg & ",m.XSFP_ZDXM"
            msg = msg & " FROM " + fn_TBName("XSFP") + " m"
            msg = msg & "," + fn_TBName("XSFPMX") + " b"
            msg = msg & "," + fn_TBName("LSWLZD") + " i"
            msg = msg & "," + fn_TBName("JSJLDW") + " u"
            msg = msg & "," + fn_TBName("LSWBZD") + " c"
            msg = msg & "," + fn_TBName("XSFPZL") + " p"
            msg = msg & " where m.XSFP_FPLS=b.XSFPMX_FPLS"
            msg = msg & " and b.XSFPMX_WLBH=i.LSWLZD_WLBH"
            msg = msg & " and i.LSWLZD_JLDW=u.JSJLDW_DWDM"
            msg = msg & " and m.XSFP_WBBH=c.LSWBZD_WBBH"
            msg = msg & " and m.XSFP_ZLBH=p.XSFPZL_ZLBH"

            msg = msg & " and (m.XSFP_ZDRQ BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
            msg = msg & " and m.XSFP_ZFBZ='0'"

            msg = msg & " Order by m.XSFP_ZDRQ, m.XSFP_FPLS,b.XSFPMX_FPFL"
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Sale, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranIC_Sale = True
    End Function

    ''' <summary>
    ''' Exports wage rows only when GZJGZD_BAK has a GZJGZD_DYLM column. Each distinct DYLM value of
    ''' items whose GZJGZD_DISP is above '200' as text names a column, and a CASE picks that column
    ''' per row. For example, values A1 and A2 give case GZJGZD_DYLM when 'A1' then A1 when 'A2'
    ''' then A2 else 0 end. Both tables are limited to dates between sBegDate and sEndDate.
    ''' </summary>
    Private Function OnTranWage() As Boolean
        Dim msg As String = ""
        ' A separate client on m_sConn runs the DYLM lookup, leaving the shared MyP8Client
        ' untouched.
        Dim cmd As New P8Client(m_DataBaseType)
        OnTranWage = False

        '扩展工资字段
        Dim strGzjgzdField As String
        If fn_Check(Me.fn_TBName("GZJGZD_BAK"), "GZJGZD_DYLM") Then
            msg = "select distinct GZJGZD_DYLM"
            msg = msg & " from " + fn_TBName("GZJGZD_BAK")
            msg = msg & " where GZJGZD_DISP>'200'"
            cmd.ConnectionString = m_sConn
            cmd.CommandText = msg
            Dim arr As ArrayList
            Dim i As Integer
            arr = cmd.GetValues
            If arr.Count <> 0 Then
                strGzjgzdField = "case GZJGZD_DYLM "
                For i = 0 To arr.Count - 1
                    strGzjgzdField = strGzjgzdField & " when '" & clsComm.xFormat(arr(i), clsComm.iDataFormat.iString, Nothing, 0) & "' then " & clsComm.xFormat(arr(i), clsComm.iDataFormat.iString, Nothing, 0)
                Next
                strGzjgzdField = strGzjgzdField & " else 0 end"
            Else
                strGzjgzdField = "0"
            End If

            ' The month is taken from characters 5 and 6 of GZBASE_DATE.
            msg = "select " & xSQL_SubString(m_DataBaseType, "d.GZBASE_DATE", 5, 2)
            msg = msg & ",d.GZBASE_YGBH"
            msg = msg & ",d.GZBASE_YGXM"
            ' Rows with GZBASE_WJRY = 1 are labelled foreign staff, and all others Chinese-side
            ' staff.
            msg = msg & ",case when d.GZBASE_WJRY = '1' then '外籍人员' else '中方人员' end"
            msg = msg & ",l.GZLBZD_DKBZ"
            msg = msg & ",x.GZJGZD_XMMC"

            msg = msg & "," & strGzjgzdField
            msg = msg & " from " + fn_TBName("GZBASE_BAK") + " d"
            msg = msg & " ," + fn_TBName("GZJGZD_BAK") + " x"
            msg = msg & " ," + fn_TBName("GZLBZD") + " l"
            msg = msg & " where l.GZLBZD_LBBH = x.GZJGZD_LBBH"
            msg = msg & " and l.GZLBZD_LBBH = d.GZBASE_LBBH"
            msg = msg & " and d.GZBASE_DATE = x.GZJGZD_DATE"
            msg = msg & " and x.GZJGZD_DISP>'200'"

            msg = msg & " and d.GZBASE_DATE between '" & sBegDate & "' and '" & sEndDate & "'"
            msg = msg & " and x.GZJGZD_DATE between '" & sBegDate & "' and '" & sEndDate & "'"
            msg = msg & " order by 1,2,3,4,5, x.GZJGZD_DISP"
        Else
            msg = ""
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportWage, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()


        OnTranWage = True
    End Function

    ''' <summary>
    ''' Exports GDZCLB categories with the parent code derived from the GD_LBSTRU structure, plus
    ''' level and detail flag.
    ''' </summary>
    Private Function OnTranFA_Cate() As Boolean
        Dim msg As String = ""
        Dim sFlStru As String
        OnTranFA_Cate = False

        sFlStru = LC_Option("GD_LBSTRU", 0)
        msg = "select m.GDZCLB_LBBH"
        msg = msg & ",m.GDZCLB_LBMC"
        msg = msg & "," & xGetParentCode(m_DataBaseType, "m.GDZCLB_LBBH", sFlStru, "")
        msg = msg & ",m.GDZCLB_JS"
        msg = msg & ",m.GDZCLB_MX"
        msg = msg & " from " + fn_TBName("GDZCLB") + " m"
        msg = msg & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Cate, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranFA_Cate = True
    End Function

    ''' <summary>
    ''' Exports GDZCZY cards joined to GDZJFF through GDZCZY_ZJBH to take GDZJFF_ZJMC. GDZCZY_SYNX
    ''' is multiplied by 12, so 5 gives 60, and GDZCZY_JCZL is divided by 100, so 4 gives 0.04.
    ''' </summary>
    Private Function OnTranFA_Card() As Boolean
        Dim msg As String = ""
        OnTranFA_Card = False

        msg = "select c.GDZCZY_LBBH"
        msg = msg & ",c.GDZCZY_ZCNM"
        msg = msg & ",c.GDZCZY_ZCBH"
        msg = msg & ",c.GDZCZY_ZCMC"
        msg = msg & ",''"
        msg = msg & ",''"
        msg = msg & ",c.GDZCZY_ZCSL"
        msg = msg & "," & LC_Date("c.GDZCZY_RZRQ")
        msg = msg & ",z.GDZJFF_ZJMC"
        msg = msg & ",c.GDZCZY_SYNX*12"
        msg = msg & ",c.GDZCZY_ZCYZ"
        msg = msg & ",c.GDZCZY_LJZJ"
        msg = msg & ",c.GDZCZY_JCZL/100"

        msg = msg & " from " + fn_TBName("GDZCZY") + " c"
        msg = msg & "," + fn_TBName("GDZJFF") + " z"

        msg = msg & " Where c.GDZCZY_ZJBH=z.GDZJFF_ZJBH"
        msg = msg & " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Card, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranFA_Card = True
    End Function

    ''' <summary>
    ''' Exports GDZCMX rows for BegPeriod to EndPeriod, comparing the period as two-digit text.
    ''' </summary>
    Private Function OnTranFA_Depreciation() As Boolean
        Dim msg As String = ""
        OnTranFA_Depreciation = False

        msg = "select GDZCMX_KJQJ"
        msg = msg & ",''"
        msg = msg & ",GDZCMX_ZCNM"
        msg = msg & ",GDZCMX_QCYZ"
        msg = msg & ",GDZCMX_YZJL"
        msg = msg & ",GDZCMX_YZJE"
        msg = msg & ",''"
        msg = msg & ",''"
        msg = msg & " from " + fn_TBName("GDZCMX")
        msg = msg & " Where GDZCMX_KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        msg = msg & " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Depreciation, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranFA_Depreciation = True
    End Function

#End Region


    ''' <summary>
    ''' Sets iMaxProjectCount to 4 and exports the older project types. C, E and D come from LSWLDW,
    ''' LSZGZD and LSDWZD, with English labels on Anywhere and Chinese labels elsewhere. P plus each
    ''' category code follows from LSHSFL.
    ''' </summary>
    Private Function OnTranProjectTypeV5() As Boolean
        Dim msg As String = ""
        OnTranProjectTypeV5 = False
        iMaxProjectCount = 4

        msg = ""
        If m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
            msg = msg & " SELECT distinct 'C','Customer'"
            msg = msg & " from " + Me.fn_TBName("LSWLDW")
            msg = msg & " union all"
            msg = msg & " SELECT distinct 'E','Employee'"
            msg = msg & " from " + Me.fn_TBName("LSZGZD")
            msg = msg & " union all"
            msg = msg & " SELECT distinct 'D','Department'"
            msg = msg & " from " + Me.fn_TBName("LSDWZD")
        Else
            msg = msg & " SELECT distinct 'C','往来核算'"
            msg = msg & " from " + Me.fn_TBName("LSWLDW")
            msg = msg & " union all"
            msg = msg & " SELECT distinct 'E','个人核算'"
            msg = msg & " from " + Me.fn_TBName("LSZGZD")
            msg = msg & " union all"
            msg = msg & " SELECT distinct 'D','部门核算'"
            msg = msg & " from " + Me.fn_TBName("LSDWZD")
        End If

        msg = msg & " union all"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            msg = msg & " SELECT 'P'||F_FLBH"
        Else
            msg = msg & " SELECT 'P'+F_FLBH"
        End If
        msg = msg & ",F_FLMC"
        msg = msg & " from " + Me.fn_TBName("LSHSFL")
        msg = msg & " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranProjectTypeV5 = True
    End Function

    ''' <summary>
    ''' Exports the older project list. Customers, employees and departments are flat rows with an
    ''' empty parent, level 1 and detail 1. LSHSZD items are cut to their level's length by LC_DM_V5
    ''' and given a parent by LC_PDM_V5, both driven by the ZW_HSSTRU structure for CurYear.
    ''' </summary>
    Private Function OnTranProjectV5() As Boolean
        Dim msg As String = ""
        OnTranProjectV5 = False

        msg = ""
        msg = msg & " SELECT 'C'"
        msg = msg & ",F_DWBH"
        msg = msg & ",F_DWMC"
        msg = msg & ",''"
        msg = msg & ",'1'"
        msg = msg & ",1"

        msg = msg & " FROM  " + fn_TBName("LSWLDW")

        msg = msg & " union all"
        msg = msg & " SELECT 'E'"
        msg = msg & ",F_ZGBH"
        msg = msg & ",F_NAME"
        msg = msg & ",''"
        msg = msg & ",'1'"
        msg = msg & ",1"
        msg = msg & " from " + fn_TBName("LSZGZD")

        msg = msg & " union all"
        msg = msg & " SELECT 'D'"
        msg = msg & ",F_DWBH"
        msg = msg & ",F_DWMC"
        msg = msg & ",''"
        msg = msg & ",'1'"
        msg = msg & ",1"
        msg = msg & " from " + fn_TBName("LSDWZD")

        msg = msg & " union all"
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            msg = msg & " SELECT 'P'||F_FLBH"
        Else
            msg = msg & " SELECT 'P'+F_FLBH"
        End If

        msg = msg & "," & LC_DM_V5("F_HSBH", "F_HSJS", LC_Option("ZW_HSSTRU", CurYear))

        msg = msg & ",F_HSMC"
        msg = msg & "," & LC_PDM_V5("F_HSBH", "F_HSJS", LC_Option("ZW_HSSTRU", CurYear))
        msg = msg & ",F_HSJS"
        msg = msg & ",F_MX"
        msg = msg & " FROM  " + fn_TBName("LSHSZD")
        msg = msg & " ORDER BY 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranProjectV5 = True
    End Function

    ''' <summary>
    ''' Exports the older chart of accounts. The code is cut to its level's length by LC_DM_V5, and
    ''' the direction is 1 for F_KMSX 01 or 04 and -1 otherwise. The dimension count reads NULL
    ''' flags as 0 through xSQL_IsNull and adds 1 when F_FLBH is set. The last column is P plus
    ''' F_FLBH for accounts that have a category.
    ''' </summary>
    Private Function OnTranAccountV5() As Boolean
        Dim msg As String = ""
        OnTranAccountV5 = False

        msg = "SELECT " & LC_DM_V5("F_KMBH", "F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
        msg = msg & ",F_KMMC"
        msg = msg & ",F_KMSX"
        msg = msg & ",case when F_KMSX='01' or F_KMSX='04' then 1 else -1 end"
        msg = msg & "," & xSQL_IsNull(m_DataBaseType, "F_DW", "0")
        msg = msg & "+" & xSQL_IsNull(m_DataBaseType, "F_GR", "0")
        msg = msg & "+" & xSQL_IsNull(m_DataBaseType, "F_GR", "0")
        msg = msg & "+case when F_FLBH<>'' then 1 else 0 end "
        msg = msg & ",case when F_DW=1 then 'C' else NULL end "
        msg = msg & ",case when F_GR=1 then 'E' else NULL end "
        msg = msg & ",case when F_GR=1 then 'D' else NULL end "
        msg = msg & ",case when F_FLBH<> '' then "
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            msg = msg & " 'P'||F_FLBH"
        Else
            msg = msg & " 'P'+F_FLBH"
        End If
        msg = msg & " else NULL end"
        msg = msg & " FROM  " + fn_TBName("LSKMZD")
        msg = msg & " Order by F_KMBH"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranAccountV5 = True
    End Function

    ''' <summary>
    ''' Exports opening balances for the older layout. When OnIsZZGLBal holds, each period from
    ''' BegPeriod to EndPeriod gets the previous month's balance times the account's sign: period 1
    ''' reads F_SNJZ and period 4 reads F_YE03. Quantities come from LSKMSL, followed by the
    ''' period's movements. Otherwise one union covers accounts, customers, employees and projects
    ''' at BegPeriod, each row carrying four project columns.
    ''' </summary>
    Private Function OnTranGLBalV5() As Boolean
        Dim i As Integer
        Dim msg As String = ""
        OnTranGLBalV5 = False

        If clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            '加载期初余额
            For i = BegPeriod To EndPeriod

                msg = "SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
                msg = msg & "," & i
                If i = 1 Then
                    msg = msg & ",b.F_SNJZ "
                Else
                    msg = msg & ",b.F_YE" & Format(i - 1, "00")
                End If
                msg = msg & " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"

                If i = 1 Then
                    msg = msg & ",s.F_SNSL "
                Else
                    msg = msg & ",s.F_SL" & Format(i - 1, "00")
                End If
                msg = msg & " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"

                msg = msg & ",b.F_jf" & Format(i, "00")
                msg = msg & ",b.F_df" & Format(i, "00")

                msg = msg & ",s.F_js" & Format(i, "00")
                msg = msg & ",s.F_ds" & Format(i, "00")
                msg = msg & " FROM  " + fn_TBName("LSKMZD") + " b"
                msg = msg & ", " + fn_TBName("LSKMSL") + " s"
                ' LSKMSL is outer-joined so that accounts without quantity rows still appear.
                ' Oracle marks the outer join with (+), the other engines with *=.
                If m_DataBaseType = eDataBaseType.eDB_Oracle Then
                    msg = msg & " where b.F_KMBH = s.F_KMBH(+)"
                Else
                    msg = msg & " where b.F_KMBH *= s.F_KMBH"
                End If

                msg = msg & " order by 1,2"

                ' As in the V8 balance step, the first period creates the file and the rest append
                ' to it.
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                        Me.mFormInfo.MyP8Client, msg, TranPgr, False, 1, "") Then Exit Function
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                        Me.mFormInfo.MyP8Client, msg, TranPgr, True, 1, "") Then Exit Function
                End If
            Next
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()

        Else
            '科目余额
            msg = "SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            msg = msg & ",''"
            msg = msg & ",''"
            msg = msg & ",''"
            msg = msg & ",''"

            ' The opening value for BegPeriod is the balance column of the month before, and
            ' BegPeriod 1 uses F_SNJZ.
            If BegPeriod = 1 Then
                msg = msg & ",b.F_SNJZ "
            Else
                msg = msg & ",b.F_YE" & Format(BegPeriod - 1, "00")
            End If
            msg = msg & " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"

            If BegPeriod = 1 Then
                msg = msg & ",s.F_SNSL "
            Else
                msg = msg & ",s.F_SL" & Format(BegPeriod - 1, "00")
            End If
            msg = msg & " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"
            msg = msg & " FROM  " + fn_TBName("LSKMZD") + " b"
            msg = msg & ", " + fn_TBName("LSKMSL") + " s"
            If m_DataBaseType = eDataBaseType.eDB_Oracle Then
                msg = msg & " where b.F_KMBH = s.F_KMBH(+)"
            Else
                msg = msg & " where b.F_KMBH *= s.F_KMBH"
            End If

            '往来单位余额
            msg = msg & vbCrLf & " UNION ALL " & vbCrLf
            msg = msg & " SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            msg = msg & ",a.F_DWBH"
            msg = msg & ",''"
            msg = msg & ",''"
            msg = msg & ",''"

            If BegPeriod = 1 Then
                msg = msg & ",a.F_SNJZ"
            Else
                msg = msg & ",a.F_YE" & Format(BegPeriod - 1, "00")
            End If
            msg = msg & " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"

            If BegPeriod = 1 Then
                msg = msg & ",s.F_SNSL "
            Else
                msg = msg & ",s.F_SL" & Format(BegPeriod - 1, "00")
            End If
            msg = msg & " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"
            msg = msg & " From " + fn_TBName("LSKMZD") + " b"
            msg = msg & ", " + fn_TBName("LSWLJE") + " a"
            msg = msg & ", " + fn_TBName("LSWLSL") + " s"
            ' Customer balances are read only for accounts with F_DW = 1, and the customer code
            ' fills the first project column.
            msg = msg & " where b.F_DW=1"
            msg = msg & " and a.F_KMBH = b.F_KMBH"
            '增加数量单位的解决方法
            If m_DataBaseType = eDataBaseType.eDB_Oracle Then
                msg = msg & " and a.F_KMBH = s.F_KMBH(+)"
                msg = msg & " and a.F_DWBH = s.F_DWBH(+)"
            Else
                msg = msg & " and a.F_KMBH *= s.F_KMBH"
                msg = msg & " and a.F_DWBH *= s.F_DWBH"
            End If

            '个人余额
            msg = msg & vbCrLf & " UNION ALL " & vbCrLf
            ' Employee balances put F_ZGBH and LSZGZD.F_DWBH in the second and third project
            ' columns and carry 0 as quantity.
            msg = msg & " SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            msg = msg & ",''"
            msg = msg & ",w.F_ZGBH"
            msg = msg & ",w.F_DWBH"
            msg = msg & ",''"

            If BegPeriod = 1 Then
                msg = msg & ",a.F_SNJZ"
            Else
                msg = msg & ",a.F_YE" & Format(BegPeriod - 1, "00")
            End If
            msg = msg & " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"
            msg = msg & ",0"

            msg = msg & " From " + fn_TBName("LSKMZD") + " b"
            msg = msg & ", " + fn_TBName("LSZGZD") + " w"
            msg = msg & ", " + fn_TBName("LSZGJE") + " a"
            msg = msg & " where b.F_GR=1"
            msg = msg & " and b.F_KMBH = a.F_KMBH"
            msg = msg & " and w.F_ZGBH = a.F_ZGBH"


            '核算项目余额
            msg = msg & vbCrLf & " UNION ALL " & vbCrLf
            msg = msg & " SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            msg = msg & ",''"
            msg = msg & ",''"
            msg = msg & ",''"
            msg = msg & "," & LC_DM_V5("b.F_HSBH", "b.F_HSJS", LC_Option("ZW_HSSTRU", CurYear))

            If BegPeriod = 1 Then
                msg = msg & ",a.F_SNJZ"
            Else
                msg = msg & ",a.F_YE" & Format(BegPeriod - 1, "00")
            End If
            msg = msg & " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"

            If BegPeriod = 1 Then
                msg = msg & ",s.F_SNSL "
            Else
                msg = msg & ",s.F_SL" & Format(BegPeriod - 1, "00")
            End If
            msg = msg & " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"
            Dim strSQL As String

            ' The project part reads accounts joined to LSHSZD by category. LC_Make_View turns
            ' this into the view tmp_pGetData on Anywhere and Sybase, or a bracketed subquery
            ' elsewhere, and LC_Drop_View removes the view after the export.
            strSQL = " select b.*,w.F_HSJS,w.F_HSBH"
            strSQL = strSQL & " From " + fn_TBName("LSKMZD") + " b"
            strSQL = strSQL & ", " + fn_TBName("LSHSZD") + " w"
            strSQL = strSQL & " Where b.F_FLBH = w.F_FLBH"

            strSQL = LC_Make_View(strSQL)

            msg = msg & " From " & strSQL & " b"
            msg = msg & ", " + fn_TBName("LSHSJE") + " a"
            msg = msg & ", " + fn_TBName("LSHSSL") + " s"
            msg = msg & " where b.F_FLBH <> ''"
            If m_DataBaseType = eDataBaseType.eDB_Oracle Then
                msg = msg & " and b.F_KMBH = a.F_KMBH(+)"
                msg = msg & " and b.F_HSBH = a.F_HSBH(+)"
                msg = msg & " and b.F_KMBH = s.F_KMBH(+)"
                msg = msg & " and b.F_HSBH = s.F_HSBH(+)"
            Else
                msg = msg & " and b.F_KMBH *= a.F_KMBH"
                msg = msg & " and b.F_HSBH *= a.F_HSBH"
                msg = msg & " and b.F_KMBH *= s.F_KMBH"
                msg = msg & " and b.F_HSBH *= s.F_HSBH"
            End If
            msg = msg & " order by 1"

            ' Appends ,2 through ,5 for four project columns, so rows sort by account and then by
            ' each project column.
            For i = 1 To iMaxProjectCount
                msg = msg & "," & i + 1
            Next

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                Me.mFormInfo.MyP8Client, msg, TranPgr, False, iMaxProjectCount, "") Then Exit Function
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()

            '删除查询计算表的方法
            LC_Drop_View()

        End If

        OnTranGLBalV5 = True
    End Function

    ''' <summary>
    ''' Exports the older voucher lines dated between sBegDate and sEndDate. Each LSPZK1 line gets
    ''' its account code cut by level and its LSPZBH type name, matched on year-month and type. Its
    ''' project rows come from a temporary source built over LSHSPZ. When no project row matches,
    ''' amounts and quantities come from the line itself by direction J or D; otherwise from the
    ''' project row.
    ''' </summary>
    Private Function OnTranGLVoucherV5() As Boolean
        Dim msg As String = ""
        OnTranGLVoucherV5 = False

        msg = "SELECT NULL"
        msg = msg & "," & LC_Date("p.F_DATE")
        ' The period is taken from characters 5 and 6 of the voucher date.
        msg = msg & "," & xSQL_SubString(m_DataBaseType, "p.F_DATE", 5, 2)

        msg = msg & ",g.F_PZMC"
        msg = msg & ",p.F_PZBH"
        msg = msg & ",p.F_FDZS"
        msg = msg & "," & LC_DM_V5("k.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
        msg = msg & ",p.F_DWBH"
        msg = msg & ",z.F_ZGBH"

        msg = msg & ",z.F_DWBH"

        msg = msg & ",h.F_HSBH"

        msg = msg & ",p.F_JY"

        msg = msg & ",case when h.F_HSBH is null "
        msg = msg & " then case when p.F_JZFX = 'J' then p.F_JE else 0 end "
        msg = msg & " else case when h.F_JZFX = 'J' then h.F_JE else 0 end "
        msg = msg & " end"


        msg = msg & ",case when h.F_HSBH is null "
        msg = msg & " then case when p.F_JZFX = 'D' then p.F_JE else 0 end "

        msg = msg & " else case when h.F_JZFX = 'D' then h.F_JE else 0 end "
        msg = msg & " end"

        msg = msg & ",case when h.F_HSBH is null "
        msg = msg & " then case when p.F_JZFX = 'J' then p.F_SL else 0 end"
        msg = msg & " else case when h.F_JZFX = 'J' then h.F_SL else 0 end"
        msg = msg & " end"

        msg = msg & ",case when h.F_HSBH is null "
        msg = msg & " then case when p.F_JZFX = 'D' then p.F_SL else 0 end"
        msg = msg & " else case when h.F_JZFX = 'D' then h.F_SL else 0 end"
        msg = msg & " end"

        msg = msg & ",p.F_ZDXM"
        msg = msg & ",p.F_FLBH"
        msg = msg & ",h.F_HSBH"

        msg = msg & " FROM  " + fn_TBName("LSKMZD", "k")
        msg = msg & "," + fn_TBName("LSPZK1", "p")
        msg = msg & "," + fn_TBName("LSPZBH", "g")
        msg = msg & "," + fn_TBName("LSZGZD", "z")
        Dim strSQL As String
        strSQL = "select " & LC_DM_V5("h.F_HSBH", "w.F_HSJS", LC_Option("ZW_HSSTRU", CurYear)) & " F_HSBH"
        strSQL = strSQL & ",h.F_DATE,h.F_PZBH,h.F_FLBH,h.F_JZFX,h.F_JE,h.F_SL"
        strSQL = strSQL & " from " + fn_TBName("LSHSPZ") + " h"
        strSQL = strSQL & "," + fn_TBName("LSHSZD") + " w"
        strSQL = strSQL & "," + fn_TBName("LSKMZD") + " k"
        strSQL = strSQL & " where h.F_KMBH = k.F_KMBH"
        strSQL = strSQL & " and w.F_HSBH = h.F_HSBH"
        strSQL = strSQL & " and w.F_FLBH = k.F_FLBH"

        ' Becomes a view on Anywhere and Sybase and is inlined elsewhere; LC_Drop_View at the end
        ' removes the view.
        strSQL = LC_Make_View(strSQL)

        msg = msg & "," & strSQL & " h"
        '增加辅助核算
        msg = msg & " Where ( p.F_KMBH =k.F_KMBH) "
        ' Voucher types match on the first six characters of the two dates plus the type code.
        msg = msg & " And ( " & xSQL_SubString(m_DataBaseType, "p.F_DATE", 1, 6) & " = " & xSQL_SubString(m_DataBaseType, "g.F_DATE", 1, 6) & ") "

        msg = msg & " And ( p.F_PZLX = g.F_PZLX) "
        msg = msg & " and ( p.F_DATE between '" & sBegDate & "' and '" & sEndDate & "') "
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            msg = msg & " and p.F_DATE = h.F_DATE(+)"
            msg = msg & " and p.F_PZBH = h.F_PZBH(+)"
            msg = msg & " and p.F_FLBH = h.F_FLBH(+)"
            msg = msg & " and p.F_ZGBH = z.F_ZGBH(+)"
        Else
            msg = msg & " and p.F_DATE *= h.F_DATE"
            msg = msg & " and p.F_PZBH *= h.F_PZBH"
            msg = msg & " and p.F_FLBH *= h.F_FLBH"
            msg = msg & " and p.F_ZGBH *= z.F_ZGBH"
        End If

        msg = msg & " Order by 2,4,5"
        msg = msg & ",p.F_FLBH"
        msg = msg & ",h.F_HSBH"


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
            Me.mFormInfo.MyP8Client, msg, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        LC_Drop_View()

        OnTranGLVoucherV5 = True
    End Function


    ''' <summary>
    ''' Export entry for the ledger in vAcct. Reloads the year and period range from the globals,
    ''' reconnects, writes the define file, then picks the table layout by version. It returns what
    ''' the routed call returned, and finishes the export only when that is True.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        ' Errors jump to L0, which writes the error text to the log in the export path. It then
        ' returns the current result, which is False unless the routed steps already succeeded.
        On Error GoTo L0

        Dim sServer As String
        Dim sDBName, sOwner As String
        OnMyTranProc = False

        ' Uses the same positions as OnLoadYear: ledger code, database name and server.
        sDBName = vAcct(0)
        sOwner = vAcct(2)
        sServer = vAcct(3)

        Me.CurYear = iCurYear
        Me.BegPeriod = iBegPeriod
        Me.EndPeriod = iEndPeriod
        Me.sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo


        ' Reopens the ledger so that m_sConn, m_sOwner and mLC_Version match this node even when
        ' several nodes run in one batch.
        If Not LC_Owner(sDBName, sServer, sOwner) Then Exit Function

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        bIsAll = fn_Check(fn_TBName("ZWKMZD"), "zwkmzd_js") And fn_Check(fn_TBName("ZWKMZD"), "zwkmzd_mx")

        TranPgr.SetTipText("正在创建主文件...")
        ' The define file is written first and counted as one progress step. If it fails, the
        ' export ends before any data file is written.
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, Me.m_DataBaseType, iExportInfo, _
            Me.lPeriodCount, CurYear, BegPeriod, EndPeriod, "", IIf(bIsAll, 1, 0), 0, "", "") Then _
            Exit Function
        TranPgr.AddStep()

        ' Versions above 6, and versions from 2 up to but not including 3, take the V8 steps. Any
        ' other version takes the V5 steps only when LSKMZD has F_KMMC, and the V8 steps
        ' otherwise. So a parsed 5 with F_KMMC goes to V5, while 2.5 goes to V8 without the check.
        If mLC_Version > 6 Then
            OnMyTranProc = OnTranProcV8(Me.sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
        ElseIf mLC_Version >= 2 And mLC_Version < 3 Then
            OnMyTranProc = OnTranProcV8(Me.sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
        Else
            'LSKMZD 表中是否有F_KMMC
            If Not fn_Check(fn_TBName("LSKMZD"), "F_KMMC") Then
                OnMyTranProc = OnTranProcV8(Me.sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
            Else
                OnMyTranProc = OnTranProcV5(Me.sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
            End If
        End If
        If Not OnMyTranProc Then Exit Function
        mExportClass.OnExportOK()
        Return True
L0:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Return OnMyTranProc
    End Function

#Region "导出数据管理"

    ''' <summary>
    ''' Runs the selected exports in this fixed order. A step that returns False ends the run and
    ''' False is returned.
    ''' </summary>
    Private Function OnTranProcV8(ByVal sExportPath As String, _
                                  ByVal CurYear As Long, ByVal BegPeriod As Long, _
                                  ByVal EndPeriod As Long, ByVal iExportInfo As ArrayList, ByVal pAvi As SysProg.IProgress) As Boolean

        OnTranProcV8 = False
        ' The V8 account, balance and voucher queries carry eight project columns even when the
        ' project types are not exported.
        iMaxProjectCount = 8

        ' The dates come from the dPeriod rows at the selected combo indexes. Only the begin index
        ' is checked against the row count, and when the check fails sBegDate and sEndDate keep
        ' their earlier values. These dates bound the inventory list, invoice and wage queries,
        ' while the ledger steps filter by CurYear and period numbers.
        If Me.cobBegPeriod.SelectedIndex < dPeriod.Rows.Count Then
            sBegDate = dPeriod.Rows(Me.cobBegPeriod.SelectedIndex).Item(1)
            sEndDate = dPeriod.Rows(Me.cobEndPeriod.SelectedIndex).Item(2)
        End If

        '1.帐务处理
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            ' Inside each category, a file type runs only when CheckExportFile finds it in the
            ' selected list. An unselected type is skipped without touching the progress.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectTypeV8() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProjectV8() Then Exit Function
            End If
            '科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccountV8() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBalV8() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucherV8() Then Exit Function
            End If
        End If
        '3.存货核算
        If iExportInfo.Contains(eExportInfo.iExportInfo_Inv) Then
            ' The Inv steps use sBegDate and sEndDate for the document and invoice lists, and
            ' BegPeriod to EndPeriod for balances.
            If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) Then
                If Not OnTranICCate() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICType) Then
                If Not OnTranICType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) Then
                If Not OnTranICItem() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) Then
                If Not OnTranICStock() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) Then
                If Not OnTranICBussType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) Then
                If Not OnTranICBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICList) Then
                If Not OnTranICList() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) Then
                If Not OnTranIC_Buy() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) Then
                If Not OnTranIC_Sale() Then Exit Function
            End If
        End If
        '4.工资
        If iExportInfo.Contains(eExportInfo.iExportInfo_Wag) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportWage) Then
                If Not OnTranWage() Then Exit Function
            End If
        End If
        '5.固定资产
        If iExportInfo.Contains(eExportInfo.iExportInfo_FA) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Cate) Then
                If Not OnTranFA_Cate() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Card) Then
                If Not OnTranFA_Card() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Depreciation) Then
                If Not OnTranFA_Depreciation() Then Exit Function
            End If

        End If
        OnTranProcV8 = True
    End Function

    ''' <summary>
    ''' Runs only the Fin steps; Inv, Wag and FA selections are not consulted on this path. The date
    ''' range is built from CurYear, BegPeriod and EndPeriod with the ZW_LSYJRQ day and formatted as
    ''' yyyyMMdd for the voucher query.
    ''' </summary>
    Private Function OnTranProcV5(ByVal sExportPath As String, _
                                  ByVal CurYear As Long, ByVal BegPeriod As Long, _
                                  ByVal EndPeriod As Long, ByVal iExportInfo As ArrayList, ByVal pAvi As SysProg.IProgress) As Boolean
        Dim lDayOfMonth As Long

        OnTranProcV5 = False
        ' The V5 queries carry four project columns even when the project types are not exported.
        iMaxProjectCount = 4

        ' LC_Option with CurYear reads the year-suffixed LSCONF while m_strYear is set.
        lDayOfMonth = Val(LC_Option("ZW_LSYJRQ", CurYear))
        sBegDate = CDate(clsComm.xOnGetBegDate(CurYear, BegPeriod, lDayOfMonth)).ToString("yyyyMMdd")
        sEndDate = CDate(clsComm.xOnGetEndDate(CurYear, EndPeriod, lDayOfMonth)).ToString("yyyyMMdd")

        '1.帐务处理
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectTypeV5() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProjectV5() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccountV5() Then Exit Function
            End If
            '加载期初余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBalV5() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucherV5() Then Exit Function
            End If
        End If
        OnTranProcV5 = True
    End Function

    '--检查导出文件，输入文件号 ,返回是否包含此文件 
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a Double, and ArrayList.Contains matches through Equals, so a
        ' match needs the list to hold Double values equal to the file type's number.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

#End Region

    ''' <summary>
    ''' Resolves a table name for the current ledger: the owner prefix when m_sOwner is set, plus
    ''' the m_strYear suffix for every table except LSCONF. A select with where 1=2 probes the name
    ''' without returning rows, and the suffix is dropped when the probe fails. With owner O and
    ''' suffix S, ZWKMZD becomes O.ZWKMZDS, or O.ZWKMZD after a failed probe. An alias goes after a
    ''' space. Each call costs one database round trip.
    ''' </summary>
    Private Function fn_TBName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        On Error Resume Next
        Dim cmd As New P8Client(m_DataBaseType)
        Dim s As String, TbFullName As String
        If m_sOwner <> "" Then

            If UCase(sTable) = "LSCONF" Then
                TbFullName = m_sOwner & "." & sTable
            Else
                TbFullName = m_sOwner & "." & sTable & m_strYear
            End If

        Else
            TbFullName = IIf(UCase(sTable) = "LSCONF", sTable, sTable & Me.m_strYear)
        End If

        '年度表不存在时使用不带年度的表
        s = "select * from " & TbFullName & " where 1=2"
        cmd.CommandText = s
        cmd.ConnectionString = m_sConn
        ' A non-empty return from Exec counts as failure here, as in LC_V8Anywhere and
        ' fn_FieldExist.
        If cmd.Exec() <> "" Then
            If m_sOwner = "" Then
                TbFullName = sTable
            Else
                TbFullName = m_sOwner & "." & sTable
            End If

        End If

        fn_TBName = TbFullName
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function


    Private Function fn_ToDate(ByVal sField As String) As String
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            fn_ToDate = "substr(" & sField & ",1,4) || '-' || substr(" & sField & ",5,2) || '-' || substr(" & sField & ",7,2)"
        Else
            fn_ToDate = "left(" & sField & ",4) +'-' + substring(" & sField & ",5,2) + '-' + substring(" & sField & ",7,2)"
        End If
    End Function

    ''' <summary>
    ''' Opens the file as an Anywhere database whatever m_DataBaseType is. Returns True when
    ''' gsdbztxx_owner can be selected from gsdbztxx, and False on any error.
    ''' </summary>
    Private Function LC_V8Anywhere(ByVal sFile As String) As Boolean
        On Error GoTo L0
        Dim cmd As New P8Client(eDataBaseType.eDB_AnyWhere)
        Dim Conn As String
        Conn = xGetConntionString(ConfigData, eDataBaseType.eDB_AnyWhere, sFile, "", "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        LC_V8Anywhere = False

        Dim sTmp As String

        sTmp = "select gsdbztxx_owner from gsdbztxx"

        cmd.CommandText = sTmp
        cmd.ConnectionString = Conn

        Return cmd.Exec() = ""

L0:
        Return False

    End Function

    ''' <summary>
    ''' Opens a ledger and sets m_sConn, m_sOwner, mLC_Version and the export categories; both
    ''' fields are cleared first, so a failure leaves them empty. With no ledger code, it connects
    ''' straight to sDBName and takes the owner from that name on Oracle, or from the owner of
    ''' LSCONF otherwise. With a code, it reads owner and database from gsdbztxx in the catalog and
    ''' reconnects to that database. Errors show a message and return False.
    ''' </summary>
    Private Function LC_Owner(ByVal sAcctCode As String, _
                              ByVal sServer As String, ByVal sDBName As String) As Boolean

        Dim cmd As New P8Client(m_DataBaseType)
        Dim mDt As New DataTable
        On Error GoTo L0
        LC_Owner = False
        m_sOwner = ""
        m_sConn = ""

        Dim sConn0, sConn2 As String

        If sAcctCode = "" Then

            If m_DataBaseType = eDataBaseType.eDB_Oracle Then
                If bolConWithServer Then
                    m_sConn = xGetConntionString(ConfigData, m_DataBaseType, sDBName, sServer, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    m_sConn = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, _
                        Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")

                End If
                ' On Oracle the given database name is used as the owner.
                m_sOwner = sDBName
            Else
                If bolConWithServer Then
                    m_sConn = xGetConntionString(ConfigData, m_DataBaseType, sDBName, sServer, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    m_sConn = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, _
                        Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")

                End If
                '解析sOwner

                sConn2 = "select  sysusers.name "
                sConn2 = sConn2 & " from sysobjects ,sysusers "
                sConn2 = sConn2 & " Where sysobjects.uid = sysusers.uid "
                sConn2 = sConn2 & " and sysobjects.name ='LSCONF'"

                ' The owner is the user that owns the LSCONF table in this database, read through
                ' sysobjects and sysusers.
                cmd.CommandText = sConn2
                cmd.ConnectionString = m_sConn
                m_sOwner = xFormat(cmd.GetValue(), clsComm.iDataFormat.iString, Nothing, 0)

            End If

        Else

            If m_DataBaseType = eDataBaseType.eDB_Oracle Then
                If bolConWithServer Then
                    sConn0 = xGetConntionString(ConfigData, m_DataBaseType, "system", sServer, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    sConn0 = xGetConntionString(ConfigData, m_DataBaseType, "system", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                End If

            Else    'SQLServer

                ' Anywhere opens the file named by sDBName directly, so the catalog and the ledger
                ' share one connection.
                If m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
                    sConn0 = xGetConntionString(ConfigData, m_DataBaseType, sDBName, "", "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    If bolConWithServer Then
                        sConn0 = xGetConntionString(ConfigData, m_DataBaseType, "cwmaster", sServer, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                    Else
                        sConn0 = xGetConntionString(ConfigData, m_DataBaseType, "cwmaster", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                    End If
                End If
            End If

            ' Single quotes in the code are doubled so the value stays one string literal.
            sConn2 = "select gsdbztxx_owner,gsdbztxx_base from gsdbztxx where gsdbztxx_ztbh = " & " '" & Replace(sAcctCode, "'", "''") & "'"

            cmd.CommandText = sConn2
            cmd.ConnectionString = sConn0
            mDt = cmd.GetDataTable

            ' A missing catalog row makes Rows(0) raise an error and jumps to L0.
            If xFormat(mDt.Rows(0).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                m_sOwner = xFormat(mDt.Rows(0).Item(0), clsComm.iDataFormat.iString, Nothing, 0)

                If m_DataBaseType <> eDataBaseType.eDB_AnyWhere Then
                    If bolConWithServer Then
                        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, xFormat(mDt.Rows(0).Item(1), clsComm.iDataFormat.iString, Nothing, 0), sServer, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                    Else
                        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, xFormat(mDt.Rows(0).Item(1), clsComm.iDataFormat.iString, Nothing, 0), Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                    End If
                Else
                    '如果是ANYWHERE库，则m_sConn=sConn0
                    m_sConn = sConn0
                End If

            End If

        End If

        '取版本号
        mLC_Version = LC_Version(LC_Option("ZW_VERSIO"))
        ' The version keys are tried in the order ZW_VERSIO, CW_VERSIO, ZW_VERSION, CW_VERSION
        ' until one parses to a non-zero number. All four read the plain LSCONF table, because no
        ' year is passed.
        If mLC_Version = 0 Then
            mLC_Version = LC_Version(LC_Option("CW_VERSIO"))
        End If
        If mLC_Version = 0 Then
            mLC_Version = LC_Version(LC_Option("ZW_VERSION"))
        End If
        If mLC_Version = 0 Then
            mLC_Version = LC_Version(LC_Option("CW_VERSION"))
        End If

        ' Versions above 6 offer all four export categories, and older ones offer Fin only.
        ' initChkExportInfo refreshes the choices from that list.
        If mLC_Version > 6 Then
            mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin, eExportInfo.iExportInfo_FA, eExportInfo.iExportInfo_Wag, eExportInfo.iExportInfo_Inv}
        Else
            mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        End If
        initChkExportInfo(mFormInfo.IntArrExportInfo)

        LC_Owner = True
        ' m_GetTableConn packs the connection, owner and version into one string, joined by ||.
        m_GetTableConn = m_sConn & "||" & m_sOwner & "||" & mLC_Version
        Exit Function

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Takes the first run of digits in sVer, keeping the first dot and skipping later ones. Once a
    ''' digit or dot has been taken, it stops at the first other character. So a1.2.3 gives 1.23,
    ''' V10 gives 10, and text with no digits gives 0.
    ''' </summary>
    Private Function LC_Version(ByVal sVer As String) As Double
        Dim j As Long
        LC_Version = 0
        Dim s1 As String = ""

        For j = 1 To Len(sVer)
            Dim s As String = Mid(sVer, j, 1)
            Select Case s
                Case "0" To "9"
                    s1 = s1 & s
                Case "."
                    If InStr(1, s1, ".") = 0 Then
                        s1 = s1 & s
                    End If
                Case Else
                    If s1 <> "" Then
                        Exit For
                    End If
            End Select
        Next
        LC_Version = Val(s1)
    End Function

    ''' <summary>
    ''' Reads the F_VAL of the LSCONF row whose F_VKEY is sName, through its own client on m_sConn
    ''' and with the owner prefix. A non-zero iYear selects LSCONF followed by that year, but only
    ''' while m_strYear is set, that is, when the selected year is not the last one. Errors are
    ''' ignored and give an empty string.
    ''' </summary>
    Private Function LC_Option(ByVal sName As String, Optional ByVal iYear As Long = 0) As String
        On Error Resume Next
        Dim cmd As New P8Client(m_DataBaseType)
        Dim FCodeName As String

        LC_Option = ""

        Dim TbName As String
        TbName = "LSCONF"
        If iYear <> 0 And Me.m_strYear <> "" Then
            TbName = TbName & iYear
        End If

        FCodeName = IIf(m_sOwner <> "", m_sOwner & "." & TbName, TbName)

        Dim s As String
        s = "SELECT F_VAL "
        s = s & " from " & FCodeName
        s = s & " Where F_VKEY='" & sName & "'"
        cmd.CommandText = s
        cmd.ConnectionString = m_sConn

        LC_Option = xFormat(cmd.GetValue(), clsComm.iDataFormat.iString, Nothing, 0)

    End Function

    ''' <summary>
    ''' Returns True when the column can be selected from the table resolved by fn_TBName. The where
    ''' 1=2 filter keeps the probe from returning rows.
    ''' </summary>
    Private Function fn_FieldExist(ByVal tb As String, ByVal fd As String) As Boolean
        Dim cmd As New P8Client(m_DataBaseType)

        fn_FieldExist = False

        Dim s As String
        s = "select " & fd & " from " & fn_TBName(tb) & " where 1=2"
        cmd.CommandText = s
        cmd.ConnectionString = m_sConn

        Return (cmd.Exec() = "")
    End Function

#Region "数据处理"
    ''' <summary>
    ''' Builds the source for the V8 balance query as a union of four parts: account amounts,
    ''' account quantities, auxiliary amounts and auxiliary quantities. Each part gives the opening
    ''' value for BegPeriod in CurYear, signed by ZWKMZD_YEFX. Anywhere gets a view and Sybase a
    ''' tempdb table, each returned by name and later removed by LC_DROP_BAL. Other engines get the
    ''' union inline with alias v. A raised error returns an empty string.
    ''' </summary>
    Private Function LC_GET_BAL(ByVal CurYear As Long, ByVal BegPeriod As Long, ByVal iMaxProjectCount As Long) As String
        On Error GoTo L0
        Dim i As Long
        Dim cmd As New P8Client(m_DataBaseType)
        LC_GET_BAL = ""

        Dim s, sCreateDB As String
        s = ""

        '科目期初余额
        s = s & " SELECT  a.ZWKMZD_KMBH fAcctCode"
        ' The account parts fill iMaxProjectCount blank project columns, while the auxiliary parts
        ' fill eight: DWBH, ZGBH, BMBH and five project codes. The union therefore lines up when
        ' iMaxProjectCount is 8, the value OnTranProcV8 sets.
        For i = 1 To iMaxProjectCount
            s = s & ",'' fProj" & i
        Next
        s = s & ",case when a.ZWKMZD_YEFX='1' "
        s = s & " then b.ZWKMJE_DQYE - b.ZWKMJE_JFFS + b.ZWKMJE_DFFS "
        s = s & " else b.ZWKMJE_JFFS - b.ZWKMJE_DQYE - b.ZWKMJE_DFFS "
        s = s & " end fAmt"
        s = s & ",0 fQty"
        s = s & " from " + Me.fn_TBName("ZWKMZD") + " a "
        s = s & " ," + Me.fn_TBName("ZWKMJE") + " b "
        s = s & " Where a.ZWKMZD_KMBH=b.ZWKMJE_KMBH "
        s = s & " and b.ZWKMJE_KJND='" & Format(CurYear, "0000") & "'"
        s = s & " and b.ZWKMJE_KJQJ='" & Format(BegPeriod, "00") & "'"

        '科目期初数量
        s = s & vbCrLf & " union all " & vbCrLf

        s = s & " SELECT  a.ZWKMZD_KMBH fAcctCode"

        For i = 1 To iMaxProjectCount
            s = s & ",'' fProj" & i
        Next
        s = s & ",0 fAmt"
        s = s & ",case when a.ZWKMZD_YEFX='1' "
        s = s & " then b.ZWKMSL_DQYE - b.ZWKMSL_JFFS + b.ZWKMSL_DFFS "
        s = s & " else b.ZWKMSL_JFFS - b.ZWKMSL_DQYE - b.ZWKMSL_DFFS "
        s = s & " end fQty"
        s = s & " from " + Me.fn_TBName("ZWKMZD") + " a "
        s = s & " ," + Me.fn_TBName("ZWKMSL") + " b "

        s = s & " Where a.ZWKMZD_KMBH=b.ZWKMSL_KMBH "
        s = s & " and b.ZWKMSL_KJND='" & Format(CurYear, "0000") & "'"
        s = s & " and b.ZWKMSL_KJQJ='" & Format(BegPeriod, "00") & "'"

        '辅助核算期初余额
        s = s & vbCrLf & " UNION ALL " & vbCrLf
        s = s & " SELECT  a.ZWKMZD_KMBH"
        s = s & ",b.ZWFZJE_DWBH"
        s = s & ",b.ZWFZJE_ZGBH"
        s = s & ",b.ZWFZJE_BMBH"

        ' Project codes are looked up in ZWHSXM by the internal ids stored in ZWFZJE_XM01 to XM05.
        s = s & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM01)"
        s = s & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM02)"
        s = s & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM03)"
        s = s & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM04)"
        s = s & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM05)"
        s = s & ",case when a.ZWKMZD_YEFX='1'"
        s = s & " then b.ZWFZJE_DQYE - b.ZWFZJE_JFFS + b.ZWFZJE_DFFS"
        s = s & " else b.ZWFZJE_JFFS - b.ZWFZJE_DQYE - b.ZWFZJE_DFFS"
        s = s & " end fAmt"
        s = s & ",0 fQty"
        s = s & " from " + Me.fn_TBName("ZWKMZD") + " a "
        s = s & " , " + Me.fn_TBName("ZWFZJE") + " b "

        ' Auxiliary balances are read only for accounts with ZWKMZD_DWWL = 1 and ZWKMZD_MX = 1.
        s = s & " where a.ZWKMZD_DWWL='1'"

        s = s & " and a.ZWKMZD_MX=1"
        s = s & " and a.ZWKMZD_KMBH=b.ZWFZJE_KMBH"
        s = s & " and b.ZWFZJE_KJND='" & Format(CurYear, "0000") & "'"
        s = s & " and b.ZWFZJE_KJQJ='" & Format(BegPeriod, "00") & "'"

        '辅助核算期初数量
        s = s & vbCrLf & " UNION ALL " & vbCrLf

        s = s & " SELECT  a.ZWKMZD_KMBH"
        s = s & ",b.ZWFZSL_DWBH"
        s = s & ",b.ZWFZSL_ZGBH"
        s = s & ",b.ZWFZSL_BMBH"
        s = s & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM01)"
        s = s & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM02)"
        s = s & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM03)"
        s = s & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM04)"
        s = s & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM05)"
        s = s & ",0 fAmt"
        s = s & ",case when a.ZWKMZD_YEFX='1'"
        s = s & " then b.ZWFZSL_DQYE - b.ZWFZSL_JFFS + b.ZWFZSL_DFFS"
        s = s & " else b.ZWFZSL_JFFS - b.ZWFZSL_DQYE - b.ZWFZSL_DFFS"
        s = s & " end fQty"
        s = s & " from " + Me.fn_TBName("ZWKMZD") + " a "
        s = s & " , " + Me.fn_TBName("ZWFZSL") + " b "


        s = s & " where a.ZWKMZD_DWWL='1'"
        s = s & " and a.ZWKMZD_MX=1"

        s = s & " and a.ZWKMZD_KMBH=b.ZWFZSL_KMBH"
        s = s & " and b.ZWFZSL_KJND='" & Format(CurYear, "0000") & "'"
        s = s & " and b.ZWFZSL_KJQJ='" & Format(BegPeriod, "00") & "'"

        If m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
            sCreateDB = "Create view tmp_pGetData as " & vbCrLf & s
            cmd.ConnectionString = m_sConn
            cmd.CommandText = sCreateDB
            cmd.Exec()
            s = "tmp_pGetData"
        ElseIf m_DataBaseType = eDataBaseType.eDB_Sybase Then

            Dim ss As String
            ' Sybase gets a real table with the same column names, so the outer query can group on
            ' fAcctCode and fProj1 to fProjN.
            ss = "create table tempdb..tmp_pGetData("
            ss = ss & " fAcctCode varchar(30)"
            For i = 1 To iMaxProjectCount
                ss = ss & ",fProj" & i & " varchar(20)    NULL"
            Next
            ss = ss & ",fAmt float"
            ss = ss & ",fQty float)"

            cmd.ConnectionString = m_sConn
            cmd.CommandText = ss

            cmd.Exec()

            Dim CTI As String
            CTI = "insert into tempdb..tmp_pGetData " & vbCrLf & s
            cmd.CommandText = CTI
            cmd.Exec()

            s = "tempdb..tmp_pGetData"

        Else
            s = "(" & s & ") v"
        End If

        LC_GET_BAL = s

L0:
        Exit Function
    End Function

    ''' <summary>
    ''' Removes the view or tempdb table made by LC_GET_BAL. Other engines used an inline subquery
    ''' and need nothing. Errors are ignored.
    ''' </summary>
    Private Sub LC_DROP_BAL()
        On Error GoTo L0
        Dim cmd As New P8Client(m_DataBaseType)

        If m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
            cmd.CommandText = "drop view tmp_pGetData"
            cmd.ConnectionString = m_sConn
            cmd.Exec()
        ElseIf m_DataBaseType = eDataBaseType.eDB_Sybase Then

            cmd.CommandText = "drop table tempdb..tmp_pGetData"
            cmd.ConnectionString = m_sConn
            cmd.Exec()
        End If
L0:
    End Sub

    ''' <summary>
    ''' Turns an eight-character yyyyMMdd column into yyyy-MM-dd text, so a value ABCDEFGH becomes
    ''' ABCD-EF-GH. Oracle joins the pieces with || and the other engines with +.
    ''' </summary>
    Private Function LC_Date(ByVal sFiled As String) As String
        Select Case m_DataBaseType
            Case eDataBaseType.eDB_Oracle

                LC_Date = xSQL_SubString(m_DataBaseType, sFiled, 1, 4) + " || '-' || " + xSQL_SubString(m_DataBaseType, sFiled, 5, 2) + " || '-' || " + xSQL_SubString(m_DataBaseType, sFiled, 7, 2)
            Case Else
                LC_Date = xSQL_SubString(m_DataBaseType, sFiled, 1, 4) + " + '-' + " + xSQL_SubString(m_DataBaseType, sFiled, 5, 2) + " + '-' + " + xSQL_SubString(m_DataBaseType, sFiled, 7, 2)

        End Select
    End Function

    ''' <summary>
    ''' Builds the auxiliary-row source for the V8 voucher query, resolving each of the five project
    ''' ids to a code in columns ZWHSXM_XMBH1 to 5. Oracle and SQL Server get an inline subquery
    ''' aliased y. Other engines get the view tmp_pGetData_ZWFZYS followed by sAliasName. The
    ''' voucher query passes y, so its column references work with both forms.
    ''' </summary>
    Private Function LC_GET_FZYS(Optional ByVal sAliasName As String = "") As String
        On Error GoTo L0
        Dim i As Long
        Dim cmd As New P8Client(m_DataBaseType)
        LC_GET_FZYS = ""

        Dim s As String

        s = "select ZWFZYS_PZNM"
        s = s & ",ZWFZYS_FLNM"
        s = s & ",ZWFZYS_YSBH"
        s = s & ",ZWFZYS_DWBH"
        s = s & ",ZWFZYS_ZGBH"
        s = s & ",ZWFZYS_BMBH"
        s = s & ",ZWFZYS_JE"
        s = s & ",ZWFZYS_SL"

        For i = 1 To 5
            s = s & ",(select ZWHSXM_XMBH from " & Me.fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = y.ZWFZYS_XM0" & i & ") ZWHSXM_XMBH" & i
        Next

        s = s & " from " + Me.fn_TBName("ZWFZYS") + " y"

        If m_DataBaseType = eDataBaseType.eDB_Oracle Or m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            s = "(" & s & ") y"
        Else

            Dim sCreateDB As String
            sCreateDB = "Create view tmp_pGetData_ZWFZYS as " & vbCrLf & s
            cmd.CommandText = sCreateDB
            cmd.ConnectionString = m_sConn
            cmd.Exec()
            s = "tmp_pGetData_ZWFZYS " & sAliasName
        End If

        LC_GET_FZYS = Trim(s)

L0:
        Exit Function
    End Function

    ''' <summary>
    ''' Drops tmp_pGetData_ZWFZYS on every engine except Oracle; errors are ignored.
    ''' </summary>
    Private Sub LC_DROP_FZYS()

        On Error GoTo L0
        Dim cmd As New P8Client(m_DataBaseType)


        If m_DataBaseType <> eDataBaseType.eDB_Oracle Then
            cmd.CommandText = "drop view tmp_pGetData_ZWFZYS"
            cmd.ConnectionString = m_sConn
            cmd.Exec()

        End If

L0:
    End Sub

    ''' <summary>
    ''' Builds a CASE that cuts a code to the length of its level. Each digit of sStructural is one
    ''' segment length, summed level by level: with structure 322, level 1 keeps 3 characters, level
    ''' 2 keeps 5 and level 3 keeps 7. The leading when 1=0 branch never matches and only lets every
    ''' real branch start with when. Levels are compared as text, and any other level keeps the
    ''' whole code.
    ''' </summary>
    Private Function LC_DM_V5(ByVal sDM_Field As String, ByVal sJS_Field As String, ByVal sStructural As String) As String
        '科目代码及分级
        Dim lPos, i As Long
        LC_DM_V5 = "(case when 1=0 then '' "

        lPos = 0

        For i = 1 To Len(sStructural)
            lPos = lPos + Val(Mid(sStructural, i, 1))
            LC_DM_V5 = LC_DM_V5 & " when " & sJS_Field & " = '" & i & "' then " & xSQL_SubString(m_DataBaseType, sDM_Field, 1, lPos)
        Next

        LC_DM_V5 = LC_DM_V5 & " else " & sDM_Field & " end)"
    End Function

    ''' <summary>
    ''' Builds a CASE for the parent code: level 1 has an empty parent, and level i + 1 keeps the
    ''' first i segments. With structure 322, level 2 gives 3 characters, level 3 gives 5 and level
    ''' 4 gives 7. The level is cast to int here, and any other level returns the whole code.
    ''' </summary>
    Private Function LC_PDM_V5(ByVal sDM_Field As String, ByVal sJS_Field As String, ByVal sStructural As String) As String
        '上级代码
        Dim lPos, i As Long
        LC_PDM_V5 = "(case "

        LC_PDM_V5 = LC_PDM_V5 & " when " & sJS_Field & " = '1' then ''"
        lPos = 0

        For i = 1 To Len(sStructural)
            lPos = lPos + Val(Mid(sStructural, i, 1))
            LC_PDM_V5 = LC_PDM_V5 & " when cast(" & sJS_Field & " as int) = " & (1 + i) & " then " & xSQL_SubString(m_DataBaseType, sDM_Field, 1, lPos)
        Next

        LC_PDM_V5 = LC_PDM_V5 & " else " & sDM_Field & " end)"
    End Function


    ''' <summary>
    ''' Drops the view made by LC_Make_View on Anywhere and Sybase; the other engines had nothing
    ''' created. Errors are ignored.
    ''' </summary>
    Private Sub LC_Drop_View(Optional ByVal sName As String = "")
        On Error GoTo L0
        Dim cmd As New P8Client(m_DataBaseType)

        If sName = "" Then
            sName = "tmp_pGetData"
        End If

        If m_DataBaseType = eDataBaseType.eDB_AnyWhere Or m_DataBaseType = eDataBaseType.eDB_Sybase Then

            cmd.CommandText = "drop view " & sName
            cmd.ConnectionString = m_sConn
            cmd.Exec()
        End If

L0:
    End Sub

    ''' <summary>
    ''' On Anywhere and Sybase, creates the view tmp_pGetData over sql and returns the view name for
    ''' use in a FROM clause. Other engines get sql in brackets to inline as a subquery. A second
    ''' create under the same name fails while the first view exists, which is why each use is
    ''' paired with LC_Drop_View.
    ''' </summary>
    Private Function LC_Make_View(ByVal sql As String, Optional ByVal sName As String = "") As String

        On Error GoTo L0
        Dim cmd As New P8Client(m_DataBaseType)

        If sName = "" Then
            sName = "tmp_pGetData"
        End If

        If m_DataBaseType = eDataBaseType.eDB_AnyWhere Or m_DataBaseType = eDataBaseType.eDB_Sybase Then

            cmd.CommandText = "create view tmp_pGetData as " & sql
            cmd.ConnectionString = m_sConn
            cmd.Exec()
            Return sName
        Else
            Return "(" & sql & ")"
        End If


L0:

    End Function

    ''' <summary>
    ''' Returns True when selecting sField from sTable succeeds and False on any error. sTable is
    ''' used as given, so callers pass a name already resolved by fn_TBName, and unlike
    ''' fn_FieldExist the query has no 1=2 filter.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo L0

        Dim cmd As New P8Client(m_DataBaseType)
        Dim s As String
        fn_Check = False
        s = " select " & sField & " from " & sTable
        cmd.ConnectionString = m_sConn
        cmd.CommandText = s
        Return (cmd.Exec = "")
L0:

    End Function

#End Region


End Class
