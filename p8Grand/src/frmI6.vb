' Reads general-ledger and inventory data for one or more business units out of an accounting
' database on Oracle, SQL Server, Sybase or SQL Anywhere, and hands each result set to the shared
' export class, which writes the export files. OnP8Search and OnAutoSearch find the server from an
' ini file located through the registry. OnLoadTree then builds a tree with databases as roots and
' units as children; each child is tagged with a row from a table named "AcctData". Clicking a
' unit builds m_sConn and fills the year and period lists. OnTranProc runs a background worker
' whose GetNode pass sets mUnitNo, mDBName and the connection for each checked unit, then calls
' the base batch. OnMyTranProc runs the export steps in a fixed order, and those steps share state
' through class fields.
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports SysProg
Imports p8Form

Public Class frmI6
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Form settings object built in OnP8Start. It carries the database type, the selected year and
    ''' the shared database client (MyP8Client). Every query in this class runs through that client.
    ''' </summary>
    Private m_ClsForm As New p8Form.clsForm
    Private m_vBegDate() As Date

    ''' <summary>
    ''' Connection string for the unit database chosen last. OnLoadTreeItem and iniTranPar build it;
    ''' OnLoadYear, OnGetPeriodCount and A3_IsOldVer run their queries on it.
    ''' </summary>
    Private m_sConn As String = ""

    ''' <summary>
    ''' Database name taken from column 2 of the selected tree row. On Oracle, fn_TBName also uses
    ''' it as the schema prefix of every table name.
    ''' </summary>
    Private mDBName As String = ""  '帐套数据库名称
    Private sCorp As String = ""    '帐套名称
    Private m_ORG As String = ""
    Private sAcct As String = ""    '账套编码
    Private m_PK_Acct As String = ""

    ''' <summary>
    ''' Tagged DataRow of the unit node that was selected or is being exported. Column 0 is the unit
    ''' code, column 1 the name and column 2 the database.
    ''' </summary>
    Private vAcct As DataRow
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Progress and background-worker helper created anew by each OnTranProc run. The export steps
    ''' use it to advance steps and to check Stoped, so they must only run after OnTranProc has
    ''' assigned it.
    ''' </summary>
    Private TranPgr As AsyncHelper
    Private m_dbArr() As ArrayList = Nothing
    Private sBegDate, sEndDate, strDate As String
    ''' <summary>
    ''' Year and period range of the running export. OnMyTranProc copies them from the base form's
    ''' fields. The SQL builders read them directly, so a builder sees the values of the last
    ''' OnMyTranProc call.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Number of auxiliary-analysis columns (customer, supplier, employee, department, project) in
    ''' the account, balance and voucher exports. Column counts and ORDER BY ordinals in those
    ''' queries are computed from it.
    ''' </summary>
    Private iMaxProjectCount As Integer = 5
    ''' <summary>
    ''' Class-level counter used as the loop variable by OnTranGLBal, OnTranGLVoucher and
    ''' OnTranICBal. Those methods change it, and the value left over has no meaning afterwards.
    ''' </summary>
    Private i As Integer
    Private s As String
    Private sBegPeriod As String
    Dim TmpData As DataTable
    Private m_sDriver As String
    Private sql As String = ""
    Private iAcctCount As Integer = 0
    Private bOldVer As Boolean
    Private strTemp As String
    Private strTemp_D_J As String
    Private strTemp_C_J As String
    Private strTemp_D_S As String
    Private strTemp_C_S As String
    ''' <summary>
    ''' Code of the unit being exported. GetNode sets it from the checked node's row, and almost
    ''' every export query filters on ocode equal to it.
    ''' </summary>
    Private mUnitNo As String
    ''' <summary>
    ''' Column of the tagged unit row that holds the unit code. That is ZtBh, which OnLoadSAcct
    ''' fills from fg_orglist.ocode.
    ''' </summary>
    Const iOtherIndex_Unit = 0

    ''' <summary>
    ''' The base start routine is called twice: first with Nothing, then with the settings object
    ''' once it is filled in. The form offers four database types and the financial and inventory
    ''' export groups, and starts on SQL Server. m_DataBaseType is copied here so the loaders have a
    ''' type before OnLoadTree refreshes it.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        m_ClsForm.eCollectType = eCollectType.DataBase
        '数据库
        m_ClsForm.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Oracle, eDataBaseType.eDB_SQLServer, eDataBaseType.eDB_Sybase, eDataBaseType.eDB_AnyWhere}
        m_ClsForm.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin, eExportInfo.iExportInfo_Inv}
        '数据库
        m_ClsForm.eDataBaseType = eDataBaseType.eDB_SQLServer
        m_DataBaseType = m_ClsForm.eDataBaseType
        '文件
        m_ClsForm.DataUsePath = False
        m_ClsForm.DataFile = "*.DB"
        m_ClsForm.DataFileCaption = "I6数据文件 (*.DB)"
        MyBase.OnP8Start(m_ClsForm)
    End Sub

    ''' <summary>
    ''' Builds the server list from Database.ini. The Vendor entry picks the database type from its
    ''' first three letters, compared in upper case, and the section named by Fullname gives
    ''' ServerName. Each entry's sPara has the form "instance|type"; concatenation turns the enum
    ''' into its numeric value, which OnAutoSearch later splits. On any error the message is shown
    ''' and the function ends without a return value, so the caller gets Nothing.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo EndProc
        Dim htObj As New Hashtable, strCurServerName As String, strCurInstance As String, strCurServerValue As String
        Dim arrServer As New ArrayList
        strCurServerName = ""
        ' The registry Root value under the client key is tried first. Only when it is empty is
        ' the middle-tier key read; if both are empty the ini path starts at "\DBcnt".
        Dim sRegValue As String = CommLib.clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\NG\i6Client", "Root", "")
        If sRegValue = "" Then sRegValue = CommLib.clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\NG\i6MidServer", "Root", "")
        Dim sFileName As String = sRegValue & "\DBcnt\Database.ini"
        If System.IO.File.Exists(sFileName) Then
            strCurServerName = "i6-URP国际版"
            strCurServerValue = ""
            Dim strSection As String = CommLib.DBExpand.xReadProFile(sFileName, "Database", "Fullname")
            strCurInstance = ""
            ' For ASA the instance is a fixed name rather than an ini entry. OnAutoSearch stores
            ' it as DataFile, and OnLoadDataFile recognizes it and loads the unit list from the
            ' user tables instead of opening a file.
            Select Case Strings.Left(UCase(CommLib.DBExpand.xReadProFile(sFileName, "Database", "Vendor")), 3)
                Case "ASA"
                    strCurServerName &= "@(" & DBExpand.xGetDatabaseTypeName(eDataBaseType.eDB_AnyWhere) & ")"
                    strCurInstance = "NGSOFT"
                    strCurServerValue = strCurInstance & "|" & DBExpand.eDataBaseType.eDB_AnyWhere
                Case "MSS"
                    strCurServerName &= "@(" & DBExpand.xGetDatabaseTypeName(eDataBaseType.eDB_SQLServer) & ")"
                    strCurInstance = CommLib.DBExpand.xReadProFile(sFileName, strSection, "ServerName")
                    strCurServerValue = strCurInstance & "|" & DBExpand.eDataBaseType.eDB_SQLServer
                Case "SYB"
                    strCurServerName &= "@(" & DBExpand.xGetDatabaseTypeName(eDataBaseType.eDB_Sybase) & ")"
                    strCurInstance = CommLib.DBExpand.xReadProFile(sFileName, strSection, "ServerName")
                    strCurServerValue = strCurInstance & "|" & DBExpand.eDataBaseType.eDB_Sybase
                Case "ORA"
                    strCurServerName &= "@(" & DBExpand.xGetDatabaseTypeName(eDataBaseType.eDB_Oracle) & ")"
                    strCurInstance = CommLib.DBExpand.xReadProFile(sFileName, strSection, "ServerName")
                    strCurServerValue = strCurInstance & "|" & DBExpand.eDataBaseType.eDB_Oracle
            End Select
            If strCurServerName <> "" Then
                htObj = New Hashtable
                htObj.Add("sName", strCurServerName)
                htObj.Add("sPara", strCurServerValue)
                arrServer.Add(htObj)
            End If
        End If
        Return arrServer

EndProc:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Takes an sPara string produced by OnP8Search, such as "SERVER1|&lt;type number&gt;". It
    ''' returns True once the type and either the file or the server combo text are set. An empty
    ''' string, or any error such as a missing "|" part, leaves the result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo EndProc
        m_sDriver = ""
        OnAutoSearch = False

        If StartPara = "" Then
        Else

            Dim strArr As Object
            strArr = Split(StartPara, "|")

            m_ClsForm.eDataBaseType = CInt(strArr(1))
            ' SQL Anywhere is file-based, so part 0 is a data file (or the fixed instance name)
            ' rather than a server. Every other type puts it into the server box that the
            ' connection builders read.
            If CLng(strArr(1)) = CommLib.DBExpand.eDataBaseType.eDB_AnyWhere Then
                '文件
                m_ClsForm.DataFile = strArr(0)
            Else
                cobServer.Text = strArr(0)
            End If

            OnAutoSearch = True
        End If
        Exit Function
EndProc:

    End Function

    ''' <summary>
    ''' Produces the same eight-column layout as OnLoadAcct and OnLoadAcctMore, in the order ZtBh,
    ''' ZtName, Database, ServerName, DBType, UID, PWD, DispName. OnLoadTree depends on that order:
    ''' it reads DispName as column 7 and Database as column 2. Apart from the fixed-name case, the
    ''' result always has exactly one row.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim tb As DataTable = New DataTable
        OnLoadDataFile = Nothing
        Dim dbTable As New DataTable
        dbTable.TableName = "FileData"
        dbTable.Columns.Add("ZtBh")
        dbTable.Columns.Add("ZtName")
        dbTable.Columns.Add("Database")
        dbTable.Columns.Add("ServerName")
        dbTable.Columns.Add("DBType")
        dbTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dbTable.Columns.Add("UID")
        dbTable.Columns.Add("PWD")
        dbTable.Columns.Add("DispName")

        If sFile = "" Then sFile = m_ClsForm.DataFile
        ' The fixed instance name from OnP8Search is compared case-insensitively. It means "no
        ' file": units are listed from the ngusers/ngyeardb tables through OnLoadAcct.
        If UCase(sFile) = "NGSOFT" Then
            '从NGUSERS表取出数据
            OnLoadDataFile = OnLoadAcct()
        Else
            Dim R As DataRow
            ' An existing file is shown by its name without extension, while the full path stays
            ' in Database and ServerName for the connection. A path that does not exist is still
            ' added, with the raw string in every name column.
            If System.IO.File.Exists(sFile) Then

                R = dbTable.NewRow
                R("ZtBh") = CommLib.clsComm.xGetFileNameWOExt(sFile)
                R("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
                R("ServerName") = sFile
                R("Database") = sFile
                R("DBType") = m_DataBaseType
                R("UID") = txtUID.Text
                R("PWD") = txtPWD.Text
                R("DispName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
                dbTable.Rows.Add(R)
            Else
                R = dbTable.NewRow
                R("ZtBh") = sFile
                R("ZtName") = sFile
                R("ServerName") = sFile
                R("Database") = sFile
                R("DBType") = m_DataBaseType
                R("UID") = txtUID.Text
                R("PWD") = txtPWD.Text
                R("DispName") = sFile
                dbTable.Rows.Add(R)
            End If
            OnLoadDataFile = dbTable
        End If
    End Function

    ''' <summary>
    ''' Discovers databases on the server that contain an ACCPER table and returns them in the
    ''' eight-column layout. On SQL Server and Sybase the list of user databases comes from
    ''' master.sysdatabases. On Oracle the list is the owners of an ACCPER table. On any error the
    ''' empty table set at the start is returned after the message.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo EndProc
        Dim arrList As New ArrayList, dbTable As New DataTable
        Dim strConn As String, vData As DataTable, C As DataRow
        Dim TValTable As New DataTable
        Dim i As Integer
        dbTable.TableName = "AcctMoreData"
        dbTable.Columns.Add("ZtBh")
        dbTable.Columns.Add("ZtName")
        dbTable.Columns.Add("Database")
        dbTable.Columns.Add("ServerName")
        dbTable.Columns.Add("DBType")
        dbTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dbTable.Columns.Add("UID")
        dbTable.Columns.Add("PWD")
        dbTable.Columns.Add("DispName")
        strConn = ""
        OnLoadAcctMore = dbTable
        If m_DataBaseType = eDataBaseType.eDB_SQLServer Or m_DataBaseType = eDataBaseType.eDB_Sybase Then
            If bolConWithServer = True Then
                strConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                strConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            ' System and sample databases are excluded by upper-cased name, so a database named
            ' "Master" is skipped as well.
            sql = " Select name "
            sql &= " from sysdatabases "
            sql &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
            sql &= " Order by name "

            '获取所有帐套
            m_ClsForm.MyP8Client.ConnectionString = strConn
            m_ClsForm.MyP8Client.CommandText = sql
            TValTable = m_ClsForm.MyP8Client.GetDataTable

            sql = ""
            ' Builds one UNION ALL query that checks every database at once. With databases A and
            ' B it reads "select 'A' n1 from [A].dbo.sysobjects where upper(name)='ACCPER' and
            ' type='U' union all select 'B' n1 from [B]... order by 1". Only databases holding a
            ' user table ACCPER return their name.
            For i = 0 To TValTable.Rows.Count - 1
                If sql <> "" Then sql &= vbCrLf & " union all "
                sql = sql & " select '" & CommLib.clsComm.xFormat(TValTable.Rows(i).Item(0)) & "' n1"
                sql = sql & " from [" & CommLib.clsComm.xFormat(TValTable.Rows(i).Item(0)) & "].dbo.sysobjects "
                sql &= " where upper(name) ='ACCPER' and type ='U'"
            Next
            If sql <> "" Then
                sql &= " order by 1"
            End If
            ' No user databases at all ends here with a message, before any second query runs; the
            ' caller gets the empty table.
            If sql = "" Then
                CommLib.ModPub.MsgBox("无新中大帐套！", MsgBoxStyle.Information)
                Exit Function
            End If

        ElseIf m_DataBaseType = eDataBaseType.eDB_Oracle Then
            If bolConWithServer = True Then
                strConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                strConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            sql = " select distinct OWNER "
            sql &= " from SYS.ALL_TABLES"
            sql &= " where upper(TABLE_NAME) ='ACCPER'"
            sql &= " order by OWNER "
        End If

        If strConn <> "" Then
            m_ClsForm.MyP8Client.ConnectionString = strConn
            m_ClsForm.MyP8Client.CommandText = sql
            vData = m_ClsForm.MyP8Client.GetDataTable
        Else
            GoTo EndProc
        End If

        ' Each discovered database name fills the code, name, database and display columns alike.
        ' ServerName always takes the server combo text, even when the connection was built from
        ' IP, instance and port.
        If vData.Rows.Count > 0 Then
            For i = 0 To vData.Rows.Count - 1
                C = dbTable.NewRow()
                C("ZtBh") = vData.Rows(i).Item(0)
                C("ZtName") = vData.Rows(i).Item(0)
                C("ServerName") = cobServer.Text
                C("Database") = vData.Rows(i).Item(0)
                C("DBType") = m_DataBaseType
                C("UID") = txtUID.Text
                C("PWD") = txtPWD.Text
                C("DispName") = vData.Rows(i).Item(0)
                dbTable.Rows.Add(C)
            Next i
        Else
            CommLib.ModPub.MsgBox("无新中大帐套！", MsgBoxStyle.Information)
        End If

        Exit Function

EndProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Lists units from the ngusers table joined to ngyeardb on ucode, connecting to a fixed
    ''' database name. The join yields one row per matching ngyeardb row, ordered by ucode and year.
    ''' Rows with an empty ucode are skipped. When the query returns nothing, a message is shown and
    ''' Nothing is returned; so it is on any error.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo EndProc
        Dim dbTable As New DataTable, vTmp As DataTable = Nothing
        Dim strConn, strSQL As String
        Dim strAcct, strAcctName, strAcctDBName As String
        Dim C As DataRow
        Dim j As Integer

        OnLoadAcct = vTmp
        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            ' Only the Oracle connection can use IP, instance and port. The other types always
            ' connect by the server combo text.
            If bolConWithServer = True Then
                strConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, "NGSoft", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                strConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, "NGSoft", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
        Else
            strConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "NGSoft", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        End If
        ' m_DBName is a different field from mDBName, and fn_TBName reads only mDBName, so the
        ' Oracle schema prefix in the query below comes from whatever mDBName holds at this
        ' moment.
        m_DBName = IIf(m_DataBaseType = eDataBaseType.eDB_Oracle, "NGSoft", "")
        strSQL = "SELECT u.ucode"
        strSQL &= ",u.uname"
        strSQL &= ",u.dbname"
        strSQL &= " FROM " & fn_TBName("ngusers", "u")
        strSQL &= "," & fn_TBName("ngyeardb", "y")
        strSQL &= " WHERE u.ucode = y.ucode "
        strSQL &= " ORDER BY u.ucode,y.uyear"

        m_ClsForm.MyP8Client.ConnectionString = strConn
        m_ClsForm.MyP8Client.CommandText = strSQL
        TmpData = m_ClsForm.MyP8Client.GetDataTable

        '确定信息存放的内存表
        dbTable.TableName = "CorpData"
        dbTable.Columns.Add("ZtBh")
        dbTable.Columns.Add("ZtName")
        dbTable.Columns.Add("Database")
        dbTable.Columns.Add("ServerName")
        dbTable.Columns.Add("DBType")
        dbTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dbTable.Columns.Add("UID")
        dbTable.Columns.Add("PWD")
        dbTable.Columns.Add("DispName")

        If TmpData.Rows.Count > 0 Then
            For j = 0 To TmpData.Rows.Count - 1
                If CommLib.clsComm.xFormat(TmpData.Rows(j).Item(0)) <> "" Then
                    strAcct = CommLib.clsComm.xFormat(TmpData.Rows(j).Item(0))
                    strAcctName = CommLib.clsComm.xFormat(TmpData.Rows(j).Item(1))
                    strAcctDBName = CommLib.clsComm.xFormat(TmpData.Rows(j).Item(2))

                    C = dbTable.NewRow()
                    C("ZtBh") = strAcct
                    C("ZtName") = strAcctName
                    C("ServerName") = cobServer.Text
                    C("Database") = strAcctDBName
                    C("DBType") = m_DataBaseType
                    C("UID") = txtUID.Text
                    C("PWD") = txtPWD.Text
                    C("DispName") = strAcctName
                    dbTable.Rows.Add(C)
                End If


            Next j
            Return dbTable
        Else
            CommLib.ModPub.MsgBox("没有搜索到新中大财务软件的帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        Exit Function

EndProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Loads the corporate units (ifcorp='Y') of one database as rows of ocode, name and database,
    ''' in a table named "AcctData". OnLoadTreeItem and GetNode recognize unit nodes by that table
    ''' name. Any error returns Nothing without a message, and so does an empty result after a
    ''' message. OnLoadTree skips that database's children in either case.
    ''' </summary>
    Public Function OnLoadSAcct(ByVal sDBName As String) As DataTable
        On Error GoTo EndProc
        Dim dbTable As New DataTable, vTmp As DataTable = Nothing
        Dim strConn, strSQL As String, vData As DataTable
        Dim C As DataRow
        Dim i As Integer

        OnLoadSAcct = vTmp

        If m_DataBaseType = eDataBaseType.eDB_Oracle Then
            If bolConWithServer = True Then
                strConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                strConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
        Else
            strConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        End If

        strSQL = "select ocode"
        strSQL &= ",oname"
        strSQL &= " From " & fn_TBName("fg_orglist")
        strSQL &= " where ifcorp='Y'"
        strSQL &= " order by 1"
        m_ClsForm.MyP8Client.ConnectionString = strConn
        m_ClsForm.MyP8Client.CommandText = strSQL
        vData = m_ClsForm.MyP8Client.GetDataTable

        dbTable.TableName = "AcctData"
        dbTable.Columns.Add("ZtBh")
        dbTable.Columns.Add("ZtName")
        dbTable.Columns.Add("Database")
        ' Only three columns exist here, so a unit row's Item(0) is the ocode that GetNode reads
        ' as mUnitNo, and Item(2) is the database that iniTranPar connects to.
        If vData.Rows.Count > 0 Then
            For i = 0 To vData.Rows.Count - 1
                If CommLib.clsComm.xFormat(vData.Rows(i).Item(0)) <> "" Then
                    C = dbTable.NewRow()
                    C("ZtBh") = vData.Rows(i).Item(0)
                    C("ZtName") = vData.Rows(i).Item(1)
                    C("Database") = sDBName
                    dbTable.Rows.Add(C)
                End If
            Next i
            Return dbTable
        Else
            CommLib.ModPub.MsgBox("没有财务软件的帐套信息!", MsgBoxStyle.Information)
        End If

        Exit Function

EndProc:

    End Function

    '显示会计期间
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Resets the base year list with (0,0) before querying, so a failed or empty query leaves
        ' the list cleared. The smallest and largest non-empty uyear in accper, read on m_sConn,
        ' give the range passed to the base form. The connection must already be built, as
        ' OnLoadTreeItem does before calling this.
        Dim iYear1, iYear2 As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo EndProc

        sql = "select min(uyear),max(uyear)"
        sql &= " from " & fn_TBName("accper")
        sql &= " where uyear<>''"
        sql &= " order by 1"
        '
        m_ClsForm.MyP8Client.ConnectionString = m_sConn
        m_ClsForm.MyP8Client.CommandText = sql
        Dim dTable As DataTable = m_ClsForm.MyP8Client.GetDataTable
        ' An aggregate with no grouping still returns one row. When accper is empty, both columns
        ' are NULL, the Integer assignment below fails and control goes to the error message.
        If IsNothing(dTable) OrElse dTable.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If
        iYear1 = dTable.Rows(0).Item(0)
        iYear2 = dTable.Rows(0).Item(1)
        MyBase.OnLoadYear(iYear1, iYear2)

        Exit Function

EndProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Fills the period list for the year the base form has selected (m_ClsForm.iBegYear) and
    ''' stores that year in CurYear, which OnGetPeriodCount later reads. It sets no connection
    ''' string and relies on the one OnLoadYear just put on MyP8Client. An empty result still
    ''' reaches the base call with an empty list, after a message.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo EndProc
        MyBase.OnLoadPeriod(Nothing)

        Dim strQuery As String = Nothing
        Dim dTable As DataTable = Nothing, ayyList As New ArrayList
        Dim i As Integer

        CurYear = m_ClsForm.iBegYear
        strQuery = "select accper "
        strQuery &= " from " & fn_TBName("accper")
        strQuery &= " where uyear= " & CurYear
        strQuery &= " order by accper"
        m_ClsForm.MyP8Client.CommandText = strQuery
        dTable = m_ClsForm.MyP8Client.GetDataTable
        If IsNothing(dTable) OrElse dTable.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For i = 0 To dTable.Rows.Count - 1
                ayyList.Add(dTable.Rows(i).Item(0))
            Next i
        End If
        MyBase.OnLoadPeriod(ayyList)
        Exit Function

EndProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Rebuilds the tree from scratch. Each database row becomes a root node tagged with its
    ''' DataRow and labelled from DispName (column 7). Its units from OnLoadSAcct become children
    ''' labelled by name (column 1) and tagged with their "AcctData" rows. A root whose unit query
    ''' fails or is empty stays without children.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo EndProc

        ' The database type is refreshed from the settings object, since the user may have changed
        ' it after OnP8Start; every loader and SQL builder reads this field.
        m_DataBaseType = m_ClsForm.eDataBaseType

        TVItems.Nodes.Clear()
        Dim dbTable As DataTable = Nothing, dData As DataTable, rNode, cNode As TreeNode
        Dim i, iGet As Integer
        '得到公司账套
        If m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
            ' On SQL Anywhere, vData is the file path or fixed name chosen by the user. Any other
            ' type lists databases by load mode: Acct reads the user tables, AcctMore scans the
            ' server.
            dData = OnLoadDataFile(vData)
            If IsNothing(dData) Then Exit Sub
            For i = 0 To dData.Rows.Count - 1
                rNode = TVItems.Nodes.Add(dData.Rows(i).Item(7))
                rNode.Tag = dData.Rows(i)
                dbTable = OnLoadSAcct(rNode.Tag.item(2))
                If IsNothing(dbTable) OrElse dbTable.Rows.Count = 0 Then Continue For
                dbTable.TableName = "AcctData"
                For iGet = 0 To dbTable.Rows.Count - 1
                    cNode = rNode.Nodes.Add(dbTable.Rows(iGet).Item(1))
                    cNode.Tag = dbTable.Rows(iGet)
                Next iGet
                rNode.Expand()
            Next i
            OnSelectFristAcct(TVItems)
        Else
            If m_eLoadType = frmP8Form.eLoadType.Acct Then
                dData = OnLoadAcct()
                If IsNothing(dData) Then Exit Sub
                For i = 0 To dData.Rows.Count - 1
                    rNode = TVItems.Nodes.Add(dData.Rows(i).Item(7))
                    rNode.Tag = dData.Rows(i)
                    dbTable = OnLoadSAcct(rNode.Tag.item(2))
                    If IsNothing(dbTable) OrElse dbTable.Rows.Count = 0 Then Continue For
                    dbTable.TableName = "AcctData"
                    For iGet = 0 To dbTable.Rows.Count - 1
                        cNode = rNode.Nodes.Add(dbTable.Rows(iGet).Item(1))
                        cNode.Tag = dbTable.Rows(iGet)
                    Next iGet
                    rNode.Expand()
                Next i
                OnSelectFristAcct(TVItems)
            ElseIf m_eLoadType = frmP8Form.eLoadType.AcctMore Then

                ' Unlike the other branches there is no Nothing check. If OnLoadAcctMore fails
                ' before creating its table, the loop raises and the error handler shows the
                ' message.
                dData = OnLoadAcctMore()
                For i = 0 To dData.Rows.Count - 1
                    rNode = TVItems.Nodes.Add(dData.Rows(i).Item(7))
                    rNode.Tag = dData.Rows(i)
                    dbTable = OnLoadSAcct(rNode.Tag.item(2))
                    If IsNothing(dbTable) OrElse dbTable.Rows.Count = 0 Then Continue For
                    dbTable.TableName = "AcctData"
                    For iGet = 0 To dbTable.Rows.Count - 1
                        cNode = rNode.Nodes.Add(dbTable.Rows(iGet).Item(1))
                        cNode.Tag = dbTable.Rows(iGet)
                    Next iGet
                    rNode.Expand()
                Next i
                OnSelectFristAcct(TVItems)

            End If
        End If

        Exit Sub

EndProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Reacts only to unit nodes, whose tag rows come from the "AcctData" table; root nodes tagged
    ''' with database rows are ignored. It points the form at the unit's database, then loads years
    ''' before periods. OnLoadPeriod depends on the connection and selected year that the first step
    ''' leaves behind.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        '双击得到核算级别
        If e.Tag.GetType Is GetType(DataRow) Then
            If DirectCast(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = DirectCast(e.Tag, DataRow)
                mDBName = vAcct.Item(2)
                txtCustName.Text = e.Text
                '得到账套定义
                If bolConWithServer Then
                    m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
                Else
                    m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If

                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a table reference for the current database type. On Oracle it is schema-qualified
    ''' with mDBName: with mDBName "ACC01", fn_TBName("gl_acco","b") gives "ACC01.gl_acco b". On the
    ''' other types it gives "gl_acco b".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If m_ClsForm.eDataBaseType = eDataBaseType.eDB_Oracle Then
            fn_TBName = mDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName &= " " + sAliasName
        End If
    End Function

    '获取期间个数
    Public Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList
        ' Returns a two-item list: the number of accper rows for CurYear, then the lowest period
        ' number. It defaults to {12, 1} when the query finds no rows. Periods 1 to 12 give {12,
        ' 1}; periods 0 to 12 would give {13, 0}. The year comes from the CurYear field and the
        ' connection from m_sConn.
        Dim strQuery As String = Nothing, dTable As DataTable = Nothing, ayyList As New ArrayList
        Dim i As Integer, j As Integer
        Dim MyResult As New ArrayList
        MyResult.Add(12)    '期间个数
        MyResult.Add(1)     '起始期间
        OnGetPeriodCount = MyResult

        strQuery = "select accper "
        strQuery &= " from " & fn_TBName("accper")
        strQuery &= " where uyear= " & CurYear
        strQuery &= " order by accper"
        '
        m_ClsForm.MyP8Client.ConnectionString = m_sConn
        m_ClsForm.MyP8Client.CommandText = strQuery
        dTable = m_ClsForm.MyP8Client.GetDataTable
        If IsNothing(dTable) OrElse dTable.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If

        j = dTable.Rows.Count
        i = dTable.Rows(0).Item(0)
        MyResult.Clear()
        MyResult.Add(j)
        MyResult.Add(i)
        OnGetPeriodCount = MyResult

    End Function

    ''' <summary>
    ''' Walks the tree depth-first in node order. Every checked leaf tagged with a DataRow starts
    ''' one full export of that unit: its code goes into mUnitNo, then iniTranPar runs the batch.
    ''' Units are therefore exported one after another on the worker thread. Unchecked leaves
    ''' recurse into their empty child list and do nothing.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim n As TreeNode
        For Each n In e.Nodes
            ' A checked root with no unit children also passes this test. Its code column is ZtBh
            ' from the database row rather than an ocode.
            If n.Checked AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                mUnitNo = n.Tag.item(iOtherIndex_Unit)
                iniTranPar(n)
            Else
                GetNode(n)
            End If
        Next
    End Function

    ''' <summary>
    ''' Sets mDBName and the connection for the unit row in the node's tag, then hands over to the
    ''' base batch. The company name is the part after "|" in the node text, so "001 | Head Office"
    ''' gives "Head Office"; text without "|" is used whole after trimming.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        '得到账套定义
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        m_ClsForm.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    '帐套期间信息处理
    Public Overrides Function OnTranProc() As Boolean
        ' Starts the export without blocking the form. After the input check the transfer controls
        ' are disabled, and a progress helper is created. Its step count comes from
        ' ProgStepManage, and its events are wired to WorkProc and CompleteProc. It is published
        ' on m_ClsForm and started. CompleteProc re-enables the controls.
        If (OnCheckInput() = False) Then Exit Function
        EnableTranStatus(False)

        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me))
        '
        m_ClsForm.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function

    ''' <summary>
    ''' Runs on the background worker. Any exception stops the remaining units, and its message is
    ''' passed out through e.Result. The progress window is disposed in every case, before
    ''' CompleteProc runs.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            GetNode(TVItems)
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' A non-empty Result means WorkProc caught an exception. In that case only the message is
    ''' shown and the success handler OnTranBatchOK is not called.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            CommLib.ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical)
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Checks whether the export file type, converted by Val to its number, is in the list of file
    ''' types the user selected. OnMyTranProc uses it to skip unselected steps.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Counts gl_projtr rows with tr_id=0 on m_sConn and returns True when the result table has a
    ''' row. OnMyTranProc stores the answer in bOldVer.
    ''' </summary>
    Private Function A3_IsOldVer() As Boolean
        Dim strSQL As String
        Dim vTmp As DataTable = Nothing
        strSQL = "select count(*)  from " & fn_TBName("gl_projtr") & " where tr_id=0"
        m_ClsForm.MyP8Client.ConnectionString = m_sConn
        m_ClsForm.MyP8Client.CommandText = strSQL
        vTmp = m_ClsForm.MyP8Client.GetDataTable
        If vTmp.Rows.Count > 0 Then Return True Else Return False
    End Function


    ''' <summary>
    ''' Wraps a column in the database-specific null replacement, "0" by default. Sums and
    ''' differences over balance columns then stay numeric when a column is NULL.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

    ''' <summary>
    ''' Exports one unit, which GetNode and iniTranPar have already selected through mUnitNo and
    ''' m_sConn. It copies the base form's year, period range, export path and selected groups into
    ''' fields, writes the definition file and then runs each selected step. The first step that
    ''' fails or finds the progress stopped ends the run with False and skips OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bOldVer = A3_IsOldVer()

        OnMyTranProc = False
        '
        TranPgr.SetTipText("正在创建主文件...")
        '创建主文件,DOT文件
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, _
                        m_ClsForm.eDataBaseType, iExportInfo, _
                        EndPeriod - BegPeriod + 1, CurYear, _
                        BegPeriod, EndPeriod) Then Exit Function
        ' The definition file is given the number of exported periods, EndPeriod - BegPeriod + 1;
        ' periods 3 to 5 give 3.
        TranPgr.AddStep()

        ' The order of the financial steps matters. OnTranProject resets iMaxProjectCount to 5
        ' before the account, balance and voucher steps size their columns and sort keys by it.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '帐套基本信息
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

            '总帐科目期初余额表
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        ' Inventory steps run after the financial ones and use the same unit code, year and period
        ' range.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            '进销存帐套资料导出
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICCate) AndAlso Not OnTranICCate() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICType) AndAlso Not OnTranICType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICItem) AndAlso Not OnTranICItem() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICStock) AndAlso Not OnTranICStock() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICBussType) AndAlso Not OnTranICBussType() Then Exit Function

            '进销存信息导出
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICBal) AndAlso Not OnTranICBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICList) AndAlso Not OnTranICList() Then Exit Function
        End If
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    '会计期间信息
    Private Function OnTranPeriod() As Boolean
        Dim strSQL As String = ""
        OnTranPeriod = False

        strSQL = "SELECT accper,begindt,enddt "
        strSQL &= " FROM " & fn_TBName("accper")
        strSQL &= " Where uyear = '" & CurYear & "'"
        strSQL &= " ORDER BY accper"

        ' Periods come from accper for CurYear with their start and end dates, in period order.
        ' Each step checks Stoped after the export, so a stop pressed during the export still ends
        ' the run.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, m_ClsForm.MyP8Client, strSQL, TranPgr) Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Emits one (letter, caption) row for each analysis kind that has at least one record for the
    ''' unit: C customer, S supplier, E employee, D department, P project. DISTINCT collapses each
    ''' table's rows to a single pair. The letters match those in OnTranProject and OnTranAccount;
    ''' captions are English on SQL Anywhere and Chinese otherwise.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim strSQL As String = ""
        OnTranProjectType = False

        If m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
            strSQL = ""
            strSQL &= " SELECT distinct 'C','Customer'"
            strSQL &= " from " & fn_TBName("customfile")
            strSQL &= " where ocode = '" & mUnitNo & "'"
            strSQL &= " union all"
            strSQL &= " SELECT distinct 'S','Supplier'"
            strSQL &= " from " & fn_TBName("supplyfile")
            strSQL &= " where ocode = '" & mUnitNo & "'"
            strSQL &= " union all"
            strSQL &= " SELECT distinct 'E','Employee'"
            strSQL &= " from " & fn_TBName("employee")
            strSQL &= " where ocode = '" & mUnitNo & "'"
            strSQL &= " union all"
            strSQL &= " SELECT distinct 'D','Department'"
            strSQL &= " from " & fn_TBName("dept")
            strSQL &= " where ocode = '" & mUnitNo & "'"
            strSQL &= " union all"
            strSQL &= " SELECT distinct 'P','Project'"
            strSQL &= " from " & fn_TBName("fg_item")
            strSQL &= " where ocode = '" & mUnitNo & "'"
            strSQL &= " order by 1"
        Else
            strSQL = ""
            strSQL &= " SELECT distinct 'C','客户核算'"
            strSQL &= " from " & fn_TBName("customfile")
            strSQL &= " where ocode = '" & mUnitNo & "'"
            strSQL &= " union all"
            strSQL &= " SELECT distinct 'S','供应商核算'"
            strSQL &= " from " & fn_TBName("supplyfile")
            strSQL &= " where ocode = '" & mUnitNo & "'"
            strSQL &= " union all"
            strSQL &= " SELECT distinct 'E','人员核算'"
            strSQL &= " from " & fn_TBName("employee")
            strSQL &= " where ocode = '" & mUnitNo & "'"
            strSQL &= " union all"
            strSQL &= " SELECT distinct 'D','部门核算'"
            strSQL &= " from " & fn_TBName("dept")
            strSQL &= " where ocode = '" & mUnitNo & "'"
            strSQL &= " union all"
            strSQL &= " SELECT distinct 'P','项目核算'"
            strSQL &= " from " & fn_TBName("fg_item")
            strSQL &= " where ocode = '" & mUnitNo & "'"
            strSQL &= " order by 1"
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, m_ClsForm.MyP8Client, strSQL, TranPgr) Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranProjectType = True
    End Function

    '核算项目
    Private Function OnTranProject() As Boolean
        ' Lists every analysis item of the unit as (kind letter, code, name, empty string, 1, 1),
        ' ordered by kind and then code. Each item can be matched to its kind from
        ' OnTranProjectType and to the auxiliary codes in balances and vouchers.
        Dim strSQL As String = ""
        OnTranProject = False

        ' iMaxProjectCount is set here and also starts at 5 where it is declared. OnTranAccount,
        ' OnTranGLBal and OnTranGLVoucher size their column lists and sort keys by it, so they see
        ' 5 when this file is not exported.
        iMaxProjectCount = 5

        strSQL = ""
        strSQL &= " SELECT 'C'"
        strSQL &= ",compno"
        strSQL &= ",compname"
        strSQL &= ",''"
        strSQL &= ",1"
        strSQL &= ",1"
        strSQL &= " FROM " & fn_TBName("customfile")
        strSQL &= " where ocode = '" & mUnitNo & "'"
        strSQL &= " union all"
        strSQL &= " SELECT 'S'"
        strSQL &= ",compno"
        strSQL &= ",compname"
        strSQL &= ",''"
        strSQL &= ",1"
        strSQL &= ",1"
        strSQL &= " FROM " & fn_TBName("supplyfile")
        strSQL &= " where ocode = '" & mUnitNo & "'"
        strSQL &= " union all"
        strSQL &= " SELECT 'E'"
        strSQL &= ",empno"
        strSQL &= ",lastname"
        strSQL &= ",''"
        strSQL &= ",1"
        strSQL &= ",1"
        strSQL &= " from " & fn_TBName("employee")
        strSQL &= " where ocode = '" & mUnitNo & "'"
        strSQL &= " union all"
        strSQL &= " SELECT 'D'"
        strSQL &= ",deptno"
        strSQL &= ",deptname"
        strSQL &= ",''"
        strSQL &= ",1"
        strSQL &= ",1"
        strSQL &= " from " & fn_TBName("dept")
        strSQL &= " where ocode = '" & mUnitNo & "'"
        strSQL &= " union all"
        strSQL &= " SELECT 'P'"
        strSQL &= ",proj_code"
        strSQL &= ",proj_name"
        strSQL &= ",''"
        strSQL &= ",1"
        strSQL &= ",1"
        strSQL &= " from " & fn_TBName("fg_item")
        strSQL &= " where ocode = '" & mUnitNo & "'"
        strSQL &= " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, m_ClsForm.MyP8Client, strSQL, TranPgr) Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranProject = True
    End Function

    '总帐科目表
    Private Function OnTranAccount() As Boolean
        ' Exports the unit's chart of accounts. The columns are code, name, the first character of
        ' the code, balance direction (1 when ac_bala='1', else -1) and the number of analysis
        ' flags set, followed by five letter columns. For an account with ac_char='3' and
        ' ac_dept='1' the count is 2 and the letters are 'C', NULL, NULL, 'D', NULL.
        Dim strSQL As String = ""
        OnTranAccount = False

        strSQL = "SELECT ac_code"
        strSQL &= ",ac_name"
        strSQL &= "," & DBExpand.xSQL_SubString(m_DataBaseType, "ac_code", 1, 1)
        strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_bala='1'", "1", "-1")
        strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_char='3'", "1", "0")
        strSQL &= "+" & DBExpand.xSQL_Case(m_DataBaseType, "ac_char='4'", "1", "0")
        strSQL &= "+" & DBExpand.xSQL_Case(m_DataBaseType, "ac_char='5'", "1", "0")
        strSQL &= "+" & DBExpand.xSQL_Case(m_DataBaseType, "ac_dept='1'", "1", "0")
        strSQL &= "+" & DBExpand.xSQL_Case(m_DataBaseType, "ac_proj='1'", "1", "0")
        ' The five letter columns always sit in the order C, S, E, D, P. That matches the
        ' auxiliary column order of the balance and voucher queries, and iMaxProjectCount is
        ' passed so the export knows how many there are.
        strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_char='3'", "'C'", "NULL")
        strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_char='4'", "'S'", "NULL")
        strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_char='5'", "'E'", "NULL")
        strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_dept='1'", "'D'", "NULL")
        strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_proj='1'", "'P'", "NULL")
        strSQL &= " From " & fn_TBName("fg_acco")
        strSQL &= " where ocode = '" & mUnitNo & "'"
        strSQL &= " Order by ac_code"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, m_ClsForm.MyP8Client, strSQL, TranPgr, , iMaxProjectCount) Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranAccount = True
    End Function

    '生成总帐科目余额表
    Private Function OnTranGLBal() As Boolean
        ' Exports opening balances in one of two layouts, chosen by clsFormExpand.OnIsZZGLBal. The
        ' first writes one result per period with the movement of that period. The second writes a
        ' single opening balance per account and per analysis item. Balances are multiplied by 1
        ' for accounts with ac_bala='1' and by -1 otherwise.
        Dim strSQL As String = ""
        Dim j As Integer
        OnTranGLBal = False
        If clsFormExpand.OnIsZZGLBal(m_ClsForm) = True Then
            '出纳专家
            For i = BegPeriod To EndPeriod
                strSQL = "SELECT b.ac_code "
                strSQL &= "," & i
                strTemp = ""           'D_B
                strTemp_D_J = ""
                strTemp_C_J = ""
                ' Each period's opening balance is bf_bala + de_sum - cr_sum plus the net debit of
                ' the exported periods before it. For BegPeriod 3 and period 5, the loop adds
                ' de_ap03 - cr_ap03 + de_ap04 - cr_ap04. For the first exported period it adds
                ' nothing.
                For j = BegPeriod To i - 1
                    strTemp = strTemp & " + " & N2Z("b.de_ap" & Format(j, "00")) & " - " & N2Z("b.cr_ap" & Format(j, "00"))
                Next j
                ' The period's own debit and credit come from the two-digit column pair, such as
                ' de_ap05 and cr_ap05 for period 5.
                strTemp_D_J = N2Z("b.de_ap" & Format(i, "00"))
                strTemp_C_J = N2Z("b.cr_ap" & Format(i, "00"))
                ''
                strSQL &= ",(" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & strTemp & ")"
                strSQL &= " * " & DBExpand.xSQL_Case(m_DataBaseType, "g.ac_bala='1'", "1", "-1")
                strSQL &= " ,0 "
                strSQL &= ",(" & strTemp_D_J & ")"
                strSQL &= ",(" & strTemp_C_J & ")"
                strSQL &= ",0"
                strSQL &= ",0"
                strSQL &= " From " & fn_TBName("gl_acco", "b")
                strSQL &= " ," & fn_TBName("fg_acco", "g")
                strSQL &= " where b.ocode = '" & mUnitNo & "'"
                strSQL &= " and b.uyear = '" & CurYear & "'"
                strSQL &= " and g.ocode = '" & mUnitNo & "'"
                strSQL &= " and b.ac_code = g.ac_code"
                strSQL &= " Order by 1 "

                ' The flag (i > BegPeriod) is False only for the first period, so every later
                ' period goes to the same file type with it set. A failure or stop in any period
                ' ends the step without AddStep.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, m_ClsForm.MyP8Client, strSQL, TranPgr, (i > BegPeriod), 1) Then Exit Function
                If TranPgr.Stoped = True Then Exit Function
            Next i
        Else
            '金蝶,新中大,速达,用友通,帐务承帮,东成OUT就选此结构
            strSQL = "SELECT g.ac_code "
            ' The first part summarizes each account of the chart, with every analysis column
            ' NULL. The NULL count follows iMaxProjectCount, five by default.
            For i = 1 To iMaxProjectCount
                strSQL &= ",NULL"
            Next i
            ' The opening balance adds the net debit of all periods before BegPeriod. For
            ' BegPeriod 3 that is de_ap01 - cr_ap01 + de_ap02 - cr_ap02; for BegPeriod 1 the sum
            ' is only bf_bala + de_sum - cr_sum.
            strTemp = ""
            For i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("b.de_ap" & i.ToString("00")) & " - " & N2Z("b.cr_ap" & i.ToString("00"))
            Next i
            strSQL &= ",sum((" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & strTemp & "))"
            strSQL &= " * " & DBExpand.xSQL_Case(m_DataBaseType, "g.ac_bala='1'", "1", "-1")
            strSQL &= ",0"
            strSQL &= " From " & fn_TBName("fg_acco", "g")
            strSQL &= " left join " & fn_TBName("gl_acco", "b")
            strSQL &= " on b.ocode = g.ocode "
            ' The prefix match rolls each account up over itself and every account whose code
            ' starts with it. Account 1001 therefore sums the rows of 1001, 100101, 100102 and so
            ' on. The uyear test in WHERE drops accounts that have no gl_acco rows for the year.
            strSQL &= " and b.ac_code like g.ac_code + '%' "
            strSQL &= " where b.uyear = '" & CurYear & "'"
            strSQL &= " and g.ocode = '" & mUnitNo & "'"
            strSQL &= " group by g.ac_code,g.ac_bala"

            strSQL &= vbCrLf & " union all" & vbCrLf

            ' The next five parts add one row for each analysis balance. The code goes into its
            ' fixed slot: customer in column 2, supplier in 3, employee in 4, department in 5, and
            ' department plus project in 5 and 6. These parts hard-code five auxiliary columns, so
            ' the union lines up with the first part only while iMaxProjectCount is 5.
            strSQL &= " SELECT b.ac_code "
            strSQL &= ",b.compno,'','','',''"
            strTemp = ""
            For i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("b.den_ap" & Format(i, "00")) & " - " & N2Z("b.crn_ap" & Format(i, "00"))
            Next i
            strSQL &= ",(" & N2Z("b.baln_init") & " + " & N2Z("b.den_sum") & " - " & N2Z("b.crn_sum") & strTemp & ")"
            strSQL &= " * " & DBExpand.xSQL_Case(m_DataBaseType, "g.ac_bala='1'", "1", "-1")
            strSQL &= ",0"
            ' Customer and supplier balances use the baln_init, den_sum, crn_sum and
            ' den_apNN/crn_apNN columns instead of the bf_bala/de_sum/cr_sum names used by the
            ' other tables. The formula is otherwise the same.
            strSQL &= " From " & fn_TBName("cu_total", "b")
            strSQL &= " ," & fn_TBName("fg_acco", "g")
            strSQL &= " where b.ocode = '" & mUnitNo & "'"
            strSQL &= " and b.uyear = '" & CurYear & "'"
            strSQL &= " and g.ocode = '" & mUnitNo & "'"
            strSQL &= " and b.ac_code = g.ac_code"

            strSQL &= vbCrLf & " union all" & vbCrLf

            strSQL &= " SELECT b.ac_code "
            strSQL &= ",'',b.compno,'','',''"
            strTemp = ""
            For i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("b.den_ap" & Format(i, "00")) & " - " & N2Z("b.crn_ap" & Format(i, "00"))
            Next i
            strSQL &= ",(" & N2Z("b.baln_init") & " + " & N2Z("b.den_sum") & " - " & N2Z("b.crn_sum") & strTemp & ")"
            strSQL &= " * " & DBExpand.xSQL_Case(m_DataBaseType, "g.ac_bala='1'", "1", "-1")
            strSQL &= ",0"
            strSQL &= " From " & fn_TBName("ve_total", "b")
            strSQL &= " ," & fn_TBName("fg_acco", "g")
            strSQL &= " where b.ocode = '" & mUnitNo & "'"
            strSQL &= " and b.uyear = '" & CurYear & "'"
            strSQL &= " and g.ocode = '" & mUnitNo & "'"
            strSQL &= " and b.ac_code = g.ac_code"

            strSQL &= vbCrLf & " union all" & vbCrLf

            strSQL &= " SELECT b.ac_code "
            strSQL &= ",'','',b.indivi,'',''"
            strTemp = ""
            For i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
            Next i
            strSQL &= ",(" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & strTemp & ")"
            strSQL &= " * " & DBExpand.xSQL_Case(m_DataBaseType, "g.ac_bala='1'", "1", "-1")
            strSQL &= ",0"
            strSQL &= " From " & fn_TBName("gl_indi", "b")
            strSQL &= " ," & fn_TBName("fg_acco", "g")
            strSQL &= " where b.ocode = '" & mUnitNo & "'"
            strSQL &= " and b.uyear = '" & CurYear & "'"
            strSQL &= " and g.ocode = '" & mUnitNo & "'"
            strSQL &= " and b.ac_code = g.ac_code"

            strSQL &= vbCrLf & " union all" & vbCrLf

            strSQL &= " SELECT b.ac_code "
            strSQL &= ",'','','',b.deptno,''"
            strTemp = ""
            For i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
            Next i
            strSQL &= ",(" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & strTemp & ")"
            strSQL &= " * " & DBExpand.xSQL_Case(m_DataBaseType, "g.ac_bala='1'", "1", "-1")

            strSQL &= ",0"
            strSQL &= " From " & fn_TBName("gl_dept", "b")
            strSQL &= " ," & fn_TBName("fg_acco", "g")
            strSQL &= " where b.ocode = '" & mUnitNo & "'"
            strSQL &= " and b.uyear = '" & CurYear & "'"
            strSQL &= " and g.ocode = '" & mUnitNo & "'"
            strSQL &= " and b.ac_code = g.ac_code"

            strSQL &= vbCrLf & " union all" & vbCrLf

            strSQL &= " SELECT b.ac_code "
            strSQL &= ",'','','',b.deptno,b.proj_code"
            strTemp = ""
            For i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("b.de_ap" & Format(i, "00")) & " - " & N2Z("b.cr_ap" & Format(i, "00"))
            Next i
            strSQL &= ",(" & N2Z("b.bf_bala") & " + " & N2Z("b.de_sum") & " - " & N2Z("b.cr_sum") & strTemp & ")"
            strSQL &= " * " & DBExpand.xSQL_Case(m_DataBaseType, "g.ac_bala='1'", "1", "-1")

            strSQL &= ",0"
            strSQL &= " From " & fn_TBName("gl_proj", "b")
            strSQL &= " ," & fn_TBName("fg_acco", "g")
            strSQL &= " where b.ocode = '" & mUnitNo & "'"
            strSQL &= " and b.uyear = '" & CurYear & "'"
            strSQL &= " and g.ocode = '" & mUnitNo & "'"
            strSQL &= " and b.ac_code = g.ac_code"
            strSQL &= " Order By 1"

            ' The sort keys after column 1 are appended to the last part's ORDER BY. With five
            ' auxiliary columns the clause becomes "Order By 1,2,3,4,5,6", so rows sort by account
            ' and then by each analysis code.
            For i = 1 To iMaxProjectCount
                strSQL &= "," & i + 1
            Next i

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, m_ClsForm.MyP8Client, strSQL, TranPgr, , iMaxProjectCount) Then Exit Function
            If TranPgr.Stoped = True Then Exit Function
        End If
        '
        TranPgr.AddStep()
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Builds one UNION ALL query across the monthly voucher tables gl_trn01 to gl_trn12, taking
    ''' only those from BegPeriod to EndPeriod. Period 3 reads gl_trn03, with the period number
    ''' written as a literal column. Each voucher line is outer-joined to its project-split rows in
    ''' gl_projtr, so a split line yields one row per split.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = ""
        OnTranGLVoucher = False
        For i = BegPeriod To EndPeriod
            If i > BegPeriod Then strSQL &= vbCrLf & " UNION ALL " & vbCrLf
            strSQL &= " Select null"
            strSQL &= ",a.tr_date"
            strSQL &= "," & i
            ' The voucher type name is looked up per row from gl_trtype by the line's type code.
            strSQL &= ",(select type_name from " & fn_TBName("gl_trtype") & " Where type_code = a.tr_type) "
            strSQL &= ",a.tr_num"
            strSQL &= ",a.tr_bills"
            strSQL &= ",a.ac_code"
            ' When a split row exists, its analysis codes and note replace those of the voucher
            ' line. Lines without splits keep their own values.
            strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_custom", "p.tr_custom")
            strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_vendor", "p.tr_vendor")
            strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_indivi", "p.tr_indivi")
            strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_dept", "p.tr_dept")
            strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_proj", "p.tr_proj")
            strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_note", "p.tr_note")
            ' A zero debit on the line stays zero. Otherwise the split amount is used unless there
            ' is no split or the split amount is zero, in which case the line amount is kept.
            ' Credit follows the same rule.
            strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "a.tr_de=0", "0", DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null or p.tr_de=0", "a.tr_de", "p.tr_de"))
            strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "a.tr_cr=0", "0", DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null or p.tr_cr=0", "a.tr_cr", "p.tr_cr"))
            ' The quantity goes into the debit column unless tr_de is NULL and into the credit
            ' column unless tr_cr is NULL. Either way the split quantity is preferred when present
            ' and non-zero.
            strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "a.tr_de is null", "0", DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null or p.quantity=0", "a.quantity", "p.quantity"))
            strSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "a.tr_cr is null", "0", DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null or p.quantity=0", "a.quantity", "p.quantity"))
            strSQL &= ",a.producer"
            ' The line id and split id close the row, as columns 19 and 20 when there are five
            ' auxiliary columns. The final ORDER BY uses them to keep the splits of one line in
            ' order.
            strSQL &= ",a.id,p.id "
            strSQL &= " From " & fn_TBName("gl_trn" & Format(i, "00"), "a")
            ' The outer-join syntax depends on the database. SQL Server uses LEFT JOIN on a
            ' derived table that also drops splits whose project class is 'CashFlow' for this
            ' unit. Oracle uses the (+) marker, and the remaining types use the *= operator.
            If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
                strSQL &= " left join (select gl_projtr.* from gl_projtr left join fg_item on gl_projtr.tr_proj=fg_item.proj_code where fg_item.projclass<>'CashFlow' and fg_item.ocode='" & mUnitNo & "') p "
                strSQL &= " on p.trn_id = a.id"
                strSQL &= " and p.open_num = a.open_num"
                strSQL &= " where a.ocode = '" & mUnitNo & "'"
                strSQL &= " and a.uyear = '" & CurYear & "'"
            Else
                strSQL &= ", " & fn_TBName("gl_projtr", "p")
                strSQL &= " where a.ocode = '" & mUnitNo & "'"
                strSQL &= " and a.uyear = '" & CurYear & "'"
                If m_DataBaseType = eDataBaseType.eDB_Oracle Then
                    strSQL &= " and a.id=p.trn_id(+)"
                    strSQL &= " and a.open_num= p.open_num(+) "
                Else
                    strSQL &= " and a.id*=p.trn_id"
                    strSQL &= " and a.open_num *= p.open_num"
                End If
            End If
        Next i
        ' Rows sort by date (column 2), voucher type name (4) and voucher number (5), then by line
        ' id and split id. Those last two positions are computed as 15 + iMaxProjectCount - 1 and
        ' 16 + iMaxProjectCount - 1, which gives 19 and 20 for five auxiliary columns.
        strSQL &= " Order by 2,4,5"
        strSQL &= "," & 15 + iMaxProjectCount - 1
        strSQL &= "," & 16 + iMaxProjectCount - 1
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, m_ClsForm.MyP8Client, strSQL, TranPgr, , iMaxProjectCount) Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' Exports product classes as (code, name, empty parent, 1, 1). Unlike most inventory queries
    ''' it is not filtered by unit.
    ''' </summary>
    Private Function OnTranICCate() As Boolean
        Dim strSQL As String = ""
        OnTranICCate = False

        strSQL = "SELECT prdclass"
        strSQL &= ",prdname"
        strSQL &= ",''"
        strSQL &= ",1"
        strSQL &= ",1"
        strSQL &= " From " & fn_TBName("prdclass")
        strSQL &= " Order by 1"

        ' The query is written under the iExportICCate2 file type, although the step is gated in
        ' OnMyTranProc by iExportICCate.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICCate2, m_ClsForm.MyP8Client, strSQL, TranPgr) Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranICCate = True
    End Function

    ''' <summary>
    ''' Exports item types as code and name pairs from itemtype, for all units.
    ''' </summary>
    Private Function OnTranICType() As Boolean
        Dim strSQL As String = ""
        OnTranICType = False

        strSQL = "SELECT itemtype"
        strSQL &= ",typename"
        strSQL &= " From " & fn_TBName("itemtype")
        strSQL &= " Order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICType, m_ClsForm.MyP8Client, strSQL, TranPgr) Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranICType = True
    End Function

    ''' <summary>
    ''' Exports items with class, type, description, unit name, planned price and two zero columns.
    ''' A final code is derived from primtdno.
    ''' </summary>
    Private Function OnTranICItem() As Boolean
        Dim strSQL As String = ""
        OnTranICItem = False

        strSQL = "SELECT i.itemno"
        strSQL &= ",i.itemname"
        strSQL &= ",i.prdclass"
        strSQL &= ",i.itemtype"
        strSQL &= ",i.descript"
        strSQL &= ",(select msname from " & fn_TBName("msunit") & " where msunit=i.msunit)"
        strSQL &= ",i.planprc"
        strSQL &= ",0"
        strSQL &= ",0"
        ' primtdno is mapped 1→1, 2→2, 4→3, 5→4, 6→5 and 7→6. Any other value, including 3 and
        ' NULL, becomes 2.
        strSQL &= ",case "
        strSQL &= " when primtdno = 1 then 1"
        strSQL &= " when primtdno = 2 then 2"
        strSQL &= " when primtdno = 4 then 3"
        strSQL &= " when primtdno = 5 then 4"
        strSQL &= " when primtdno = 6 then 5"
        strSQL &= " when primtdno = 7 then 6"
        strSQL &= " else 2 "
        strSQL &= " end"
        strSQL &= " FROM " & fn_TBName("itemdata", "i")

        strSQL &= " Order by 1 "

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICItem, m_ClsForm.MyP8Client, strSQL, TranPgr) Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranICItem = True
    End Function

    ''' <summary>
    ''' Exports warehouses of the unit whose whtype is above zero; OnTranICBal uses the same filter.
    ''' </summary>
    Private Function OnTranICStock() As Boolean
        Dim strSQL As String = ""
        OnTranICStock = False

        strSQL = "SELECT warehouse"
        strSQL &= ",whname"
        strSQL &= " FROM " & fn_TBName("warehouse")
        strSQL &= " where whtype > 0"
        strSQL &= " and ocode='" & mUnitNo & "'"
        strSQL &= " Order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICStock, m_ClsForm.MyP8Client, strSQL, TranPgr) Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranICStock = True
    End Function

    ''' <summary>
    ''' Exports transaction types with a direction flag: transqual 1 gives 0 and every other value
    ''' gives 1.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean
        Dim strSQL As String = ""
        OnTranICBussType = False

        strSQL = "Select transtype"
        strSQL &= ",transname"
        strSQL &= ",case "
        strSQL &= "   when transqual = 1 then 0"
        strSQL &= "   else 1"
        strSQL &= " end"
        strSQL &= " from " & fn_TBName("transtype")
        strSQL &= " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICBussType, m_ClsForm.MyP8Client, strSQL, TranPgr) Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranICBussType = True
    End Function

    '生成存货余额表
    Private Function OnTranICBal() As Boolean
        ' Builds one grouped query per exported period and joins them with UNION ALL, giving a
        ' balance row per period and item. Each part reads ec_invtory rows of CurYear up to that
        ' period, restricted to the unit's warehouses with whtype above zero. The columns are
        ' opening, four zeros, in/out movement, closing, then planned-cost differences.
        Dim sSQL As String = ""
        OnTranICBal = False

        For i = BegPeriod To EndPeriod
            If i > BegPeriod Then sSQL &= vbCrLf & " union all " & vbCrLf

            sSQL &= " SELECT " & i

            sSQL &= ",b.itemno"
            ' Opening quantity and cost sum in minus out over periods before i. For period 3 with
            ' rows in periods 1, 2 and 3, only the rows of 1 and 2 count.
            sSQL &= ",sum(case when b.accper < " & i & " then " & N2Z("b.inqty") & " else 0 end)"
            sSQL &= "-sum(case when b.accper < " & i & " then " & N2Z("b.outqty") & " else 0 end)"
            sSQL &= ",sum(case when b.accper < " & i & " then " & N2Z("b.incost") & " else 0 end)"
            sSQL &= "-sum(case when b.accper < " & i & " then " & N2Z("b.outcost") & " else 0 end)"

            sSQL &= ",0"
            sSQL &= ",0"
            sSQL &= ",0"
            sSQL &= ",0"

            ' Movement columns take only rows of period i, as in-quantity, in-cost, out-quantity
            ' and out-cost.
            sSQL &= ",sum(case when b.accper = " & i & " then " & N2Z("b.inqty") & "   else 0 end)"
            sSQL &= ",sum(case when b.accper = " & i & " then " & N2Z("b.incost") & "  else 0 end)"
            sSQL &= ",sum(case when b.accper = " & i & " then " & N2Z("b.outqty") & "  else 0 end)"
            sSQL &= ",sum(case when b.accper = " & i & " then " & N2Z("b.outcost") & " else 0 end)"
            ' Closing needs no period test, since WHERE already limits rows to accper <= i. It
            ' equals the opening plus the movement of period i.
            sSQL &= ",sum(" & N2Z("b.inqty") & " - " & N2Z("b.outqty") & ")"
            sSQL &= ",sum(" & N2Z("b.incost") & "- " & N2Z("b.outcost") & ")"
            ' The planned-cost difference counts only for items with primtdno 1. Its opening,
            ' movement and closing values follow the same period split as the quantity and cost
            ' columns.
            sSQL &= ",sum(case when i.primtdno= 1 and b.accper < " & i & " then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") - (" & N2Z("b.outcost") & " - " & N2Z("b.outplncost") & ") else 0 end)"
            sSQL &= ",0"
            sSQL &= ",0"

            sSQL &= ",sum(case when i.primtdno= 1 and b.accper = " & i & " then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") else 0 end)"
            sSQL &= ",sum(case when i.primtdno= 1 and b.accper = " & i & " then (" & N2Z("b.outcost") & "- " & N2Z("b.outplncost") & ") else 0 end)"

            sSQL &= ",sum(case when i.primtdno= 1 then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") - (" & N2Z("b.outcost") & " - " & N2Z("b.outplncost") & ") else 0 end)"

            sSQL &= " FROM " & fn_TBName("ec_invtory", "b")
            sSQL &= "," & fn_TBName("itemdata", "i")
            sSQL &= "," & fn_TBName("warehouse", "w")
            sSQL &= " where b.uyear ='" & CurYear & "'"
            sSQL &= " and b.accper <= " & i
            sSQL &= " and b.itemno = i.itemno"
            sSQL &= " and b.warehouse = w.warehouse"
            sSQL &= " and w.whtype >0 "
            sSQL &= " and w.ocode='" & mUnitNo & "'"
            sSQL &= " group by b.itemno"
        Next i
        ' The final sort applies to the whole union, ordering by period and then item code.
        sSQL &= " ORDER BY 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICBal, m_ClsForm.MyP8Client, sSQL, TranPgr) Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranICBal = True
    End Function

    '存货单据
    Private Function OnTranICList() As Boolean
        ' Exports inventory bill lines of the unit for CurYear whose header period lies between
        ' BegPeriod and EndPeriod. Each row carries header fields, the enterprise name looked up
        ' by compno, the line's item, price, quantity and amount, and the item's planned price and
        ' amount. The line id is the sixteenth column.
        Dim strSQL As String = ""
        OnTranICList = False

        strSQL = "SELECT NULL"
        strSQL &= ",m.transno"
        strSQL &= ",m.billno"
        strSQL &= ",m.transdt"
        strSQL &= ",m.warehouse"
        strSQL &= ",'' "
        strSQL &= ",(select compname from " & fn_TBName("enterprise") & " where compno = m.compno )"
        strSQL &= ",b.itemno"
        strSQL &= ",b.prc"
        strSQL &= ",b.qty"
        strSQL &= ",b.mony"
        strSQL &= ",i.planprc"
        strSQL &= ",b.plnmony"
        strSQL &= ",m.descript"
        strSQL &= ",m.filinpsn"
        strSQL &= ",b.lineid"
        strSQL &= " FROM " & fn_TBName("ec_billhead", "m")
        strSQL &= "," & fn_TBName("ec_billbody", "b")
        strSQL &= "," & fn_TBName("itemdata", "i")
        strSQL &= " where m.ocode = '" & mUnitNo & "'"
        strSQL &= " and m.uyear = '" & CurYear & "'"
        strSQL &= " and m.accper between " & BegPeriod & " and " & EndPeriod
        strSQL &= " and m.transid = b.transid"
        strSQL &= " and b.itemno = i.itemno"
        ' Column 1 is NULL for every row, so the order comes from column 16, the line id.
        strSQL &= " Order By 1,16"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICList, m_ClsForm.MyP8Client, strSQL, TranPgr) Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranICList = True
    End Function
End Class
