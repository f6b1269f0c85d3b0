' A Windows form that finds an accounting database, lists its account sets in a tree, and exports
' the checked sets' finance, inventory and fixed-asset data to files through mExportClass.
' OnP8Search and OnAutoSearch find the server and database type. OnLoadTree fills the tree from
' one of three loaders. Picking a node sets m_sConn and loads years and periods. OnTranProc starts
' a background worker, which walks the checked nodes and runs OnMyTranProc once per set. That
' export reads the shared fields CurYear, BegPeriod, EndPeriod, bOldVer, iMaxProjectCount and
' mDBName, which earlier steps must have set.
Imports System.Windows.Forms
Imports System.IO
Imports SysProg
Imports CommLib
Imports p8Form
Imports p8Form.frmP8Form
Imports p8Form.ProgStepManage
Imports System.ComponentModel

Public Class frmA3
    ''' <summary>
    ''' Form settings handed to the base class; its MyP8Client runs every query in this class, and
    ''' its ConnectionString is switched between the server-level and account-level strings as
    ''' different methods run.
    ''' </summary>
    Dim m_ClsForm As New clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string for the selected account set. OnLoadTreeItem and iniTranPar build it;
    ''' OnLoadYear, A3_Option, OnGetPeriodCount and A3_IsOldVer reuse it.
    ''' </summary>
    Dim m_sConn As String = ""
    ''' <summary>
    ''' Database name of the selected account (column 2 of the node's row); fn_TBName uses it as the
    ''' schema prefix on Oracle.
    ''' </summary>
    Dim mDBName As String = ""
    Dim sCorp As String = ""
    Dim m_ORG As String = ""
    Dim m_PK_Acct As String = ""
    Dim vAcct As DataRow
    Dim m_DataBaseType As DBExpand.eDataBaseType
    ''' <summary>
    ''' Progress and worker object for one export run; the export steps read Stoped, call AddStep
    ''' and update the tip text through it.
    ''' </summary>
    Private TranPgr As AsyncHelper
    Dim m_dbArr() As ArrayList = Nothing
    Dim sBegDate, sEndDate As String
    Dim strDate As String
    ''' <summary>
    ''' Year whose period table is read; OnLoadPeriod sets it from iBegYear and OnMyTranProc from
    ''' iCurYear. OnGetPeriodCount and OnTranPeriod filter on it.
    ''' </summary>
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Number of auxiliary columns (customer, supplier, employee, department, project) used by the
    ''' account, balance and voucher exports. The balance union hard-codes five such columns in its
    ''' later branches, so the count must stay 5 for those columns to line up.
    ''' </summary>
    Dim iMaxProjectCount As Integer = 5
    Dim i As Integer
    Dim s As String
    Dim sBegPeriod As String
    ''' <summary>
    ''' Shared result table; OnLoadAcct fills it, while other methods use local tables of the same
    ''' name.
    ''' </summary>
    Dim TmpData As DataTable
    Dim m_sDriver As String
    ''' <summary>
    ''' Scratch SQL text shared by OnLoadAcctMore and OnLoadYear; other methods declare their own
    ''' local sql.
    ''' </summary>
    Dim sql As String = ""
    Dim iAcctCount As Integer = 0
    ''' <summary>
    ''' Fills in the form settings: collect from a database, allow four database types, offer
    ''' finance, fixed-asset and inventory exports, default to SQL Server, and use the "*.DB" file
    ''' pattern for the file-based type. The base is called first with Nothing and then again with
    ''' the filled settings.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        m_ClsForm.eCollectType = clsComm.eCollectType.DataBase
        m_ClsForm.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Oracle,
                                                    DBExpand.eDataBaseType.eDB_SQLServer,
                                                    DBExpand.eDataBaseType.eDB_Sybase,
                                                    DBExpand.eDataBaseType.eDB_AnyWhere}
        m_ClsForm.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin,
                                                  clsComm.eExportInfo.iExportInfo_FA,
                                                  clsComm.eExportInfo.iExportInfo_Inv}
        m_ClsForm.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        ' Cached copy of the type; OnLoadTree refreshes it from m_ClsForm before loading accounts.
        m_DataBaseType = m_ClsForm.eDataBaseType
        m_ClsForm.DataUsePath = False
        m_ClsForm.DataFile = "*.DB"
        m_ClsForm.DataFileCaption = "A3数据文件 (*.DB)"

        MyBase.OnP8Start(m_ClsForm)
    End Sub

    ''' <summary>
    ''' Locates one installed client through the registry and its Database.ini. Returns a list that
    ''' is empty or holds one Hashtable with "sName" (caption) and "sPara" ("server|type number");
    ''' OnAutoSearch later splits that sPara.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo err_

        Dim ht As New Collections.Hashtable
        Dim s As ArrayList = New ArrayList
        Dim sName As String = ""
        Dim sConfigFile As String
        Dim sRoot As String

        ' The client key is tried first; the mid-server key is read only when the client key gives
        ' an empty root.
        sRoot = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\NG\A3Client", "Root")
        If sRoot = "" Then
            sRoot = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\NG\A3MidServer", "Root")
        End If

        sConfigFile = sRoot & "\DBcnt\Database.ini"
        If File.Exists(sConfigFile) = True Then


            sName = "A3-ERP国际版"

            Dim sServerPara As String = ""
            Dim sServicename As String
            Dim sServer As String = ""
            sServicename = DBExpand.xReadProFile(sConfigFile, "Database", "Fullname")

            sServer = ""

            ' Picks the type from the first three upper-cased letters of Vendor. For the
            ' file-based type the server part is the fixed word NGSOFT, which OnLoadDataFile
            ' recognises. An unknown vendor leaves sServerPara empty.
            Select Case Strings.Left(UCase(DBExpand.xReadProFile(sConfigFile, "Database", "Vendor")), 3)
                Case "ASA"
                    sName &= "@" & "(" & DBExpand.xGetDatabaseTypeName(DBExpand.eDataBaseType.eDB_AnyWhere) & ")"
                    sServer = "NGSOFT"
                    sServerPara = sServer & "|" & DBExpand.eDataBaseType.eDB_AnyWhere
                Case "MSS"
                    sName &= "@" & "(" & DBExpand.xGetDatabaseTypeName(DBExpand.eDataBaseType.eDB_SQLServer) & ")"
                    sServer = DBExpand.xReadProFile(sConfigFile, sServicename, "ServerName")
                    sServerPara = sServer & "|" & DBExpand.eDataBaseType.eDB_SQLServer
                Case "SYB"
                    sName &= "@" & "(" & DBExpand.xGetDatabaseTypeName(DBExpand.eDataBaseType.eDB_Sybase) & ")"
                    sServer = DBExpand.xReadProFile(sConfigFile, sServicename, "ServerName")
                    sServerPara = sServer & "|" & DBExpand.eDataBaseType.eDB_Sybase
                Case "ORA"
                    sName &= "@" & "(" & DBExpand.xGetDatabaseTypeName(DBExpand.eDataBaseType.eDB_Oracle) & ")"
                    sServer = DBExpand.xReadProFile(sConfigFile, sServicename, "ServerName")
                    sServerPara = sServer & "|" & DBExpand.eDataBaseType.eDB_Oracle
            End Select

            ' sName already holds text at this point, so an existing config file always adds one
            ' entry.
            If sName <> "" Then
                ht = New Collections.Hashtable
                ht.Add("sName", sName)
                ht.Add("sPara", sServerPara)
                s.Add(ht)
            End If
        End If
        Return s
' On any error, shows the message and returns Nothing, because the function ends without a Return.
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function


    ''' <summary>
    ''' Applies a "server|type" string from OnP8Search. For the file-based type the first part
    ''' becomes DataFile; otherwise it goes into the server box. Returns False on an empty string or
    ''' any error.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_

        m_sDriver = ""

        OnAutoSearch = False
        If StartPara = "" Then Exit Function


        ' A string without "|" makes SV(1) raise, which lands at err_ and returns False.
        Dim SV As Object = Split(StartPara, "|")

        m_ClsForm.eDataBaseType = SV(1)

        If CLng(SV(1)) = DBExpand.eDataBaseType.eDB_AnyWhere Then
            m_ClsForm.DataFile = SV(0)
        Else
            cobServer.Text = SV(0)
        End If


        Return True
err_:
        Exit Function
    End Function


    ''' <summary>
    ''' Builds the account table for the file-based type. It has the same eight columns as the other
    ''' loaders, so OnLoadTree can read column 7 (DispName) and OnLoadTreeItem column 2 (Database)
    ''' from any of them.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim TmpData As DataTable = New DataTable
        Dim DT_Acct As DataTable = Nothing
        Dim NewRow As DataRow


        DT_Acct = New DataTable
        DT_Acct.TableName = "AcctData"
        DT_Acct.Columns.Add("ZtBh")
        DT_Acct.Columns.Add("ZtName")
        DT_Acct.Columns.Add("Database")
        DT_Acct.Columns.Add("ServerName")
        DT_Acct.Columns.Add("DBType")
        DT_Acct.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        DT_Acct.Columns.Add("UID")
        DT_Acct.Columns.Add("PWD")
        DT_Acct.Columns.Add("DispName")

        ' An empty argument falls back to DataFile. The word NGSOFT, in any case, switches to the
        ' registry-style account list in OnLoadAcct.
        If sFile = "" Then sFile = m_ClsForm.DataFile

        If UCase(sFile) = "NGSOFT" Then
            OnLoadDataFile = OnLoadAcct()
            Exit Function
        End If

        ' A missing file gives an empty table and therefore an empty tree.
        If File.Exists(sFile) = True Then
            NewRow = DT_Acct.NewRow
            ' ZtBh takes characters 5-6 of the name without extension and DispName its last four;
            ' for "ab12cd34.DB" these are "cd" and "cd34".
            NewRow("ZtBh") = Mid(clsComm.xGetFileNameWOExt(sFile), 5, 2)
            NewRow("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            NewRow("ServerName") = sFile
            NewRow("Database") = sFile
            NewRow("DBType") = m_DataBaseType
            NewRow("UID") = txtUID.Text
            NewRow("PWD") = txtPWD.Text
            NewRow("DispName") = Strings.Right(clsComm.xGetFileNameWOExt(sFile), 4)

            DT_Acct.Rows.Add(NewRow)
        End If
        OnLoadDataFile = DT_Acct
    End Function


    ''' <summary>
    ''' Lists candidate account databases directly from the server instead of from an account
    ''' register. On SQL Server or Sybase these are the databases holding a user table named ACCPER;
    ''' on Oracle, the owners of such a table. Always returns the table, which is empty after a
    ''' message or error.
    ''' </summary>
    Private Function OnLoadAcctMore() As System.Data.DataTable
        On Error GoTo err_
        Dim sConn As String
        Dim TmpData As New ArrayList
        Dim DT_Acct As New DataTable
        Dim Result2 As New DataTable
        Dim Result3 As DataTable
        Dim NewRow As DataRow
        Dim i, j As Integer

        DT_Acct.TableName = "AcctData"
        DT_Acct.Columns.Add("ZtBh")
        DT_Acct.Columns.Add("ZtName")
        DT_Acct.Columns.Add("Database")
        DT_Acct.Columns.Add("ServerName")
        DT_Acct.Columns.Add("DBType")
        DT_Acct.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        DT_Acct.Columns.Add("UID")
        DT_Acct.Columns.Add("PWD")
        DT_Acct.Columns.Add("DispName")

        sConn = ""
        OnLoadAcctMore = DT_Acct

        If (m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Or m_DataBaseType = DBExpand.eDataBaseType.eDB_Sybase) Then

            If bolConWithServer Then
                ' The connection goes to master, either through the server combo text or through
                ' the IP, instance and port boxes.
                sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            sql = " Select name "
            sql &= " from sysdatabases "
            sql &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
            sql &= " Order by name "
            m_ClsForm.MyP8Client.ConnectionString = sConn
            m_ClsForm.MyP8Client.CommandText = sql
            Result2 = m_ClsForm.MyP8Client.GetDataTable

            sql = ""
            ' Builds one UNION ALL query with one branch per database. Each branch yields the
            ' database name only if that database has the table. Single quotes in the name are
            ' doubled for the literal and "]" is doubled inside the brackets; for example, a]b
            ' becomes [a]]b].
            For i = 0 To Result2.Rows.Count - 1
                If sql <> "" Then sql &= vbCrLf & " union all "
                sql &= " select '" & Replace(clsComm.xFormat(Result2.Rows(i)(0)), "'", "''") & "' n1"
                sql &= " from [" & Replace(clsComm.xFormat(Result2.Rows(i)(0)), "]", "]]") & "].dbo.sysobjects "
                sql &= " where upper(name) ='ACCPER' and type ='U'"
            Next

            If sql <> "" Then
                sql &= " order by 1"
            End If


            ' No user databases means no query, so the user is told and the still-empty table is
            ' returned.
            If sql = "" Then
                MsgBox("无新中大帐套！", MsgBoxStyle.Information)
                Exit Function
            End If
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then

            If bolConWithServer Then
                sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_ClsForm.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_ClsForm.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            sql = " select distinct OWNER "
            sql &= " from SYS.ALL_TABLES"
            sql &= " where upper(TABLE_NAME) ='ACCPER'"
            sql &= " order by OWNER "
        End If

        ' For any type other than the three handled above, sConn stays empty and control jumps to
        ' err_, which shows the error text and returns the empty table.
        If sConn <> "" Then
            m_ClsForm.MyP8Client.ConnectionString = sConn
            m_ClsForm.MyP8Client.CommandText = sql
            Result3 = m_ClsForm.MyP8Client.GetDataTable
        Else
            GoTo err_
        End If


        If Result3.Rows.Count > 0 Then

            For j = 0 To Result3.Rows.Count - 1
                ' ZtBh is blank; the database or owner name fills ZtName, Database and DispName,
                ' so it is both the tree caption and the later connection target.
                NewRow = DT_Acct.NewRow
                NewRow("ZtBh") = ""
                NewRow("ZtName") = Result3.Rows(j)(0)
                NewRow("ServerName") = cobServer.Text
                NewRow("Database") = Result3.Rows(j)(0)
                NewRow("DBType") = m_DataBaseType
                NewRow("UID") = txtUID.Text
                NewRow("PWD") = txtPWD.Text
                NewRow("DispName") = Result3.Rows(j)(0)

                DT_Acct.Rows.Add(NewRow)
            Next
        Else
            MsgBox("无新中大帐套！", MsgBoxStyle.Information)
        End If
        Return DT_Acct
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return DT_Acct
    End Function
    ''' <summary>
    ''' Reads the account register (ngusers joined with ngyeardb) and returns one row per account
    ''' and year. Returns Nothing when there are no rows (after a message) or on error; OnLoadTree
    ''' then stops without adding nodes.
    ''' </summary>
    Public Function OnLoadAcct() As System.Data.DataTable
        On Error GoTo err_

        Dim iYear As Long
        Dim DT_Acct As DataTable = Nothing
        Dim sSql, sConn As String


        ' Oracle may connect through the server name or through IP, instance and port; the other
        ' types always use the server combo text.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            If bolConWithServer Then
                sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_ClsForm.eDataBaseType, "NGSoft", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_ClsForm.eDataBaseType, "NGSoft", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
        Else
            sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "NGSoft", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        End If
        m_DBName = IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, "NGSoft", "")

        '取用户账套相关的财务信息
        sSql = "SELECT u.ucode"
        sSql &= ",u.uname"
        sSql &= ",y.uyear"
        sSql &= ",u.dbname"
        ' myear is the latest year recorded for the same ucode; it decides below which row uses
        ' the bare database name.
        sSql &= ",(select max(uyear) from " & fn_TBName("ngyeardb") & " where ucode = u.ucode) myear"
        sSql &= " FROM " & fn_TBName("ngusers", "u")
        sSql &= "," & fn_TBName("ngyeardb", "y")
        sSql &= " WHERE u.ucode = y.ucode "

        sSql &= " ORDER BY u.ucode,y.uyear"

        m_ClsForm.MyP8Client.ConnectionString = sConn
        m_ClsForm.MyP8Client.CommandText = sSql
        TmpData = m_ClsForm.MyP8Client.GetDataTable


        DT_Acct = New DataTable
        DT_Acct.TableName = "AcctData"
        DT_Acct.Columns.Add("ZtBh")
        DT_Acct.Columns.Add("ZtName")
        DT_Acct.Columns.Add("Database")
        DT_Acct.Columns.Add("ServerName")
        DT_Acct.Columns.Add("DBType")
        DT_Acct.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        DT_Acct.Columns.Add("UID")
        DT_Acct.Columns.Add("PWD")
        DT_Acct.Columns.Add("DispName")
        If TmpData.Rows.Count > 0 Then


            For i As Integer = 0 To TmpData.Rows.Count - 1
                ' Rows with an empty ucode are skipped.
                If clsComm.xFormat(TmpData.Rows(i)(0)) <> "" Then
                    Dim NewRow As DataRow
                    Dim xjs_cbr2 As String
                    Dim xjs_filname As String
                    Dim xjs_dbname As String

                    xjs_cbr2 = clsComm.xFormat(TmpData.Rows(i)(0))
                    iYear = clsComm.xFormat(TmpData.Rows(i)(2))
                    xjs_filname = clsComm.xFormat(TmpData.Rows(i)(1))
                    xjs_dbname = clsComm.xFormat(TmpData.Rows(i)(3))

                    NewRow = DT_Acct.NewRow
                    NewRow("ZtBh") = xjs_cbr2
                    ' ZtName reads "ucode|year name", while DispName holds only the name.
                    NewRow("ZtName") = xjs_cbr2 & "|" & iYear & " " & xjs_filname
                    NewRow("ServerName") = cobServer.Text
                    ' The latest year uses dbname as it is; older years append the year. With
                    ' dbname "abc" and years 2020 and 2021, 2021 maps to "abc" and 2020 to
                    ' "abc2020".
                    NewRow("Database") = IIf(iYear = clsComm.xFormat(TmpData.Rows(i)(4), clsComm.iDataFormat.iInteger), xjs_dbname, xjs_dbname & iYear)
                    NewRow("DBType") = m_DataBaseType
                    NewRow("UID") = txtUID.Text
                    NewRow("PWD") = txtPWD.Text
                    NewRow("DispName") = xjs_filname

                    DT_Acct.Rows.Add(NewRow)
                End If
            Next
            Return DT_Acct
        Else
            MsgBox("没有搜索到新中大财务软件的帐套信息!", MsgBoxStyle.Information)
        End If
        Exit Function
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function


    ''' <summary>
    ''' Finds the range of voucher years in gl_trn12 and passes first and last to the base. Without
    ''' rows, both ends are the current year. The first base call with zeros runs before the query.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim TmpData As DataTable
        Dim i, j As Integer

        MyBase.OnLoadYear(0, 0)

        On Error GoTo err_

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            ' Both date formats start with the four-digit year, so characters 1-4 give the year
            ' text, for example 2019 from 2019.05.31 (style 102).
            sql = "select distinct " & DBExpand.xSQL_SubString(m_ClsForm.eDataBaseType, "to_char(tr_date,'YYYY-MM-DD')", 1, 4)
        Else
            sql = "select distinct " & DBExpand.xSQL_SubString(m_ClsForm.eDataBaseType, "convert(varchar(10),tr_date,102)", 1, 4)
        End If
        sql &= " from " & fn_TBName("gl_trn12")

        sql &= " order by 1"
        ' Sets the account connection on the shared client; OnLoadPeriod, run right after this in
        ' OnLoadTreeItem, relies on it still being set.
        m_ClsForm.MyP8Client.ConnectionString = m_sConn
        m_ClsForm.MyP8Client.CommandText = sql
        TmpData = m_ClsForm.MyP8Client.GetDataTable


        If IsNothing(TmpData) = True OrElse TmpData.Rows.Count = 0 Then
            j = Now().Date.Year

            i = Now().Date.Year
        Else
            ' Rows are ordered, so row 0 is the earliest year and the last row the latest; years
            ' 2019 and 2021 give OnLoadYear(2019, 2021).
            j = TmpData.Rows(0)(0)
            i = TmpData.Rows(TmpData.Rows.Count - 1)(0)
        End If
        'Load year
        MyBase.OnLoadYear(j, i)
        Exit Function

err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Returns the title of gl_def row id = sID as the first cell. With no matching row, Rows(0)
    ''' raises, so callers depend on their own error handling. Callers pass "1" and use the result
    ''' as the lowest period.
    ''' </summary>
    Private Function A3_Option(ByVal sID As String) As String
        Dim TmpData As DataTable
        Dim sql As String = "select title from gl_def where id = " & sID


        m_ClsForm.MyP8Client.ConnectionString = m_sConn
        m_ClsForm.MyP8Client.CommandText = sql
        TmpData = m_ClsForm.MyP8Client.GetDataTable

        Return TmpData.Rows(0)(0)
    End Function


    ''' <summary>
    ''' Lists the periods of iBegYear from the accper table that are not below the A3_Option("1")
    ''' value, and hands them to the base (an empty list after a message if none). It sets no
    ''' connection string and uses whatever the client holds.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo err_
        Dim i As Integer
        MyBase.OnLoadPeriod(Nothing)

        Dim xTmpData As DataTable = Nothing

        Dim sql As String


        Dim Result As New System.Collections.ArrayList
        CurYear = m_ClsForm.iBegYear
        sql = "select accper "
        sql &= " from " & fn_TBName("accper")
        sql &= " where uyear= " & CurYear
        ' A non-numeric option title formats to 0 here, so every period qualifies.
        sql &= " and accper >=" & clsComm.xFormat(A3_Option("1"), clsComm.iDataFormat.iInteger, 0)
        sql &= " order by accper"

        m_ClsForm.MyP8Client.CommandText = sql
        xTmpData = m_ClsForm.MyP8Client.GetDataTable


        If IsNothing(xTmpData) = True OrElse xTmpData.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For i = 0 To xTmpData.Rows.Count - 1
                Result.Add(xTmpData.Rows(i)(0))
            Next
        End If
        MyBase.OnLoadPeriod(Result)

        Exit Function
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Clears the tree and reloads it. The file-based type uses OnLoadDataFile; other types use
    ''' OnLoadAcct or OnLoadAcctMore depending on the base field m_eLoadType. Each row becomes one
    ''' top-level node with DispName as text and the DataRow as Tag.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo err_
        m_DataBaseType = m_ClsForm.eDataBaseType

        TVItems.Nodes.Clear()
        Dim Result As DataTable = Nothing

        'Get data table according to database type
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            Result = OnLoadDataFile(vData)
        Else

            If m_eLoadType = eLoadType.Acct Then
                Result = OnLoadAcct()
            Else
                If m_eLoadType = eLoadType.AcctMore Then
                    Result = OnLoadAcctMore()
                End If
            End If

        End If
        ' Nothing comes from OnLoadAcct on failure or no data, and also when m_eLoadType matches
        ' neither load type.
        If IsNothing(Result) Then Exit Sub

        'Add tree node according to Account data table
        Dim itemRow As DataRow
        Dim NewItem As TreeNode
        For i As Integer = 0 To Result.Rows.Count - 1
            itemRow = Result.Rows(i)
            NewItem = TVItems.Nodes.Add(itemRow(7))
            NewItem.Tag = itemRow
        Next

        ' After expanding, the first account is selected; OnLoadTreeItem fills in connection,
        ' years and periods.
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
err_:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub


    ''' <summary>
    ''' Runs when an account node is chosen. Only nodes tagged with a DataRow act. It builds m_sConn
    ''' for that account's database and then reloads years before periods, because OnLoadPeriod uses
    ''' the connection OnLoadYear puts on the client.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text


            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_ClsForm.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_ClsForm.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Qualifies a table name for the current database type. On Oracle it becomes mDBName.table;
    ''' elsewhere it is the bare name. An alias is appended after a space, for example
    ''' "NGSoft.ngyeardb y" on Oracle.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String

        fn_TBName = ""
        If m_ClsForm.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = mDBName & "." & sTableName
        Else

            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName

    End Function

    ''' <summary>
    ''' Returns {period count, first period} for CurYear, with the same filter as OnLoadPeriod. It
    ''' falls back to {12, 1} when no periods are found; periods 3 to 12 give {10, 3}.
    ''' </summary>
    Public Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList
        Dim i, j As Integer
        Dim Result As New ArrayList
        Dim sql As String
        Dim xTmpData As DataTable = Nothing

        Dim M_PeriodCount As New ArrayList

        Result.Add(12)
        Result.Add(1)
        OnGetPeriodCount = Result

        sql = "select accper "
        sql &= " from " & fn_TBName("accper")
        sql &= " where uyear= " & CurYear
        sql &= " and accper >=" & clsComm.xFormat(A3_Option("1"), clsComm.iDataFormat.iInteger, 0)
        sql &= " order by accper"

        m_ClsForm.MyP8Client.ConnectionString = m_sConn
        m_ClsForm.MyP8Client.CommandText = sql
        xTmpData = m_ClsForm.MyP8Client.GetDataTable


        If IsNothing(xTmpData) = True OrElse xTmpData.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            j = xTmpData.Rows.Count
            i = xTmpData.Rows(0)(0)
            Result.Clear()
            Result.Add(j)
            Result.Add(i)
            OnGetPeriodCount = Result
        End If

    End Function

    ''' <summary>
    ''' Walks the tree recursively. Each checked leaf tagged with a DataRow is exported at once
    ''' through iniTranPar. Every other node, checked or not, is searched deeper, so checked
    ''' accounts at any depth are exported in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean

        Dim MyNode As TreeNode
        For Each MyNode In e.Nodes
            If MyNode.Checked = True AndAlso MyNode.Nodes.Count = 0 AndAlso MyNode.Tag.GetType Is GetType(DataRow) Then
                ' True is returned only when a match was found directly in e.Nodes; results of the
                ' recursive calls are not passed up.
                GetNode = True
                iniTranPar(MyNode)
            Else
                GetNode(MyNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Makes the node's account the current one for export: it sets vAcct, mDBName, the company
    ''' name and the client connection, then runs OnTranBatch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct(2)
        ' The company name is the trimmed part after "|"; "01|2020 Sales" gives "2020 Sales". Text
        ' without "|" is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_ClsForm.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_ClsForm.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        m_ClsForm.MyP8Client.ConnectionString = m_sConn

        OnTranBatch()

    End Function

    ''' <summary>
    ''' Starts the export in the background after OnCheckInput passes. The UI is disabled until
    ''' CompleteProc, and m_ClsForm shares the same progress object so steps and stop requests reach
    ''' the export methods.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function

        EnableTranStatus(False)
        'Asynchronous program
        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The step total comes from ProgStepManage for this form, and the export methods advance
        ' it with AddStep.
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
        m_ClsForm.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function

    ''' <summary>
    ''' Runs on the worker thread. Any exception text becomes e.Result so CompleteProc can show it;
    ''' the progress window is disposed whether or not the walk succeeded.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As DoWorkEventArgs)
        Try
            GetNode(TVItems)

        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Back on completion, the UI is enabled again; an error message replaces the success step
    ''' OnTranBatchOK.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical)
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' True when the user's chosen export file types include the given type.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        With mclsExportFileType
            Return .mArrExportFileType.Contains(Val(i))
        End With
    End Function

    ''' <summary>
    ''' Wraps a column so a null counts as sDevalutValue ("0" by default), written in the syntax of
    ''' the current database type.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
    ''' <summary>
    ''' Set at the start of each OnMyTranProc run and read by OnTranGLVoucher to choose between the
    ''' two voucher query forms.
    ''' </summary>
    Dim bOldVer As Boolean
    ''' <summary>
    ''' Exports one account set. It copies the run parameters from the base fields, writes the
    ''' define file, then runs each selected export in the fixed order below. The first export that
    ''' fails or is stopped ends the run with False; True comes only after OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        Dim Result As Boolean = False

        'Clear used array
        m_dbArr = Nothing

        ' Later export methods read these fields rather than the base fields, so they must be
        ' copied before any export runs.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        '判断A3是老版本还是新版本
        bOldVer = A3_IsOldVer()

        OnMyTranProc = False

        TranPgr.SetTipText("正在创建主文件...")

        ' Period count for the define file: EndPeriod 6 and BegPeriod 4 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_ClsForm.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod) + 1, CurYear, BegPeriod, EndPeriod) = False Then
            Exit Function
        End If

        TranPgr.AddStep()

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If

            ' OnTranProject sets iMaxProjectCount to 5, and the Account, Balance and Voucher
            ' exports use it for column counts and sort clauses. Keep it ahead of them. If the
            ' Project file is not selected, the field keeps its value, which also starts at 5.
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

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) = True Then
            '2.存货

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

        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) = True Then
            '4.固定资产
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

        mExportClass.OnExportOK()

        Return True

    End Function


    ''' <summary>
    ''' Exports the period table rows of CurYear. Like every export below, it returns True only when
    ''' the file write succeeds and the user has not pressed stop, and it advances the progress by
    ''' one step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean

        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False

        sSql = "SELECT accper,begindt,enddt "
        sSql &= " FROM " & fn_TBName("accper")
        sSql &= " Where uyear = '" & CurYear & "'"
        sSql &= " ORDER BY accper"


        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, m_ClsForm.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function

    ''' <summary>
    ''' Produces one row per auxiliary type (C, S, E, D, P) whose source table has at least one
    ''' record. DISTINCT on a constant collapses each table to a single row, and an empty table adds
    ''' none. The file-based type gets English captions; the others get Chinese ones.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean

        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then

            sSql = ""
            sSql &= " SELECT distinct 'C','Customer'"
            sSql &= " from " & fn_TBName("customfile")
            sSql &= " union all"
            sSql &= " SELECT distinct 'S','Supplier'"
            sSql &= " from " & fn_TBName("supplyfile")
            sSql &= " union all"
            sSql &= " SELECT distinct 'E','Employee'"
            sSql &= " from " & fn_TBName("employee")
            sSql &= " union all"
            sSql &= " SELECT distinct 'D','Department'"
            sSql &= " from " & fn_TBName("dept")
            sSql &= " union all"
            sSql &= " SELECT distinct 'P','Project'"
            sSql &= " from " & fn_TBName("fg_item")
            sSql &= " order by 1"
        Else

            sSql = ""
            sSql &= " SELECT distinct 'C','客户核算'"
            sSql &= " from " & fn_TBName("customfile")
            sSql &= " union all"
            sSql &= " SELECT distinct 'S','供应商核算'"
            sSql &= " from " & fn_TBName("supplyfile")
            sSql &= " union all"
            sSql &= " SELECT distinct 'E','人员核算'"
            sSql &= " from " & fn_TBName("employee")
            sSql &= " union all"
            sSql &= " SELECT distinct 'D','部门核算'"
            sSql &= " from " & fn_TBName("dept")
            sSql &= " union all"
            sSql &= " SELECT distinct 'P','项目核算'"
            sSql &= " from " & fn_TBName("fg_item")
            sSql &= " order by 1"
        End If

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, m_ClsForm.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function


    ''' <summary>
    ''' Exports every customer, supplier, employee, department and project as a row: type letter,
    ''' code, name, an empty column, then two constant 1s. Rows are sorted by type letter and code.
    ''' </summary>
    Private Function OnTranProject() As Boolean

        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False

        iMaxProjectCount = 5

        sSql = ""

        sSql &= " SELECT 'C'"
        sSql &= ",compno"
        sSql &= ",compname"
        sSql &= ",''"
        sSql &= ",1"
        sSql &= ",1"
        sSql &= " FROM " & fn_TBName("customfile")
        sSql &= " union all"
        sSql &= " SELECT 'S'"
        sSql &= ",compno"
        sSql &= ",compname"
        sSql &= ",''"
        sSql &= ",1"
        sSql &= ",1"
        sSql &= " FROM " & fn_TBName("supplyfile")
        sSql &= " union all"
        sSql &= " SELECT 'E'"
        sSql &= ",empno"
        sSql &= ",lastname"
        sSql &= ",''"
        sSql &= ",1"
        sSql &= ",1"
        sSql &= " from " & fn_TBName("employee")
        sSql &= " union all"
        sSql &= " SELECT 'D'"
        sSql &= ",deptno"
        sSql &= ",deptname"
        sSql &= ",''"
        sSql &= ",1"
        sSql &= ",1"
        sSql &= " from " & fn_TBName("dept")
        sSql &= " union all"
        sSql &= " SELECT 'P'"
        sSql &= ",proj_code"
        sSql &= ",proj_name"
        sSql &= ",''"
        sSql &= ",1"
        sSql &= ",1"
        sSql &= " from " & fn_TBName("fg_item")

        sSql &= " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, m_ClsForm.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function


    ''' <summary>
    ''' One row per account: code, name, its first character, direction (1 when ac_bala is '1', else
    ''' -1), and the count of auxiliary types, then five columns holding C, S, E, D, P or NULL.
    ''' </summary>
    Private Function OnTranAccount() As Boolean


        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False

        sSql = "SELECT ac_code"
        sSql &= ",ac_name"
        sSql &= "," & DBExpand.xSQL_SubString(m_DataBaseType, "ac_code", 1, 1)
        sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_bala='1'", "1", "-1")
        ' ac_char can match only one of 3, 4 and 5, so the count is at most 3. An account with
        ' ac_char '3' and ac_dept '1' gets 2, with columns C, NULL, NULL, D, NULL.
        sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_char='3'", "1", "0")
        sSql &= "+" & DBExpand.xSQL_Case(m_DataBaseType, "ac_char='4'", "1", "0")
        sSql &= "+" & DBExpand.xSQL_Case(m_DataBaseType, "ac_char='5'", "1", "0")
        sSql &= "+" & DBExpand.xSQL_Case(m_DataBaseType, "ac_dept='1'", "1", "0")
        sSql &= "+" & DBExpand.xSQL_Case(m_DataBaseType, "ac_proj='1'", "1", "0")

        sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_char='3'", "'C'", "NULL")
        sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_char='4'", "'S'", "NULL")
        sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_char='5'", "'E'", "NULL")
        sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_dept='1'", "'D'", "NULL")
        sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "ac_proj='1'", "'P'", "NULL")

        sSql &= " From " & fn_TBName("fg_acco")
        sSql &= " Order by ac_code"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, m_ClsForm.MyP8Client, sSql, TranPgr, , iMaxProjectCount) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function

    ''' <summary>
    ''' Scratch SQL fragments used only while OnTranGLBal builds its queries.
    ''' </summary>
    Dim strTemp As String
    Dim strTemp_D_J As String
    Dim strTemp_C_J As String
    Dim strTemp_D_S As String
    Dim strTemp_C_S As String

    ''' <summary>
    ''' Exports account balances in one of two forms chosen by OnIsZZGLBal: one query per period
    ''' with opening balance, period movement and quantity, or a single union giving opening
    ''' balances at BegPeriod broken down by auxiliary item. Its loops use the class field i, shared
    ''' with OnTranGLVoucher and OnTranICBal.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean

        Dim sSql As String = ""
        Dim Result As Boolean = False

        Dim i2, i5 As Integer

        If CommLib.clsFormExpand.OnIsZZGLBal(m_ClsForm) = True Then

            ' One query and one export call per period. The argument i > BegPeriod is False only
            ' for the first period and True for each later one.
            For Me.i = BegPeriod To EndPeriod
                '1.会计科目期初余额\本年累计借贷方\发生额
                sSql = "SELECT p.ac_code "
                sSql &= "," & i

                strTemp = ""
                strTemp_D_J = ""
                strTemp_C_J = ""
                ' The opening balance adds movements from BegPeriod up to the period before i.
                ' With BegPeriod 3 and i 5 it adds de_ap03-cr_ap03 and de_ap04-cr_ap04; for i
                ' equal to BegPeriod it adds nothing.
                For i2 = BegPeriod To i - 1
                    strTemp = strTemp & " + " & N2Z("b.de_ap" + Format(i2, "00"), "0") & " - " & N2Z("b.cr_ap" + Format(i2, "00"), "0")
                Next

                strTemp_D_J = N2Z("b.de_ap" + Format(i, "00"), "0")
                strTemp_C_J = N2Z("b.cr_ap" + Format(i, "00"), "0")

                ' Balance is signed first by the detail account's direction (t) and then by the
                ' parent's (p). A credit detail under a debit parent thus counts negative.
                sSql &= ",sum(" & N2Z("b.bf_bala", "0")
                sSql &= " + (" & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & strTemp & ")"
                sSql &= " * " _
                    & DBExpand.xSQL_Case(m_DataBaseType, "t.ac_bala='1'", "1", "-1")

                sSql &= ")"
                sSql &= " * " _
                    & DBExpand.xSQL_Case(m_DataBaseType, "p.ac_bala='1'", "1", "-1")

                '        2.现金信息
                strTemp = ""
                strTemp_D_S = ""
                strTemp_C_S = ""
                For i5 = BegPeriod To i - 1
                    strTemp = strTemp & " + " & N2Z("s.acp_ap" + Format(i5, "00"), "0") & " - " & N2Z("s.pay_ap" + Format(i5, "00"), "0")
                Next
                strTemp_D_S = N2Z("s.acp_ap" + Format(i, "00"), "0")
                strTemp_C_S = N2Z("s.pay_ap" + Format(i, "00"), "0")

                sSql &= ",sum(" & N2Z("s.bf_bala", "0")
                sSql &= "+ (" & N2Z("s.acp_sum", "0") & " - " & N2Z("s.pay_sum", "0") & strTemp & ")"
                sSql &= "* " _
                    & DBExpand.xSQL_Case(m_DataBaseType, "t.ac_bala='1'", "1", "-1")

                sSql &= ")"
                sSql &= " * " _
                    & DBExpand.xSQL_Case(m_DataBaseType, "p.ac_bala='1'", "1", "-1")

                sSql &= ",sum(" & strTemp_D_J & ")"
                sSql &= ",sum(" & strTemp_C_J & ")"

                sSql &= ",sum(" & strTemp_D_S & ")"
                sSql &= ",sum(" & strTemp_C_S & ")"

                ' Quantities come from a left join, so accounts without quantity rows still appear
                ' with null quantity terms turned into 0 by N2Z.
                sSql &= " From (" & fn_TBName("gl_acco", "b")
                sSql &= " left join " & fn_TBName("gl_quan", "s")
                sSql &= " on b.ac_code = s.ac_code "
                sSql &= " left join " & fn_TBName("fg_acco", "t")
                sSql &= " on b.ac_code = t.ac_code " & ")"

                ' The LIKE prefix join rolls every detail account up into each ancestor; parent
                ' 1001 collects 1001 and 100101. Oracle concatenates with || and the others with
                ' +.
                sSql &= " inner join " & fn_TBName("fg_acco", "p")
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sSql &= " on b.ac_code Like p.ac_code || '%' "
                Else
                    sSql &= " on b.ac_code Like p.ac_code + '%' "
                End If

                ' Grouping also by t.ac_bala can give a parent more than one row when its children
                ' differ in direction.
                sSql &= " Group by p.ac_code,p.ac_bala,t.ac_bala "
                sSql &= " Order by 1 "

                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, m_ClsForm.MyP8Client, sSql, TranPgr, i > BegPeriod, 1) = False Then
                    Exit Function
                End If

                If TranPgr.Stoped() = True Then
                    Exit Function
                End If

            Next

        Else


            ' Account-level rows carry iMaxProjectCount NULL auxiliary columns; each union branch
            ' below fills exactly one or two of five fixed columns, so the counts must agree.
            sSql = "SELECT p.ac_code "
            For Me.i = 1 To iMaxProjectCount
                sSql &= ",NULL"
            Next
            strTemp = ""
            ' Movements from period 1 up to BegPeriod-1 are added to the year-start balance to
            ' give the balance at BegPeriod; with BegPeriod 1 the loop adds nothing.
            For Me.i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("b.de_ap" + Format(i, "00"), "0") & " - " & N2Z("b.cr_ap" + Format(i, "00"), "0")
            Next

            '1.会计科目期初余额\本年累计借贷方\发生额
            sSql &= ",sum(" & N2Z("b.bf_bala", "0")
            sSql &= " + (" & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & strTemp & ")"
            sSql &= ")" _
             & " * " _
             & DBExpand.xSQL_Case(m_DataBaseType, "d.ac_bala='1'", "1", "-1")

            strTemp = ""
            For Me.i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("s.acp_ap" + Format(i, "00"), "0") & " - " & N2Z("s.pay_ap" + Format(i, "00"), "0")
            Next

            '        2.现金信息
            sSql &= ",sum(" & N2Z("s.bf_bala", "0")
            sSql &= "+ (" & N2Z("s.acp_sum", "0") & " - " & N2Z("s.pay_sum", "0") & strTemp & ")"
            sSql &= ")" _
             & "* " _
             & DBExpand.xSQL_Case(m_DataBaseType, "d.ac_bala='1'", "1", "-1")

            sSql &= " From (" & fn_TBName("gl_acco", "b")
            sSql &= " left join " & fn_TBName("gl_quan", "s")
            sSql &= " on b.ac_code = s.ac_code " & ")"
            sSql &= " inner join " & fn_TBName("fg_acco", "p")

            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSql &= " on b.ac_code Like p.ac_code || '%' "
            Else
                sSql &= " on b.ac_code Like p.ac_code + '%' "
            End If

            sSql &= " inner join fg_acco d on d.ac_code=p.ac_code"

            sSql &= " Group by p.ac_code,d.ac_bala "

            sSql &= vbCrLf & " union all" & vbCrLf
            sSql &= " SELECT f.ac_code "

            ' Customer rows put compno in the first auxiliary column. Supplier, employee,
            ' department and project rows below use the second, third, fourth, and fourth plus
            ' fifth columns.
            sSql &= ",b.compno,'','','',''"
            '3.客户
            strTemp = ""
            For Me.i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("b.den_ap" + Format(i, "00"), "0") & " - " & N2Z("b.crn_ap" + Format(i, "00"), "0")
            Next

            sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "d.ac_bala='1'", "1", "-1")

            ' Here the sign multiplies the summed balance once, using only the account's own
            ' direction d.
            sSql &= " * sum(" & N2Z("b.baln_init", "0")
            sSql &= " + " & N2Z("b.den_sum", "0") & " - " & N2Z("b.crn_sum", "0") & strTemp & ")"

            strTemp = ""
            For Me.i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("s.acp_ap" + Format(i, "00"), "0") & " - " & N2Z("s.pay_ap" + Format(i, "00"), "0")
            Next

            sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "d.ac_bala='1'", "1", "-1")

            sSql &= " * sum(" & N2Z("s.bf_init", "0")
            sSql &= " + " & N2Z("s.acp_sum", "0") & " - " & N2Z("s.pay_sum", "0") & strTemp & ")"


            sSql &= "From (" & fn_TBName("cu_total", "b")
            sSql &= " left join " & fn_TBName("cu_quan", "s")
            sSql &= " on b.compno = s.compno and b.ac_code = s.ac_code " & ")"

            sSql &= " inner join " & fn_TBName("gl_acco", "f")
            sSql &= " on  f.ac_code=b.ac_code"

            sSql = sSql & " inner join " & fn_TBName("fg_acco", "d")
            ' Only accounts with ac_char '3' take customer rows; '4' takes suppliers, '5'
            ' employees, ac_dept departments and ac_proj projects.
            sSql &= " on d.ac_char='3' and f.ac_code=d.ac_code"

            sSql &= " group by f.ac_code,b.compno,d.ac_bala"

            sSql &= vbCrLf & " union all" & vbCrLf
            sSql &= " SELECT f.ac_code "
            sSql &= ",'',b.compno,'','',''"

            '3.供应商
            strTemp = ""
            For Me.i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("b.den_ap" + Format(i, "00"), "0") & " - " & N2Z("b.crn_ap" + Format(i, "00"), "0")
            Next

            sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "d.ac_bala='1'", "1", "-1")

            sSql &= " * sum(" & N2Z("b.baln_init", "0")
            sSql &= " + " & N2Z("b.den_sum", "0") & " - " & N2Z("b.crn_sum", "0") & strTemp & ")"

            strTemp = ""
            For Me.i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("s.acp_ap" + Format(i, "00"), "0") & " - " & N2Z("s.pay_ap" + Format(i, "00"), "0")
            Next

            sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "d.ac_bala='1'", "1", "-1")

            sSql &= " * sum(" & N2Z("s.bf_init", "0")
            sSql &= " + " & N2Z("s.acp_sum", "0") & " - " & N2Z("s.pay_sum", "0") & strTemp & ")"

            sSql &= " From (" & fn_TBName("ve_total", "b")
            sSql &= " left join " & fn_TBName("ve_quan", "s")
            sSql &= " on b.compno = s.compno and b.ac_code = s.ac_code" & ")"

            sSql &= " inner join " & fn_TBName("gl_acco", "f")
            sSql &= " on  f.ac_code=b.ac_code"

            sSql &= " inner join " & fn_TBName("fg_acco", "d")
            sSql &= " on d.ac_char='4' and d.ac_code=f.ac_code"

            sSql &= " group by f.ac_code,b.compno,d.ac_bala"
            '人员
            sSql &= vbCrLf & " union all" & vbCrLf
            sSql &= " SELECT f.ac_code "
            sSql &= ",'','',b.indivi,'',''"

            strTemp = ""
            For Me.i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("b.de_ap" + Format(i, "00"), "0") & " - " & N2Z("b.cr_ap" + Format(i, "00"), "0")
            Next

            sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "d.ac_bala='1'", "1", "-1")

            sSql &= " * sum(" & N2Z("b.bf_bala", "0")
            sSql &= " + " & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & strTemp & ")"

            ' Employee rows have no quantity source, so quantity is a constant 0.
            sSql &= ",0"

            sSql = sSql & " From " & fn_TBName("gl_acco", "f")
            sSql = sSql & " ," & fn_TBName("gl_indi", "b")
            sSql = sSql & " ," & fn_TBName("fg_acco", "d")
            sSql &= " where d.ac_char='5'"
            sSql = sSql & " and f.ac_code=b.ac_code"
            sSql = sSql & " and d.ac_code=f.ac_code"
            sSql &= " group by f.ac_code,b.indivi,d.ac_bala"


            sSql &= vbCrLf & " union all" & vbCrLf
            sSql &= " SELECT f.ac_code "
            sSql &= ",'','','',b.deptno,''"

            '        1.科目本年累计借贷方
            strTemp = ""
            For Me.i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("b.de_ap" + Format(i, "00"), "0") & " - " & N2Z("b.cr_ap" + Format(i, "00"), "0")
            Next

            sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "d.ac_bala='1'", "1", "-1")

            sSql &= " * sum(" & N2Z("b.bf_bala", "0")
            sSql &= " + " & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & strTemp & ")"

            strTemp = ""
            For Me.i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("s.acp_ap" + Format(i, "00"), "0") & " - " & N2Z("s.pay_ap" + Format(i, "00"), "0")
            Next

            sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "d.ac_bala='1'", "1", "-1")

            sSql &= " * sum(" & N2Z("s.bf_bala", "0")
            sSql &= " + " & N2Z("s.acp_sum", "0") & " - " & N2Z("s.pay_sum", "0") & strTemp & ")"

            sSql &= " From (" & fn_TBName("gl_dept", "b")
            sSql &= " left join " & fn_TBName("gl_dequan", "s")
            sSql &= " on b.deptno = s.deptno and b.ac_code = s.ac_code " & ")"

            sSql &= " inner join " & fn_TBName("gl_acco", "f")
            sSql &= " on f.ac_code=b.ac_code"

            sSql &= " inner join " & fn_TBName("fg_acco", "d")
            sSql &= " on d.ac_dept='1' and d.ac_code=f.ac_code"

            sSql &= " group by f.ac_code,b.deptno,d.ac_bala"


            sSql &= vbCrLf & " union all" & vbCrLf
            sSql &= " SELECT f.ac_code "
            sSql &= ",'','','',b.deptno,b.proj_code"

            '        1.科目本年累计借贷方
            strTemp = ""
            For Me.i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("b.de_ap" + Format(i, "00"), "0") & " - " & N2Z("b.cr_ap" + Format(i, "00"), "0")
            Next

            sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "d.ac_bala='1'", "1", "-1")

            sSql &= " *sum(" & N2Z("b.bf_bala", "0")
            sSql &= " + " & N2Z("b.de_sum", "0") & " - " & N2Z("b.cr_sum", "0") & strTemp & ")"

            strTemp = ""
            For Me.i = 1 To BegPeriod - 1
                strTemp = strTemp & " + " & N2Z("b.de_quap" + Format(i, "00"), "0") & " - " & N2Z("b.cr_quap" + Format(i, "00"), "0")
            Next

            sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "d.ac_bala='1'", "1", "-1")

            ' For project rows the quantity comes from the project table's own quantity columns
            ' rather than a separate quantity table.
            sSql &= " * sum(" & N2Z("b.bf_qubala", "0")
            sSql &= " + " & N2Z("b.de_qusum", "0") & " - " & N2Z("b.cr_qusum", "0") & strTemp & ")"

            sSql = sSql & " From " & fn_TBName("gl_acco", "f")
            sSql = sSql & " ," & fn_TBName("gl_proj", "b")
            sSql = sSql & " ," & fn_TBName("fg_acco", "d")
            sSql &= " where d.ac_proj='1'"
            sSql = sSql & " and f.ac_code=b.ac_code"
            sSql = sSql & " and d.ac_code=f.ac_code"
            sSql = sSql & " group by f.ac_code,b.deptno,b.proj_code,d.ac_bala"

            sSql &= " Order By 1"

            ' Sorts by account, then by each auxiliary column; with 5 columns the clause becomes
            ' "Order By 1,2,3,4,5,6".
            For Me.i = 1 To iMaxProjectCount
                sSql &= "," & i + 1
            Next


            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, m_ClsForm.MyP8Client, sSql, TranPgr, , iMaxProjectCount) = False Then
                Exit Function
            End If

            If TranPgr.Stoped() = True Then
                Exit Function
            End If

        End If

        TranPgr.AddStep()
        Return True

    End Function


    ''' <summary>
    ''' Unions the voucher lines of every period from its own table, gl_trn plus the two-digit
    ''' period (periods 1 to 3 read gl_trn01 to gl_trn03). The period number is written as a
    ''' constant column.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean

        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False

        For i = BegPeriod To EndPeriod
            If i > BegPeriod Then
                sSql &= vbCrLf & " UNION ALL " & vbCrLf
            End If
            sSql &= " Select null"
            sSql &= ",a.tr_date"
            sSql &= "," & i
            sSql &= ",(select type_name from " & fn_TBName("gl_trtype") & " Where type_code = a.tr_type) "
            sSql &= ",a.tr_num"
            sSql &= ",a.tr_bills"
            sSql &= ",a.ac_code"
            ' In the old form, auxiliary codes and amounts come straight from the voucher line and
            ' the last column is 0.
            If bOldVer Then
                sSql &= ",a.tr_custom"
                sSql &= ",a.tr_vendor"
                sSql &= ",a.tr_indivi"
                sSql &= ",a.tr_dept"
                sSql &= ",a.tr_proj"
                sSql &= ",a.tr_note"
                sSql &= ",a.tr_de"
                sSql &= ",a.tr_cr"
                sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "a.tr_de is null", "0", "a.quantity")
                sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "a.tr_cr is null", "0", "a.quantity")
                sSql &= ",a.producer"
                sSql &= ",a.id,0 "
                sSql &= " From " & fn_TBName("gl_trn" & Format(i, "00"), "a")
            Else


                ' In the newer form, a voucher line is left-joined to project rows with a non-zero
                ' amount. Each auxiliary or amount column takes the project row's value when one
                ' matched and the line's own value otherwise, so a line split over several
                ' projects yields one row per project.
                sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_custom", "p.tr_custom")
                sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_vendor", "p.tr_vendor")
                sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_indivi", "p.tr_indivi")
                sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_dept", "p.tr_dept")
                sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_proj", "p.tr_proj")

                sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_note", "p.tr_note")
                sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_de", "p.tr_de")
                sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.tr_cr", "p.tr_cr")
                ' Quantity is reported on the side that has an amount and is 0 on the side whose
                ' amount is null.
                sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "a.tr_de is null", "0", DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.quantity", "p.quantity"))
                sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, "a.tr_cr is null", "0", DBExpand.xSQL_Case(m_DataBaseType, "p.trn_id is null", "a.quantity", "p.quantity"))
                sSql &= ",a.producer"
                sSql &= ",a.id,p.id "
                sSql &= " From " & fn_TBName("gl_trn" & Format(i, "00"), "a")
                sSql &= " left join " & fn_TBName("gl_projtr", "p")
                sSql &= " on a.id=p.trn_id and a.tr_date=p.tr_date"
                sSql &= " and (p.tr_cr<>0 or p.tr_de<>0)"
            End If

        Next

        ' With 5 auxiliary columns, the ordinals 15+5-1 and 16+5-1 are 19 and 20, the line id and
        ' project row id. The sort is date, type name, voucher number, line, project row.
        sSql &= " Order by 2,4,5"
        sSql &= "," & 15 + iMaxProjectCount - 1
        sSql &= "," & 16 + iMaxProjectCount - 1

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, m_ClsForm.MyP8Client, sSql, TranPgr, , iMaxProjectCount) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function

    ''' <summary>
    ''' Exports product classes with an empty column and two constant 1s. It writes file type
    ''' iExportICCate2 even though the check in OnMyTranProc uses iExportICCate.
    ''' </summary>
    Private Function OnTranICCate() As Boolean

        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False


        sSql = "SELECT prdclass"
        sSql &= ",prdname"
        sSql &= ",''"
        sSql &= ",1"
        sSql &= ",1"

        sSql &= " From " & fn_TBName("prdclass")
        sSql &= " Order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICCate2, m_ClsForm.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function


    ''' <summary>
    ''' Exports item types as code and name pairs.
    ''' </summary>
    Private Function OnTranICType() As Boolean

        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False


        sSql = "SELECT itemtype"
        sSql &= ",typename"

        sSql &= " From " & fn_TBName("itemtype")
        sSql &= " Order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICType, m_ClsForm.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function


    ''' <summary>
    ''' Exports items with their unit name and plan price, plus two zero columns and a mapped
    ''' costing code. Only units where msunit equals um_um join, so items whose unit lacks such a
    ''' row are left out.
    ''' </summary>
    Private Function OnTranICItem() As Boolean

        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False


        sSql = "SELECT i.itemno"
        sSql &= ",i.itemname"
        sSql &= ",i.prdclass"
        sSql &= ",i.itemtype"
        sSql &= ",i.descript"
        sSql &= ",u.msname"
        sSql &= ",i.planprc"
        sSql &= ",0"
        sSql &= ",0"
        ' Maps primtdno 1, 2, 4, 5, 6 and 7 to 1 to 6 in that order; any other value, such as 3,
        ' becomes 2.
        sSql &= ",case "
        sSql &= " when primtdno = 1 then 1"
        sSql &= " when primtdno = 2 then 2"
        sSql &= " when primtdno = 4 then 3"
        sSql &= " when primtdno = 5 then 4"
        sSql &= " when primtdno = 6 then 5"
        sSql &= " when primtdno = 7 then 6"
        sSql &= " else 2 "
        sSql &= " end"

        sSql &= " FROM " & fn_TBName("itemdata", "i")
        sSql &= ", " & fn_TBName("msunit", "u")
        sSql &= " where i.msunit=u.msunit"
        sSql &= " and u.msunit=u.um_um "
        sSql &= " Order by 1 "

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICItem, m_ClsForm.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function


    ''' <summary>
    ''' Exports warehouses whose whtype is above 0; the same filter limits the stock rows in
    ''' OnTranICBal.
    ''' </summary>
    Private Function OnTranICStock() As Boolean

        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False


        sSql = "SELECT warehouse"
        sSql &= ",whname"
        sSql &= " FROM " & fn_TBName("warehouse")
        sSql &= " where whtype > 0"
        sSql &= " Order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICStock, m_ClsForm.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function


    ''' <summary>
    ''' Exports transaction types; the third column is 0 when transqual is 1 and 1 otherwise.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean

        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False


        sSql = "Select transtype"
        sSql &= ",transname"
        sSql &= ",case "
        sSql &= "   when transqual = 1 then 0"
        sSql &= "   else 1"
        sSql &= " end"

        sSql &= " from " & fn_TBName("transtype")
        sSql &= " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBussType, m_ClsForm.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function

    ''' <summary>
    ''' One union branch per period, each summing ec_invtory rows up to that period per item. For
    ''' period 3: opening uses accper 1 and 2, receipts and issues use accper 3, and closing covers
    ''' all three.
    ''' </summary>
    Private Function OnTranICBal() As Boolean

        Dim sSql As String = ""
        Dim Result As Boolean = False


        For Me.i = BegPeriod To EndPeriod

            If i > BegPeriod Then
                sSql &= vbCrLf & " union all " & vbCrLf
            End If

            sSql &= " SELECT " & i
            sSql &= ",b.itemno"

            '1. 上期期初数
            sSql &= ",sum(case when b.accper < " & i & " then " & N2Z("b.inqty") & " else 0 end)"
            sSql &= "-sum(case when b.accper < " & i & " then " & N2Z("b.outqty") & " else 0 end)"

            sSql &= ",sum(case when b.accper < " & i & " then " & N2Z("b.incost") & " else 0 end)"
            sSql &= "-sum(case when b.accper < " & i & " then " & N2Z("b.outcost") & " else 0 end)"
            sSql &= ",0"
            sSql &= ",0"
            sSql &= ",0"
            sSql &= ",0"

            '2. 本期收入

            sSql &= ",sum(case when b.accper = " & i & " then " & N2Z("b.inqty") & "   else 0 end)"
            sSql &= ",sum(case when b.accper = " & i & " then " & N2Z("b.incost") & "  else 0 end)"

            '           3. 本期发出
            sSql &= ",sum(case when b.accper = " & i & " then " & N2Z("b.outqty") & "  else 0 end)"
            sSql &= ",sum(case when b.accper = " & i & " then " & N2Z("b.outcost") & " else 0 end)"

            '4. 本期结存
            sSql &= ",sum(" & N2Z("b.inqty") & " - " & N2Z("b.outqty") & ")"
            sSql &= ",sum(" & N2Z("b.incost") & "- " & N2Z("b.outcost") & ")"

            ' Differences between actual and planned cost are counted only for items with primtdno
            ' 1; other items get 0 in these columns.
            sSql &= ",sum(case when i.primtdno= 1 and b.accper < " & i & " then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") - (" & N2Z("b.outcost") & " - " & N2Z("b.outplncost") & ") else 0 end)"
            sSql &= ",0"
            sSql &= ",0"
            sSql &= ",sum(case when i.primtdno= 1 and b.accper = " & i & " then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") else 0 end)"
            sSql &= ",sum(case when i.primtdno= 1 and b.accper = " & i & " then (" & N2Z("b.outcost") & "- " & N2Z("b.outplncost") & ") else 0 end)"
            sSql &= ",sum(case when i.primtdno= 1 then (" & N2Z("b.incost") & " - " & N2Z("b.inplncost") & ") - (" & N2Z("b.outcost") & " - " & N2Z("b.outplncost") & ") else 0 end)"

            sSql &= " FROM " & fn_TBName("ec_invtory", "b")
            sSql &= "," & fn_TBName("itemdata", "i")
            sSql &= "," & fn_TBName("warehouse", "w")
            sSql &= " where b.accper <= " & i
            sSql &= " and b.itemno = i.itemno"
            sSql &= " and b.warehouse = w.warehouse"
            sSql &= " and w.whtype >0 "
            sSql &= " group by b.itemno"
        Next

        sSql &= " ORDER BY 1,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBal, m_ClsForm.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function

    ''' <summary>
    ''' Exports bill lines for periods BegPeriod to EndPeriod with header, item and partner data.
    ''' Left joins keep headers that have no body, item or partner match; rows are ordered by
    ''' transid and then line id (column 16).
    ''' </summary>
    Private Function OnTranICList() As Boolean

        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False


        sSql = "SELECT m.transid"
        sSql &= ",m.transno"
        sSql &= ",m.billno"
        sSql &= ",m.transdt"
        sSql &= ",m.warehouse"
        sSql &= ",'' "

        sSql &= ",c.compname"
        sSql &= ",b.itemno"
        sSql &= ",b.prc"
        sSql &= ",b.qty"
        sSql &= ",b.mony"
        sSql &= ",i.planprc"
        sSql &= ",b.plnmony"
        sSql &= ",m.descript"
        sSql &= ",m.filinpsn"
        sSql &= ",b.lineid"

        sSql &= " FROM " & fn_TBName("billhead", "m")

        sSql &= " left join " & fn_TBName("billbody", "b") & " on m.transid = b.transid "
        sSql &= " left join " & fn_TBName("itemdata", "i") & " on b.itemno = i.itemno "
        sSql &= " left join " & fn_TBName("enterprise", "c") & " on m.compno = c.compno "

        sSql &= " Where m.accper between " & BegPeriod & " and " & EndPeriod
        sSql &= " Order By 1,16"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICList, m_ClsForm.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function


    ''' <summary>
    ''' Decides the voucher query form by counting gl_projtr rows with tr_id 0 on the account
    ''' connection. Only a first cell whose text is empty yields True; no table, no rows, or any
    ''' count yields False.
    ''' </summary>
    Private Function A3_IsOldVer() As Boolean

        A3_IsOldVer = False

        Dim TmpData As DataTable = Nothing
        Dim sql As String

        sql = "select count(*) " _
            & " from " & fn_TBName("gl_projtr") & " where tr_id=0"

        m_ClsForm.MyP8Client.ConnectionString = m_sConn
        m_ClsForm.MyP8Client.CommandText = sql
        TmpData = m_ClsForm.MyP8Client.GetDataTable

        If TmpData Is Nothing = True OrElse TmpData.Rows.Count = 0 Then
        Else
            If TmpData.Rows(0)(0).ToString = "" Then
                A3_IsOldVer = True
            Else
                A3_IsOldVer = False
            End If
        End If


    End Function

    '固定资产类别
    Private Function OnTranFA_Cate() As Boolean

        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False

        ' Per class: code, name, the greatest other class code that is a prefix of it, the number
        ' of classes that are prefixes of it (itself included), and a leaf flag. Class 010203 with
        ' 01 and 0102 present gets parent 0102 and count 3. The leaf flag is 1 only when no other
        ' class starts with its code.
        sSql = "select c.class_code"
        sSql &= ",c.class_name"
        sSql &= ",(select max(class_code) "
        sSql &= " from " & fn_TBName("fa_class")
        sSql &= " where c.class_code like class_code+'%'"
        sSql &= " and class_code <>c.class_code)"
        sSql &= ",(select count(*) "
        sSql &= " from " & fn_TBName("fa_class")
        sSql &= " where c.class_code like class_code+'%')"
        sSql &= ",(select case when count(*) >1 then 0 else 1 end "
        sSql &= " from " & fn_TBName("fa_class")
        sSql &= " where class_code like c.class_code+'%')"

        ' The alias is passed inside the table name, so on Oracle this becomes mDBName.fa_class c.
        sSql &= " from " & fn_TBName("fa_class c")
        sSql &= " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Cate, m_ClsForm.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function
    '固定资产卡片
    Private Function OnTranFA_Card() As Boolean

        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False

        ' fa_code fills two columns; useful life in years is turned into months (10 years gives
        ' 120), and the method code is replaced by its name.
        sSql = "select c.class_code"
        sSql &= ",c.fa_code"
        sSql &= ",c.fa_code"
        sSql &= ",c.fa_name"
        sSql &= ",c.spec"
        sSql &= ",c.unit"
        sSql &= ",c.quantity"
        sSql &= ",c.begindate"
        sSql &= ",(select meth_name from " & fn_TBName("fa_method") & " where meth_code = c.method)"
        sSql &= ",c.depyears*12"
        sSql &= ",c.cost"
        sSql &= ",c.accumu"
        sSql &= ",c.rate"

        sSql &= " from " & fn_TBName("fa_card", "c")
        sSql &= " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Card, m_ClsForm.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function
    '固定资产折旧
    Private Function OnTranFA_Depreciation() As Boolean

        'Build export data statement
        Dim sSql As String = ""
        Dim Result As Boolean = False

        ' Rows of fa_change with chan_type 11 and no way, in months BegPeriod to EndPeriod. The
        ' rate column is newdepvalu divided by newcost minus newremain: 100 over 1000 minus 0
        ' gives 0.1.
        sSql = "select mon"
        sSql &= ",enterdate"
        sSql &= ",fa_code"
        sSql &= ",newcost"
        sSql &= ",newdepvalu/(newcost-newremain)"
        sSql &= ",newdepvalu"
        sSql &= ",''"
        sSql &= ",''"
        sSql &= " from " & fn_TBName("fa_change")
        sSql &= " where chan_type=11"
        sSql &= " and way is null"
        sSql &= " and mon between " & BegPeriod & " and " & EndPeriod
        sSql &= " order by 1,3"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Depreciation, m_ClsForm.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped() = True Then
            Exit Function
        End If

        TranPgr.AddStep()
        Return True

    End Function

End Class
