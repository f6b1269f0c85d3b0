' Exports accounting data from a ledger database into export files: the general ledger and, when
' the account's stored version is above 6, inventory, wage and fixed-asset data as well.
' OnLoadTree fills TVItems with account rows from one of four sources: an ini file, a master
' account table, a database search or a single Anywhere data file. Picking a node runs
' OnLoadTreeItem, then OnLoadYear, then OnLoadPeriod; along the way LC_Owner sets m_sConn,
' m_sOwner and mLC_Version, which LC_Option, fn_TBName and every export step then share.
' OnTranProc walks the checked nodes and hands each account to the base batch run. OnMyTranProc
' reconnects to vAcct's account and runs either the V3 or the V8 chain of steps. Each step builds
' dialect-specific SQL text, passes it to mExportClass and advances pAvi by one step.
Option Explicit On

Imports System.IO
Imports CommLib
Imports System.Data.Common
Imports Microsoft.Win32
Imports p8Form

''' <summary>
''' The controls (cobServer, txtUID, txtPWD, txtIP, txtInstance, txtPort, TVItems) and members such
''' as mExportClass, sExportPath, sCompanyName and iBegYear are used here without being declared in
''' this class, so they come from frmP8Form or the imported modules.
''' </summary>
Public Class frmSYV3x
    Inherits frmP8Form

    ''' <summary>
    ''' Settings object handed to the base in OnP8Start. Its MyP8Client is the connection that every
    ''' export step queries, and OnLoadAcctFile overwrites its eDataBaseType as it reads rows.
    ''' </summary>
    Dim mFormInfo As New clsForm
    ''' <summary>
    ''' DataRow of the account being viewed or exported, in the AcctData layout: 0 ZtBh, 1 ZtName, 2
    ''' Database, 3 ServerName, 4 DBType (enum), 5 UID, 6 PWD, 7 DispName. Set by OnLoadTreeItem and
    ''' iniTranPar; read by index in OnLoadYear and OnMyTranProc.
    ''' </summary>
    Dim vAcct As DataRow

    ''' <summary>
    ''' Progress object created in OnTranProc. Each export step checks xStoped after writing and
    ''' calls xAddStep once on success, so the step total from clsProStep must match the number of
    ''' steps that run.
    ''' </summary>
    Dim pAvi As clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' Field initializers copy the base year and periods when the form is constructed. OnMyTranProc
    ''' refreshes all three before each export, and the SQL builders read these copies rather than
    ''' the base values.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' SQL dialect for the account currently in use. It picks the string concatenation operator (||
    ''' on Oracle, + elsewhere) and the outer-join syntax, and it decides the view or temp-table
    ''' handling in LC_GET_BAL. Set from mFormInfo in OnLoadTree and from vAcct(4) in OnLoadYear and
    ''' OnMyTranProc.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType
    ''' <summary>
    ''' Export groups chosen for the run (financial, inventory, wage, fixed assets). OnMyTranProc
    ''' reloads it from mArrExportInfo, and OnTranProcV3/V8 test it with Contains.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of project columns the account, balance and voucher files carry. OnMyTranProc sets it
    ''' to 4, OnTranProjectTypeV3 sets it to 4 and OnTranProjectTypeV8 sets it to 8. It must be set
    ''' before those steps read it.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    ''' <summary>
    ''' Connection string for the selected account's database, rebuilt by LC_Owner (and by
    ''' OnLoadAcct for the master table). LC_Option, fn_TBName, LC_GET_BAL and the view helpers open
    ''' their own clients with it, so LC_Owner must have run first.
    ''' </summary>
    Dim m_sConn As String
    Dim m_DataConn As String

    Dim BegDate As String
    Dim EndDate As String
    Dim m_Curdbname As String
    Dim m_PK_Corp As String = ""
    Dim vProj

    ''' <summary>
    ''' Owner or schema prefix that fn_TBName and LC_Option put before table names, with an empty
    ''' value meaning no prefix. LC_Owner clears it and then fills it.
    ''' </summary>
    Dim m_sOwner As String    '用户标识

    Dim sDBName As String
    ''' <summary>
    ''' Numeric version parsed by LC_Version from the account's LSCONF options. A value above 6
    ''' selects the V8 table layout and enables all four export groups.
    ''' </summary>
    Dim mLC_Version As Double
    ''' <summary>
    ''' Suffix that fn_TBName appends to table names and that LC_Option uses to choose a yearly
    ''' LSCONF table. It is empty when the chosen year is the account's last year, and otherwise
    ''' holds the year's digits. For example, with a last year of 2010 and 2009 chosen, LSKMZD
    ''' becomes LSKMZD2009 if that table exists.
    ''' </summary>
    Dim m_strYear As String
    ''' <summary>
    ''' Year range found by OnLoadYear. OnLoadPeriod compares the chosen year against it to set
    ''' m_strYear and the first month.
    ''' </summary>
    Dim i_LastYear As Long, i_FirstYear As Long

    ''' <summary>
    ''' Date range strings built from the year, the periods and option ZW_LSYJRQ at the start of
    ''' OnTranProcV3/V8. The inventory and wage queries compare document dates against them with
    ''' BETWEEN.
    ''' </summary>
    Dim sBegDate, sEndDate As String
    ''' <summary>
    ''' Holds the ServerName of the last row that OnLoadTree added to the tree.
    ''' </summary>
    Dim mServer As String

    ''' <summary>
    ''' Configures the source for the base form: the collection type, the four supported database
    ''' types, the financial export group, and the ini and data-file patterns. The base is called
    ''' once with Nothing before mFormInfo is filled, and again with the filled object at the end.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        ' SQL Server is the starting type until an ini row or a loader changes
        ' mFormInfo.eDataBaseType.
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_Oracle, DBExpand.eDataBaseType.eDB_Sybase, DBExpand.eDataBaseType.eDB_AnyWhere}
        ' Starts with the financial group only. LC_Owner widens this to four groups once it finds
        ' a stored version above 6.
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        mFormInfo.AcctUsePath = False
        ' The same ini name is what OnAutoSearch looks for inside a candidate folder.
        mFormInfo.AcctFile = "lscw.ini"
        mFormInfo.AcctFileCaption = "软件帐套文件(lscw.ini)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.db"
        mFormInfo.DataFileCaption = "Anywhere数据文件(*.db)"
        Call MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Looks for an installed product through the registry uninstall entry Product_Name. It returns
    ''' a list with at most one hashtable, whose keys sName (display name) and sPara (install path)
    ''' feed the base search.
    ''' </summary>
    Public Overloads Overrides Function OnP8Search() As ArrayList
        Dim sPath As String
        Dim hash As New Hashtable
        Dim arrayList_AllAcct As New ArrayList
        sPath = ""

        ' sName is not declared here, so the display name is written to a member visible to this
        ' class. An empty default means the key is missing.
        sName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Product_Name", "DisplayName", "")
        ' A match needs a non-empty display name that fits at least one of the three Like
        ' patterns.
        If sName <> "" And (sName Like "*ralnelia*" Or sName Like "*obvino*" Or sName Like "*bradavik*") Then
            sPath = clsComm.xGetUninstallPath("Product_Name", " ")
            ' With no uninstall path, nothing is added and the caller receives an empty list.
            If sPath <> "" Then
                hash.Add("sName", sName)
                hash.Add("sPara", sPath)
                arrayList_AllAcct.Add(hash)
            End If
        End If
        Return arrayList_AllAcct
    End Function
    ''' <summary>
    ''' Accepts a folder when it contains lscw.ini. It points mFormInfo.AcctFile at that file and
    ''' shows the path in cobServer. An empty folder, a missing file or any raised error returns
    ''' False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        OnAutoSearch = False
        If StartPara = "" Then Exit Function
        ' The folder and file name are joined with a backslash, so StartPara is expected without a
        ' trailing separator.
        Dim sAcctFile As String = StartPara & "\lscw.ini"
        If System.IO.File.Exists(sAcctFile) Then
            mFormInfo.AcctFile = sAcctFile
            OnAutoSearch = True
            cobServer.Text = sAcctFile
        End If
L0:
    End Function
    ''' <summary>
    ''' Ignores the incoming database list and passes an empty list, together with v, to the base.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim ar As New ArrayList
        MyBase.OnTranTableProc(ar, v)
    End Sub

    '  LSCONF.ini 账套库
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        ' Turns an ini-style account file into the AcctData table. Sections whose names start with
        ' SQLCA become rows that carry the code, name, server, database, a database type chosen
        ' from the DBMS prefix, and default credentials for that type.
        Dim aData As DataTable = Nothing
        ' An empty path or a missing file leaves before the result is set, so the caller gets
        ' Nothing. Only the missing-file case shows a message.
        If sFile = "" Then Exit Function
        If System.IO.File.Exists(sFile) = False Then
            Call ModPub.MsgBox("浪潮数据库配置文件丢失!", vbCritical, "")
            Exit Function
        End If

        Dim sCode, FrameworkDB, DBMS, DB, ConnectName, ZTMC, DISPNAME, AcctNo As String
        Dim i, n As Long
        Dim vNames
        Dim row As DataRow

        vNames = Nothing
        ' vNames receives the section names. The loop below reads it with LBound and UBound, so it
        ' must come back as an array.
        DBExpand.xReadProFileSectionNames(sFile, vNames)

        n = 0
        Dim ACCTINF As DataTable = New DataTable
        ACCTINF.TableName = "AcctData"
        ' The column order here matches OnLoadAcct, OnLoadAcctMore and OnLoadDataFile, because
        ' OnLoadTree and OnLoadYear read rows by position.
        ACCTINF.Columns.Add("ZtBh")
        ACCTINF.Columns.Add("ZtName")
        ACCTINF.Columns.Add("Database")
        ACCTINF.Columns.Add("ServerName")
        ACCTINF.Columns.Add("DBType")
        ' DBType holds the enum, so OnLoadYear can assign vAcct(4) straight to m_DataBaseType.
        ACCTINF.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        ACCTINF.Columns.Add("UID")
        ACCTINF.Columns.Add("PWD")
        ACCTINF.Columns.Add("DispName")
        Dim UpSTR As String
        For i = LBound(vNames) To UBound(vNames)
            ' The prefix test is case-insensitive, so sections named sqlca1 and SQLCA1 both
            ' qualify.
            If UCase(Strings.Left(vNames(i), 5)) = "SQLCA" Then
                sCode = DBExpand.xReadProFile(sFile, vNames(i), "ZtBh")

                ' Without a ZtBh key, the code is the section name minus its first five
                ' characters. For example, section SQLCA03 gives code 03.
                If sCode = "" Then
                    sCode = vNames(i)
                    sCode = Strings.Right(sCode, Len(sCode) - 5)
                End If

                ZTMC = clsComm.xFormat(DBExpand.xReadProFile(sFile, vNames(i), "ZtName"), clsComm.iDataFormat.iString, Nothing, 0)
                ConnectName = DBExpand.xReadProFile(sFile, vNames(i), "ServerName")
                FrameworkDB = DBExpand.xReadProFile(sFile, vNames(i), "DBMS")
                DB = DBExpand.xReadProFile(sFile, vNames(i), "Database")

                ' Sections without a name or without a DBMS value are skipped and not counted.
                If ZTMC <> "" And FrameworkDB <> "" Then
                    row = ACCTINF.NewRow
                    row("ZtBh") = sCode
                    row("ZtName") = ZTMC
                    row("ServerName") = ConnectName
                    row("Database") = DB
                    ' The first three letters of DBMS choose the type: SYC is Sybase (sa with a
                    ' blank password), ORA is Oracle (system/manager), MSS is SQL Server (sa with
                    ' a blank password), and any other prefix is Anywhere (dba/sql).
                    UpSTR = UCase(Strings.Left(FrameworkDB, 3))
                    If UpSTR = "SYC" Then
                        row("DBType") = DBExpand.eDataBaseType.eDB_Sybase
                        ' The last accepted row decides mFormInfo.eDataBaseType. OnLoadTree copies
                        ' it back into m_DataBaseType for every node it adds.
                        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Sybase
                        row("UID") = "sa"
                        row("PWD") = ""
                    ElseIf UpSTR = "ORA" Then
                        row("DBType") = DBExpand.eDataBaseType.eDB_Oracle
                        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle
                        row("UID") = "system"
                        row("PWD") = "manager"
                    ElseIf UpSTR = "MSS" Then
                        row("DBType") = DBExpand.eDataBaseType.eDB_SQLServer
                        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
                        row("UID") = "sa"
                        row("PWD") = ""
                    Else
                        row("DBType") = DBExpand.eDataBaseType.eDB_AnyWhere
                        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere
                        row("UID") = "dba"
                        row("PWD") = "sql"
                    End If
                    ' With a code, DispName is code|name plus the type name in brackets, for
                    ' example 03|Unit (type name). Without a code, it is the name plus the type.
                    row("DispName") = IIf(sCode <> "", sCode & "|" & ZTMC, ZTMC) & " (" & DBExpand.xGetDatabaseTypeName(row("DBType")) & ")"
                    n = n + +1
                    ACCTINF.Rows.Add(row)
                End If
            End If
        Next
        ' The table is returned even when it is empty. The message below is then the only sign
        ' that no account was found.
        OnLoadAcctFile = ACCTINF

        If n = 0 Then
            Call ModPub.MsgBox("无可用帐套信息!", vbCritical, "")
        End If
    End Function
    ''' <summary>
    ''' Builds account rows by searching the server for candidate databases. Each candidate is
    ''' opened through LC_Owner and labelled with the unit name read from its options.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim row As DataRow
        Dim arrayList_CWData As New ArrayList
        Dim ACCTINF As DataTable = New DataTable
        ACCTINF.TableName = "AcctData"
        ACCTINF.Columns.Add("ZtBh")
        ACCTINF.Columns.Add("ZtName")
        ACCTINF.Columns.Add("Database")
        ACCTINF.Columns.Add("ServerName")
        ACCTINF.Columns.Add("DBType")
        ACCTINF.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        ACCTINF.Columns.Add("UID")
        ACCTINF.Columns.Add("PWD")
        ACCTINF.Columns.Add("DispName")
        ' ACCTINF_Return refers to the same DataTable as ACCTINF, so rows added in the loop are
        ' part of what is returned.
        Dim ACCTINF_Return As DataTable = ACCTINF
        ' LSCONF and 0 are passed to xSQL_FindDB. Only the first DataTable of the result is used,
        ' and its first column holds the database name.
        arrayList_CWData = DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "LSCONF", 0)
        ' With no candidates, a message is shown and the empty table is returned.
        If CType(arrayList_CWData(0), DataTable).Rows.Count = 0 Then
            Call ModPub.MsgBox("无可用帐套信息!", vbCritical, "")
            Return ACCTINF_Return
        End If
        Dim sZTMC As String
        For i As Integer = 0 To CType(arrayList_CWData(0), DataTable).Rows.Count - 1
            ' LC_Owner rebuilds m_sConn for this database with an empty account code. The first
            ' failure ends the loop, and rows already added are kept.
            If LC_Owner("", cobServer.Text, CType(arrayList_CWData(0), DataTable).Rows(i).Item(0)) = False Then
                Exit For
            End If

            ' The option is read from the database just opened, because LC_Option uses the m_sConn
            ' that LC_Owner has just set.
            sZTMC = LC_Option("CW_SYDWMC")
            row = ACCTINF.NewRow
            row("ZtBh") = ""
            ' ZtName becomes database|unit. OnLoadTreeItem and iniTranPar later take the text
            ' after the bar as sCompanyName.
            row("ZtName") = CType(arrayList_CWData(0), DataTable).Rows(i).Item(0) & IIf(sZTMC <> "", "|" & sZTMC, "")
            row("Database") = CType(arrayList_CWData(0), DataTable).Rows(i).Item(0)
            row("ServerName") = cobServer.Text
            row("DBType") = m_DataBaseType
            row("UID") = txtUID.Text
            row("PWD") = txtPWD.Text
            row("DispName") = CType(arrayList_CWData(0), DataTable).Rows(i).Item(0)
            ACCTINF.Rows.Add(row)
        Next
        OnLoadAcctMore = ACCTINF_Return
    End Function
    ''' <summary>
    ''' Builds a one-row account table for a single Anywhere data file. For other database types it
    ''' returns an empty table.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim row As DataRow
        Dim arrayList_CWData As New ArrayList
        Dim ACCTINF_Return As DataTable = New DataTable
        Dim ACCTINF As DataTable = New DataTable
        ACCTINF.TableName = "AcctData"
        ACCTINF.Columns.Add("ZtBh")
        ACCTINF.Columns.Add("ZtName")
        ACCTINF.Columns.Add("Database")
        ACCTINF.Columns.Add("ServerName")
        ACCTINF.Columns.Add("DBType")
        ACCTINF.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        ACCTINF.Columns.Add("UID")
        ACCTINF.Columns.Add("PWD")
        ACCTINF.Columns.Add("DispName")
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            row = ACCTINF.NewRow
            ' A failed LC_Owner leaves before the result is set, so OnLoadTree receives Nothing
            ' and adds no nodes.
            If LC_Owner("", cobServer.Text, sFile) = False Then Exit Function

            Dim sZTMC As String = LC_Option("CW_SYDWMC")
            row("ZtBh") = ""
            ' The tree label is the file name without its extension, plus |unit when the file's
            ' options hold a unit name.
            row("ZtName") = clsComm.xGetFileNameWOExt(sFile) & IIf(sZTMC <> "", "|" & sZTMC, "")
            row("ServerName") = ""
            ' Database holds the full file path, which LC_Owner later uses as the database when it
            ' builds the Anywhere connection.
            row("Database") = sFile
            row("DBType") = m_DataBaseType
            row("UID") = txtUID.Text
            row("PWD") = txtPWD.Text
            row("DispName") = clsComm.xGetFileNameWOExt(sFile)
            ACCTINF.Rows.Add(row)
        End If
        OnLoadDataFile = ACCTINF
    End Function
    ''' <summary>
    ''' Reads the master account list (LSZTXX) through a connection to the server's master database.
    ''' It returns one AcctData row per non-blank account code, using the credentials typed on the
    ''' form.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        Dim ACCTINF As DataTable
        Dim sys_Tbls As DataTable = New DataTable
        Dim sSQL As String
        Dim i As Integer

        Dim defaultDatabase As String = ""
        ' The master database is system on Oracle and cwmaster on SQL Server and Sybase. Other
        ' types pass an empty name.
        Select Case m_DataBaseType
            Case DBExpand.eDataBaseType.eDB_Oracle
                defaultDatabase = "system"
            Case DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_Sybase
                defaultDatabase = "cwmaster"
        End Select
        ' bolConWithServer picks between a server name from cobServer and an IP, instance and port
        ' entered separately. The same choice recurs in LC_Owner.
        If bolConWithServer = True Then
            ' m_DataBaseType and mFormInfo.eDataBaseType are equal here, because OnLoadTree
            ' assigned one to the other just before calling this loader.
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, defaultDatabase, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, defaultDatabase, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        sSQL = "Select F_ZTBH,F_ZTMC,F_NAME "       '代码 / 名称
        sSQL = sSQL & " from LSZTXX "
        sSQL = sSQL & " order by F_ZTBH"

        ' The shared client is pointed at the master database. LC_Owner later moves m_sConn to the
        ' account's own database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        sys_Tbls = mFormInfo.MyP8Client.GetDataTable()

        ACCTINF = New DataTable
        ACCTINF.TableName = "AcctData"
        ACCTINF.Columns.Add("ZtBh")
        ACCTINF.Columns.Add("ZtName")
        ACCTINF.Columns.Add("Database")
        ACCTINF.Columns.Add("ServerName")
        ACCTINF.Columns.Add("DBType")
        ACCTINF.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        ACCTINF.Columns.Add("UID")
        ACCTINF.Columns.Add("PWD")
        ACCTINF.Columns.Add("DispName")

        For i = 0 To sys_Tbls.Rows.Count - 1
            ' Rows with a blank code are skipped, because LC_Owner looks the account up by this
            ' code.
            If clsComm.xFormat(sys_Tbls.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim row As DataRow
                row = ACCTINF.NewRow
                row.Item("ZtBh") = clsComm.xFormat(sys_Tbls.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                row("ZtName") = clsComm.xFormat(sys_Tbls.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                row("ServerName") = cobServer.Text
                ' F_NAME, the third selected column, becomes the Database column.
                row("Database") = clsComm.xFormat(sys_Tbls.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                row("DBType") = m_DataBaseType
                row("UID") = txtUID.Text
                row("PWD") = txtPWD.Text
                ' The tree shows column 1, but DispName keeps code|name for other consumers of the
                ' row.
                row("DispName") = clsComm.xFormat(sys_Tbls.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) & _
                                    "|" & clsComm.xFormat(sys_Tbls.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                ACCTINF.Rows.Add(row)
            End If
        Next
        Return ACCTINF
    End Function
    ''' <summary>
    ''' Starts an export run: it checks the input, creates the shared progress bar, and sends each
    ''' checked account node to a batch run, then calls OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        ' Invalid input leaves before any progress object exists.
        If OnCheckInput() = False Then Exit Function

        OnTranProc = False

        ' The progress object is created before the tree is walked, and mFormInfo.TranPgr shares
        ' it so the base can drive the same bar.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vStepIni As New p8Form.clsProStep(Me)
        ' The total step count comes from clsProStep for this form, which matches the xAddStep
        ' calls the selected steps make.
        pAvi.xSetProgressStep(vStepIni.OnGetSetp, 0)
        ' Passing the TreeView itself makes GetNode start from the root nodes.
        GetNode(TVItems)

        Call Me.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Walks the tree depth-first. A checked node with no children and a DataRow tag is exported
    ''' through iniTranPar; any other node is searched recursively. e is late-bound, so both a
    ''' TreeView and a TreeNode work, since each has a Nodes collection.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each node As TreeNode In e.Nodes
            ' AndAlso keeps Tag from being inspected on unchecked or parent nodes. A checked leaf
            ' is expected to carry a Tag.
            If node.Checked = True AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(DataRow) Then
                ' The result is True when a leaf was exported at this level. Results from the
                ' recursive calls are not combined into it.
                GetNode = True
                Call iniTranPar(node)
            Else
                GetNode(node)
            End If
        Next
    End Function
    ''' <summary>
    ''' Makes node e the current account and runs the base batch for it. sCompanyName is the text
    ''' after the first bar, trimmed, so 001|Unit A gives Unit A; text with no bar is used whole.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        Call Me.OnTranBatch()
    End Function
    ''' <summary>
    ''' Rebuilds the account tree from the source that fits the collect style and load type, adds
    ''' one root node per row with the row as its Tag, and selects the first account. Errors are
    ''' shown in a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        Call MyBase.OnLoadTree(Nothing)
        Dim sServer As String = ""
        Dim aData As DataTable
        ' Syncing the type before loading lets OnLoadAcct and the other loaders build SQL and
        ' connections for the chosen database type.
        Me.m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        aData = Nothing
        ' The account-file style reads the ini. Otherwise an Anywhere source reads the data file
        ' in vData, and other servers query either the master table or a database search.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            ' vData replaces the stored account file only when it names an existing file.
            ' Otherwise the previous mAcctFile is reused.
            If System.IO.File.Exists(vData) Then
                mFormInfo.mAcctFile = vData
            End If
            aData = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                aData = OnLoadDataFile(vData)
            Else
                ' When m_eLoadType is neither Acct nor AcctMore, aData stays Nothing and the tree
                ' stays empty.
                If m_eLoadType = eLoadType.Acct Then
                    aData = OnLoadAcct()
                ElseIf m_eLoadType = eLoadType.AcctMore Then
                    aData = OnLoadAcctMore()
                End If
            End If
        End If

        Dim i As Integer
        Dim iNode As TreeNode
        ' A loader that returned Nothing has shown its own message, and the tree stays empty.
        If IsNothing(aData) Then Exit Sub
        For i = 0 To aData.Rows.Count - 1
            ' OnLoadAcctFile can change mFormInfo.eDataBaseType while it reads rows, so the field
            ' is synced again here.
            Me.m_DataBaseType = mFormInfo.eDataBaseType
            ' Node text is ZtName (column 1), which is where the unit name after the bar comes
            ' from.
            iNode = TVItems.Nodes.Add(aData.Rows(i).Item(1))
            iNode.Tag = aData.Rows(i)
            sDBName = aData.Rows(i)(2)
            mServer = aData.Rows(i)(3)
            ' The credential boxes take the UID and PWD of the first row that reaches them while
            ' they are empty. Later rows do not overwrite them.
            If txtUID.Text = "" Then txtUID.Text = aData.Rows(i)(5)
            If txtPWD.Text = "" Then txtPWD.Text = aData.Rows(i)(6)
            iNode.Expand()
        Next

        '选择第一个帐套
        OnSelectFristAcct(TVItems)

        Exit Sub
' Any error while loading is shown in a message box. Nodes added before the error stay in the
' tree.
L0:
        Call ModPub.MsgBox(Err.Description, vbCritical, "")
    End Sub
    ''' <summary>
    ''' Handles selection of a tree node. For an account row, it records the row and company name
    ''' and then loads the year and period choices. The base handler runs before and after this
    ''' work.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        Call MyBase.OnLoadTreeItem(Nothing)

        ' Only nodes tagged with a DataRow carry an account. Other nodes skip straight to the
        ' second base call.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            ' Years must load first, because OnLoadYear sets i_FirstYear, i_LastYear and the
            ' connection that OnLoadPeriod then uses.
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        End If

        Call MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
L0:
        Call ModPub.MsgBox(Err.Description, vbCritical, "")
    End Sub
    ''' <summary>
    ''' Opens the selected account through LC_Owner, points a new MyP8Client at its database, and
    ''' derives the first and last fiscal year from its LSCONF options for the base year list.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        Call MyBase.OnLoadYear(0, 0)

        Dim sBegDate, sEndDate As String
        Dim sBegCode, sEndCode As String
        Dim sDatabase, sServer As String
        Dim sFWDBMS As String
        Dim sID, sPWD As String

        ' The vAcct columns are read by position, so the AcctData column order must stay fixed.
        sBegCode = vAcct(0)
        sDatabase = vAcct(2)
        sServer = vAcct(3)
        sFWDBMS = vAcct(4)
        sID = vAcct(5)
        sPWD = vAcct(6)
        ' DBType holds the enum value, so it converts straight to m_DataBaseType.
        m_DataBaseType = vAcct(4)

        ' Only an empty user box is filled: Anywhere gets dba/sql, Oracle gets system/manager, and
        ' other servers get the row's own UID and PWD.
        If txtUID.Text = "" Then
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                txtUID.Text = "dba"
                txtPWD.Text = "sql"
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                txtUID.Text = "system"
                txtPWD.Text = "manager"
            Else
                txtUID.Text = sID
                txtPWD.Text = sPWD
            End If
        End If
        ' When LC_Owner fails, the year list and the client are left unchanged.
        If LC_Owner(sBegCode, sServer, sDatabase) = False Then
            Exit Function
        End If
        ' The new client uses mFormInfo.eDataBaseType together with the m_sConn that LC_Owner has
        ' just built.
        mFormInfo.MyP8Client = New P8Client(mFormInfo.eDataBaseType)
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' The year is the first four characters of the option value, for example 200801 gives
        ' 2008. A missing option yields 0.
        iBegYear = Val(Strings.Left(LC_Option("ZW_CSNDQJ"), 4))
        ' iEndYear is the ByVal parameter here, so the assignments to it stay local. iBegYear is
        ' not a parameter and is written to the member of that name.
        iEndYear = Val(Strings.Left(LC_Option("ZW_KJRQ"), 4))
        If iEndYear = 0 Then
            iEndYear = Val(Strings.Left(LC_Option("ZW_KJND"), 4))
        End If
        ' If either year is still 0, both years are taken from ZW_QSDATE and ZW_LSCWRQ instead.
        If iBegYear = 0 Or iEndYear = 0 Then
            iBegYear = Val(Strings.Left(LC_Option("ZW_QSDATE"), 4))
            iEndYear = Val(Strings.Left(LC_Option("ZW_LSCWRQ"), 4))
        End If
        ' OnLoadPeriod compares the chosen year against these stored bounds.
        i_LastYear = iEndYear
        i_FirstYear = iBegYear

        Call MyBase.OnLoadYear(iBegYear, iEndYear)
        Exit Function
L0:
        Call ModPub.MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Lists the selectable months for the chosen year. It also sets m_strYear, which fn_TBName and
    ''' LC_Option use to reach yearly tables for past years.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        Call MyBase.OnLoadPeriod(Nothing)

        Dim iCurYear As Integer
        Dim arrList As New ArrayList
        Dim i As Integer

        ' The local iCurYear shadows the base member. A year of 0 means no year is chosen yet, and
        ' no periods are offered.
        iCurYear = mFormInfo.iBegYear
        If iCurYear = 0 Then Exit Function

        ' For the last year the suffix is empty; for an earlier year it holds the year's digits,
        ' for example 2009.
        m_strYear = IIf(iCurYear = i_LastYear, "", iCurYear)

        Dim iBeginMonth As Long
        Dim iEndMonth As Long

        Dim vCurYear As Long

        ' iBegPeriod and iEndPeriod are the base's current period bounds.
        iBeginMonth = iBegPeriod
        iEndMonth = iEndPeriod
        vCurYear = mFormInfo.iBegYear

        ' In the first fiscal year, months start at the start month in ZW_QSDATE. For example,
        ' 20080401 gives month 4.
        If vCurYear = i_FirstYear Then
            iBeginMonth = Val(Mid(LC_Option("ZW_QSDATE"), 5, 2))
        End If

        ' A missing or zero bound falls back to 1 or 12, so the example above offers months 4 to
        ' 12.
        If iBeginMonth = 0 Then iBeginMonth = 1
        If iEndMonth = 0 Then iEndMonth = 12

        For i = iBeginMonth To iEndMonth
            arrList.Add(i)
        Next

        Call MyBase.OnLoadPeriod(arrList)

        Exit Function
L0:
        Call ModPub.MsgBox(Err.Description, vbCritical, "")
    End Function

    '分期间导出 
    Private Function OnTranPeriod() As Boolean
        ' Writes the period file through xExportPeriod, using monthly periods with 12 per year for
        ' CurYear. It returns False when the export fails or the user stops the run.
        Dim sFileDesc As String = ""
        OnTranPeriod = False

        If _
            Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) _
        Then Exit Function

        ' The stop check comes after the file is written, so a stopped run returns False without
        ' advancing the progress bar. The other steps follow the same pattern.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function
    '项目类别 
    Private Function OnTranProjectTypeV3() As Boolean
        ' Exports the project-type list: fixed types C, E and D plus one P-prefixed type per
        ' LSHSFL classification. On Error Resume Next keeps statement errors from jumping out, so
        ' the export call's result decides the return value.
        On Error Resume Next
        Dim sSQL As String = ""
        OnTranProjectTypeV3 = False
        ' Four project slots: C, E, D and one P classification. The account, balance and voucher
        ' exports pass this value, so this step must run before them. If it is not selected, the
        ' 4 set in OnMyTranProc is used.
        iMaxProjectCount = 4
        sSQL = ""
        ' Anywhere sources get English labels; other servers get the Chinese labels.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            ' DISTINCT over constant columns gives one row when the table has data and no row when
            ' it is empty, so a fixed type appears only if its source table has rows.
            sSQL &= " SELECT distinct 'C','Customer'"  '类型编号projecttype 
            sSQL &= " from " & fn_TBName("LSWLDW")
            sSQL &= " union all"
            sSQL &= " SELECT distinct 'E','Employee'"  '类型编号projecttype 
            sSQL &= " from " & fn_TBName("LSZGZD")
            sSQL &= " union all"
            sSQL &= " SELECT distinct 'D','Department'"  '类型编号projecttype 
            sSQL &= " from " & fn_TBName("LSDWZD")
        Else
            sSQL &= " SELECT distinct 'C','往来核算'"  '类型编号projecttype 
            sSQL &= " from " & fn_TBName("LSWLDW")
            sSQL &= " union all"
            sSQL &= " SELECT distinct 'E','个人核算'"  '类型编号projecttype 
            sSQL &= " from " & fn_TBName("LSZGZD")
            sSQL &= " union all"
            sSQL &= " SELECT distinct 'D','部门核算'"  '类型编号projecttype 
            sSQL &= " from " & fn_TBName("LSDWZD")
        End If
        sSQL &= " union all"
        ' Oracle joins strings with ||, the other dialects with +. A classification code 01
        ' becomes P01.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL &= " SELECT 'P'||F_FLBH"
        Else
            sSQL &= " SELECT 'P'+F_FLBH"
        End If
        sSQL &= ",F_FLMC"  '项目/名称
        sSQL &= " from " & fn_TBName("LSHSFL")
        ' Sorting by the first column orders the list by type code.
        sSQL &= " order by 1"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportProjectType, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectTypeV3 = True
    End Function
    '项目 
    Private Function OnTranProjectV3() As Boolean
        ' Exports the project items in a six-column layout: type code, item code, name, parent
        ' code, level, and detail flag. Customers (C), employees (E) and departments (D) are flat
        ' lists, while P items come from LSHSZD with codes shaped by the project structure.
        On Error Resume Next
        Dim sSQL As String = ""
        OnTranProjectV3 = False

        sSQL = ""
        ' The C, E and D blocks give an empty parent, level '1' and detail flag 1, so they load as
        ' single-level lists.
        sSQL &= " SELECT 'C'"  '类型编号projecttype 
        sSQL &= ",F_DWBH"  '项目/代码
        sSQL &= ",F_DWMC"  '项目/名称
        sSQL &= ",''"  '上级项目代码
        sSQL &= ",'1'"  '末级标志
        sSQL &= ",1"  '组或明细标志
        sSQL &= " FROM  " & fn_TBName("LSWLDW")
        sSQL &= " union all"

        sSQL &= " SELECT 'E'"  '类型编号projecttype 
        sSQL &= ",F_ZGBH"  '项目/代码
        sSQL &= ",F_NAME"  '项目/名称
        sSQL &= ",''"  '上级项目代码
        sSQL &= ",'1'"  '末级标志
        sSQL &= ",1"  '组或明细标志
        sSQL &= " from " & fn_TBName("LSZGZD")
        sSQL &= " union all"

        sSQL &= " SELECT 'D'"  '类型编号projecttype 
        sSQL &= ",F_DWBH"  '项目/代码
        sSQL &= ",F_DWMC"  '项目/名称
        sSQL &= ",''"  '上级项目代码
        sSQL &= ",'1'"  '末级标志
        sSQL &= ",1"  '组或明细标志
        sSQL &= " from " & fn_TBName("LSDWZD")
        sSQL &= " union all"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL &= " SELECT 'P'||F_FLBH"
        Else
            sSQL &= " SELECT 'P'+F_FLBH"
        End If
        ' LC_DM_V5 cuts each item code to its level's length using the ZW_HSSTRU structure for
        ' CurYear.
        sSQL &= "," & LC_DM_V5("F_HSBH", "F_HSJS", LC_Option("ZW_HSSTRU", CurYear))  '项目/代码
        sSQL &= ",F_HSMC"  '项目/名称
        ' LC_PDM_V5 gives the parent code as the prefix one level up, and '' for level-1 items.
        sSQL &= "," & LC_PDM_V5("F_HSBH", "F_HSJS", LC_Option("ZW_HSSTRU", CurYear))  '上级项目代码
        sSQL &= ",F_HSJS"  '末级标志
        sSQL &= ",F_MX"  '组或明细标志
        sSQL &= " FROM  " & fn_TBName("LSHSZD")
        ' Ordering by type, then code, puts parents before their children within each type.
        sSQL &= " ORDER BY 1,2"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportProject, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectV3 = True
    End Function
    '科目
    Private Function OnTranAccountV3() As Boolean
        ' Exports the chart of accounts with level-trimmed codes, name, attribute, balance
        ' direction, a project count, and one type code per project column. iMaxProjectCount is
        ' passed so the exporter expects that many project columns.
        On Error Resume Next
        Dim sSQL As String = ""
        Dim adoRS As New DataTable
        OnTranAccountV3 = False

        sSQL = ""
        ' The account code is cut to the cumulative length of its level under ZW_KMSTRU. For
        ' example, with structure 422, a level-2 code keeps 6 characters.
        sSQL = "SELECT " & LC_DM_V5("F_KMBH", "F_KMJS", LC_Option("ZW_KMSTRU", CurYear))  '科目代码
        sSQL &= ",F_KMMC"  '科目名称
        sSQL &= ",F_KMSX"  '科目属性

        ' Attributes 01 and 04 are debit-side (1); every other attribute is credit-side (-1). The
        ' balance exports reuse this sign.
        sSQL &= ",case when F_KMSX='01' or F_KMSX='04' then 1 else -1 end"  '科目属性,借方=1，贷方=-1 

        ' The project count adds the null-safe flag columns and adds 1 when the account has a
        ' classification in F_FLBH.
        sSQL &= "," & DBExpand.xSQL_IsNull(m_DataBaseType, "F_DW", "0")  '项目数
        sSQL &= "+" & DBExpand.xSQL_IsNull(m_DataBaseType, "F_GR", "0")
        sSQL &= "+" & DBExpand.xSQL_IsNull(m_DataBaseType, "F_GR", "0")
        sSQL &= "+case when F_FLBH<>'' then 1 else 0 end "

        ' Each flag that equals 1 yields its type letter and otherwise NULL, so the letters line
        ' up with the project type codes exported earlier.
        sSQL &= ",case when F_DW=1 then 'C' else NULL end "  '单位核算
        sSQL &= ",case when F_GR=1 then 'E' else NULL end "
        sSQL &= ",case when F_GR=1 then 'D' else NULL end "
        ' An account with a classification gets P plus its code, matching the P types from
        ' OnTranProjectTypeV3.
        sSQL &= ",case when F_FLBH<> '' then "
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL &= " 'P'||F_FLBH"
        Else
            sSQL &= " 'P'+F_FLBH"
        End If
        sSQL &= " else NULL end"
        sSQL &= " FROM  " & fn_TBName("LSKMZD")
        sSQL &= " Order by F_KMBH"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportAccount, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            iMaxProjectCount, _
                                            "") _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccountV3 = True
    End Function
    '期初数据
    Private Function OnTranGLBalV3() As Boolean
        ' Exports general-ledger balances in one of two modes. With period-by-period ledger
        ' balances, it writes one query per period with opening, debit and credit figures.
        ' Otherwise it writes a single query of opening balances at BegPeriod, split by account,
        ' unit, employee and project.
        On Error Resume Next
        Dim iPrjType, I As Integer
        Dim sSQL As String = ""
        OnTranGLBalV3 = False

        ' clsFormExpand.OnIsZZGLBal decides the mode from the form settings.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For I = BegPeriod To EndPeriod
                sSQL = "SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))  '科目代码
                sSQL &= "," & I
                ' Period 1 opens from the year-start field F_SNJZ; later periods open from the
                ' previous period's balance. For example, I=3 reads F_YE02 for the opening and
                ' F_jf03 and F_df03 for the movements.
                If I = 1 Then
                    sSQL &= ",b.F_SNJZ "
                Else
                    sSQL &= ",b.F_YE" & Format(I - 1, "00") '期初金额
                End If
                ' The sign turns credit-side balances negative, as in the account export's
                ' direction column.
                sSQL &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"  '期初金额
                If I = 1 Then
                    sSQL &= ",s.F_SNSL "
                Else
                    sSQL &= ",s.F_SL" & Format(I - 1, "00") '期初数量
                End If
                sSQL &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"  '期初数量

                sSQL &= ",b.F_jf" & Format(I, "00") '借方金额
                sSQL &= ",b.F_df" & Format(I, "00") '贷方金额

                sSQL &= ",s.F_js" & Format(I, "00") '借方数量
                sSQL &= ",s.F_ds" & Format(I, "00") '贷方数量

                sSQL &= " FROM  " & fn_TBName("LSKMZD", "b")
                sSQL &= ", " & fn_TBName("LSKMSL", "s")
                ' The quantity table is outer-joined, so accounts without quantity rows still
                ' appear with a null quantity. Oracle uses (+); the other dialects use *=.
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sSQL &= " where b.F_KMBH = s.F_KMBH(+)"
                Else
                    sSQL &= " where b.F_KMBH *= s.F_KMBH"
                End If
                sSQL &= " order by 1,2"

                ' The first period starts the balance file and later periods append to it, passing
                ' True for the sixth argument.
                If I = BegPeriod Then
                    If _
                        Not _
                            mExportClass.xExport_ToFile(sExportPath, _
                                                        clsExportTran.eExportFileType.iExportGLBal, _
                                                        mFormInfo.MyP8Client, _
                                                        sSQL, _
                                                        Me.pAvi, _
                                                        False, _
                                                        1, _
                                                        "") _
                    Then Exit Function
                Else
                    If _
                        Not _
                            mExportClass.xExport_ToFile(sExportPath, _
                                                        clsExportTran.eExportFileType.iExportGLBal, _
                                                        mFormInfo.MyP8Client, _
                                                        sSQL, _
                                                        Me.pAvi, _
                                                        True, _
                                                        1, _
                                                        "") _
                    Then Exit Function
                End If
            Next
            ' The progress bar advances once for the whole loop, not once per period.
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            sSQL = ""

            ' The opening-balance mode unions four blocks with the same columns: account code,
            ' unit, employee, department, project, amount and quantity. Each block leaves empty
            ' the project columns that do not apply to it.
            sSQL = "SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))  '科目代码

            sSQL &= ",''"  '单位
            sSQL &= ",''"  '职工
            sSQL &= ",''"  '部门
            sSQL &= ",''"  '核算项目
            ' Period 1 opens from the year-start fields; later periods open from the balance of
            ' the period before BegPeriod.
            If BegPeriod = 1 Then
                sSQL &= ",b.F_SNJZ "
            Else
                sSQL &= ",b.F_YE" & Format(BegPeriod - 1, "00") '期初金额
            End If
            sSQL &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"  '期初金额
            If BegPeriod = 1 Then
                sSQL &= ",s.F_SNSL "
            Else
                sSQL &= ",s.F_SL" & Format(BegPeriod - 1, "00") '期初数量
            End If
            sSQL &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"  '期初数量

            sSQL &= " FROM  " & fn_TBName("LSKMZD", "b")
            sSQL &= ", " & fn_TBName("LSKMSL", "s")
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL &= " where b.F_KMBH = s.F_KMBH(+)"
            Else
                sSQL &= " where b.F_KMBH *= s.F_KMBH"
            End If


            sSQL &= vbCrLf & " UNION ALL " & vbCrLf

            sSQL &= " SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))  '科目代码
            ' Unit balances come from LSWLJE for accounts flagged F_DW=1, with quantities
            ' outer-joined from LSWLSL on account and unit.
            sSQL &= ",a.F_DWBH"  '单位
            sSQL &= ",''"  '职工
            sSQL &= ",''"  '部门
            sSQL &= ",''"  '核算项目
            If BegPeriod = 1 Then
                sSQL &= ",a.F_SNJZ"
            Else
                sSQL &= ",a.F_YE" & Format(BegPeriod - 1, "00") '期初金额
            End If
            sSQL &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"  '期初金额
            If BegPeriod = 1 Then
                sSQL &= ",s.F_SNSL "
            Else
                sSQL &= ",s.F_SL" & Format(BegPeriod - 1, "00") '期初数量
            End If
            sSQL &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"  '期初数量

            sSQL &= " From " & fn_TBName("LSKMZD", "b")
            sSQL &= ", " & fn_TBName("LSWLJE", "a")
            sSQL &= ", " & fn_TBName("LSWLSL", "s")

            ' The unit block joins balances to accounts through F_KMBH and keeps only unit-tracked
            ' accounts.
            sSQL &= " where b.F_DW=1"
            sSQL &= " and a.F_KMBH = b.F_KMBH"
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL &= " and a.F_KMBH = s.F_KMBH(+)"
                sSQL &= " and a.F_DWBH = s.F_DWBH(+)"
            Else
                sSQL &= " and a.F_KMBH *= s.F_KMBH"
                sSQL &= " and a.F_DWBH *= s.F_DWBH"
            End If


            sSQL &= vbCrLf & " UNION ALL " & vbCrLf

            sSQL &= " SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))  '科目代码
            sSQL &= ",''"  '单位
            ' Employee balances carry the employee code and that employee's department from
            ' LSZGZD. This block exports no quantity, so the column is 0.
            sSQL &= ",w.F_ZGBH"  '职工
            sSQL &= ",w.F_DWBH"  '部门
            sSQL &= ",''"  '核算项目
            If BegPeriod = 1 Then
                sSQL &= ",a.F_SNJZ"
            Else
                sSQL &= ",a.F_YE" & Format(BegPeriod - 1, "00") '期初金额
            End If
            sSQL &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"  '期初金额
            sSQL &= ",0"  '期初数量

            sSQL &= " From " & fn_TBName("LSKMZD", "b")
            sSQL &= ", " & fn_TBName("LSZGZD", "w")
            sSQL &= ", " & fn_TBName("LSZGJE", "a")

            sSQL &= " where b.F_GR=1"
            sSQL &= " and b.F_KMBH = a.F_KMBH"
            sSQL &= " and w.F_ZGBH = a.F_ZGBH"


            sSQL &= vbCrLf & " UNION ALL " & vbCrLf

            ' Project balances cover accounts whose classification matches the project item's
            ' classification. Amounts and quantities are outer-joined per account and item.
            sSQL &= " SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))  '科目代码
            sSQL &= ",''"  '单位
            sSQL &= ",''"  '职工
            sSQL &= ",''"  '部门

            ' Project codes are cut to their level under ZW_HSSTRU, like the codes in
            ' OnTranProjectV3.
            sSQL &= "," & LC_DM_V5("w.F_HSBH", "w.F_HSJS", LC_Option("ZW_HSSTRU", CurYear)) '项目 
            If BegPeriod = 1 Then
                sSQL &= ",a.F_SNJZ"
            Else
                sSQL &= ",a.F_YE" & Format(BegPeriod - 1, "00") '期初金额
            End If
            sSQL &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"  '期初金额
            If BegPeriod = 1 Then
                sSQL &= ",s.F_SNSL "
            Else
                sSQL &= ",s.F_SL" & Format(BegPeriod - 1, "00") '期初数量
            End If
            sSQL &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"  '期初数量

            sSQL &= " From " & fn_TBName("LSKMZD", "b")
            sSQL &= ", " & fn_TBName("LSHSZD", "w")
            sSQL &= ", " & fn_TBName("LSHSJE", "a")
            sSQL &= ", " & fn_TBName("LSHSSL", "s")

            sSQL &= " where b.F_FLBH <> '' AND b.F_FLBH = w.F_FLBH"
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL &= " and b.F_KMBH = a.F_KMBH(+)"
                sSQL &= " and w.F_HSBH = a.F_HSBH(+)"
                sSQL &= " and b.F_KMBH = s.F_KMBH(+)"
                sSQL &= " and w.F_HSBH = s.F_HSBH(+)"
            Else
                sSQL &= " and b.F_KMBH *= a.F_KMBH"
                sSQL &= " and w.F_HSBH *= a.F_HSBH"
                sSQL &= " and b.F_KMBH *= s.F_KMBH"
                sSQL &= " and w.F_HSBH *= s.F_HSBH"
            End If
            ' The loop extends the sort list. With iMaxProjectCount at 4, the clause becomes order
            ' by 1,2,3,4,5.
            sSQL &= " order by 1"

            For iPrjType = 1 To iMaxProjectCount
                sSQL &= "," & iPrjType + 1
            Next  '项目序号

            If _
                Not mExportClass.xExport_ToFile(sExportPath, _
                                                clsExportTran.eExportFileType.iExportGLBal, _
                                                mFormInfo.MyP8Client, _
                                                sSQL, _
                                                Me.pAvi, _
                                                False, _
                                                iMaxProjectCount, _
                                                "") _
            Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

        End If

        OnTranGLBalV3 = True
    End Function
    '凭证
    Private Function OnTranGLVoucherV3() As Boolean
        ' Exports voucher lines for CurYear and months BegPeriod to EndPeriod. A line that carries
        ' project entries in LSHSPZ is split into one row per entry; other lines give one row with
        ' the line's own amount.
        On Error Resume Next

        Dim iX As Integer
        Dim sSQL As String = ""
        OnTranGLVoucherV3 = False

        sSQL = ""
        ' The first column is exported as NULL.
        sSQL = "SELECT NULL"  '凭证序号
        ' LC_Date turns a yyyymmdd date string into yyyy-mm-dd.
        sSQL &= "," & LC_Date("p.F_DATE")  '日期
        ' The month column is taken from characters 5 and 6 of the date string.
        sSQL &= "," & DBExpand.xSQL_SubString(m_DataBaseType, "p.F_DATE", 5, 2)  '月

        sSQL &= ",g.F_PZMC"  '凭证类型名称

        sSQL &= ",p.F_PZBH"  '凭证编号

        sSQL &= ",p.F_FDZS"  '附单张数
        sSQL &= "," & LC_DM_V5("k.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))  '账户代码
        sSQL &= ",p.F_DWBH"
        sSQL &= ",z.F_ZGBH"
        sSQL &= ",z.F_DWBH"

        ' The project code is cut to its level under ZW_HSSTRU, using the level from LSHSZD.
        sSQL &= "," & LC_DM_V5("h.F_HSBH", "w.F_HSJS", LC_Option("ZW_HSSTRU", CurYear))  '核算项目代码

        sSQL &= ",p.F_JY"  '摘要

        ' With no project entry, the amount comes from the line; with one, it comes from the
        ' entry. For example, a debit line of 100 split 60/40 over two projects gives two rows
        ' with debits of 60 and 40. J is debit and D is credit.
        sSQL &= ",case when h.F_HSBH is null "
        sSQL &= " then case when p.F_JZFX = 'J' then p.F_JE else 0 end "
        sSQL &= " else case when h.F_JZFX = 'J' then h.F_JE else 0 end "
        sSQL &= " end"
        sSQL &= ",case when h.F_HSBH is null "
        sSQL &= " then case when p.F_JZFX = 'D' then p.F_JE else 0 end "
        sSQL &= " else case when h.F_JZFX = 'D' then h.F_JE else 0 end "
        sSQL &= " end"
        ' Quantities follow the same rule as amounts, split by direction.
        sSQL &= ",case when h.F_HSBH is null "
        sSQL &= " then case when p.F_JZFX = 'J' then p.F_SL else 0 end"
        sSQL &= " else case when h.F_JZFX = 'J' then h.F_SL else 0 end"
        sSQL &= " end"
        sSQL &= ",case when h.F_HSBH is null "
        sSQL &= " then case when p.F_JZFX = 'D' then p.F_SL else 0 end"
        sSQL &= " else case when h.F_JZFX = 'D' then h.F_SL else 0 end"
        sSQL &= " end"
        sSQL &= ",p.F_ZDXM" 	'制单人
        sSQL &= ",p.F_FLBH"
        sSQL &= "," & LC_DM_V5("h.F_HSBH", "w.F_HSJS", LC_Option("ZW_HSSTRU", CurYear))  '核算项目代码

        ' Left joins keep voucher lines that have no account, type, employee or project match.
        sSQL &= "  FROM  " & fn_TBName("LSPZK1", "p")
        sSQL &= "  LEFT JOIN " & fn_TBName("LSKMZD", "k")
        sSQL &= "  ON p.F_KMBH =k.F_KMBH"

        sSQL &= " LEFT JOIN  " & fn_TBName("LSPZBH", "g")
        ' The voucher type name is matched on year and month (the first six characters of the
        ' date), together with the voucher type and number.
        sSQL &= " ON  ( " _
            & DBExpand.xSQL_SubString(m_DataBaseType, "p.F_DATE", 1, 6) & " = " _
            & DBExpand.xSQL_SubString(m_DataBaseType, "g.F_DATE", 1, 6) & ") "

        sSQL &= " And ( p.F_PZLX = g.F_PZLX) "
        sSQL &= " And ( p.F_PZBH = g.F_PZBH) "

        sSQL &= " LEFT JOIN " & fn_TBName("LSZGZD", "z")
        sSQL &= " ON p.F_ZGBH = z.F_ZGBH"

        sSQL &= " left JOIN " & fn_TBName("LSHSPZ", "h")
        ' Both dialects use the same equality join to the project entries.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL &= " on  p.F_DATE = h.F_DATE"
            sSQL &= " and p.F_PZBH = h.F_PZBH"
            sSQL &= " and p.F_FLBH = h.F_FLBH"
        Else
            sSQL &= " on p.F_DATE = h.F_DATE"
            sSQL &= " and p.F_PZBH = h.F_PZBH"
            sSQL &= " and p.F_FLBH = h.F_FLBH"
        End If

        sSQL &= " left JOIN " & fn_TBName("LSHSZD", "w")
        sSQL &= " ON w.F_HSBH = " & LC_DM_V5("h.F_HSBH", "w.F_HSJS", LC_Option("ZW_HSSTRU", CurYear))  '核算项目代码

        sSQL &= " Where "

        ' The year and month filter keeps the export inside CurYear and the chosen periods.
        sSQL &= "  year(p.f_date)= " & Format(CurYear, "0000")  '会计年份
        sSQL &= " and month(p.f_date) between " & BegPeriod & " and " & EndPeriod & " "

        ' Rows are ordered by date, type name and voucher number, then by classification and
        ' project, so the lines of one voucher stay together.
        sSQL &= " Order by 2,4,5"
        sSQL &= ",p.F_FLBH"
        sSQL &= ",h.F_HSBH"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportGLVoucher, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            pAvi, _
                                            False, _
                                            iMaxProjectCount, _
                                            "") _
        Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucherV3 = True
    End Function

    Private Function OnTranProjectTypeV8() As Boolean
        ' Exports the project types for the V8 layout: P-prefixed categories from ZWXMLB, then C,
        ' D and E, each present when its table has rows.
        On Error Resume Next
        Dim sSQL As String = ""
        OnTranProjectTypeV8 = False

        ' Eight project columns: C, E and D plus the five P slots that OnTranAccountV8, LC_GET_BAL
        ' and OnTranGLVoucherV8 build. This step must run before those steps for their column
        ' counts to agree.
        iMaxProjectCount = 8

        sSQL = ""
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL &= " SELECT 'P'||ZWXMLB_LBBH"  '类型编号projecttype 
        Else
            sSQL &= " SELECT 'P'+ZWXMLB_LBBH"  '类型编号projecttype 
        End If
        sSQL &= ",ZWXMLB_LBMC"  '项目/名称
        sSQL &= " from " & fn_TBName("ZWXMLB")
        sSQL &= " union all"

        ' Anywhere sources get English labels; other servers get Chinese labels.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            sSQL &= " SELECT distinct 'C','Customer'"  '类型编号projecttype 
            sSQL &= " from " & fn_TBName("ZWWLDW")
            sSQL &= " union all"
            sSQL &= " SELECT distinct 'D','Department'"  '类型编号projecttype 
            sSQL &= " from " & fn_TBName("ZWBMZD_BASE")
            sSQL &= " union all"
            sSQL &= " SELECT distinct 'E','Employee'"  '类型编号projecttype 
            sSQL &= " from " & fn_TBName("ZWZGZD")
        Else
            sSQL &= " SELECT distinct 'C','往来核算'"  '类型编号projecttype 
            sSQL &= " from " & fn_TBName("ZWWLDW")
            sSQL &= " union all"
            sSQL &= " SELECT distinct 'D','部门核算'"  '类型编号projecttype 
            sSQL &= " from " & fn_TBName("ZWBMZD_BASE")
            sSQL &= " union all"
            sSQL &= " SELECT distinct 'E','人员核算'"  '类型编号projecttype 
            sSQL &= " from " & fn_TBName("ZWZGZD")
        End If

        ' The union is sorted by type code.
        sSQL &= " order by 1"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportProjectType, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectTypeV8 = True

    End Function

    Private Function OnTranProjectV8() As Boolean
        ' Exports V8 project items in the same six-column layout as OnTranProjectV3. Departments
        ' and P items carry real parents, levels and detail flags; customers and employees are
        ' flat lists.
        On Error Resume Next
        Dim sSQL As String = ""
        OnTranProjectV8 = False

        sSQL = ""
        sSQL &= " SELECT 'C'"  '类型编号projecttype 
        sSQL &= ",ZWWLDW_DWBH"  '项目/代码
        sSQL &= ",ZWWLDW_DWMC"  '项目/名称
        sSQL &= ",''"  '上级项目代码
        sSQL &= ",'1'"  '末级标志
        sSQL &= ",1"  '组或明细标志
        sSQL &= " FROM  " & fn_TBName("ZWWLDW")
        sSQL &= " union all"

        sSQL &= " SELECT 'D'"  '类型编号projecttype 
        sSQL &= ",b.LSBMZD_BMBH"  '项目/代码
        sSQL &= ",b.LSBMZD_BMMC"  '项目/名称
        ' xGetParentCode builds the parent-code expression from the department structure in
        ' ZW_BMSTRU.
        sSQL &= "," & clsComm.xGetParentCode(m_DataBaseType, "b.LSBMZD_BMBH", LC_Option("ZW_BMSTRU"), "")  '上级项目代码
        sSQL &= ",b.LSBMZD_JS"  '末级标志
        sSQL &= ",z.ZWBMZD_MX"  '组或明细标志
        ' Departments come from the join of ZWBMZD_BASE and LSBMZD on department code. The detail
        ' flag comes from the first table and the level from the second.
        sSQL &= " FROM  " & fn_TBName("ZWBMZD_BASE", " z")
        sSQL &= "," & fn_TBName("LSBMZD", "b")
        sSQL &= " where b.LSBMZD_BMBH = z.ZWBMZD_BMBH"
        sSQL &= " union all"

        sSQL &= " SELECT 'E'"  '类型编号projecttype 
        sSQL &= ",ZWZGZD_ZGBH"  '项目/代码
        sSQL &= ",ZWZGZD_ZGXM"  '项目/名称
        sSQL &= ",''"  '上级项目代码
        sSQL &= ",'1'"  '末级标志
        sSQL &= ",1"  '组或明细标志
        sSQL &= " FROM  " & fn_TBName("ZWZGZD")
        sSQL &= " union all"

        ' A P item's type is P plus its category code, matching the types from
        ' OnTranProjectTypeV8.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL &= " SELECT 'P'||ZWHSXM_LBBH"  '类型编号projecttype 
        Else
            sSQL &= " SELECT 'P'+ZWHSXM_LBBH"  '类型编号projecttype 
        End If
        sSQL &= ",ZWHSXM_XMBH"  '项目/代码
        sSQL &= ",ZWHSXM_XMMC"  '项目/名称
        ' The parent code of a P item follows the item structure stored in ZW_ZXSTRU.
        sSQL &= "," & clsComm.xGetParentCode(m_DataBaseType, "ZWHSXM_XMBH", LC_Option("ZW_ZXSTRU"), "")  '上级项目代码
        sSQL &= ",ZWHSXM_JS"  '末级标志
        sSQL &= ",ZWHSXM_MX"  '组或明细标志
        sSQL &= " FROM  " & fn_TBName("ZWHSXM")
        sSQL &= " ORDER BY 1,2"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportProject, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectV8 = True

    End Function

    Private Function OnTranAccountV8() As Boolean
        ' Exports the V8 chart of accounts: code, name, attribute, direction, a project count, the
        ' C, E and D letters, and five P slots filled from the account's ZWKMZX assignments.
        On Error Resume Next
        Dim sSQL As String = ""
        Dim adoRS As New DataTable
        Dim I As Integer
        OnTranAccountV8 = False
        sSQL = ""

        sSQL &= "SELECT a.ZWKMZD_KMBH"  '科目代码
        sSQL &= ",a.ZWKMZD_KMMC"  '科目名称
        sSQL &= ",a.ZWKMZD_SX"  '科目属性
        ' A YEFX of '1' marks a debit-side account (1); every other value is credit-side (-1).
        sSQL &= ",case when a.ZWKMZD_YEFX='1' then 1 else -1 end"  '科目属性,借方=1，贷方=-1
        ' The count adds one for each set unit, employee and department flag, plus the number of
        ' ZWKMZX rows when the account has project tracking (ZXHS='1').
        sSQL &= ",case when a.ZWKMZD_DWWL='1' then 1 else 0 end " & _
            "+case when a.ZWKMZD_GRWL='1' then 1 else 0 end " & _
            "+case when a.ZWKMZD_BMHS='1' then 1 else 0 end " & _
            "+ ( select count(*) "
        sSQL &= " from " & fn_TBName("ZWKMZX")
        sSQL &= " where ZWKMZX_KMBH= a.ZWKMZD_KMBH"
        sSQL &= " and a.ZWKMZD_ZXHS='1'"
        sSQL &= ") "  '项目数
        sSQL &= ",case when a.ZWKMZD_DWWL='1' then 'C' else NULL end "  '单位核算
        sSQL &= ",case when a.ZWKMZD_GRWL='1' then 'E' else NULL end "
        sSQL &= ",case when a.ZWKMZD_BMHS='1' then 'D' else NULL end "

        ' One subquery per slot returns P plus the category assigned at position I (ZWKMZX_XMSX 1
        ' to 5), or NULL when the slot is unused or project tracking is off. Each slot is expected
        ' to hold at most one row.
        For I = 1 To 5
            sSQL &= ",("
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL &= " select 'P' || ZWKMZX_LBBH "  '项目名称
            Else
                sSQL &= " select 'P' + ZWKMZX_LBBH "  '项目名称
            End If
            sSQL &= " from " & fn_TBName("ZWKMZX")
            sSQL &= " where ZWKMZX_KMBH= a.ZWKMZD_KMBH"
            sSQL &= " and ZWKMZX_XMSX= '" & I & "'"
            sSQL &= " and a.ZWKMZD_ZXHS='1'"
            sSQL &= ")"
        Next '项目序号 
        sSQL &= " FROM  " & fn_TBName("ZWKMZD", "a")

        sSQL &= " Order by a.ZWKMZD_KMBH"
        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportAccount, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            iMaxProjectCount, _
                                            "") _
        Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccountV8 = True
    End Function
    Private Function OnTranGLBalV8() As Boolean
        ' Exports V8 general-ledger balances. In per-period mode it writes account totals for each
        ' period; otherwise it sums opening balances at BegPeriod per account and project
        ' combination from the rows LC_GET_BAL gathers.
        On Error Resume Next
        Dim iPrjType, I As Integer
        Dim sSQL As String = ""
        OnTranGLBalV8 = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            For I = BegPeriod To EndPeriod
                sSQL = " SELECT  a.ZWKMZD_KMBH fAcctCode"  '科目代码
                sSQL &= ("," & I)   '会计期间
                ' The opening amount is the current balance with the period's movements reversed.
                ' For a debit-side account with DQYE 500, JFFS 200 and DFFS 50, the opening is 500
                ' - 200 + 50 = 350.
                sSQL &= ",case when a.ZWKMZD_YEFX='1' "
                sSQL &= " then b.ZWKMJE_DQYE - b.ZWKMJE_JFFS + b.ZWKMJE_DFFS "
                sSQL &= " else b.ZWKMJE_JFFS - b.ZWKMJE_DQYE - b.ZWKMJE_DFFS "
                sSQL &= " end fAmt"  '期初余额

                ' This mode exports no quantities, so the four quantity columns are 0.
                sSQL &= ",0 fQty"   '期初数量
                sSQL &= ",b.ZWKMJE_JFFS"   '借方金额
                sSQL &= ",b.ZWKMJE_DFFS"   '贷方金额
                sSQL &= ",0"   '借方数量
                sSQL &= ",0"   '贷方数量

                sSQL &= " from " & fn_TBName("ZWKMZD") & " a "
                sSQL &= " ," & fn_TBName("ZWKMJE") & " b "
                sSQL &= " Where a.ZWKMZD_KMBH=b.ZWKMJE_KMBH "  '科目代码

                ' The year and period are stored as text, so they are formatted to four and two
                ' digits, for example '2009' and '03'.
                sSQL &= " and b.ZWKMJE_KJND='" & Format(CurYear, "0000") & "'"  '会计年份
                sSQL &= " and b.ZWKMJE_KJQJ='" & Format(I, "00") & "'"  '会计期间

                ' The first period starts the file and later periods append to it.
                If I = BegPeriod Then
                    If _
                        Not mExportClass.xExport_ToFile(sExportPath, _
                                                        clsExportTran.eExportFileType.iExportGLBal, _
                                                        mFormInfo.MyP8Client, _
                                                        sSQL, _
                                                        Me.pAvi, _
                                                        False, _
                                                        1, _
                                                        "") _
                    Then Exit Function
                Else
                    If _
                        Not mExportClass.xExport_ToFile(sExportPath, _
                                                        clsExportTran.eExportFileType.iExportGLBal, _
                                                        mFormInfo.MyP8Client, _
                                                        sSQL, _
                                                        Me.pAvi, _
                                                        True, _
                                                        1, _
                                                        "") _
                    Then Exit Function
                End If

            Next

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

        Else
            ' Groups by account and by fProj1 to fProjN, where N is iMaxProjectCount, and sums
            ' amounts and quantities. Groups where both sums are 0 are dropped.
            sSQL = "select fAcctCode"
            For iPrjType = 1 To iMaxProjectCount
                sSQL &= (",fProj" & iPrjType)
            Next  '项目序号

            sSQL &= ",sum(fAmt)"

            sSQL &= ",sum(fQty)"

            ' LC_GET_BAL returns a view name, a tempdb table name or an aliased derived table,
            ' depending on the database type.
            sSQL = sSQL & " from  " & LC_GET_BAL(CurYear, BegPeriod, iMaxProjectCount)
            sSQL &= " group by fAcctCode"
            For iPrjType = 1 To iMaxProjectCount
                sSQL &= (",fProj" & iPrjType)
            Next  '项目序号
            ' HAVING drops combinations whose amount and quantity both sum to zero.
            sSQL &= " having sum(fAmt)<>0 or sum(fQty)<>0"

            sSQL &= " order by fAcctCode"
            For iPrjType = 1 To iMaxProjectCount
                sSQL &= (",fProj" & iPrjType)
            Next  '项目序号

            ' The export passes iMaxProjectCount so the file gets as many project columns as the
            ' query selects.
            If _
                Not mExportClass.xExport_ToFile(sExportPath, _
                                                clsExportTran.eExportFileType.iExportGLBal, _
                                                mFormInfo.MyP8Client, _
                                                sSQL, _
                                                Me.pAvi, _
                                                False, _
                                                iMaxProjectCount, _
                                                "") _
            Then
                LC_DROP_BAL()
                Exit Function
            End If
            ' Removes the view or tempdb table left by LC_GET_BAL. A failed export removes it
            ' before leaving.
            LC_DROP_BAL()
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

        End If

        OnTranGLBalV8 = True
    End Function

    Private Function OnTranGLVoucherV8() As Boolean
        ' Exports V8 voucher lines for CurYear and periods BegPeriod to EndPeriod that are flagged
        ' with ZFF '0', with one row per auxiliary item when a line has any. The view from
        ' LC_GET_FZYS supplies the unit, employee, department and five project codes.
        On Error Resume Next
        Dim iX As Integer
        Dim sSQL As String = ""

        OnTranGLVoucherV8 = False
        sSQL = "SELECT p.ZWPZK_PZNM"  '凭证序号
        sSQL &= "," & LC_Date("p.ZWPZK_PZRQ")  '日期
        sSQL &= ",p.ZWPZK_KJQJ"  '会计期间
        sSQL &= ",t.ZWPZLX_LXMC"  '凭证类型名称
        ' The voucher number drops the type's prefix: it starts one character after the length of
        ' ZWPZLX_PZZ and takes four characters. For example, prefix AB and number AB0007 give
        ' 0007.
        sSQL &= "," & DBExpand.xSQL_SubString(m_DataBaseType, "p.ZWPZK_PZBH", _
                                      DBExpand.xSQL_Len(m_DataBaseType, "t.ZWPZLX_PZZ") & " + 1", 4)  '凭证编号
        sSQL &= ",p.ZWPZK_FJZS"  '附件张数
        sSQL &= ",f.ZWPZFL_KMBH"  '账户代码
        sSQL &= ",y.ZWFZYS_DWBH"
        sSQL &= ",y.ZWFZYS_ZGBH"
        sSQL &= ",y.ZWFZYS_BMBH"
        ' The five project columns are the codes that the view looked up from the item numbers
        ' XM01 to XM05.
        For iX = 1 To 5
            sSQL &= ",y.ZWHSXM_XMBH" & iX
        Next
        sSQL &= ",f.ZWPZFL_ZY"  '摘要

        ' Direction '1' is debit and '2' is credit. With no auxiliary row, the amount comes from
        ' the line; with one, it comes from the auxiliary item, as in the V3 voucher split.
        sSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "f.ZWPZFL_JZFX = '1'", DBExpand.xSQL_Case(m_DataBaseType, "y.ZWFZYS_YSBH is null", "f.ZWPZFL_JE", "y.ZWFZYS_JE"), "0")

        sSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "f.ZWPZFL_JZFX = '2'", DBExpand.xSQL_Case(m_DataBaseType, "y.ZWFZYS_YSBH is null", "f.ZWPZFL_JE", "y.ZWFZYS_JE"), "0")


        sSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "f.ZWPZFL_JZFX = '1'", DBExpand.xSQL_Case(m_DataBaseType, "y.ZWFZYS_YSBH is null", "f.ZWPZFL_SL", "y.ZWFZYS_SL"), "0")


        sSQL &= "," & DBExpand.xSQL_Case(m_DataBaseType, "f.ZWPZFL_JZFX = '2'", DBExpand.xSQL_Case(m_DataBaseType, "y.ZWFZYS_YSBH is null", "f.ZWPZFL_SL", "y.ZWFZYS_SL"), "0")

        ' The maker's name follows the four amount and quantity columns.
        sSQL &= ",p.ZWPZK_ZDR "  '制单人

        sSQL &= ",f.ZWPZFL_FLBH"  '分录编号
        sSQL &= ",y.ZWFZYS_YSBH"
        sSQL &= " FROM " & fn_TBName("ZWPZK", "p")
        sSQL &= "," & fn_TBName("ZWPZFL", "f")
        sSQL &= "," & fn_TBName("ZWPZLX", "t")
        ' LC_GET_FZYS creates the view before the query runs, so it must be dropped on every exit
        ' path below.
        sSQL &= "," & LC_GET_FZYS("y")
        ' The year and periods are compared as text with four and two digits.
        sSQL &= " where p.ZWPZK_KJND='" & Format(CurYear, "0000") & "' "

        sSQL &= " and p.ZWPZK_KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sSQL &= " and p.ZWPZK_ZFF='0'"
        sSQL &= " and p.ZWPZK_LXBH=t.ZWPZLX_LXBH"
        sSQL &= " and p.ZWPZK_PZNM=f.ZWPZFL_PZNM"
        ' The auxiliary view is outer-joined on voucher and line number, so lines without
        ' auxiliary items still appear.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL &= " and f.ZWPZFL_PZNM =y.ZWFZYS_PZNM(+)"
            sSQL &= " And f.ZWPZFL_FLNM =y.ZWFZYS_FLNM(+)"
        Else
            sSQL &= " and f.ZWPZFL_PZNM*=y.ZWFZYS_PZNM"
            sSQL &= " And f.ZWPZFL_FLNM*=y.ZWFZYS_FLNM"
        End If
        ' Sorting by voucher number, line number and auxiliary number keeps each voucher's rows
        ' together and in order.
        sSQL &= " Order by p.ZWPZK_PZNM,f.ZWPZFL_FLBH,y.ZWFZYS_YSBH"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportGLVoucher, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            pAvi, _
                                            False, _
                                            iMaxProjectCount, _
                                            "") _
        Then
            LC_DROP_FZYS()
            Exit Function
        End If

        ' Reached when the export returned True. A failed export drops the view before leaving.
        LC_DROP_FZYS()
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucherV8 = True

    End Function
    ''' <summary>
    ''' Exports the inventory categories from LSWLLB, sorted by category code.
    ''' </summary>
    Private Function OnTranICCate() As Boolean
        Dim sSQL As String = ""
        OnTranICCate = False

        sSQL = "SELECT LSWLLB_LBBH"  	'类别编码 
        sSQL &= ",LSWLLB_LBMC"  	'类别名称
        sSQL &= " FROM " & fn_TBName("LSWLLB", "")
        sSQL &= " Order by LSWLLB_LBBH"

        If _
            Not _
                mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportICCate, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranICCate = True
    End Function
    ''' <summary>
    ''' Writes the inventory type file with xExportZeroFile, which receives only the path, the file
    ''' type and the progress bar.
    ''' </summary>
    Private Function OnTranICType() As Boolean
        Dim sSQL As String = ""
        OnTranICType = False

        sSQL = "SELECT '1' fCode,'原材料' fName" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSQL = sSQL & " UNION ALL SELECT '2','半成品'" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSQL = sSQL & " UNION ALL SELECT '3','产成品'" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSQL = sSQL & " UNION ALL SELECT '4','劳务费用'" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSQL &= " Order by 1"

        If _
            Not _
                mExportClass.xExportZeroFile(sExportPath, _
                                             clsExportTran.eExportFileType.iExportICType, _
                                             Me.pAvi) _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranICType = True
    End Function
    ''' <summary>
    ''' Exports inventory items with their category, type, specification, unit name, plan price and
    ''' a valuation method code. Opening quantity and amount are exported as 0.
    ''' </summary>
    Private Function OnTranICItem() As Boolean
        Dim sSQL As String = ""
        OnTranICItem = False
        sSQL = "SELECT w.LSWLZD_WLBH"  '物料编号
        sSQL &= ",w.LSWLZD_WLMC"  '物料名称
        sSQL &= ",w.LSWLZD_LBBH"  '类别编号
        sSQL &= ",w.LSWLZD_WLXZ"  '类型编号
        sSQL &= ",w.LSWLZD_GGXH"  '规格型号
        sSQL &= ",j.JSJLDW_DWMC"  '主计量单位
        sSQL &= ",w.LSWLZD_JHDJ"  '计划价
        sSQL &= ",0"  '期初数量
        sSQL &= ",0"  '期初金额
        ' Maps the source's valuation codes to export codes: 6 becomes 1, 2 stays 2, 1 becomes 3,
        ' 3 becomes 4, 4 becomes 5 and 5 becomes 6. Any other value becomes 2.
        sSQL &= ",case "  '计价方法
        sSQL &= " when w.LSWLZD_JJFF = '6' then 1"
        sSQL &= " when w.LSWLZD_JJFF = '2' then 2"
        sSQL &= " when w.LSWLZD_JJFF = '1' then 3 "
        sSQL &= " when w.LSWLZD_JJFF = '3' then 4"
        sSQL &= " when w.LSWLZD_JJFF = '4' then 5"
        sSQL &= " when w.LSWLZD_JJFF = '5' then 6"
        sSQL &= " else 2 end"
        sSQL &= " FROM " & fn_TBName("LSWLZD", "") & " w"
        sSQL &= "," & fn_TBName("JSJLDW", "") & " j"
        ' This is an inner join, so an item whose unit code has no match in JSJLDW is left out.
        sSQL &= " Where j.JSJLDW_DWDM = w.LSWLZD_JLDW"
        sSQL &= " Order by w.LSWLZD_WLBH"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportICItem, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranICItem = True
    End Function

    ''' <summary>
    ''' Exports the warehouses as code plus a code-name label, using || on Oracle and + elsewhere.
    ''' </summary>
    Private Function OnTranICStock() As Boolean
        Dim sSQL As String = ""
        OnTranICStock = False
        sSQL = "SELECT LSCKZD_CKBH"  		'仓库编码
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL &= ",LSCKZD_CKBH || '-' || LSCKZD_CKMC"
        Else
            sSQL &= ",LSCKZD_CKBH + '-' + LSCKZD_CKMC"
        End If
        sSQL &= " FROM " & fn_TBName("LSCKZD", "")
        ' Only warehouses with MX=1 are exported.
        sSQL &= " Where LSCKZD_MX=1"
        sSQL &= " Order by LSCKZD_CKBH "

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportICStock, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICStock = True
    End Function

    ''' <summary>
    ''' Exports a fixed list of business types. Codes F to J carry 0 in the third column and codes N
    ''' to R carry 1. On Oracle each SELECT reads from dual.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean
        Dim sSQL As String = ""
        OnTranICBussType = False
        sSQL = "SELECT 'F' fCode, '金额调整单' fName, 0 fInvTypeID " & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSQL = sSQL & " UNION ALL SELECT 'G','采购入库单',0" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSQL = sSQL & " UNION ALL SELECT 'H','盘盈入库单',0" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSQL = sSQL & " UNION ALL SELECT 'I','其他入库单',0" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSQL = sSQL & " UNION ALL SELECT 'J','生产入库单',0" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSQL = sSQL & " UNION ALL SELECT 'N','销售出库单',1" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSQL = sSQL & " UNION ALL SELECT 'O','生产领料单',1" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSQL = sSQL & " UNION ALL SELECT 'P','盘亏出库单',1" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSQL = sSQL & " UNION ALL SELECT 'Q','其他出库单',1" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSQL = sSQL & " UNION ALL SELECT 'R','金额调整单',1" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")

        sSQL &= " Order by 1"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportICBussType, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function


        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranICBussType = True
    End Function

    ''' <summary>
    ''' Exports inventory balances per period and item, summed across warehouses, with quantity and
    ''' amount figures from KCCKYE and cost-difference figures from KCCYYE for CurYear and the
    ''' chosen periods.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim sSQL As String = ""
        OnTranICBal = False

        sSQL = "SELECT k.KCCKYE_KJQJ"  '会计期间
        sSQL &= ",k.KCCKYE_WLBH"  '物料编号
        ' The opening figure reverses the period's movements: balance minus debit plus credit, for
        ' both quantity and amount.
        sSQL &= ",sum(k.KCCKYE_SLYE-k.KCCKYE_JFSL+k.KCCKYE_DFSL)"  '期初数量
        sSQL &= ",sum(k.KCCKYE_JEYE-k.KCCKYE_JFJE+k.KCCKYE_DFJE)"  '期初金额
        sSQL &= ",sum(k.KCCKYE_JSLJ)"  '借方累计数量
        sSQL &= ",sum(k.KCCKYE_JFLJ)"  '借方累计金额
        sSQL &= ",sum(k.KCCKYE_DSLJ)"  '贷方累计数量
        sSQL &= ",sum(k.KCCKYE_DFLJ)"  '贷方累计金额
        sSQL &= ",sum(k.KCCKYE_JFSL)"  '借方发生数量
        sSQL &= ",sum(k.KCCKYE_JFJE)"  '借方发生金额
        sSQL &= ",sum(k.KCCKYE_DFSL)"  '贷方发生数量
        sSQL &= ",sum(k.KCCKYE_DFJE)"  '贷方发生金额
        sSQL &= ",sum(k.KCCKYE_SLYE)"  '数量余额
        sSQL &= ",sum(k.KCCKYE_JEYE)"  '金额余额
        ' The cost-difference figures are computed the same way, from the outer-joined KCCYYE
        ' table.
        sSQL &= ",sum(c.KCCYYE_JEYE-c.KCCYYE_JFJE+c.KCCYYE_DFJE)"
        sSQL &= ",sum(c.KCCYYE_JFLJ)"  '借方累计
        sSQL &= ",sum(c.KCCYYE_DFLJ)"  '贷方累计
        sSQL &= ",sum(c.KCCYYE_JFJE)"  '借方发生金额
        sSQL &= ",sum(c.KCCYYE_DFJE)"  '贷方发生金额
        sSQL &= ",sum(c.KCCYYE_JEYE)"  '金额余额
        sSQL &= " FROM " & fn_TBName("KCCKYE", "") & " k , " & fn_TBName("KCCYYE", "") & " c"
        ' The year is compared as text without padding, while the periods are padded to two
        ' digits.
        sSQL &= " Where k.KCCKYE_KJND = '" & CurYear & "'"
        sSQL &= " And k.KCCKYE_KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sSQL &= " And c.KCCYYE_KJND = '" & CurYear & "'"
        sSQL &= " And c.KCCYYE_KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        ' The cost table is outer-joined on year, period, warehouse and item, using (+) on Oracle
        ' and *= elsewhere.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL &= " And k.KCCKYE_KJND = c.KCCYYE_KJND(+)"
            sSQL &= " And k.KCCKYE_KJQJ = c.KCCYYE_KJQJ(+)"
            sSQL &= " And k.KCCKYE_CKBH = c.KCCYYE_CKBH(+)"
            sSQL &= " And k.KCCKYE_WLBH = c.KCCYYE_WLBH(+)"
        Else
            sSQL &= " And k.KCCKYE_KJND *= c.KCCYYE_KJND"
            sSQL &= " And k.KCCKYE_KJQJ *= c.KCCYYE_KJQJ"
            sSQL &= " And k.KCCKYE_CKBH *= c.KCCYYE_CKBH"
            sSQL &= " And k.KCCKYE_WLBH *= c.KCCYYE_WLBH"
        End If
        ' Grouping by period and item merges the rows of all warehouses.
        sSQL &= " GROUP BY k.KCCKYE_KJQJ,k.KCCKYE_WLBH "

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportICBal, _
                                            mFormInfo.MyP8Client, sSQL, Me.pAvi, False, 1, "") _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranICBal = True
    End Function

    ''' <summary>
    ''' Exports inventory receipt and issue documents dated within sBegDate to sEndDate as one union
    ''' with sixteen matching columns.
    ''' </summary>
    Private Function OnTranICList() As Boolean
        Dim sSQL As String = ""
        OnTranICList = False
        sSQL = "SELECT NULL"  '单据号
        sSQL &= ",m.KCRKD1_PJLX"  '单据类型
        sSQL &= ",m.KCRKD1_SJDH"  '实际单据号
        sSQL &= "," & LC_Date("m.KCRKD1_DJRQ")  '日期
        sSQL &= ",m.KCRKD1_CKBH"  '仓库编号
        ' The partner code column is exported empty for both receipts and issues.
        sSQL &= ",''"  '客商编号
        sSQL &= ",c.ZWWLDW_DWMC"  '单位名称
        sSQL &= ",b.KCRKD2_WLBH"  '物料编号
        sSQL &= ",b.KCRKD2_DJ"  '单价
        sSQL &= ",b.KCRKD2_SSSL"  '数量
        sSQL &= ",b.KCRKD2_JE"  '金额
        sSQL &= ",b.KCRKD2_JHDJ"  '计划单价
        sSQL &= ",b.KCRKD2_JHJE"  '计划金额
        sSQL &= ",m.KCRKD1_BZ"  '摘要
        sSQL &= ",m.KCRKD1_LRXM"  '制单人
        sSQL &= ",b.KCRKD2_FLBH"  '分录行数
        sSQL &= " FROM " & fn_TBName("KCRKD1", "") & " m"

        sSQL &= ", " & fn_TBName("KCRKD2", "") & " b"
        sSQL &= ", " & fn_TBName("ZWWLDW", "") & " c"
        sSQL &= " Where m.KCRKD1_PJLX=b.KCRKD2_PJLX"
        sSQL &= " And   m.KCRKD1_LSBH=b.KCRKD2_LSBH"
        ' On receipts, the partner name comes from an outer join to ZWWLDW on the document's unit
        ' code, so receipts with no matching unit keep a null name.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL &= " And   m.KCRKD1_DWBH = c.ZWWLDW_DWBH(+)"
        Else
            sSQL &= " And   m.KCRKD1_DWBH *= c.ZWWLDW_DWBH"
        End If

        ' Dates are compared as text, so sBegDate and sEndDate must use the same format as the
        ' stored document dates.
        sSQL &= " and (m.KCRKD1_DJRQ BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"

        sSQL &= " Union ALL"
        sSQL &= " SELECT NULL"  '单据号
        sSQL &= ",m.KCCKD1_PJLX"  '单据类型
        sSQL &= ",m.KCCKD1_SJDH"  '实际单据号
        sSQL &= "," & LC_Date("m.KCCKD1_DJRQ")  '日期
        sSQL &= ",m.KCCKD1_CKBH"  '仓库编号
        sSQL &= ",''"  '客商编号
        ' Issues carry their own partner name and report plan price and plan amount as 0.
        sSQL &= ",m.KCCKD1_DWMC"  '单位名称
        sSQL &= ",b.KCCKD2_WLBH"  '物料编号
        sSQL &= ",b.KCCKD2_DJ"  '单价
        sSQL &= ",b.KCCKD2_SL"  '数量
        sSQL &= ",b.KCCKD2_JE"  '金额
        sSQL &= ",0"  '计划单价
        sSQL &= ",0"  '计划金额
        sSQL &= ",m.KCCKD1_BZ"  '摘要
        sSQL &= ",m.KCCKD1_LRXM"  '制单人
        sSQL &= ",b.KCCKD2_FLBH"  '分录行数
        sSQL &= " FROM " & fn_TBName("KCCKD1", "") & " m "
        sSQL &= ", " & fn_TBName("KCCKD2", "") & " b "
        sSQL &= " Where m.KCCKD1_PJLX=b.KCCKD2_PJLX"
        sSQL &= " And   m.KCCKD1_LSBH=b.KCCKD2_LSBH"

        sSQL &= " and  (m.KCCKD1_DJRQ BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"

        ' Rows are ordered by document type, actual number, date and line number.
        sSQL &= " ORDER BY 2,3,4,16"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportICList, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranICList = True
    End Function

    ''' <summary>
    ''' Exports purchase invoice lines dated within sBegDate to sEndDate, with currency, item, unit,
    ''' price, original amount, tax rate and tax. Inner joins drop lines that have no matching item,
    ''' unit, currency, invoice category or supplier.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean
        Dim sSQL As String = ""
        OnTranIC_Buy = False
        sSQL = "SELECT NULL"  '凭证序号
        sSQL &= "," & LC_Date("m.CGFP1_DJRQ")  '日期
        sSQL &= ",p.CGFPLB_LBMC"  '单据类型
        sSQL &= ",m.CGFP1_LSBH"  '流水号
        sSQL &= ",m.CGFP1_SJDH"  '实际单据号
        sSQL &= ",d.ZWWLDW_DWMC"  '单位
        sSQL &= ",c.LSWBZD_BM"  '币种
        sSQL &= ",m.CGFP1_HL"
        sSQL &= ",b.CGFP2_WLBH"  '物料编号
        sSQL &= ",b.CGFP2_SL"  '数量
        sSQL &= ",u.JSJLDW_DWMC"  '计量单位
        sSQL &= ",b.CGFP2_HSDJ"  '单价
        sSQL &= ",b.CGFP2_YBHSJE"  '原币金额
        ' Column 14 is exported as the constant 1, while the header's CGFP1_HL is exported in
        ' column 8.
        sSQL &= ",1"  '汇率
        sSQL &= ",b.CGFP2_JXSL"  '税率
        sSQL &= ",b.CGFP2_YBJXSE"  '税额
        sSQL &= ",m.CGFP1_BZ"  '摘要
        sSQL &= ",''"
        sSQL &= ",m.CGFP1_LRXM"  '制单人

        sSQL &= " FROM " & fn_TBName("CGFP1", "") & " m"
        sSQL &= "," & fn_TBName("CGFP2", "") & " b"
        sSQL &= "," & fn_TBName("LSWLZD", "") & " i"
        sSQL &= "," & fn_TBName("JSJLDW", "") & " u"
        sSQL &= "," & fn_TBName("LSWBZD", "") & " c"
        sSQL &= "," & fn_TBName("CGFPLB", "") & " p"
        sSQL &= "," & fn_TBName("ZWWLDW", "") & " d"
        sSQL &= " where m.CGFP1_LSBH=b.CGFP2_LSBH"
        sSQL &= " and b.CGFP2_WLBH=i.LSWLZD_WLBH"
        sSQL &= " and i.LSWLZD_JLDW=u.JSJLDW_DWDM"

        sSQL &= " and m.CGFP1_WBBH=c.LSWBZD_WBBH"
        sSQL &= " and m.CGFP1_LBBH=p.CGFPLB_LBBH"
        sSQL &= " and m.CGFP1_DWBH=d.ZWWLDW_DWBH"
        sSQL &= " and (m.CGFP1_DJRQ BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
        ' Lines are ordered by date, serial number and line number, so each invoice's lines stay
        ' together.
        sSQL &= " Order by m.CGFP1_DJRQ, m.CGFP1_LSBH,b.CGFP2_FLH"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportIC_Buy, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranIC_Buy = True
    End Function

    ''' <summary>
    ''' Exports sales invoice lines dated within sBegDate to sEndDate in the same nineteen-column
    ''' layout as purchases, using the buyer name stored on the invoice.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean

        Dim sSQL As String = ""
        OnTranIC_Sale = False
        sSQL = "SELECT NULL"  '凭证序号
        sSQL &= "," & LC_Date("m.XSFP_ZDRQ")  '日期
        sSQL &= ",p.XSFPZL_ZLMC"  '单据类型
        sSQL &= ",m.XSFP_FPLS"  '发票流水号
        sSQL &= ",m.XSFP_FPBH"  '实际单据号
        sSQL &= ",m.XSFP_DWMC"  '单位
        sSQL &= ",c.LSWBZD_BM"  '币种
        sSQL &= ",m.XSFP_HL"
        sSQL &= ",b.XSFPMX_WLBH"  '物料编号
        sSQL &= ",b.XSFPMX_ZSL"  '数量
        sSQL &= ",u.JSJLDW_DWMC"  '计量单位
        sSQL &= ",b.XSFPMX_ZHSJ"  '单价
        sSQL &= ",b.XSFPMX_YHSE"  '原币金额
        sSQL &= ",1"  '汇率
        sSQL &= ",b.XSFPMX_SL"  '税率
        sSQL &= ",b.XSFPMX_SE"  '税额
        sSQL &= ",m.XSFP_BZ"  '摘要
        sSQL &= ",m.XSFP_YLSH"
        sSQL &= ",m.XSFP_ZDXM"  '制单人

        sSQL &= " FROM " & fn_TBName("XSFP", "") & " m"
        sSQL &= "," & fn_TBName("XSFPMX", "") & " b"
        sSQL &= "," & fn_TBName("LSWLZD", "") & " i"
        sSQL &= "," & fn_TBName("JSJLDW", "") & " u"
        sSQL &= "," & fn_TBName("LSWBZD", "") & " c"
        sSQL &= "," & fn_TBName("XSFPZL", "") & " p"
        sSQL &= " where m.XSFP_FPLS=b.XSFPMX_FPLS"
        sSQL &= " and b.XSFPMX_WLBH=i.LSWLZD_WLBH"
        sSQL &= " and i.LSWLZD_JLDW=u.JSJLDW_DWDM"
        sSQL &= " and m.XSFP_WBBH=c.LSWBZD_WBBH"
        sSQL &= " and m.XSFP_ZLBH=p.XSFPZL_ZLBH"
        sSQL &= " and (m.XSFP_ZDRQ BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
        ' Only invoices with ZFBZ '0' are exported.
        sSQL &= " and m.XSFP_ZFBZ='0'"

        sSQL &= " Order by m.XSFP_ZDRQ, m.XSFP_FPLS,b.XSFPMX_FPFL"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportIC_Sale, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranIC_Sale = True
    End Function

    ''' <summary>
    ''' Exports wage items, one row per employee per item for the dates within sBegDate to sEndDate.
    ''' Items with a display order above '200' are used, and each row's amount is read from the
    ''' column that the item names.
    ''' </summary>
    Private Function OnTranWage() As Boolean
        Dim sSQL As String = ""
        Dim adoData, adoRS As P8Client
        Dim vItems As ArrayList
        Dim I As Integer
        Dim iLC_Version As Double
        Dim sLM_Quoted, sLC_Quoted As String
        adoData = New P8Client(m_DataBaseType)
        OnTranWage = False
        ' First pass: collect the distinct column names (GZJGZD_DYLM) that the items point to.
        ' This pass runs on its own client with m_sConn.
        sSQL = "select distinct GZJGZD_DYLM"
        sSQL &= " from " & fn_TBName("GZJGZD_BAK", "")
        sSQL &= " where GZJGZD_DISP>'200'"
        adoData.ConnectionString = m_sConn
        adoData.CommandText = sSQL
        vItems = adoData.GetValues()

        ' Builds a CASE expression that picks the column named by each row's item. For example,
        ' names GZ01 and GZ02 give case GZJGZD_DYLM when 'GZ01' then GZ01 when 'GZ02' then GZ02
        ' else 0 end. With no names, the amount is 0.
        If vItems.Count <> 0 Then
            sLM_Quoted = "case GZJGZD_DYLM "

            For I = 0 To vItems.Count - 1
                sLM_Quoted = sLM_Quoted & " when '" & clsComm.xFormat(vItems(I), clsComm.iDataFormat.iString, Nothing, 0) & "' then " & clsComm.xFormat(vItems(I), clsComm.iDataFormat.iString, Nothing, 0)
            Next

            sLM_Quoted = sLM_Quoted & " else 0 end"
        Else
            sLM_Quoted = "0"
        End If

        ' The period is characters 5 and 6 of the wage date, and column 4 holds the Chinese or
        ' foreign staff label.
        sSQL = "select " & DBExpand.xSQL_SubString(m_DataBaseType, "d.GZBASE_DATE", 5, 2)  '期间
        sSQL &= ",d.GZBASE_YGBH"	'	职工编号
        sSQL &= ",d.GZBASE_YGXM"	'	职工姓名
        sSQL &= ",case when d.GZBASE_WJRY = '1' then '外籍人员' else '中方人员' end"	'	中外籍
        sSQL &= ",l.GZLBZD_DKBZ"	'	所得类别
        sSQL &= ",x.GZJGZD_XMMC"	'	项目名称
        sSQL &= "," & sLM_Quoted
        sSQL &= " from " & fn_TBName("GZBASE_BAK", "") & " d"
        sSQL &= " ," & fn_TBName("GZJGZD_BAK", "") & " x"
        sSQL &= " ," & fn_TBName("GZLBZD", "") & " l"

        ' Base rows and item rows are joined on category and date, which yields one row per
        ' employee per item.
        sSQL &= " where l.GZLBZD_LBBH = x.GZJGZD_LBBH"
        sSQL &= " and l.GZLBZD_LBBH = d.GZBASE_LBBH"
        sSQL &= " and d.GZBASE_DATE = x.GZJGZD_DATE"
        sSQL &= " and x.GZJGZD_DISP>'200'"
        sSQL &= " and d.GZBASE_DATE between '" & sBegDate & "' and '" & sEndDate & "'"
        sSQL &= " and x.GZJGZD_DATE between '" & sBegDate & "' and '" & sEndDate & "'"
        ' Rows are ordered by period, employee, name, staff label and category, then by item
        ' display order.
        sSQL &= " order by 1,2,3,4,5, x.GZJGZD_DISP"
        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportWage, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranWage = True
    End Function

    ''' <summary>
    ''' Exports the fixed-asset categories with parent codes built from the category structure in
    ''' GD_LBSTRU, followed by level and detail flags.
    ''' </summary>
    Private Function OnTranFA_Cate() As Boolean
        Dim sSQL As String = ""
        Dim sFLGZ As String
        OnTranFA_Cate = False
        sFLGZ = LC_Option("GD_LBSTRU")

        sSQL = "select m.GDZCLB_LBBH"
        sSQL &= ",m.GDZCLB_LBMC"
        sSQL &= "," & clsComm.xGetParentCode(m_DataBaseType, "m.GDZCLB_LBBH", sFLGZ, "")  '上级类别编号
        sSQL &= ",m.GDZCLB_JS"
        sSQL &= ",m.GDZCLB_MX"
        sSQL &= " from " & fn_TBName("GDZCLB", "") & " m"
        sSQL &= " order by 1"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportFA_Cate, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranFA_Cate = True
    End Function

    ''' <summary>
    ''' Exports the asset cards with the category, internal number, asset code, name, quantity,
    ''' entry date, depreciation method name, life, original value, accumulated depreciation and
    ''' residual rate.
    ''' </summary>
    Private Function OnTranFA_Card() As Boolean
        Dim sSQL As String = ""
        OnTranFA_Card = False

        sSQL = "select c.GDZCZY_LBBH"	'类别编号
        sSQL &= ",c.GDZCZY_ZCNM"	'序号
        sSQL &= ",c.GDZCZY_ZCBH"	'资产编号
        sSQL &= ",c.GDZCZY_ZCMC"	'资产名称
        sSQL &= ",''"	'科目1
        sSQL &= ",''"	'科目2
        sSQL &= ",c.GDZCZY_ZCSL"	'数量
        sSQL &= "," & LC_Date("c.GDZCZY_RZRQ")	'入帐日期
        sSQL &= ",z.GDZJFF_ZJMC"	'折旧方法
        ' The useful life is stored in years and exported in months, so 5 becomes 60.
        sSQL &= ",c.GDZCZY_SYNX*12"	'使用月限
        sSQL &= ",c.GDZCZY_ZCYZ"	'原值
        sSQL &= ",c.GDZCZY_LJZJ"	'月初累计
        ' The residual rate is stored as a percentage and exported as a fraction, so 5 becomes
        ' 0.05.
        sSQL &= ",c.GDZCZY_JCZL/100"	'残值率
        sSQL &= " from " & fn_TBName("GDZCZY") & " c"
        sSQL &= "," & fn_TBName("GDZJFF") & " z"
        ' This is an inner join, so cards whose depreciation method has no match in GDZJFF are
        ' left out.
        sSQL &= " Where c.GDZCZY_ZJBH=z.GDZJFF_ZJBH"
        sSQL &= " order by 1,2"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportFA_Card, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranFA_Card = True
    End Function
    ''' <summary>
    ''' Exports monthly depreciation rows for periods BegPeriod to EndPeriod. The year comes only
    ''' from the table that fn_TBName picks through its m_strYear suffix.
    ''' </summary>
    Private Function OnTranFA_Depreciation() As Boolean
        Dim sSQL As String = ""
        OnTranFA_Depreciation = False
        sSQL = "select GDZCMX_KJQJ"	'期间
        sSQL &= ",''"	'凭证类型
        sSQL &= ",GDZCMX_ZCNM"	'序号
        sSQL &= ",GDZCMX_QCYZ"	'折旧基数
        sSQL &= ",GDZCMX_YZJL"	'折旧率
        sSQL &= ",GDZCMX_YZJE"	'折旧额
        sSQL &= ",''"	'月折旧率
        sSQL &= ",''"	'已使用期间
        sSQL &= " from " & fn_TBName("GDZCMX")
        ' Periods are compared as two-digit text.
        sSQL &= " Where GDZCMX_KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sSQL &= " order by 1,2"

        If _
            Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportFA_Depreciation, _
                                            mFormInfo.MyP8Client, _
                                            sSQL, _
                                            Me.pAvi, _
                                            False, _
                                            1, _
                                            "") _
        Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranFA_Depreciation = True
    End Function
    ''' <summary>
    ''' Runs the export for the account in vAcct. It refreshes the year, periods, path and groups,
    ''' reconnects through LC_Owner, writes the definition file, then runs the V8 or V3 step chain
    ''' and finishes with OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L0

        Dim sAcctCode As String
        Dim sServer As String
        OnMyTranProc = False

        ' The code, server and type come from the account row that iniTranPar set.
        sAcctCode = vAcct(0)
        sServer = vAcct(3)
        m_DataBaseType = vAcct(4)
        ' The field copies are refreshed from the base before any SQL is built, because the step
        ' methods read the fields, not the base values.
        CurYear = Me.iCurYear
        BegPeriod = Me.iBegPeriod
        EndPeriod = Me.iEndPeriod
        ' Every file of this run goes to the temporary export path.
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' The account, balance and voucher exports always carry the four project columns.
        iMaxProjectCount = 4
        ' Rebuilds m_sConn and m_sOwner for this account from its own row, as OnLoadYear does.
        ' Without it, the connection of whichever node was viewed last would be used.
        If LC_Owner(sAcctCode, sServer, vAcct(2)) = False Then
            Exit Function
        End If
        ' The shared client that the export steps use is pointed at this account's database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Me.pAvi.xSetTipText("正在创建主文件...")

        ' The definition file describes the database type, export groups, year and periods for the
        ' files that follow.
        If _
            Not _
                mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, Me.m_DataBaseType, iExportInfo, lPeriodCount, CurYear, _
                                               BegPeriod, EndPeriod, "", 0, 0, "", "") _
        Then Exit Function

        ' The definition file counts as one progress step.
        pAvi.xAddStep()

        ' Errors raised inside the steps go to L0 and are written to the export log. A failed or
        ' stopped step ends the export without OnExportOK.
        If mLC_Version > 6 Then
            If Not OnTranProcV8(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, pAvi) Then Exit Function
        Else
            If Not OnTranProcV3(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, pAvi) Then Exit Function
        End If
        ' OnExportOK is reached only when every selected step returned True.
        mExportClass.OnExportOK()

        OnMyTranProc = True

        Exit Function

' Errors are written to the export log rather than shown, and the function returns False.
L0:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' Runs the V8 steps for each selected group in a fixed order: financial, then inventory, wage
    ''' and fixed assets. A step runs only when its file type was chosen, and the first False stops
    ''' the chain and returns False.
    ''' </summary>
    Private Function OnTranProcV8(ByVal sExportPath As String, ByVal CurYear As Long, ByVal BegPeriod As Long, ByVal EndPeriod As Long, _
                             ByVal iExportInfo As System.Collections.ArrayList, ByVal pAvi As clsProgress) As Boolean
        OnTranProcV8 = False

        ' The date bounds come from option ZW_LSYJRQ for CurYear, combined with the year and
        ' periods. The inventory and wage steps read them from the shared fields.
        Dim iBegDate As Long = Val(LC_Option("ZW_LSYJRQ", CurYear))
        sBegDate = clsComm.xOnGetBegDate(CurYear, BegPeriod, iBegDate)
        sEndDate = clsComm.xOnGetEndDate(CurYear, EndPeriod, iBegDate)

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            ' The project-type step sets iMaxProjectCount to 8 before the account, balance and
            ' voucher steps use it.
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectTypeV8() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProjectV8() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccountV8() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBalV8() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucherV8() Then Exit Function

        End If

        ' The inventory, wage and fixed-asset groups are only offered when LC_Owner found a
        ' version above 6.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) AndAlso Not OnTranICCate() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICType) AndAlso Not OnTranICType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) AndAlso Not OnTranICItem() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) AndAlso Not OnTranICStock() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) AndAlso Not OnTranICBussType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) AndAlso Not OnTranICBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportICList) AndAlso Not OnTranICList() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) AndAlso Not OnTranIC_Buy() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) AndAlso Not OnTranIC_Sale() Then Exit Function
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportWage) AndAlso Not OnTranWage() Then Exit Function
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Cate) AndAlso Not OnTranFA_Cate() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Card) AndAlso Not OnTranFA_Card() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Depreciation) AndAlso Not OnTranFA_Depreciation() Then Exit Function
        End If

        Return True
    End Function
    ''' <summary>
    ''' Runs the V3 financial steps in order. It sets the date bounds the same way as OnTranProcV8.
    ''' </summary>
    Private Function OnTranProcV3(ByVal sExportPath As String, ByVal CurYear As Long, ByVal BegPeriod As Long, ByVal EndPeriod As Long, _
                             ByVal iExportInfo As System.Collections.ArrayList, ByVal pAvi As clsProgress) As Boolean
        OnTranProcV3 = False

        Dim iBegDate As Long = Val(LC_Option("ZW_LSYJRQ", CurYear))
        sBegDate = clsComm.xOnGetBegDate(CurYear, BegPeriod, iBegDate)
        sEndDate = clsComm.xOnGetEndDate(CurYear, EndPeriod, iBegDate)

        ' Order matters: the project-type step sets iMaxProjectCount before the account, balance
        ' and voucher steps use it. A step that returns False stops the steps after it, and False
        ' is returned.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectTypeV3() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProjectV3() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccountV3() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBalV3() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucherV3() Then Exit Function

        End If

        Return True
    End Function

    ''' <summary>
    ''' True when the numeric value of file type i is among the file types the user selected.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Resolves a table name for queries. It prefers the yearly table owner.table plus m_strYear
    ''' and falls back to the plain name when a probe query on the yearly table reports a problem,
    ''' then appends the alias if one is given.
    ''' </summary>
    Private Function fn_TBName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        On Error Resume Next
        Dim adoDB As P8Client
        Dim sSQL As String
        Dim sTBName As String
        fn_TBName = ""
        adoDB = New P8Client(m_DataBaseType)

        ' For example, owner dbo, year 2009 and table LSKMZD give dbo.LSKMZD2009. With an empty
        ' m_strYear, the probe name and the fallback name are the same.
        If m_sOwner <> "" Then
            sTBName = m_sOwner & "." & sTable & m_strYear
        Else
            sTBName = sTable & m_strYear
        End If

        ' The 1=2 filter returns no rows, so the probe only tests whether the table can be read.
        sSQL = "select * from " & sTBName & " where 1=2"
        adoDB.CommandText = sSQL
        adoDB.ConnectionString = m_sConn

        ' Exec returning non-empty text is taken as a failed probe, and the name without the year
        ' suffix is used.
        If adoDB.Exec <> "" Then
            If m_sOwner = "" Then
                sTBName = sTable
            Else
                sTBName = m_sOwner & "." & sTable
            End If
        End If
        fn_TBName = sTBName
        ' An alias is appended after a space, giving, for example, dbo.LSKMZD b.
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

    ''' <summary>
    ''' Opens an account's database. It sets m_sConn and m_sOwner, reads the stored version into
    ''' mLC_Version, enables the export groups that version allows, and publishes m_GetTableConn. It
    ''' returns False when the account code is not found, and when an error occurs (after showing a
    ''' message).
    ''' </summary>
    Private Function LC_Owner(ByVal sAcctCode As String, ByVal sServer As String, ByVal sDBName As String) As Boolean
        Dim rs As P8Client
        Dim ds As DataTable
        Dim sConn As String
        Dim sSQL As String

        rs = New P8Client(m_DataBaseType)
        ds = New DataTable

        On Error GoTo L0
        LC_Owner = False
        ' The old owner and connection are cleared first, so a failed lookup leaves neither value
        ' from a previous account.
        m_sOwner = ""
        m_sConn = ""
        ' An empty code means the database was picked directly, as in OnLoadAcctMore and
        ' OnLoadDataFile, rather than from the master account list.
        If sAcctCode = "" Then
            ' On Oracle, the connection goes to the system database and the chosen name is used as
            ' the owner prefix.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                If bolConWithServer = True Then
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "system", sServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "system", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If

                m_sOwner = sDBName

            Else
                If bolConWithServer = True Then
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sDBName, sServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If


                ' On other servers, the owner is the user that owns the LSCONF table in the chosen
                ' database, read from the sysobjects and sysusers catalog tables.
                sSQL = "select  sysusers.name "
                sSQL = sSQL & " from sysobjects ,sysusers "
                sSQL = sSQL & " Where sysobjects.uid = sysusers.uid "
                sSQL = sSQL & " and sysobjects.name ='LSCONF'"

                rs.CommandText = sSQL
                rs.ConnectionString = m_sConn
                m_sOwner = clsComm.xFormat(rs.GetValue, clsComm.iDataFormat.iString, Nothing, 0)

            End If

        Else
            ' With a code, the account is looked up in gsdbztxx on the master database: system on
            ' Oracle, the data file itself on Anywhere, and cwmaster otherwise.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                If bolConWithServer = True Then
                    sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "system", sServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "system", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If

            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                If bolConWithServer = True Then
                    sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sDBName, sServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If

            Else
                If bolConWithServer = True Then
                    sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "cwmaster", sServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "cwmaster", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
            End If


            ' Single quotes in the code are doubled before it goes into the SQL text.
            sSQL = "select * from gsdbztxx where gsdbztxx_ztbh =  '" & Replace(sAcctCode, "'", "''") & "'"
            rs.CommandText = sSQL
            rs.ConnectionString = sConn

            ds = rs.GetDataTable()
            ' An unknown account code returns False without a message.
            If IsNothing(ds) = True OrElse ds.Rows.Count = 0 Then
                Exit Function
            End If

            ' The account's database name and owner come from gsdbztxx_base and gsdbztxx_owner.
            If clsComm.xFormat(rs.GetDataTable.Rows(0).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                sDBName = clsComm.xFormat(ds.Rows(0).Item("gsdbztxx_base"), clsComm.iDataFormat.iString, Nothing, 0)
                m_sOwner = clsComm.xFormat(ds.Rows(0).Item("gsdbztxx_owner"), clsComm.iDataFormat.iString, Nothing, 0)
                ' Anywhere keeps the master connection, because it already points at the data
                ' file. Other servers reconnect to the account's own database.
                If m_DataBaseType <> DBExpand.eDataBaseType.eDB_AnyWhere Then
                    If bolConWithServer = True Then
                        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sDBName, sServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                    Else
                        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                    End If
                Else
                    m_sConn = sConn
                End If
            End If
        End If
        ' The first option that yields a non-zero version wins, checked in this order: ZW_VERSIO,
        ' CW_VERSIO, ZW_VERSION, CW_VERSION.
        mLC_Version = LC_Version(LC_Option("ZW_VERSIO"))
        If mLC_Version = 0 Then mLC_Version = LC_Version(LC_Option("CW_VERSIO"))
        If mLC_Version = 0 Then mLC_Version = LC_Version(LC_Option("ZW_VERSION"))
        If mLC_Version = 0 Then mLC_Version = LC_Version(LC_Option("CW_VERSION"))

        ' Versions above 6 enable all four export groups; older ones enable only the financial
        ' group.
        If mLC_Version > 6 Then
            mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin, CommLib.clsComm.eExportInfo.iExportInfo_FA, CommLib.clsComm.eExportInfo.iExportInfo_Wag, CommLib.clsComm.eExportInfo.iExportInfo_Inv}
        Else
            mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        End If
        ' The export group checkboxes are rebuilt from the list chosen above.
        initChkExportInfo(mFormInfo.IntArrExportInfo)

        LC_Owner = True
        ' m_GetTableConn joins the connection, owner and version with ||, for example
        ' conn||dbo||8.
        m_GetTableConn = m_sConn & "||" & m_sOwner & "||" & mLC_Version
        Exit Function
' Errors show a message and return False, with m_sConn left as it was when the error occurred.
L0:
        Call ModPub.MsgBox(Err.Description, vbCritical, "")
    End Function

    '计算版本号 
    Private Function LC_Version(ByVal sVer As String) As Double
        ' Extracts the first number from a version string. Leading non-digits are skipped; after
        ' the first digit, the scan stops at a second dot or at any other character. For example,
        ' V6.10.2 gives 6.1, and an empty string gives 0.
        Dim i As Long
        Dim s As String
        Dim bolPoint As Boolean
        LC_Version = 0
        s = ""
        For i = 1 To Len(sVer)
            Select Case Mid(sVer, i, 1)
                Case "0" To "9"
                    s = s & Mid(sVer, i, 1)
                Case "."
                    ' A second dot ends the number, so only one decimal point is ever kept.
                    If InStr(1, s, ".") Then Exit For
                    s = s & "."
                Case Else
                    ' Characters before the first digit are skipped; after digits have started,
                    ' they end the scan.
                    If s <> "" Then Exit For
            End Select
        Next
        LC_Version = Val(s)
    End Function

    ''' <summary>
    ''' Reads one option value (F_VAL for key sName) from LSCONF, or from LSCONF plus iYear when a
    ''' year is given and a past year is selected. It returns an empty string when the key is
    ''' missing or an error occurs.
    ''' </summary>
    Private Function LC_Option(ByVal sName As String, Optional ByVal iYear As Long = 0) As String
        On Error Resume Next
        Dim adoRS As P8Client
        Dim sSQL As String
        Dim sConfTB As String

        adoRS = New P8Client(m_DataBaseType)
        LC_Option = ""
        sConfTB = "LSCONF"
        ' For example, iYear 2009 with m_strYear 2009 reads LSCONF2009. When the last year is
        ' chosen, m_strYear is empty and plain LSCONF is read.
        If iYear <> 0 And m_strYear <> "" Then
            sConfTB = sConfTB & iYear
        End If

        ' The owner prefix comes from LC_Owner, giving, for example, dbo.LSCONF2009.
        If m_sOwner <> "" Then
            sConfTB = m_sOwner & "." & sConfTB
        End If

        sSQL = "SELECT F_VAL "
        sSQL = sSQL & " from " & sConfTB
        sSQL = sSQL & " Where F_VKEY='" & sName & "'"

        adoRS.CommandText = sSQL
        ' The query runs on m_sConn, so LC_Owner must have connected to this account first.
        adoRS.ConnectionString = m_sConn

        LC_Option = clsComm.xFormat(adoRS.GetValue, clsComm.iDataFormat.iString, Nothing, 0)
    End Function

    ''' <summary>
    ''' Returns SQL that turns a yyyymmdd text field into yyyy-mm-dd. For example, 20090315 becomes
    ''' 2009-03-15. Oracle joins the parts with ||, the other dialects with +.
    ''' </summary>
    Private Function LC_Date(ByVal sFiled As String) As String
        Select Case Me.m_DataBaseType
            Case DBExpand.eDataBaseType.eDB_Oracle
                Return DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 1, 4) & " || '-' || " _
                       & DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 5, 2) & " || '-' || " _
                       & DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 7, 2)
            Case Else
                Return DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 1, 4) & " + '-' + " _
                       & DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 5, 2) & " + '-' + " _
                       & DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 7, 2)
        End Select

    End Function
    ''' <summary>
    ''' Returns SQL that cuts a code to the length of its level. Each digit of sStructural is one
    ''' segment's length, and level n keeps the sum of the first n digits. With structure 422, level
    ''' 1 keeps 4 characters, level 2 keeps 6 and level 3 keeps 8.
    ''' </summary>
    Private Function LC_DM_V5(ByVal sDM_Field As String, ByVal sJS_Field As String, ByVal sStructural As String) As String
        Dim lI, iTemp As Long
        Dim sQuoted As String

        ' The never-true first branch lets every later branch start with when.
        sQuoted = "(case when 1=0 then '' "

        iTemp = 0
        ' Each structure character is read as one digit, so a segment can be at most 9 characters
        ' long.
        For lI = 1 To Len(sStructural)
            iTemp = iTemp + Val(Mid(sStructural, lI, 1))
            sQuoted = sQuoted & " when cast(" & sJS_Field & " as int) = " & lI & " then " & DBExpand.xSQL_SubString(m_DataBaseType, sDM_Field, 1, iTemp)
            ' The level is tested both as an integer cast and as text. Both branches give the same
            ' prefix, and the first one that matches wins.
            sQuoted = sQuoted & " when " & sJS_Field & " = '" & lI & "' then " & DBExpand.xSQL_SubString(m_DataBaseType, sDM_Field, 1, iTemp)
        Next
        ' Levels beyond the structure keep the whole code.
        sQuoted = sQuoted & " else " & sDM_Field & " end)"

        LC_DM_V5 = sQuoted
    End Function

    ''' <summary>
    ''' Returns SQL for a code's parent: level '1' gives '', and level n+1 gives the prefix of the
    ''' first n segments. With structure 422 and code 10010203 at level 3, the parent is 100102.
    ''' </summary>
    Private Function LC_PDM_V5(ByVal sDM_Field As String, ByVal sJS_Field As String, ByVal sStructural As String) As String
        Dim lI, iTemp As Long
        Dim sQuoted As String

        sQuoted = "(case "
        ' The level is compared only as text here, unlike LC_DM_V5.
        sQuoted = sQuoted & " when " & sJS_Field & " = '1' then ''"
        iTemp = 0
        For lI = 1 To Len(sStructural)
            iTemp = iTemp + Val(Mid(sStructural, lI, 1))
            sQuoted = sQuoted & " when " & sJS_Field & " = '" & lI + 1 & "' then " & DBExpand.xSQL_SubString(m_DataBaseType, sDM_Field, 1, iTemp)
        Next
        ' Levels beyond the structure fall back to the whole code.
        sQuoted = sQuoted & " else " & sDM_Field & " end)"

        LC_PDM_V5 = sQuoted
    End Function

    ''' <summary>
    ''' Builds the opening-balance rows at BegPeriod for OnTranGLBalV8's aggregate mode. It returns
    ''' the name of a view, a tempdb table or a derived table, with columns fAcctCode, fProj1 to
    ''' fProjN, fAmt and fQty.
    ''' </summary>
    Private Function LC_GET_BAL(ByVal CurYear As Long, ByVal BegPeriod As Long, ByVal iMaxProjectCount As Long) As String
        On Error GoTo L0
        Dim LprjType As Long
        Dim Licd As Long
        Dim adoRS As P8Client
        Dim sSQL As String
        Dim sCreate As String
        Dim sTableName As String

        adoRS = New P8Client(m_DataBaseType)
        sTableName = ""

        sSQL = ""
        ' The first block gives account-level amounts with empty project columns. Its aliases name
        ' the columns of the whole union.
        sSQL = sSQL & " SELECT  a.ZWKMZD_KMBH fAcctCode"  '科目代码
        For LprjType = 1 To iMaxProjectCount
            sSQL = sSQL & ",'' fProj" & LprjType
        Next
        sSQL = sSQL & ",case when a.ZWKMZD_YEFX='1' "
        sSQL = sSQL & " then b.ZWKMJE_DQYE - b.ZWKMJE_JFFS + b.ZWKMJE_DFFS "
        sSQL = sSQL & " else b.ZWKMJE_JFFS - b.ZWKMJE_DQYE - b.ZWKMJE_DFFS "
        sSQL = sSQL & " end fAmt"  '期初余额
        sSQL = sSQL & ",0 fQty"
        sSQL = sSQL & " from " & fn_TBName("ZWKMZD") & " a "
        sSQL = sSQL & " ," & fn_TBName("ZWKMJE") & " b "
        sSQL = sSQL & " Where a.ZWKMZD_KMBH=b.ZWKMJE_KMBH "
        sSQL = sSQL & " and b.ZWKMJE_KJND='" & Format(CurYear, "0000") & "'"
        sSQL = sSQL & " and b.ZWKMJE_KJQJ='" & Format(BegPeriod, "00") & "'"
        ' The second block gives account-level quantities with the amount set to 0, so summing
        ' both blocks combines amount and quantity per account.
        sSQL = sSQL & vbCrLf & " union all " & vbCrLf
        sSQL = sSQL & " SELECT  a.ZWKMZD_KMBH fAcctCode"
        For LprjType = 1 To iMaxProjectCount
            sSQL = sSQL & ",'' fProj" & LprjType
        Next  '项目序号 
        sSQL = sSQL & ",0 fAmt"
        sSQL = sSQL & ",case when a.ZWKMZD_YEFX='1' "
        sSQL = sSQL & " then b.ZWKMSL_DQYE - b.ZWKMSL_JFFS + b.ZWKMSL_DFFS "
        sSQL = sSQL & " else b.ZWKMSL_JFFS - b.ZWKMSL_DQYE - b.ZWKMSL_DFFS "
        sSQL = sSQL & " end fQty"
        sSQL = sSQL & " from " & fn_TBName("ZWKMZD") & " a "
        sSQL = sSQL & " ," & fn_TBName("ZWKMSL") & " b "
        sSQL = sSQL & " Where a.ZWKMZD_KMBH=b.ZWKMSL_KMBH "
        sSQL = sSQL & " and b.ZWKMSL_KJND='" & Format(CurYear, "0000") & "'"
        sSQL = sSQL & " and b.ZWKMSL_KJQJ='" & Format(BegPeriod, "00") & "'"

        sSQL = sSQL & vbCrLf & " UNION ALL " & vbCrLf

        ' The auxiliary blocks give the unit, employee and department codes plus five project
        ' codes: eight project columns in all. The union therefore lines up only when
        ' iMaxProjectCount is 8, the value OnTranProjectTypeV8 sets.
        sSQL = sSQL & " SELECT  a.ZWKMZD_KMBH"  '科目代码
        sSQL = sSQL & ",b.ZWFZJE_DWBH"  '单位
        sSQL = sSQL & ",b.ZWFZJE_ZGBH"  '职工
        sSQL = sSQL & ",b.ZWFZJE_BMBH"  '部门
        ' Each project code is looked up in ZWHSXM from the item number stored in XM01 to XM05.
        sSQL = sSQL & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM01)"

        sSQL = sSQL & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM02)"

        sSQL = sSQL & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM03)"

        sSQL = sSQL & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM04)"

        sSQL = sSQL & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM05)"
        sSQL = sSQL & ",case when a.ZWKMZD_YEFX='1'"
        sSQL = sSQL & " then b.ZWFZJE_DQYE - b.ZWFZJE_JFFS + b.ZWFZJE_DFFS"
        sSQL = sSQL & " else b.ZWFZJE_JFFS - b.ZWFZJE_DQYE - b.ZWFZJE_DFFS"
        sSQL = sSQL & " end fAmt"
        sSQL = sSQL & ",0 fQty"
        sSQL = sSQL & " from " & fn_TBName("ZWKMZD") & " a "
        sSQL = sSQL & " , " & fn_TBName("ZWFZJE") & " b "
        ' The auxiliary blocks cover detail accounts (MX=1) flagged for unit tracking (DWWL '1').
        sSQL = sSQL & " where a.ZWKMZD_DWWL='1'"
        sSQL = sSQL & " and a.ZWKMZD_MX=1"
        sSQL = sSQL & " and a.ZWKMZD_KMBH=b.ZWFZJE_KMBH"

        sSQL = sSQL & " and b.ZWFZJE_KJND='" & Format(CurYear, "0000") & "'"

        sSQL = sSQL & " and b.ZWFZJE_KJQJ='" & Format(BegPeriod, "00") & "'"

        ' The fourth block mirrors the third for quantities, with the amount set to 0.
        sSQL = sSQL & vbCrLf & " UNION ALL " & vbCrLf

        sSQL = sSQL & " SELECT  a.ZWKMZD_KMBH"  '科目代码
        sSQL = sSQL & ",b.ZWFZSL_DWBH"  '单位
        sSQL = sSQL & ",b.ZWFZSL_ZGBH"  '职工
        sSQL = sSQL & ",b.ZWFZSL_BMBH"  '部门
        sSQL = sSQL & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM01)"
        sSQL = sSQL & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM02)"
        sSQL = sSQL & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM03)"
        sSQL = sSQL & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM04)"
        sSQL = sSQL & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM05)"
        sSQL = sSQL & ",0 fAmt"
        sSQL = sSQL & ",case when a.ZWKMZD_YEFX='1'"
        sSQL = sSQL & " then b.ZWFZSL_DQYE - b.ZWFZSL_JFFS + b.ZWFZSL_DFFS"
        sSQL = sSQL & " else b.ZWFZSL_JFFS - b.ZWFZSL_DQYE - b.ZWFZSL_DFFS"
        sSQL = sSQL & " end fQty"
        sSQL = sSQL & " from " & fn_TBName("ZWKMZD") & " a "
        sSQL = sSQL & " , " & fn_TBName("ZWFZSL") & " b "
        sSQL = sSQL & " where a.ZWKMZD_DWWL='1'"
        sSQL = sSQL & " and a.ZWKMZD_MX=1"
        sSQL = sSQL & " and a.ZWKMZD_KMBH=b.ZWFZSL_KMBH"
        sSQL = sSQL & " and b.ZWFZSL_KJND='" & Format(CurYear, "0000") & "'"

        sSQL = sSQL & " and b.ZWFZSL_KJQJ='" & Format(BegPeriod, "00") & "'"
        adoRS.ConnectionString = m_sConn

        ' Anywhere gets the view hy_prirolia_pGetData, and its name is returned for the outer
        ' query.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            sSQL = "Create view hy_prirolia_pGetData as " & vbCrLf & sSQL
            adoRS.CommandText = sSQL
            adoRS.Exec()
            sSQL = "hy_prirolia_pGetData"
        Else
            ' Sybase gets a tempdb table with varchar project columns and float totals, filled by
            ' an insert from the union.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
                sCreate = "create table tempdb..hy_prirolia_pGetData("
                sCreate = sCreate & " fAcctCode varchar(30)"
                For LprjType = 1 To iMaxProjectCount
                    sCreate = sCreate & ",fProj" & LprjType & " varchar(20)"
                Next
                sCreate = sCreate & ",fAmt float"
                sCreate = sCreate & ",fQty float)"
                adoRS.CommandText = sCreate
                adoRS.Exec()
                adoRS.CommandText = "insert into tempdb..hy_prirolia_pGetData " & vbCrLf & sSQL
                adoRS.Exec()
                sSQL = "tempdb..hy_prirolia_pGetData"
            Else
                ' Other servers use the union inline as a derived table with alias v, which needs
                ' no cleanup.
                sSQL = "(" & sSQL & ") v"
            End If
        End If

        LC_GET_BAL = sSQL

        Exit Function

' An error returns an empty string.
L0:
        LC_GET_BAL = ""
    End Function

    ''' <summary>
    ''' Removes what LC_GET_BAL created: the view on Anywhere or the tempdb table on Sybase. Other
    ''' types need nothing, so no command runs, and errors are ignored.
    ''' </summary>
    Private Sub LC_DROP_BAL()
        On Error GoTo L0
        Dim adoRS As P8Client
        Dim sSQL As String

        adoRS = New P8Client(m_DataBaseType)
        sSQL = ""
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            sSQL = "drop view hy_prirolia_pGetData"
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
                sSQL = "drop table tempdb..hy_prirolia_pGetData"
            End If
        End If
        adoRS.CommandText = sSQL
        adoRS.ConnectionString = m_sConn

        If sSQL <> "" Then
            adoRS.Exec()
        End If
        Exit Sub

L0:

    End Sub

    ''' <summary>
    ''' Creates the view hy_prirolia_pGetData_ZWFZYS over ZWFZYS. The view adds columns ZWHSXM_XMBH1
    ''' to 5, which hold the project codes for item numbers XM01 to XM05. It returns the view name
    ''' with the optional alias, or an empty string on error.
    ''' </summary>
    Private Function LC_GET_FZYS(Optional ByVal sAliasName As String = "") As String
        On Error GoTo L0
        Dim LprjType As Long
        Dim adoRS As P8Client
        Dim sSQL As String

        adoRS = New P8Client(m_DataBaseType)
        sSQL = ""
        sSQL = "select *"
        For LprjType = 1 To 5
            ' The loop adds one lookup subquery per item slot, named ZWHSXM_XMBH1 to ZWHSXM_XMBH5,
            ' which OnTranGLVoucherV8 selects.
            sSQL = sSQL & ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = y.ZWFZYS_XM0" & LprjType & ") ZWHSXM_XMBH" & LprjType
        Next
        sSQL = sSQL & " from " & fn_TBName("ZWFZYS") & " y"
        ' The view name is fixed, so LC_DROP_FZYS must remove it after each use before another
        ' create.
        sSQL = "Create view hy_prirolia_pGetData_ZWFZYS as " & vbCrLf & sSQL
        adoRS.CommandText = sSQL
        adoRS.ConnectionString = m_sConn
        adoRS.Exec()
        ' Trim removes the trailing space when no alias is given.
        sSQL = "hy_prirolia_pGetData_ZWFZYS " & sAliasName
        Return Trim(sSQL)

L0:
        LC_GET_FZYS = ""
    End Function

    ''' <summary>
    ''' Drops the ZWFZYS view made by LC_GET_FZYS. Errors, such as the view not existing, are
    ''' ignored.
    ''' </summary>
    Private Sub LC_DROP_FZYS()
        On Error GoTo L0
        Dim adoRS As P8Client

        adoRS = New P8Client(m_DataBaseType)
        adoRS.CommandText = "drop view hy_prirolia_pGetData_ZWFZYS"
        adoRS.ConnectionString = m_sConn

        adoRS.Exec()
        Exit Sub
L0:

    End Sub

    ''' <summary>
    ''' Makes a query usable as a table. On Anywhere and Sybase the query becomes a view and the
    ''' returned text is sName, which defaults to hy_prirolia_pGetData. On other servers the query
    ''' is wrapped in parentheses for use as a derived table. Errors leave the result empty.
    ''' </summary>
    Private Function LC_Make_View(ByVal sql As String, Optional ByVal sName As String = "") As String
        On Error GoTo L0
        Dim rs As P8Client
        rs = New P8Client(m_DataBaseType)

        '加view
        If sName = "" Then
            sName = "hy_prirolia_pGetData"
        End If

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Or m_DataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
            rs.ConnectionString = m_sConn
            rs.CommandText = "create view " & "hy_prirolia_pGetData" & " as " & sql
            rs.Exec()
            LC_Make_View = sName
        Else
            LC_Make_View = "(" & sql & ")"
        End If
        Exit Function
L0:
    End Function
    ''' <summary>
    ''' Drops the view named sName (by default hy_prirolia_pGetData) on Anywhere and Sybase. Other
    ''' servers need no cleanup, and errors are ignored.
    ''' </summary>
    Private Sub LC_Drop_View(Optional ByVal sName As String = "")
        On Error GoTo L0
        Dim rs As P8Client
        rs = New P8Client(m_DataBaseType)

        'drop view
        If sName = "" Then
            sName = "hy_prirolia_pGetData"
        End If

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Or m_DataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
            rs.ConnectionString = m_sConn
            rs.CommandText = "drop view " & sName
            rs.Exec()
        End If
        Exit Sub
L0:
    End Sub

End Class
