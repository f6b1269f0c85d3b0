' Collects accounting data from account sets stored in Access files or SQL Server databases and
' exports them through the base form's export class. OnP8Search offers sources read from an ini
' file in the Windows directory, and OnAutoSearch copies the chosen "type|value" parameter into
' mFormInfo. OnLoadTree then lists account sets as tree nodes, each tagged with a row of the same
' six-column layout. Selecting a node sets m_sConn and loads years and periods. OnTranProc walks
' the checked nodes and starts a batch for each one, while OnMyTranProc runs the export steps in a
' fixed order. fn_Option and fn_TBName rely on the shared m_sConn, CurYear and m_DataBaseType, so
' a node must be selected before either is used.
Imports System.IO

Imports SysProg
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports CommLib.clsFormExpand
Imports CommLib.clsExportTran
Imports CommLib.clsExportTran.eExportFileType

Public Class frmJBHAcc
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form; also holds the data client whose ConnectionString and
    ''' CommandText every query in this class overwrites before running.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = "" '选择的文件名

    ''' <summary>
    ''' Row for the current account set, in the AcctData layout: 0 ZtBh, 1 ZtName, 2 Database, 3
    ''' ServerName, 4 DBType, 5 DispName; later code reads Item(2) and Item(4) by position.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As clsProgress

    Dim lPeriodCount As Integer

    Dim lDays As Integer

    ''' <summary>
    ''' Seeded from the globals when the form is created; OnLoadPeriod and OnMyTranProc overwrite
    ''' it, and fn_TBName takes the two-digit table prefix from it.
    ''' </summary>
    Dim CurYear As Integer = iCurYear

    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Chooses the SQL dialect for xSQL_Case, the voucher date expression and the table prefix; it
    ''' is set only in OnLoadTree, while mFormInfo.eDataBaseType changes with each node selected.
    ''' </summary>
    Dim m_DataBaseType As eDataBaseType = eDataBaseType.eDB_Access

    Dim iExportInfo As System.Collections.ArrayList = mArrExportInfo

    ''' <summary>
    ''' Passed to the project, account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection string of the selected account set; fn_Option points the client back to it on
    ''' every call.
    ''' </summary>
    Dim m_sConn As String

    ''' <summary>
    ''' Database named by "initial catalog" in the SQL Server connection string; when empty,
    ''' OnLoadAcct scans every database instead.
    ''' </summary>
    Dim mSYSDB As String

    ''' <summary>
    ''' Result of xSQL_FindDB; item 0 is read as a DataTable whose first column holds database
    ''' names.
    ''' </summary>
    Dim SvAcct As New System.Collections.ArrayList

    ''' <summary>
    ''' The base is called once with Nothing and again with the filled settings: Fin export only,
    ''' Access or SQL Server, .mdb data files and a cobra.sys account file chosen without a path.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        Call MyBase.OnP8Start(Nothing)

        '========================================================================
        '描述：软件信息
        '------------------------------------------------------------------------
        mFormInfo.eCollectType = eCollectType.DataBase

        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}

        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Access, eDataBaseType.eDB_SQLServer}

        mFormInfo.eDataBaseType = eDataBaseType.eDB_Access


        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "数据文件 (*.mdb)"

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "cobra.sys"
        mFormInfo.AcctFileCaption = "帐套文件 (cobra.sys)"

        Call MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Each entry is a Hashtable with sName for display and sPara as the enum's integer value, "|"
    ''' and either a connection string or a file path. The SQL Server entry, if any, comes before
    ''' the Access one. When the ini file is missing the list comes back empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList

        Dim vDisplay As New System.Collections.Hashtable
        Dim arrvDisp As New System.Collections.ArrayList

        Dim strFileName As String, sFile As String = ""
        Dim arr As ArrayList

        arr = arrvDisp
        strFileName = xGetWindowsDirectory() & "\cobra.ini"

        If Not File.Exists(strFileName) Then '是否存在
            Return arr
        End If

        ' sName is assigned here and reused as the display prefix for both entries.
        sName = Trim("金百合 " & xReadProFile(strFileName, "init", "Main_Program"))

        ' Any value other than exactly "N" enables the SQL Server entry, but it is added only if
        ' the connection string is non-empty.
        If xReadProFile(strFileName, "init", "使用SQLSERVER") <> "N" Then
            sFile = xReadProFile(strFileName, "init", "系统库连接串")
            If sFile <> "" Then
                vDisplay.Add("sName", sName & "@(SQL Server)")
                vDisplay.Add("sPara", eDataBaseType.eDB_SQLServer & "|" & xReadProFile(strFileName, "init", "系统库连接串"))
                arrvDisp.Add(vDisplay)
            End If
        End If

        sFile = xReadProFile(strFileName, "init", "SystemDataBaseName")
        ' A name without a colon counts as relative and is joined to PublicPath: "sys.mdb" with
        ' PublicPath "D:\pub" becomes "D:\pub\sys.mdb".
        If Not sFile Like "*:*" Then
            sFile = xReadProFile(strFileName, "init", "PublicPath") & "\" & sFile
        End If

        If File.Exists(sFile) Then
            vDisplay = New System.Collections.Hashtable
            vDisplay.Add("sName", sName & "@(Access)")
            vDisplay.Add("sPara", eDataBaseType.eDB_Access & "|" & sFile)
            arrvDisp.Add(vDisplay)
        End If

        '=========================================================
        '描述：返回查询结果
        '---------------------------------------------------------
        arr = arrvDisp
        Return arr
    End Function

    ''' <summary>
    ''' Parses the sPara built by OnP8Search. The SQL Server branch returns True whichever keys it
    ''' found, while the Access branch returns True only if the file exists. A missing "|" makes
    ''' arr(1) raise an error that L0 reports, and the result is then False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0

        Dim arr() As String
        Dim arrAcct() As String, arrStr() As String

        Dim lLoop As Integer

        OnAutoSearch = False
        '----------------------------------------------------
        '如果是第一次启动，且参数为空，则不继续
        If StartPara = "" Then
            Exit Function
        End If

        '--------------------------------------------------------
        '1、将参数拆分
        arr = Split(StartPara, "|")

        '---------------------------------------------------
        '获取信息

        If xFormat(arr(0), iDataFormat.iInteger) = eDataBaseType.eDB_SQLServer Then
            'Sqlserver 模式
            mFormInfo.eDataBaseType = (eDataBaseType.eDB_SQLServer)


            ' Example: "Data Source=srv;User ID=sa;Password=p;Initial Catalog=sys" sets AcctServer
            ' to srv, AcctUid to sa, AcctPwd to p and mSYSDB to sys. Keys are lower-cased but not
            ' trimmed, so a key with surrounding spaces matches no case.
            arrAcct = Split(xFormat(arr(1), iDataFormat.iString), ";")
            ' Cleared first so a password from an earlier source does not survive a string that
            ' has none.
            mFormInfo.AcctPwd = ""

            For lLoop = LBound(arrAcct) To UBound(arrAcct)
                arrStr = Split(arrAcct(lLoop), "=")
                Select Case LCase(arrStr(0))
                    Case "data source"
                        mFormInfo.AcctServer = arrStr(1)

                    Case "integrated security"
                        '描述：如果是集成帐户安全登录，sqlserver用的方法为SSPI;
                        '如果采用SQLSERVER登录方式，sqlserver用的方法为“”空;
                        If arrStr(1) = "SSPI" Then
                            mFormInfo.AcctUid = ""
                            mFormInfo.AcctPwd = ""
                        End If

                    Case "user id"
                        mFormInfo.AcctUid = arrStr(1)

                    Case "password"
                        mFormInfo.AcctPwd = arrStr(1)

                    Case "initial catalog"
                        mSYSDB = arrStr(1)
                End Select
            Next

            Return True
        End If

        ' The Access branch keeps only a path that exists, and mFormInfo.AcctFile holds it for
        ' later loading.
        If xFormat(arr(0), iDataFormat.iInteger) = eDataBaseType.eDB_Access Then
            'ACCESS模式
            If File.Exists(xFormat(arr(1), iDataFormat.iString)) Then
                mFormInfo.AcctFile = xFormat(arr(1), iDataFormat.iString)
                OnAutoSearch = True
            End If
        End If


        Exit Function
L0:
        '=========================================================
        '错误处理
        '---------------------------------------------------------
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' Lists the account sets registered in SYS_TZ of the Access account file. The query returns
    ''' columns in this order: code, "code|name", name, type, and a database path built from the
    ''' account file's folder, the code and ".MDB". Example: C:\data\cobra.sys and code 001 give
    ''' C:\data\001.MDB, shown as "001|name". A missing file or an empty result returns the first
    ''' empty table, which has no columns.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As System.Data.DataTable
        On Error GoTo L0

        Dim RetTable As New DataTable
        Dim mTable As DataTable
        Dim DB As String
        Dim sSQL As String

        OnLoadAcctFile = RetTable
        If Not File.Exists(sFile) Then
            '判断文件是否存在
            Exit Function
        End If

        DB = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

        sSQL = "select TZBM "
        sSQL = sSQL & ",TZBM + '|' + TZMC"
        sSQL = sSQL & ",TZMC "
        sSQL = sSQL & ", " & eDataBaseType.eDB_Access
        ' Single quotes in the folder are doubled so the path stays a valid SQL string literal.
        sSQL = sSQL & ",'" & Replace(clsFile.GetParentPath(sFile), "'", "''") & "\' + TZBM + '.MDB'"
        sSQL = sSQL & " from SYS_TZ"
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = DB
        mFormInfo.MyP8Client.CommandText = sSQL
        RetTable = mFormInfo.MyP8Client.GetDataTable

        mTable = New DataTable
        mTable.TableName = "AcctData"

        mTable.Columns.Add("ZtBh")
        mTable.Columns.Add("ZtName")
        mTable.Columns.Add("Database")
        mTable.Columns.Add("ServerName")
        mTable.Columns.Add("DBType")
        ' DBType is typed as the enum so that OnLoadTreeItem can assign Item(4) straight back to
        ' mFormInfo.eDataBaseType; the string from column 3 is converted when stored.
        mTable.Columns("DBType").DataType = GetType(eDataBaseType)
        mTable.Columns.Add("DispName")

        If IsNothing(RetTable) OrElse RetTable.Rows.Count = 0 Then
            Call MsgBox("无金百合财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        Dim X As Integer
        Dim iR As DataRow
        For X = 0 To RetTable.Rows.Count - 1

            ' Rows whose code is empty are skipped and produce no tree node.
            If xFormat(RetTable.Rows(X)(0), iDataFormat.iString) <> "" Then
                iR = mTable.NewRow
                iR.Item("ZtBh") = xFormat(RetTable.Rows(X)(0), iDataFormat.iString)
                iR.Item("ZtName") = xFormat(RetTable.Rows(X)(2), iDataFormat.iString)
                iR.Item("Database") = xFormat(RetTable.Rows(X)(4), iDataFormat.iString)
                ' Every row takes its server name from the combo box, not from the query.
                iR.Item("ServerName") = cobServer.Text
                iR.Item("DBType") = xFormat(RetTable.Rows(X)(3), iDataFormat.iString)
                iR.Item("DispName") = xFormat(RetTable.Rows(X)(1), iDataFormat.iString)

                mTable.Rows.Add(iR)
            End If

        Next

        Return mTable
L0:
        '=========================================================
        '错误处理
        '---------------------------------------------------------
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)

        Exit Function
    End Function

    ''' <summary>
    ''' Builds a one-row AcctData table for a single .mdb file, using the file name without
    ''' extension as code, name and display text; "D:\x\2019.mdb" gives "2019". A missing file
    ''' returns Nothing.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As System.Data.DataTable

        Dim RetTable As DataTable = Nothing
        Dim mTable As DataTable
        Dim iR As DataRow

        If Not File.Exists(sFile) Then
            Exit Function
        End If

        mTable = New DataTable
        mTable.TableName = "AcctData"

        mTable.Columns.Add("ZtBh")
        mTable.Columns.Add("ZtName")
        mTable.Columns.Add("Database")
        mTable.Columns.Add("ServerName")
        mTable.Columns.Add("DBType")
        mTable.Columns("DBType").DataType = GetType(eDataBaseType)
        mTable.Columns.Add("DispName")

        If File.Exists(sFile) Then
            iR = mTable.NewRow
            iR.Item("ZtBh") = xGetFileNameWOExt(sFile)
            iR.Item("ZtName") = xGetFileNameWOExt(sFile)
            iR.Item("Database") = sFile
            iR.Item("ServerName") = cobServer.Text
            iR.Item("DBType") = eDataBaseType.eDB_Access
            iR.Item("DispName") = xGetFileNameWOExt(sFile)

            mTable.Rows.Add(iR)
        End If

        RetTable = mTable

        Return RetTable
    End Function
    ''' <summary>
    ''' Lists account sets from CW_SYSTEM_TZSZ in the system database named by mSYSDB, and falls
    ''' back to OnLoadAcctMore when none was given. Its CONNECT_S column goes into Database, which
    ''' later serves directly as the connection string for that account set.
    ''' </summary>
    Public Function OnLoadAcct() As System.Data.DataTable

        On Error GoTo L0
        Dim RetTable As New DataTable
        Dim mTable As DataTable
        Dim DB As String
        Dim sSQL As String

        OnLoadAcct = RetTable

        If mSYSDB = "" Then
            OnLoadAcct = OnLoadAcctMore()
            Exit Function
        End If

        ' Connects with the server and credentials OnAutoSearch parsed, not the ones typed into
        ' the form.
        DB = xGetConntionString(ConfigData, eDataBaseType.eDB_SQLServer, mSYSDB, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")

        sSQL = "SELECT ID"
        sSQL = sSQL & ",ID + '|' + TZMC"
        sSQL = sSQL & ",TZMC"
        sSQL = sSQL & "," & eDataBaseType.eDB_SQLServer
        sSQL = sSQL & ",CONNECT_S"
        sSQL = sSQL & " FROM CW_SYSTEM_TZSZ"
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = DB
        mFormInfo.MyP8Client.CommandText = sSQL
        RetTable = mFormInfo.MyP8Client.GetDataTable

        mTable = New DataTable

        mTable.TableName = "AcctData"

        mTable.Columns.Add("ZtBh")
        mTable.Columns.Add("ZtName")
        mTable.Columns.Add("Database")
        mTable.Columns.Add("ServerName")
        mTable.Columns.Add("DBType")
        mTable.Columns("DBType").DataType = GetType(eDataBaseType)
        mTable.Columns.Add("DispName")

        ' An empty result shows a message and returns the first empty table, which has no columns.
        If IsNothing(RetTable) OrElse RetTable.Rows.Count = 0 Then
            Call MsgBox("无金百合财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        Dim X As Integer
        Dim iR As DataRow
        For X = 0 To RetTable.Rows.Count - 1

            If xFormat(RetTable.Rows(X)(0), iDataFormat.iString) <> "" Then
                iR = mTable.NewRow
                iR.Item("ZtBh") = xFormat(RetTable.Rows(X)(0), iDataFormat.iString)
                iR.Item("ZtName") = xFormat(RetTable.Rows(X)(2), iDataFormat.iString)
                iR.Item("Database") = xFormat(RetTable.Rows(X)(4), iDataFormat.iString)
                iR.Item("ServerName") = cobServer.Text
                iR.Item("DBType") = xFormat(RetTable.Rows(X)(3), iDataFormat.iString)
                iR.Item("DispName") = xFormat(RetTable.Rows(X)(1), iDataFormat.iString)

                mTable.Rows.Add(iR)
            End If

        Next

        Return mTable
L0:
        '=========================================================
        '错误处理
        '---------------------------------------------------------
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)

        Exit Function
    End Function
    ''' <summary>
    ''' Connects to master and asks xSQL_FindDB for every database that holds CW_SYSTEM_TZSZ, then
    ''' reads them all in one UNION ALL query. Example: databases A and B give "SELECT ... FROM
    ''' [A].dbo.CW_SYSTEM_TZSZ Union All SELECT ... FROM [B].dbo.CW_SYSTEM_TZSZ order by 1". Rows
    ''' are mapped exactly as in OnLoadAcct.
    ''' </summary>
    Public Function OnLoadAcctMore() As System.Data.DataTable
        On Error GoTo L0

        Dim intAcctCount As Long
        Dim RetTable As New DataTable
        Dim mTable As DataTable
        Dim sEndDB As String  '用户选择的数据库連接串
        Dim DB As String

        Dim sSQL As String
        Dim bFirst As Boolean

        OnLoadAcctMore = RetTable

        '自动适配 JBH 10.1、11.0
        DB = xGetConntionString(ConfigData, eDataBaseType.eDB_SQLServer, "master", mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = DB
        SvAcct = xSQL_FindDB(eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "CW_SYSTEM_TZSZ", 0)
        ' When no database qualifies, sSQL stays empty and the query result decides what is
        ' returned.
        intAcctCount = DirectCast(SvAcct(0), DataTable).Rows.Count

        sSQL = ""
        If intAcctCount > 0 Then
            For iDB As Integer = 0 To intAcctCount - 1
                If DirectCast(SvAcct(0), DataTable).Rows(iDB)(0) <> "" Then
                    ' Every qualifying database except the one at index 0 is prefixed with the
                    ' UNION ALL separator.
                    If iDB <> 0 Then
                        sSQL = sSQL & vbCrLf & " Union All " & vbCrLf
                    End If
                    sSQL = sSQL & " SELECT ID"
                    sSQL = sSQL & ",ID + '|' + TZMC"
                    sSQL = sSQL & ",TZMC"
                    sSQL = sSQL & "," & eDataBaseType.eDB_SQLServer
                    sSQL = sSQL & ",CONNECT_S"
                    ' Any "]" in the database name is doubled so the bracket-quoted name stays
                    ' valid.
                    sSQL = sSQL & " FROM  [" & Replace(Convert.ToString(DirectCast(SvAcct(0), DataTable).Rows(iDB)(0)), "]", "]]") & "].dbo.CW_SYSTEM_TZSZ"
                End If
            Next

            ' This ORDER BY applies to the whole union, sorting by the account-set ID.
            sSQL = sSQL & " order by 1"
        End If

        mFormInfo.MyP8Client.ConnectionString = DB
        mFormInfo.MyP8Client.CommandText = sSQL
        RetTable = mFormInfo.MyP8Client.GetDataTable

        mTable = New DataTable

        mTable.TableName = "AcctData"

        mTable.Columns.Add("ZtBh")
        mTable.Columns.Add("ZtName")
        mTable.Columns.Add("Database")
        mTable.Columns.Add("ServerName")
        mTable.Columns.Add("DBType")
        mTable.Columns("DBType").DataType = GetType(eDataBaseType)
        mTable.Columns.Add("DispName")

        If IsNothing(RetTable) OrElse RetTable.Rows.Count = 0 Then
            Call MsgBox("无金百合财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        Dim X As Integer
        Dim iR As DataRow
        For X = 0 To RetTable.Rows.Count - 1

            If xFormat(RetTable.Rows(X)(0), iDataFormat.iString) <> "" Then
                iR = mTable.NewRow
                iR.Item("ZtBh") = xFormat(RetTable.Rows(X)(0), iDataFormat.iString)
                iR.Item("ZtName") = xFormat(RetTable.Rows(X)(2), iDataFormat.iString)
                iR.Item("Database") = xFormat(RetTable.Rows(X)(4), iDataFormat.iString)
                iR.Item("ServerName") = cobServer.Text
                iR.Item("DBType") = xFormat(RetTable.Rows(X)(3), iDataFormat.iString)
                iR.Item("DispName") = xFormat(RetTable.Rows(X)(1), iDataFormat.iString)

                mTable.Rows.Add(iR)
            End If

        Next

        Return mTable
L0:
        '=========================================================
        '错误处理
        '---------------------------------------------------------
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)

        Exit Function
    End Function

    ''' <summary>
    ''' Requires the account set's GBBZ option to be "Y"; otherwise it shows a message and returns
    ''' False. The start year comes from [YEAR] and the end year from NIAN, and an end year below
    ''' 999 counts as years after 2000, so NIAN 19 becomes 2019. m_sConn must already point at the
    ''' account set because fn_Option reads through it.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        MyBase.OnLoadYear(0, 0)

        On Error GoTo L0

        Dim iYear As Integer
        Dim iEYear As Integer

        If fn_Option("GBBZ") <> "Y" Then
            Call MsgBox("该帐套还未完成初始化", MsgBoxStyle.Information)
            Exit Function
        End If

        iYear = CInt(fn_Option("[YEAR]"))
        iEYear = CInt(fn_Option("NIAN"))

        If iEYear < 999 Then
            iEYear = iEYear + 2000
        End If

        MyBase.OnLoadYear(iYear, iEYear)

        Exit Function

L0:
        '=========================================================
        '错误处理
        '---------------------------------------------------------
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)

        Exit Function
    End Function


    ''' <summary>
    ''' Builds the month list for the selected year. The start month is [MONTH] only in the start
    ''' year and 1 otherwise; the end month is YUE, capped at 12, only in the end year and 12
    ''' otherwise. Example: [YEAR] 2019, [MONTH] 4, NIAN 2020, YUE 13 gives 4..12 for 2019 and 1..12
    ''' for 2020. If the start month exceeds the end month, the list is empty.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim iBMonth As Integer
        Dim iEMonth As Integer

        Dim iBYear As Integer
        Dim iEYear As Integer

        Dim i As Integer

        Dim ArrPeriodAcct As New System.Collections.ArrayList

        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        CurYear = mFormInfo.iBegYear

        iBYear = CInt(fn_Option("[YEAR]"))
        iEYear = CInt(fn_Option("NIAN"))
        iBMonth = CInt(fn_Option("[MONTH]"))
        iEMonth = CInt(fn_Option("YUE"))

        If iEMonth > 12 Then
            iEMonth = 12
        End If

        If CurYear = iBYear Then
            iBMonth = iBMonth
        Else
            iBMonth = 1
        End If

        If CurYear = iEYear Then
            iEMonth = iEMonth
        Else
            iEMonth = 12
        End If

        For i = iBMonth To iEMonth
            ArrPeriodAcct.Add(i)
        Next

        MyBase.OnLoadPeriod(ArrPeriodAcct)

        Exit Function
L0:
        '=========================================================
        '错误处理
        '---------------------------------------------------------
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' Picks a loader from the database type and either the collect style or the load type. Each
    ''' AcctData row becomes a top-level node whose text is DispName (column 5) and whose Tag is the
    ''' row, which OnLoadTreeItem and iniTranPar read. If no branch matches, mTmpTable stays Nothing
    ''' and reading Rows raises an error that L0 reports.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        Dim iLoop As Integer
        Dim ti As TreeNode

        On Error GoTo L0

        ' Captured here, this value then drives the SQL dialect for every export query.
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim mTmpTable As DataTable = Nothing

        m_sFile = sFile '选择的文件名

        If m_DataBaseType = eDataBaseType.eDB_Access Then
            If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then

                ' In account mode the account file from the settings is read, not the sFile
                ' argument.
                mTmpTable = OnLoadAcctFile(mFormInfo.mAcctFile)
            Else
                mTmpTable = OnLoadDataFile(sFile)
            End If
        ElseIf m_DataBaseType = eDataBaseType.eDB_SQLServer Then

            If m_eLoadType = eLoadType.Acct Then

                mTmpTable = OnLoadAcct()
            ElseIf m_eLoadType = eLoadType.AcctMore Then

                mTmpTable = OnLoadAcctMore()
            End If
        End If

        Dim tNode As TreeNode
        For iLoop = 0 To mTmpTable.Rows.Count - 1
            tNode = TVItems.Nodes.Add(mTmpTable.Rows(iLoop).Item(5))
            tNode.Tag = mTmpTable.Rows(iLoop)
        Next

        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)
        Exit Sub

L0:
        '=========================================================
        '错误处理
        '---------------------------------------------------------
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Only nodes tagged with a DataRow are handled. For Access, Database is a file path, so the
    ''' file must exist and a connection string is built from it. For SQL Server, Database already
    ''' is the connection string. m_sConn must be set before fn_Option, OnLoadYear and OnLoadPeriod
    ''' run, because all three read the account set through it.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then

            vAcct = e.Tag
            mDBName = vAcct.Item(2)

            mFormInfo.eDataBaseType = vAcct.Item(4)

            If mFormInfo.eDataBaseType = eDataBaseType.eDB_Access Then
                If Not File.Exists(mDBName) Then
                    Call MsgBox("帐套文件丢失!", MsgBoxStyle.Critical)
                    Exit Sub
                End If

                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, , , mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else

                m_sConn = mDBName
            End If

            txtCustName.Text = fn_Option("TZMC")

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Recursive walk: a checked leaf tagged with a DataRow is exported through iniTranPar, and any
    ''' other node is searched further. The result is True only when such a leaf sits directly under
    ''' e; results of the recursive calls are dropped.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean

        Dim tN As TreeNode
        For Each tN In e.Nodes  '遍历每个节点
            If tN.Checked AndAlso tN.Nodes.Count = 0 Then

                If tN.Tag.GetType Is GetType(DataRow) Then
                    GetNode = True

                    iniTranPar(tN)
                End If
            Else
                GetNode(tN)
            End If
        Next
    End Function


    ''' <summary>
    ''' Prepares the shared state for one account set as OnLoadTreeItem does, then runs its batch.
    ''' The company name is the text after the first "|", so "001|Name" gives "Name"; text without
    ''' "|" is used whole. A missing Access file stops here with a message, so that set is not
    ''' exported.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct.Item(2)

        mFormInfo.eDataBaseType = vAcct.Item(4)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If mFormInfo.eDataBaseType = eDataBaseType.eDB_Access Then
            If Not File.Exists(mDBName) Then
                Call MsgBox("帐套文件丢失!", MsgBoxStyle.Critical)
                Exit Function
            End If

            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, , , mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else

            m_sConn = mDBName
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Call OnTranBatch()

    End Function


    ''' <summary>
    ''' Validates input, creates a single-bar progress shared with the base through
    ''' mFormInfo.TranPgr, and sizes it from clsProStep. It then exports each checked account set
    ''' and closes the batch. The return value is never set, so it is False.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        '========================================================================
        '参数定义

        '初始参数信息
        If Not OnCheckInput() Then
            Exit Function
        End If

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi

        '设置进度条
        Dim mProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(mProStep.OnGetSetp)

        GetNode(TVItems)

        OnTranBatchOK()

        Exit Function

    End Function


    ''' <summary>
    ''' Exports one account set. Year and periods are refreshed from the globals first, and the
    ''' define file gets a period count of EndPeriod - BegPeriod + 1 (periods 3 to 5 give 3). The
    ''' selected file types then run in a fixed order: periods, project types, projects, accounts,
    ''' balances, vouchers. Any failure or stop returns False before OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        Dim lCurrentProPeriod As Integer '当前进度
        Dim sTran As String
        Dim bRet As Boolean

        Dim mBegPeriod As Integer
        Dim mEndPeriod As Integer
        Dim iC As Integer
        Dim sTmpClass As String

        Dim dbPath As String
        Dim dbCount As Integer

        CurYear = iCurYear

        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        '----------------------------------------------------------------------------------------------
        '参数设置
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 1

        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")

        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, _
        EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, _
        "", 0, 0, "", "") Then
            Exit Function
        End If

        ' One progress step per completed stage; each stage adds its own step.
        pAvi.xAddStep()

        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            '----------------------------------------------------------------------------------------------
            '科目基础资料

            '创建科目类别档案
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            '-----------------------------------------
            ' 项目类型档案

            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If

            '-----------------------------------------
            '成本中心档案
            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            '-----------------------------------------
            '创建科目档案
            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If

            '-----------------------------------------
            '创建余额档案
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If

            '-----------------------------------------
            '创建凭证
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If


        Call mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Always exports 12 monthly periods of CurYear, whatever periods were selected.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean

        Dim sTran As String
        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, _
            clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, _
        mFormInfo.MyP8Client) Then

            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Cost-centre types come from the year-prefixed ZXHS table as code and name.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean

        Dim sTran As String
        OnTranProjectType = False

        Dim mTable As DataTable
        ' iMaxProjectCount is also set to 1 in OnMyTranProc, so the cost-centre, account, balance
        ' and voucher exports that pass it receive 1 when cost-centre types are not exported.
        iMaxProjectCount = 1
        '读取成本中心分类
        sTran = "SELECT BM"
        sTran = sTran & ",MC"
        sTran = sTran & " FROM " & fn_TBName("ZXHS")
        sTran = sTran & " Order By 1"


        If Not mExportClass.xExport_ToFile(sExportPath, iExportProjectType, _
           mFormInfo.MyP8Client, sTran, pAvi, , 1) Then Exit Function


        If pAvi.xStoped Then
            Exit Function
        End If


        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Exports cost-centre items from ZXXMGK, leaving out rows where either code is '$$$'. Each row
    ''' has the type code, item code, name, an empty content field and two constant 1 values.
    ''' </summary>
    Private Function OnTranProject() As Boolean

        Dim sTran As String
        Dim sTmp As String
        OnTranProject = False


        Dim mTable As DataTable = Nothing


        '读取成本中心
        sTran = "SELECT ZXBM"         'ZXHS
        sTran = sTran & ",BM"         'ZXNR
        sTran = sTran & ",MC"
        sTran = sTran & ",''"       '项目内容
        sTran = sTran & ",1,1"

        sTran = sTran & " FROM " & fn_TBName("ZXXMGK")
        sTran = sTran & " where ZXBM<>'$$$'"
        sTran = sTran & " and BM<>'$$$'"          '不取成本中心本身
        sTran = sTran & " Order By 1"


        If Not mExportClass.xExport_ToFile(sExportPath, iExportProject, _
           mFormInfo.MyP8Client, sTran, pAvi, , iMaxProjectCount) Then Exit Function


        If pAvi.xStoped Then
            Exit Function
        End If


        pAvi.xAddStep()

        OnTranProject = True
    End Function

    ''' <summary>
    ''' Exports one row per KMGK account. The level field is the first character of the code, the
    ''' direction is -1 when YEFX is 'D' and 1 otherwise, and the cost-centre flag and restriction
    ''' come from ZXBM. Example: KMBM "1001", YEFX 'D', ZXBM '$$$' gives level "1", direction -1,
    ''' flag 0 and an empty restriction.
    ''' </summary>
    Private Function OnTranAccount() As Boolean

        Dim sTran As String
        Dim sTmp As String
        OnTranAccount = False


        Dim mTable As DataTable = Nothing

        '读取科目
        sTran = "SELECT KMBM"
        sTran = sTran & ",KMMC"
        ' 金百合層級暫無規則，先按科目長度分
        sTran = sTran & ",left(KMBM,1)"
        sTran = sTran & "," & xSQL_Case(m_DataBaseType, "YEFX='D'", -1, 1)
        ' 金百合項目在帳目層級裡面JBH沒有成本中心，默認帳目設定
        sTran = sTran & "," & xSQL_Case(m_DataBaseType, "ZXBM='$$$'", 0, 1)
        ' 金百合項目在帳目層級裡面JBH沒有成本中心，默認帳目限制項目
        sTran = sTran & "," & xSQL_Case(m_DataBaseType, "ZXBM='$$$'", "''", "ZXBM")

        sTran = sTran & " FROM " & fn_TBName("KMGK")

        sTran = sTran & " Order By 1"


        If Not mExportClass.xExport_ToFile(sExportPath, iExportAccount, _
           mFormInfo.MyP8Client, sTran, pAvi, , iMaxProjectCount) Then Exit Function


        If pAvi.xStoped Then
            Exit Function
        End If


        pAvi.xAddStep()

        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Exports balances in one of two ways, chosen by OnIsZZGLBal. In both, each account in KMGK
    ''' totals the detail accounts (YNXJ='N') whose code starts with its own code: with details
    ''' 100101 at 50 and 100102 at 30, account 1001 gets 80. The '$$$' test keeps JZS rows whose BM
    ''' matches whether the account carries a cost centre.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean

        Dim sTran As String
        OnTranGLBal = False


        Dim ii As Integer

        If OnIsZZGLBal(mFormInfo) Then
            For ii = BegPeriod To EndPeriod
                '按月余额
                sTran = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL)" _
                    & " , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) " _
                    & " FROM ( " _
                    & " SELECT k.KMBM AS KMDM, " & ii & " AS QJ "

                ' The sign is flipped for accounts whose YEFX is 'D'.
                sTran = sTran & " ,sum(a.fAmt) * " & xSQL_Case(m_DataBaseType, "YEFX='D'", -1, 1) & "AS QCYE "

                sTran = sTran & " ,sum(q.fQty) * " & xSQL_Case(m_DataBaseType, "YEFX='D'", -1, 1) & "AS QCSL "

                sTran = sTran & " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "

                sTran = sTran & " FROM (" & fn_TBName("KMGK k")

                sTran = sTran & " left join ("
                sTran = sTran & " select k.KMBM"
                sTran = sTran & ",sum(j.YE) as fAmt"
                sTran = sTran & " FROM " & fn_TBName("JZS j")
                sTran = sTran & " inner join " & fn_TBName("KMGK k") & " on j.KMBM=k.KMBM"
                sTran = sTran & " where j.YF=" & ii - 1
                sTran = sTran & " and k.YNXJ='N'"
                sTran = sTran & " and ((k.ZXBM='$$$' and j.BM='$$$') or (k.ZXBM<>'$$$' and j.BM<>'$$$'))"

                sTran = sTran & " group by k.KMBM"
                sTran = sTran & " ) a on a.KMBM like k.KMBM+'%')"


                sTran = sTran & " left join ("
                sTran = sTran & " select k.KMBM"
                sTran = sTran & ",sum(j.YE) as fQty"
                sTran = sTran & " FROM " & fn_TBName("JZS_SL j")
                sTran = sTran & " inner join " & fn_TBName("KMGK k") & " on j.KMBM=k.KMBM"
                sTran = sTran & " where j.YF=" & ii - 1
                sTran = sTran & " and k.YNXJ='N'"
                sTran = sTran & " and ((k.ZXBM='$$$' and j.BM='$$$') or (k.ZXBM<>'$$$' and j.BM<>'$$$'))"

                sTran = sTran & " group by k.KMBM"
                sTran = sTran & " ) q on q.KMBM like k.KMBM+'%'"

                sTran = sTran & " group by k.KMBM,K.YEFX"

                sTran = sTran & " UNION ALL "

                sTran = sTran & " SELECT k.KMBM AS KMDM, " & ii & " AS QJ "
                sTran = sTran & " ,0 AS QCYE "
                sTran = sTran & " ,0 AS QCSL "
                ' Month ii's amount goes into the debit column when YEFX is not 'D' and into the
                ' credit column when it is, and quantities follow the same split.
                sTran = sTran & " ," & xSQL_Case(m_DataBaseType, "YEFX='D'", "0", "sum(a.fAmt)") & " AS JFLJJE "
                sTran = sTran & " ," & xSQL_Case(m_DataBaseType, "YEFX='D'", "sum(a.fAmt)", "0") & " AS DFLJJE "
                sTran = sTran & " ," & xSQL_Case(m_DataBaseType, "YEFX='D'", "0", "sum(q.fQty)") & " AS JFLJSL "
                sTran = sTran & " ," & xSQL_Case(m_DataBaseType, "YEFX='D'", "sum(q.fQty)", "0") & " AS DFLJSL "

                sTran = sTran & " FROM (" & fn_TBName("KMGK k")

                sTran = sTran & " left join ("
                sTran = sTran & " select k.KMBM"
                sTran = sTran & ",sum(j.YE) as fAmt"
                sTran = sTran & " FROM " & fn_TBName("JZS j")
                sTran = sTran & " inner join " & fn_TBName("KMGK k") & " on j.KMBM=k.KMBM"
                sTran = sTran & " where j.YF=" & ii
                sTran = sTran & " and k.YNXJ='N'"
                sTran = sTran & " and ((k.ZXBM='$$$' and j.BM='$$$') or (k.ZXBM<>'$$$' and j.BM<>'$$$'))"

                sTran = sTran & " group by k.KMBM"
                sTran = sTran & " ) a on a.KMBM like k.KMBM+'%')"


                sTran = sTran & " left join ("
                sTran = sTran & " select k.KMBM"
                sTran = sTran & ",sum(j.YE) as fQty"
                sTran = sTran & " FROM " & fn_TBName("JZS_SL j")
                sTran = sTran & " inner join " & fn_TBName("KMGK k") & " on j.KMBM=k.KMBM"
                sTran = sTran & " where j.YF=" & ii
                sTran = sTran & " and k.YNXJ='N'"
                sTran = sTran & " and ((k.ZXBM='$$$' and j.BM='$$$') or (k.ZXBM<>'$$$' and j.BM<>'$$$'))"

                sTran = sTran & " group by k.KMBM"
                sTran = sTran & " ) q on q.KMBM like k.KMBM+'%'"

                sTran = sTran & " group by k.KMBM,K.YEFX"
                sTran = sTran & " )V "
                sTran = sTran & " GROUP BY V.KMDM"
                sTran = sTran & " order by 1,2"


                ' For every period after the first, the append argument is True, so all months are
                ' exported into one balance file.
                If Not mExportClass.xExport_ToFile(sExportPath, iExportGLBal, _
                   mFormInfo.MyP8Client, sTran, pAvi, (ii > BegPeriod), 1) Then Exit Function


                If pAvi.xStoped Then
                    Exit Function
                End If

            Next
            ' A single progress step covers all months.
            pAvi.xAddStep()

        Else
            '直接从数据库中取累计余额
            sTran = "SELECT k.KMBM"
            sTran = sTran & ",''"

            sTran = sTran & ",sum(a.fAmt) * " & xSQL_Case(m_DataBaseType, "YEFX='D'", -1, 1)

            sTran = sTran & ",sum(q.fQty) * " & xSQL_Case(m_DataBaseType, "YEFX='D'", -1, 1)

            sTran = sTran & " FROM (" & fn_TBName("KMGK k")

            sTran = sTran & " left join ("
            sTran = sTran & " select k.KMBM"
            sTran = sTran & ",sum(j.YE) as fAmt"
            sTran = sTran & " FROM " & fn_TBName("JZS j")
            sTran = sTran & " inner join " & fn_TBName("KMGK k") & " on j.KMBM=k.KMBM"
            sTran = sTran & " where j.YF=" & BegPeriod - 1
            sTran = sTran & " and k.YNXJ='N'"
            sTran = sTran & " and ((k.ZXBM='$$$' and j.BM='$$$') or (k.ZXBM<>'$$$' and j.BM<>'$$$'))"

            sTran = sTran & " group by k.KMBM"
            sTran = sTran & " ) a on a.KMBM like k.KMBM+'%')"


            sTran = sTran & " left join ("
            sTran = sTran & " select k.KMBM"
            sTran = sTran & ",sum(j.YE) as fQty"
            sTran = sTran & " FROM " & fn_TBName("JZS_SL j")
            sTran = sTran & " inner join " & fn_TBName("KMGK k") & " on j.KMBM=k.KMBM"
            sTran = sTran & " where j.YF=" & BegPeriod - 1
            sTran = sTran & " and k.YNXJ='N'"
            sTran = sTran & " and ((k.ZXBM='$$$' and j.BM='$$$') or (k.ZXBM<>'$$$' and j.BM<>'$$$'))"

            sTran = sTran & " group by k.KMBM"
            sTran = sTran & " ) q on q.KMBM like k.KMBM+'%'"

            sTran = sTran & " group by k.KMBM,K.YEFX"

            '辅助帐目余额表
            sTran = sTran & vbCrLf & " Union All " & vbCrLf

            ' Per-cost-centre rows come straight from JZS where BM is not '$$$', with quantities
            ' joined from JZS_SL on the same account, cost centre and month.
            sTran = sTran & " SELECT a.KMBM"
            sTran = sTran & ",a.BM" 'ZXHS
            sTran = sTran & ",a.YE * " & xSQL_Case(m_DataBaseType, "k.YEFX='D'", -1, 1)
            sTran = sTran & ",b.YE * " & xSQL_Case(m_DataBaseType, "k.YEFX='D'", -1, 1)
            sTran = sTran & " FROM ( " & fn_TBName("KMGK k")
            sTran = sTran & " inner join " & fn_TBName("JZS a") & " on k.KMBM=a.KMBM)"
            sTran = sTran & " left join " & fn_TBName("JZS_SL b") & " on a.KMBM=b.KMBM and a.BM=b.BM and a.YF=b.YF"

            sTran = sTran & " where a.YF=" & BegPeriod - 1
            sTran = sTran & " and a.BM <> '$$$'"
            sTran = sTran & vbCrLf & " order by 1,2"

            If Not mExportClass.xExport_ToFile(sExportPath, iExportGLBal, _
               mFormInfo.MyP8Client, sTran, pAvi, , iMaxProjectCount) Then Exit Function

            If pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()
        End If


        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines: PDKSY headers joined to PDK lines on period, category and number, for
    ''' periods BegPeriod to EndPeriod inclusive, ordered by period, category, number and line. The
    ''' first column is always NULL, and the category column holds the name looked up in PZLB.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean

        Dim sTran As String
        OnTranGLVoucher = False

        '读取凭证
        sTran = "SELECT NULL"

        '凭证日期
        If m_DataBaseType = eDataBaseType.eDB_Access Then
            ' The date is built from year, month and day columns with the dialect's own syntax:
            ' DateSerial for Access, conversion of concatenated str() text with style 20 for SQL
            ' Server.
            sTran = sTran & ",DateSerial(m.nian,m.yue,m.ri)"
        ElseIf m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            sTran = sTran & ",convert(datetime,str(m.nian)+ '-' + str(m.yue) + '-' + str(m.ri),20)"
        End If

        '会计期间
        sTran = sTran & ",m.KJQJ"

        '凭证类别编号
        sTran = sTran & ",(select t.MC from " & fn_TBName("PZLB t") & " where BM = m.LB)"

        '凭证号数
        sTran = sTran & ",m.PDH"

        '附件资料数
        sTran = sTran & ",m.FJZS"

        '科目代码
        sTran = sTran & ",b.KMH"

        '辅助核算项目内容编码
        sTran = sTran & "," & xSQL_Case(m_DataBaseType, "b.ZXHS='$$$'", "''", "b.ZXNR") ' 项目内容

        '摘要
        sTran = sTran & ",b.ZY"

        '借方发生额
        sTran = sTran & "," & xSQL_Case(m_DataBaseType, "b.JD='J'", "b.JE", "0") ' 借方金額

        '贷方发生额
        sTran = sTran & "," & xSQL_Case(m_DataBaseType, "b.JD='D'", "b.JE", "0") ' 貸方金額

        '借方数量
        sTran = sTran & "," & xSQL_Case(m_DataBaseType, "b.JD='J'", "b.SL", "0") ' 借方数量

        '贷方数量
        sTran = sTran & "," & xSQL_Case(m_DataBaseType, "b.JD='D'", "b.SL", "0") ' 貸方数量

        '记帐人
        sTran = sTran & ",m.JZR"

        sTran = sTran & " FROM " & fn_TBName("PDKSY m")
        sTran = sTran & " inner join " & fn_TBName("PDK b") & " on m.KJQJ=b.KJQJ and m.LB=b.LB and m.PDH=b.PDH"
        sTran = sTran & " where m.KJQJ between " & BegPeriod & " and " & EndPeriod

        sTran = sTran & " order by m.KJQJ,m.LB,m.PDH,b.bh"


        If Not mExportClass.xExport_ToFile(sExportPath, iExportGLVoucher, _
           mFormInfo.MyP8Client, sTran, pAvi, , iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' True when the user's export selection contains this file type; OnMyTranProc skips each stage
    ''' that is not selected.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Reads the first row of one column from TZSZ in the current account set and returns "" for an
    ''' empty table or no result. The field text goes into the SQL unchanged, so callers pass a
    ''' column name, bracketed where needed, as with [YEAR]. It also resets the client's connection
    ''' to m_sConn.
    ''' </summary>
    Private Function fn_Option(ByVal sField As String) As String
        Dim sSQL As String
        Dim vDispTable As DataTable

        fn_Option = ""

        ' TZSZ has no year prefix, unlike the tables named through fn_TBName.
        sSQL = "select " & sField & " from TZSZ"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        vDispTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vDispTable) OrElse vDispTable.Rows.Count = 0 Then
            fn_Option = ""
        Else
            fn_Option = xFormat(vDispTable.Rows(0).Item(0), iDataFormat.iString)
        End If
    End Function

    ''' <summary>
    ''' Year-specific tables start with the last two digits of the year, and SQL Server adds a
    ''' leading "C". Example: CurYear 2019 and "KMGK k" give "19KMGK k" for Access and "C19KMGK k"
    ''' for SQL Server; an alias passes through because the whole text is appended. An explicit
    ''' iYear of 5 is padded to "0005" and gives "05".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, _
        Optional ByVal iYear As Long = 0) As String

        If iYear = 0 Then
            fn_TBName = Microsoft.VisualBasic.Right(CurYear, 2) & sTableName
        Else
            fn_TBName = Microsoft.VisualBasic.Right(Strings.Format(iYear, "0000"), 2) & sTableName

        End If

        ' The prefix depends on m_DataBaseType, set in OnLoadTree, not on the per-node
        ' mFormInfo.eDataBaseType.
        If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            fn_TBName = "C" & fn_TBName
        End If

    End Function

End Class
