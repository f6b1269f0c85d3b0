' Builds a data-extraction form that finds account sets, shows them as a tree, and writes their
' finance data to export files. OnP8Search finds install folders in the registry. OnLoadTree reads
' account sets from an lscw.ini file, a data file, a catalog table or a database scan into one
' eight-column AcctData layout, and adds one child node per ACZRZX row. Selecting a child calls
' OnLoadTreeItem, which sets vAcct and mZRCode, resolves the connection and schema in LC_Owner,
' and reads year and period ranges from LSCONF. OnTranProc runs a batch for each checked child,
' and OnMyTranProc then writes the export files in a fixed order. Those steps share m_sConn,
' m_sOwner, m_strYear, vProj and iMaxProjectCount, and fn_TBName turns each logical table name
' into the real one.
Imports p8Form

Imports SysProg
Imports CommLib


''' <summary>
''' Most state lives in the fields below and is shared across calls, so the order of calls decides
''' which connection, schema and year suffix a query uses.
''' </summary>
Public Class frmSHV6

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Filled in OnP8Start and handed to the base form. Its eDataBaseType is also overwritten by
    ''' OnLoadAcctFile for each parsed row, so after an ini load it holds the type of the last row.
    ''' </summary>
    Private mFormInfo As New clsForm
    ''' <summary>
    ''' The tag row of the selected child node, in the eleven-column layout built by OnLoadTree.
    ''' Index 0 is ZtBh, 2 is Database, 3 is ServerName, 4 is DBType, 5 and 6 are the credentials,
    ''' and 8 is the ACZRZX code.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the base form's values when the form is built.
    ''' OnMyTranProc reads them again before each export.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Row count of the LSFZDY definitions, set by OnTranProjectType. OnTranGLBal uses it as the
    ''' number of dimension columns per row, and it is passed to the exporter as a column count.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' m_sConn is the connection string for the selected account's own database. LC_Owner, OnLoadZR
    ''' and OnLoadAcct overwrite it, and fn_TBName, LC_Option and the export queries all run against
    ''' whichever value was set last.
    ''' </summary>
    Private m_sConn, m_DataConn As String
    Private BegDate, EndDate As String
    Private m_Curdbname As String
    Private m_PK_Corp As String = ""
    ''' <summary>
    ''' Late-bound DataTable of LSFZDY rows from OnTranProjectType. OnTranProject rewrites its cells
    ''' in place, and OnTranGLBal reads columns 7 and 8 from it as substring positions.
    ''' </summary>
    Private vProj As Object
    ''' <summary>
    ''' Schema prefix put before table names, for example "dbo.LSKMXX". It stays empty when LC_Owner
    ''' resolves none.
    ''' </summary>
    Private m_sOwner As String
    Private sDBName As String
    Private mLC_Version As Double '上传正式帐套版本号
    ''' <summary>
    ''' Year suffix for table names. OnLoadPeriod sets it to empty when the chosen year is the last
    ''' year, and to the year text otherwise.
    ''' </summary>
    Private m_strYear As String
    ''' <summary>
    ''' i_LastYear and i_FirstYear hold the year range read by OnLoadYear. OnLoadPeriod compares the
    ''' chosen year against them.
    ''' </summary>
    Private i_LastYear As Long
    Private i_FirstYear As Long
    ''' <summary>
    ''' sBegDate and sEndDate are yyyymmdd strings with the dashes removed, built in OnMyTranProc.
    ''' OnTranGLVoucher uses them as a BETWEEN range.
    ''' </summary>
    Private sBegDate As String
    Private sEndDate As String
    ''' <summary>
    ''' ACZRZX code of the selected child node. When it is empty, no query filters by code.
    ''' </summary>
    Private mZRCode As String
    ''' <summary>
    ''' Server taken from the current account row. OnLoadZR falls back to the cobServer text when
    ''' this is empty.
    ''' </summary>
    Private mServer As String

    ''' <summary>
    ''' The base is called twice, first with Nothing and then with the filled settings. The settings
    ''' declare a database collection type, four allowed database types with SQL Server as the
    ''' default, the financial export kind, and the file names and captions the base form shows for
    ''' the account file and the data file.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_Oracle, DBExpand.eDataBaseType.eDB_Sybase, DBExpand.eDataBaseType.eDB_AnyWhere}
        mFormInfo.IntArrExportInfo = New Integer() _
            {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "lscw.ini"
        mFormInfo.AcctFileCaption = "软件帐套文件(lscw.ini)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.db"
        mFormInfo.DataFileCaption = "Anywhere数据文件(*.db)"
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Scans HKLM\SOFTWARE in two levels. For a top key whose name matches the first pattern, its
    ''' subkeys are listed. For each subkey that matches the second pattern, the HOME value is read.
    ''' A folder is reported only when that folder contains lscw.ini.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim j As Integer, i As Integer, lCount As Integer, vSubItem() As String
        Dim hasArr As New Hashtable, iKeyCount As Integer
        Dim arrRtn As New ArrayList, sKeyValue As String = ""

        ' Top-level subkey names under HKEY_LOCAL_MACHINE\SOFTWARE. Every one is tested, and
        ' non-matching keys give an empty inner list.
        Dim vCode() As String = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE", "")

        iKeyCount = vCode.Length
        For i = 0 To iKeyCount - 1
            If vCode(i).ToString Like "*普安联盟*" Then
                vSubItem = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\" & vCode(i).ToString, "")
            Else
                ' An empty array makes the inner loop run zero times for keys that do not match.
                vSubItem = New String() {}
            End If
            lCount = vSubItem.Length
            For j = 0 To lCount - 1
                If vSubItem(j).ToString Like "*财务管理信息系统*" Then
                    Dim sKey1 As String
                    Dim sKey2 As String
                    sKey1 = CStr(clsComm.xFormat(vCode(i), clsComm.iDataFormat.iString))
                    sKey2 = CStr(clsComm.xFormat(vSubItem(j), clsComm.iDataFormat.iString))
                    ' Reads HOME from the two-level key path and normalizes it to a string. A
                    ' missing value fails the File.Exists test below.
                    sKeyValue = CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\" & sKey1 & "\" & sKey2, "HOME", ""))
                    sKeyValue = CStr(clsComm.xFormat(sKeyValue, clsComm.iDataFormat.iString))
                    If System.IO.File.Exists(sKeyValue & "\lscw.ini") Then
                        hasArr = New Hashtable
                        ' Each hit gets a fresh Hashtable holding sName and sPara. sName here is
                        ' the inherited member: when it is empty the subkey name is shown instead,
                        ' and sPara carries the folder path that OnAutoSearch later receives.
                        hasArr.Add("sName", IIf(sName = "", sKey2, sName))
                        hasArr.Add("sPara", sKeyValue)
                        arrRtn.Add(hasArr)
                    End If
                End If
            Next
        Next
        ' Returns an empty list when nothing is found, never Nothing.
        Return arrRtn
    End Function

    ''' <summary>
    ''' StartPara is a folder path, such as the sPara from OnP8Search. The function succeeds only
    ''' when lscw.ini exists in it, and then records the full file path as AcctFile and shows it in
    ''' cobServer.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Dim bRtn As Boolean = False
        ' An empty path returns False without touching any state.
        If StartPara = "" Then Return bRtn
        Dim sFile As String = StartPara & "\lscw.ini"

        If IO.File.Exists(sFile) Then
            mFormInfo.AcctFile = sFile
            bRtn = True
            cobServer.Text = sFile
        End If
' Any runtime error also lands here and returns bRtn as it stood at that point.
L0:
        Return bRtn
    End Function


    ''' <summary>
    ''' Returns the ACZRZX rows of the current account database with three columns: code, display
    ''' text and name. The function result is set to an empty table first, so an empty sDBName, an
    ''' empty result or an error all return an empty table rather than Nothing. It depends on
    ''' sDBName, mServer and the login boxes, which OnLoadTree sets before each call.
    ''' </summary>
    Private Function OnLoadZR() As DataTable
        On Error GoTo L0
        Dim dataSource As New DataTable
        Dim clsDb As New P8Client(m_DataBaseType)
        Dim sSQL As String
        OnLoadZR = dataSource
        If Me.sDBName = "" Then Exit Function

        ' mServer is only filled here when the row gave none, so a later row with a server name
        ' replaces it.
        If mServer = "" Then mServer = cobServer.Text

        ' bolConWithServer picks the server-name form of the connection string. Otherwise the IP,
        ' instance and port boxes are used. Either way the result replaces m_sConn, and fn_TBName
        ' probes tables with that connection.
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sDBName, mServer, "", _
            "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        ' The display column joins code and name with the concatenation operator of each dialect,
        ' so code '01' and name 'X' give '01|X'. The Sybase branch returns the name alone, so
        ' those nodes have no '|' and sCompanyName becomes the whole node text.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL = "Select F_CODE,F_CODE ||'|'|| F_STMC,F_STMC "
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
            sSQL = "Select F_CODE,F_STMC,F_STMC "
        Else
            sSQL = "Select F_CODE,F_CODE +'|'+ F_STMC,F_STMC "
        End If
        ' fn_TBName runs after m_sConn is set because it tests the table name against that
        ' connection.
        sSQL = sSQL & " FROM " & fn_TBName("ACZRZX")
        sSQL += " order by 1"
        clsDb.CommandText = sSQL
        clsDb.ConnectionString = m_sConn
        dataSource = clsDb.GetDataTable
        ' A failed or empty query leaves the function result as the empty table set at the start.
        If IsNothing(dataSource) OrElse dataSource.Rows.Count = 0 Then Exit Function
        OnLoadZR = dataSource
        Exit Function
L0:
        ModPub.MsgBox(Err.Description)
    End Function
    ''' <summary>
    ''' Ignores the dbname list and always passes a new empty list to the base, together with v.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        Dim dataSource As New ArrayList
        MyBase.OnTranTableProc(dataSource, v)
    End Sub
    ''' <summary>
    ''' Parses an ini-format account file. Each section whose name starts with SQLCA describes one
    ''' account set. It returns Nothing when sFile is empty or missing, otherwise an AcctData table,
    ''' which is empty when no section qualifies.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim i As Long, iRowCount As Long
        OnLoadAcctFile = Nothing
        ' An empty path does nothing and returns Nothing without a message.
        If sFile = "" Then
        ElseIf Not System.IO.File.Exists(sFile) Then
            ModPub.MsgBox("浪潮数据库配置文件丢失!", MsgBoxStyle.Critical)
        Else
            Dim break As Object = Nothing
            ' Fills break with the section names of the file. The loop below walks it by its array
            ' bounds.
            DBExpand.xReadProFileSectionNames(sFile, break)

            Dim lCount As Long = 0
            Dim dataSource As New DataTable
            Dim sZtBh As String, sMc As String, vDbName As String, sDbType As String, sServerName As String
            Dim sTmp As String, sUID As String, sPWD As String
            dataSource.TableName = "AcctData"
            dataSource.Columns.Add("ZtBh")
            dataSource.Columns.Add("ZtName")
            dataSource.Columns.Add("Database")
            dataSource.Columns.Add("ServerName")
            dataSource.Columns.Add("DBType")
            dataSource.Columns.Add("UID")
            dataSource.Columns.Add("PWD")
            dataSource.Columns.Add("DispName")
            dataSource.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
            Dim myRow As DataRow
            For i = LBound(break) To UBound(break)
                ' The section-name test ignores case, so "sqlca01" and "SQLCA01" both qualify.
                If UCase(Strings.Left(break(i), 5)) = "SQLCA" Then
                    sZtBh = Trim(DBExpand.xReadProFile(sFile, break(i), "ZtBh"))
                    ' Without a ZtBh key, the code is the section name minus its first five
                    ' characters, so "SQLCA01" gives "01".
                    If sZtBh = "" Then
                        sZtBh = break(i)
                        sZtBh = Strings.Right(sZtBh, Len(sZtBh) - 5)
                    End If
                    sMc = CommLib.clsComm.xFormat(Trim(DBExpand.xReadProFile(sFile, break(i), "ZtName")), clsComm.iDataFormat.iString)
                    sServerName = Trim(DBExpand.xReadProFile(sFile, break(i), "ServerName"))

                    sDbType = Trim(DBExpand.xReadProFile(sFile, break(i), "DBMS"))
                    vDbName = Trim(DBExpand.xReadProFile(sFile, break(i), "Database"))
                    ' Sections missing ZtName or DBMS are skipped entirely, and lCount counts only
                    ' the rows added.
                    If sMc <> "" And sDbType <> "" Then
                        myRow = dataSource.NewRow
                        myRow("ZtBh") = sZtBh
                        myRow("ZtName") = sMc
                        myRow("ServerName") = sServerName
                        myRow("Database") = vDbName
                        ' Only the first three letters of DBMS choose the type, compared in upper
                        ' case. Any value that is not SYC, ORA or MSS falls to the AnyWhere
                        ' branch. Each branch also puts that type's fixed default user and
                        ' password into the row.
                        sTmp = UCase(Strings.Left(sDbType, 3))
                        If sTmp = "SYC" Then
                            myRow("DBType") = DBExpand.eDataBaseType.eDB_Sybase
                            ' This form-wide type is overwritten on every row, and OnLoadTree
                            ' later applies it to all rows. A mixed file therefore ends up using
                            ' the last row's type.
                            Me.mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Sybase
                            myRow("UID") = "sa"
                            myRow("PWD") = ""
                        ElseIf sTmp = "ORA" Then
                            myRow("DBType") = DBExpand.eDataBaseType.eDB_Oracle
                            Me.mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle
                            myRow("UID") = "system"
                            myRow("PWD") = "manager"
                        ElseIf sTmp = "MSS" Then
                            myRow("DBType") = DBExpand.eDataBaseType.eDB_SQLServer
                            Me.mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
                            myRow("UID") = "sa"
                            myRow("PWD") = ""
                        Else
                            myRow("DBType") = DBExpand.eDataBaseType.eDB_AnyWhere
                            Me.mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere
                            myRow("UID") = "dba"
                            myRow("PWD") = "sql"
                        End If
                        ' Display text is "code|name (type name)", or "name (type name)" when the
                        ' code is empty. OnLoadTree uses this value as both the text and the tag
                        ' of the top node.
                        myRow("DispName") = IIf(sZtBh <> "", sZtBh & "|" & sMc, sMc) _
                                & " (" _
                                & DBExpand.xGetDatabaseTypeName(myRow("DBType")) _
                                & ")"
                        lCount += 1
                        dataSource.Rows.Add(myRow)
                    End If
                End If
            Next
            ' The table is assigned before the empty check, so the caller gets an empty table
            ' along with the message.
            OnLoadAcctFile = dataSource

            If lCount = 0 Then
                ModPub.MsgBox("无可用帐套信息!", MsgBoxStyle.Critical)
                Exit Function
            End If
        End If
    End Function
    ''' <summary>
    ''' Lists every database found by xSQL_FindDB for the ACZRZX table, using the open client. Each
    ''' database becomes one account row with an empty ZtBh, which later makes LC_Owner take its
    ''' schema-lookup path.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim arrTmp As New ArrayList
        Dim dataSource As New DataTable
        dataSource.TableName = "AcctData"
        dataSource.Columns.Add("ZtBh")
        dataSource.Columns.Add("ZtName")
        dataSource.Columns.Add("Database")
        dataSource.Columns.Add("ServerName")
        dataSource.Columns.Add("DBType")
        dataSource.Columns.Add("UID")
        dataSource.Columns.Add("PWD")
        dataSource.Columns.Add("DispName")
        dataSource.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        OnLoadAcctMore = dataSource
        ' Only the first element of the returned list is read, as a DataTable whose first column
        ' holds the database names.
        arrTmp = DBExpand.xSQL_FindDB(m_DataBaseType, Me.mFormInfo.MyP8Client, "ACZRZX")

        ' With no databases, an empty but correctly shaped table is returned, because the function
        ' result was assigned earlier.
        If CType(arrTmp(0), DataTable).Rows.Count = 0 Then
            ModPub.MsgBox("无可用帐套信息!", MsgBoxStyle.Critical)
            Exit Function
        End If

        Dim myRow As DataRow
        For i As Integer = 0 To CType(arrTmp(0), DataTable).Rows.Count - 1
            myRow = dataSource.NewRow
            ' The database name fills ZtName, Database and DispName. Server and credentials come
            ' from the current form inputs.
            myRow("ZtBh") = ""
            myRow("ZtName") = CType(arrTmp(0), DataTable).Rows(i).Item(0)
            myRow("Database") = CType(arrTmp(0), DataTable).Rows(i).Item(0)
            myRow("ServerName") = cobServer.Text
            myRow("DBType") = m_DataBaseType
            myRow("UID") = Me.txtUID.Text
            myRow("PWD") = Me.txtPWD.Text
            myRow("DispName") = CType(arrTmp(0), DataTable).Rows(i).Item(0)
            dataSource.Rows.Add(myRow)
        Next
    End Function
    ''' <summary>
    ''' Builds the account table for a single data file. Only the AnyWhere type yields a row; for
    ''' other types the table comes back with no rows.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dataSource As New DataTable
        OnLoadDataFile = Nothing

        dataSource = New DataTable
        dataSource.TableName = "AcctData"
        dataSource.Columns.Add("ZtBh")
        dataSource.Columns.Add("ZtName")
        dataSource.Columns.Add("Database")
        dataSource.Columns.Add("ServerName")
        dataSource.Columns.Add("DBType")
        dataSource.Columns.Add("UID")
        dataSource.Columns.Add("PWD")
        dataSource.Columns.Add("DispName")
        dataSource.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        ' The name shown is the file name without its extension, and Database keeps the full path
        ' that OnLoadYear later passes to LC_Owner.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            Dim newRow As DataRow
            newRow = dataSource.NewRow
            newRow("ZtBh") = ""
            newRow("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            newRow("ServerName") = ""
            newRow("Database") = sFile
            newRow("DBType") = m_DataBaseType
            newRow("UID") = Me.txtUID.Text
            newRow("PWD") = Me.txtPWD.Text
            newRow("DispName") = clsComm.xGetFileNameWOExt(sFile)
            dataSource.Rows.Add(newRow)
        End If
        OnLoadDataFile = dataSource
    End Function
    ''' <summary>
    ''' Reads the account catalog LSZTXX from a fixed master database chosen by type. SQL Server and
    ''' Sybase use cwmaster, Oracle uses system, and other types leave the name empty. Each catalog
    ''' row gives code, name and the database that holds that account's data.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        Dim ds As New DataTable
        Dim sDB As String = ""
        OnLoadAcct = Nothing
        Select Case m_DataBaseType
            Case DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_Sybase
                sDB = "cwmaster"
            Case DBExpand.eDataBaseType.eDB_Oracle
                sDB = "system"
        End Select

        Dim sConn As String
        Dim sSQL As String
        ' Overwrites m_sConn with a catalog connection. OnLoadTree calls OnLoadZR next, which
        ' rebuilds m_sConn for each account database.
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sDB, cobServer.Text, "", _
                        "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, _
                        sDB, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, _
                       Me.txtUID.Text, Me.txtPWD.Text)
        End If
        ' The catalog table is queried by its plain name, without fn_TBName, owner or year suffix.
        sSQL = "Select F_ZTBH,F_ZTMC,F_NAME "
        sSQL += " from LSZTXX "
        sSQL += " order by F_ZTBH"
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = sSQL
        ds = Me.mFormInfo.MyP8Client.GetDataTable

        Dim dt As New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns.Add("UID")
        dt.Columns.Add("PWD")
        dt.Columns.Add("DispName")
        dt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        For i As Integer = 0 To ds.Rows.Count - 1
            ' Rows with an empty code are dropped. Database holds F_NAME, the per-account database
            ' name.
            If clsComm.xFormat(ds.Rows(i).Item(0)) <> "" Then
                Dim nRow As DataRow
                nRow = dt.NewRow
                nRow("ZtBh") = clsComm.xFormat(ds.Rows(i).Item(0))
                nRow("ZtName") = clsComm.xFormat(ds.Rows(i).Item(1))
                nRow("ServerName") = cobServer.Text
                nRow("Database") = clsComm.xFormat(ds.Rows(i).Item(2))
                nRow("DBType") = m_DataBaseType
                nRow("UID") = Me.txtUID.Text
                nRow("PWD") = Me.txtPWD.Text
                ' Display text is "code|name"; for example, code 001 and name A give "001|A".
                nRow("DispName") = clsComm.xFormat(ds.Rows(i).Item(0)) & "|" & clsComm.xFormat(ds.Rows(i).Item(1))
                dt.Rows.Add(nRow)
            End If
        Next
        OnLoadAcct = dt
    End Function
    ''' <summary>
    ''' Returns early when OnCheckInput fails. Otherwise it sets up a single-bar progress display
    ''' shared through mFormInfo.TranPgr, sizes it by the step count from clsProStep, runs one batch
    ''' per checked account child, and then calls OnTranBatchOK once.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        ' Stored on mFormInfo so the base form sees the same progress object that the export steps
        ' advance.
        Me.mFormInfo.TranPgr = pAvi

        Dim pClsProStep As New p8Form.clsProStep(Me)
        Dim lStepCount As Long = pClsProStep.OnGetSetp()
        pAvi.xSetProgressStep(lStepCount)
        ' GetNode must finish before OnTranBatchOK, because each checked child triggers its own
        ' OnTranBatch during the walk.
        Call GetNode(Me.TVItems)
        Call MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Walks the tree depth-first. e is late-bound, so the TreeView on the first call and a
    ''' TreeNode on each recursive call both work through their Nodes collection.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim n As TreeNode
        For Each n In e.Nodes
            ' Only checked leaves tagged with a DataRow are exported. Top nodes carry a string
            ' tag, and an account with no ACZRZX rows has no children, so it is never exported.
            ' Unchecked and parent nodes are descended into instead.
            If n.Checked = True AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(n)
            Else
                Call GetNode(n)
            End If
        Next
    End Function
    ''' <summary>
    ''' Does the same selection work as OnLoadTreeItem for one checked child, without loading years
    ''' or periods, and then starts the base batch that exports it.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        ' Column 8 is the ZRBH code copied from ACZRZX, which later filters every export query.
        mZRCode = vAcct(8)
        ' sCompanyName takes the text after the first '|', so "01|Head(Unit)" gives "Head(Unit)".
        ' Text without '|' is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' Rebuilds the tree from one of four sources, each giving the eight-column AcctData layout.
    ''' For every account row it adds one child per ACZRZX row, and each child's tag row adds ZRBH,
    ''' ZRXS and ZRMC after the eight copied columns. Any error shows a message and leaves the tree
    ''' as built so far.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        Call MyBase.OnLoadTree(Nothing)

        Dim ds, dataSource As DataTable
        Dim sTitle As String = ""

        ' The type is taken before loading because OnLoadDataFile and OnLoadAcctMore read
        ' m_DataBaseType.
        m_DataBaseType = Me.mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        ds = Nothing
        ' In account style the ini file is parsed. A vData naming an existing file is stored in
        ' mAcctFile, but the parse itself reads AcctFile.
        If Me.mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            If IO.File.Exists(vData) Then
                Me.mFormInfo.mAcctFile = vData
            End If
            ds = OnLoadAcctFile(mFormInfo.AcctFile)
        Else    '手动提取
            ' Manual mode: AnyWhere reads the chosen data file, and other types read either the
            ' catalog or a database scan, according to m_eLoadType.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                ds = OnLoadDataFile(vData)
            Else
                If Me.m_eLoadType = eLoadType.Acct Then
                    ds = OnLoadAcct()
                ElseIf Me.m_eLoadType = eLoadType.AcctMore Then
                    ds = OnLoadAcctMore()
                End If
            End If
        End If
        Dim i As Integer, j As Integer
        ' Nothing comes only from OnLoadAcctFile with an empty or missing path. An empty table
        ' simply adds no nodes.
        If IsNothing(ds) Then Exit Sub

        For i = 0 To ds.Rows.Count - 1
            ' Reset on every row because OnLoadZR and the helpers it calls read m_DataBaseType.
            m_DataBaseType = Me.mFormInfo.eDataBaseType
            Dim nFNode As TreeNode
            Dim n As TreeNode
            ' Column 7 is DispName, which is both the node text and a plain string tag. That
            ' string tag keeps top nodes out of GetNode and OnLoadTreeItem.
            nFNode = TVItems.Nodes.Add(ds.Rows(i)(7))
            nFNode.Tag = ds.Rows(i)(7)
            ' sDBName and mServer must be set before OnLoadZR, which connects with them.
            sDBName = ds.Rows(i)(2)
            mServer = ds.Rows(i)(3)
            ' Stored credentials fill the login boxes only when they are blank, so typed values
            ' win and the first row's values stick for the later rows.
            If Me.txtUID.Text = "" Then Me.txtUID.Text = ds.Rows(i)(5)
            If Me.txtPWD.Text = "" Then Me.txtPWD.Text = ds.Rows(i)(6)
            ' OnLoadZR never returns Nothing, so setting TableName before the empty check is fine.
            Dim dtZR As DataTable = OnLoadZR()
            dtZR.TableName = "AcctData"
            ' An account with no ACZRZX rows keeps a top node but gets no children.
            If IsNothing(dtZR) OrElse dtZR.Rows.Count = 0 Then Continue For
            For j = 0 To dtZR.Rows.Count - 1
                Dim zrName As String
                ' A single LSCONF option is read through the connection OnLoadZR just built. When
                ' it is non-empty it is appended in brackets to every child's text.
                zrName = Me.LC_Option("CW_SYDWMC")
                ' Each child gets its own one-row DataTable, so its tag row keeps the full
                ' eleven-column schema that vAcct indexes by position.
                Dim dtRow As New DataTable
                Dim dtTagRow As DataRow

                dtRow.TableName = "AcctData"
                dtRow.Columns.Add("ZtBh")
                dtRow.Columns.Add("ZtName")
                dtRow.Columns.Add("Database")
                dtRow.Columns.Add("ServerName")
                dtRow.Columns.Add("DBType")
                dtRow.Columns.Add("UID")
                dtRow.Columns.Add("PWD")
                dtRow.Columns.Add("DispName")
                dtRow.Columns.Add("ZRBH")
                dtRow.Columns.Add("ZRXS")
                dtRow.Columns.Add("ZRMC")
                dtRow.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
                ' Columns 0 to 7 are copied from the account row. Column 8 is the code, column 9
                ' the display text with any option suffix, and column 10 the plain name.
                dtRow.Rows.Add(ds.Rows(i)(0), ds.Rows(i)(1), ds.Rows(i)(2), ds.Rows(i)(3), ds.Rows(i)(4), ds.Rows(i)(5), ds.Rows(i)(6), ds.Rows(i)(7), dtZR.Rows(j)(0), dtZR.Rows(j)(1) & IIf(zrName = "", "", "(" & zrName & ")"), dtZR.Rows(j)(2))
                dtTagRow = dtRow.Rows(0)

                ' Child text example: display "01|Head" with option value "Unit" gives
                ' "01|Head(Unit)".
                n = nFNode.Nodes.Add(dtZR.Rows(j)(1) & IIf(zrName = "", "", "(" & zrName & ")"))
                n.Tag = dtTagRow
            Next
            nFNode.Expand()
        Next
        ' After all nodes are built the company level is set to 1 and the first account is
        ' selected through the base helper.
        iCompanyLevel = 1
        Call OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Reacts to a node selection. Only child nodes, whose tag is a DataRow, change the selection
    ''' state and reload years and periods. The base handler runs both before and after that work.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim lYear As Long, lPeriod As Long
        On Error GoTo L0
        Call MyBase.OnLoadTreeItem(Nothing)
        ' Top nodes have a string tag and skip the reload, so vAcct keeps the previous selection.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mZRCode = vAcct(8)
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        End If
        ' The second base call comes after years and periods are reloaded for the new selection.
        Call MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' The incoming years are ignored. The range is read from the selected account's LSCONF options
    ''' and passed to the base, which builds the year choices.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, _
        ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        Call MyBase.OnLoadYear(0, 0)
        Dim sDB As String, sAcct As String
        Dim vServer As String
        Dim vUser As String, vPWD As String

        sAcct = vAcct(0)
        sDB = vAcct(2)
        vServer = vAcct(3)
        m_DataBaseType = vAcct(4)
        vUser = vAcct(5)
        vPWD = vAcct(6)
        ' Default credentials apply only when the user box is blank. AnyWhere and Oracle get fixed
        ' defaults for their type, and other types use the row's stored values.
        If Me.txtUID.Text = "" Then
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                Me.txtUID.Text = "dba"
                Me.txtPWD.Text = "sql"
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                Me.txtUID.Text = "system"
                Me.txtPWD.Text = "manager"
            Else
                Me.txtUID.Text = vUser
                Me.txtPWD.Text = vPWD
            End If
        End If
        ' LC_Owner sets m_sConn and m_sOwner for this account. The LC_Option calls after it depend
        ' on both.
        If Not LC_Owner(sAcct, vServer, sDB) Then Exit Function
        ' Each year is the first four characters of an option value, read with Val, so "20150101"
        ' gives 2015 and an empty option gives 0.
        iBegYear = Val(Strings.Left(LC_Option("ZW_CSNDQJ"), 4))
        iEndYear = Val(Strings.Left(LC_Option("ZW_KJRQ"), 4))
        ' ZW_KJND is tried only when ZW_KJRQ gives no year.
        If iEndYear = 0 Then
            iEndYear = Val(Strings.Left(LC_Option("ZW_KJND"), 4))
        End If
        ' If either year is still 0, both are replaced by the years of ZW_QSDATE and ZW_LSCWRQ.
        If iBegYear = 0 Or iEndYear = 0 Then
            iBegYear = Val(Strings.Left(LC_Option("ZW_QSDATE"), 4))
            iEndYear = Val(Strings.Left(LC_Option("ZW_LSCWRQ"), 4))
        End If

        ' Saved for OnLoadPeriod, which decides the table suffix and first month from them.
        i_LastYear = iEndYear
        i_FirstYear = iBegYear

        Call MyBase.OnLoadYear(iBegYear, iEndYear)

        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' Builds the month list for the year chosen in mFormInfo.iBegYear and sets m_strYear.
    ''' m_strYear decides which yearly tables every later query reads.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim m_MinyYear, m_MaxYear, lYear As Long
        On Error GoTo L0
        Dim i As Integer
        Call MyBase.OnLoadPeriod(Nothing)
        Dim arr As New ArrayList
        i = Me.mFormInfo.iBegYear
        ' No chosen year means no period list and no change to m_strYear.
        If i = 0 Then Exit Function
        ' Example: with years 2013 to 2015, choosing 2014 gives suffix "2014", so fn_TBName maps
        ' LSKMXX to LSKMXX2014. Choosing 2015 gives an empty suffix and the plain tables.
        m_strYear = IIf(i = i_LastYear, "", i)
        ' Only the first year starts later than month 1. Characters 5 and 6 of ZW_QSDATE give the
        ' month, so "20130401" lists periods 4 to 12.
        If i = i_FirstYear Then
            m_MinyYear = Val(Mid(LC_Option("ZW_QSDATE"), 5, 2))
        End If
        If m_MinyYear = 0 Then m_MinyYear = 1
        ' m_MaxYear is never assigned elsewhere, so the list always ends at period 12.
        If m_MaxYear = 0 Then m_MaxYear = 12
        For j As Integer = m_MinyYear To m_MaxYear
            arr.Add(j)
        Next
        Call MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Delegates the period file to the exporter as twelve monthly periods of CurYear, through the
    ''' shared client. Every step below ends the same way: it returns False if the user stopped the
    ''' progress, and otherwise advances one step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        If Not Me.mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, Me.mFormInfo.MyP8Client) Then Exit Function

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' Loads the dimension definitions that later steps need and exports the dimension-type list.
    ''' Errors are skipped by Resume Next, so a failed read leaves vProj and iMaxProjectCount as the
    ''' statements left them.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        On Error Resume Next
        Dim sSQL As String = ""
        OnTranProjectType = False
        Dim i As Integer
        Dim sTmp As String
        Dim clsDb As P8Client
        ' Reset first so a failed read does not carry an old count into the later steps.
        iMaxProjectCount = 0
        ' Column positions matter downstream. OnTranProject reads 0 to 6, and OnTranGLBal reads 7
        ' and 8 as start and end positions inside F_FZBH.
        sSQL = "select  F_CODE"
        sSQL += " ,F_TABN"
        sSQL += " ,F_BHZD"
        sSQL += " ,F_MCZD"
        sSQL += " ,F_JSZD"
        sSQL += " ,F_MXZD"
        sSQL += " ,F_BMJG"
        sSQL += " ,F_QSW"
        sSQL += " ,F_JSW"
        sSQL += " from " & fn_TBName("LSFZDY")
        sSQL += " order by F_BH"
        clsDb = New P8Client(m_DataBaseType)
        clsDb.CommandText = sSQL
        clsDb.ConnectionString = m_sConn
        ' Runs on its own client with m_sConn, not the shared export client.
        vProj = clsDb.GetDataTable
        iMaxProjectCount = vProj.Rows.Count
        ' Types come from LSFZDY, except the ZX row, which is replaced by one type per LSHSFL
        ' class with code 'ZX' joined to the class number, so class 03 becomes ZX03.
        sSQL = " SELECT F_CODE" _
            & " ,F_SZMC" _
                    & " from " & fn_TBName("LSFZDY") _
                    & " where F_CODE <> '" & "ZX" & "' " _
                    & " union all"
        ' Oracle concatenates with ||, the others with +.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL = sSQL + " SELECT 'ZX' || F_FLBH"
        Else
            sSQL = sSQL + " SELECT 'ZX' + F_FLBH"
        End If
        sSQL = sSQL _
            & " ,F_FLMC" _
                    & " from " & fn_TBName("LSHSFL")
        sSQL += " order by 1"
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, _
                    sSQL, pAvi) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True

    End Function
    ''' <summary>
    ''' Builds one SELECT per vProj row, joined by UNION ALL. Each branch outputs type code, item
    ''' code, name, parent code, level and detail flag from the table named in column 1. Those
    ''' column names come from the definition cells, so the SQL text depends on LSFZDY content.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        On Error Resume Next
        Dim sSQL As String = ""
        OnTranProject = False
        Dim i, j As Integer
        sSQL = ""
        For i = 0 To iMaxProjectCount - 1
            ' Columns 0 to 6 are normalized to strings in place, so later comparisons see ""
            ' rather than DBNull.
            For j = 0 To 6
                vProj.Rows(i).item(j) = CommLib.clsComm.xFormat(vProj.Rows(i).item(j))
            Next
            ' Every branch after the first is prefixed with UNION ALL, so the union stays well
            ' formed for any positive row count.
            If i <> 0 Then
                sSQL += vbCrLf & " union all"
            End If
            If vProj.rows(i).item(0) = "ZX" Then
                ' Drops the first and last character of the structure option key, so a value of
                ' length n keeps characters 2 to n-1. The trimmed key is then read with LC_Option
                ' for CurYear.
                vProj.rows(i).item(6) = Mid(vProj.rows(i).item(6), 2, Len(vProj.rows(i).item(6)) - 2)

                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sSQL = sSQL + " SELECT 'ZX' || h.F_FLBH"
                Else
                    sSQL = sSQL + " SELECT 'ZX' + h.F_FLBH"
                End If
                ' In the ZX branch, columns 2 to 5 give field names on the alias h, and the item
                ' code is 'ZX' plus the class number, so it matches the type codes from
                ' OnTranProjectType.
                sSQL = sSQL & ",h." & vProj.Rows(i).Item(2)
                sSQL = sSQL & ",h." & vProj.Rows(i).Item(3)
                ' The parent is empty at level '1'. Otherwise it is the smallest F_HSBH in the
                ' same table that starts with the parent prefix from LC_PDM_V5.
                sSQL = sSQL & ",case when h." & vProj.Rows(i).Item(4) & "='1' then '' else "
                sSQL += " (select min(F_HSBH) "
                sSQL += " FROM  " & fn_TBName(vProj.Rows(i).Item(1))
                sSQL += " where F_HSBH like " & LC_PDM_V5("h." & vProj.rows(i).item(2), "h." & vProj.rows(i).item(4), LC_Option(vProj.rows(i).item(6), CurYear))
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sSQL += " || '%'"
                Else
                    sSQL += " + '%'"
                End If
                sSQL += ") end"
                sSQL = sSQL & ",h." & vProj.Rows(i).Item(4)
                sSQL = sSQL & ",h." & vProj.Rows(i).Item(5)
                sSQL += " FROM  " & fn_TBName(vProj.Rows(i).Item(1), "h")
            Else
                ' Ordinary types output their own code as a literal first column.
                sSQL = sSQL & " SELECT '" & vProj.Rows(i).Item(0) & "'"
                ' Without a structure key the items are flat: parent is '', level is '1' and the
                ' detail flag is 1.
                If vProj.rows(i).item(6) = "" Then
                    sSQL = sSQL & "," & vProj.Rows(i).item(2)
                    sSQL = sSQL & "," & vProj.Rows(i).item(3)
                    sSQL += ",''"
                    sSQL += ",'1'"
                    sSQL += ",1"
                Else
                    ' With a structure key the code is cut to its level length by LC_DM_V5 and the
                    ' parent prefix comes from LC_PDM_V5, both using the same structure string.
                    vProj.rows(i).item(6) = Mid(vProj.Rows(i).item(6), 2, Len(vProj.Rows(i).item(6)) - 2)
                    sSQL += "," & LC_DM_V5(vProj.Rows(i).item(2), vProj.Rows(i).item(4), LC_Option(vProj.Rows(i).item(6), CurYear))
                    sSQL = sSQL & "," & vProj.Rows(i).item(3)
                    sSQL += "," & LC_PDM_V5(vProj.Rows(i).item(2), vProj.Rows(i).item(4), LC_Option(vProj.Rows(i).item(6), CurYear))
                    sSQL = sSQL & "," & vProj.Rows(i).item(4)
                    sSQL = sSQL & "," & vProj.Rows(i).item(5)
                End If
                sSQL += " FROM  " & fn_TBName(vProj.Rows(i).Item(1))
            End If
        Next
        ' With no definitions the SQL stays empty and gets no ORDER BY; the empty text still goes
        ' to the exporter.
        If iMaxProjectCount <> 0 Then

            sSQL += vbCrLf & " order by 1,2 "
        End If
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, Me.mFormInfo.MyP8Client, _
            sSQL, pAvi) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Exports the chart of accounts. Each code is cut to its level by ZW_KMSTRU, followed by name,
    ''' property, a balance-direction sign, the number of dimensions used, and one tag per
    ''' dimension.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        On Error Resume Next
        Dim sSQL As String = ""
        Dim ds As New DataTable
        OnTranAccount = False
        sSQL = ""
        ' LC_DM_V5 keeps the first characters of the code, as many as the cumulative length of the
        ' account's level in ZW_KMSTRU.
        sSQL = "SELECT " & LC_DM_V5("k.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
        sSQL += ",k.F_KMMC"
        sSQL += ",k.F_KMSX"
        ' Direction is +1 for 'J', null or empty, and -1 for any other value.
        sSQL += ",(case when k.F_YEFX='J' or k.F_YEFX is null or k.F_YEFX='' then 1 else -1 end) "
        ' Adds the six 0/1 flags, with nulls as 0, plus 1 when F_FLBH is set. Example: F_DW=1,
        ' F_BMHS=1 and F_FLBH '02' give 3.
        sSQL += "," & DBExpand.xSQL_IsNull(m_DataBaseType, "k.F_DW", "0")
        sSQL += "+" & DBExpand.xSQL_IsNull(m_DataBaseType, "k.F_GR", "0")
        sSQL += "+" & DBExpand.xSQL_IsNull(m_DataBaseType, "k.F_XJLL", "0")
        sSQL += "+" & DBExpand.xSQL_IsNull(m_DataBaseType, "k.F_CBZX", "0")
        sSQL += "+" & DBExpand.xSQL_IsNull(m_DataBaseType, "k.F_CPHS", "0")
        sSQL += "+" & DBExpand.xSQL_IsNull(m_DataBaseType, "k.F_BMHS", "0")
        sSQL += "+case when k.F_FLBH<>'' then 1 else 0 end "
        ' Each flag equal to 1 yields its tag and otherwise NULL. The example above gives DW, BM
        ' and ZX02, with NULL in the other columns.
        sSQL += ",case when k.F_DW=1 then 'DW' else NULL end "
        sSQL += ",case when k.F_GR=1 then 'GR' else NULL end "
        sSQL += ",case when k.F_XJLL=1 then 'XJ' else NULL end "
        sSQL += ",case when k.F_CBZX=1 then 'CB' else NULL end "
        sSQL += ",case when k.F_CPHS=1 then 'CP' else NULL end "
        sSQL += ",case when k.F_BMHS=1 then 'BM' else NULL end "
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL += ",case when k.F_FLBH<> '' then 'ZX' || k.F_FLBH else NULL end "
        Else
            sSQL += ",case when k.F_FLBH<> '' then 'ZX' + k.F_FLBH else NULL end "
        End If
        sSQL += " FROM  " & fn_TBName("LSKMXX") & " k "
        ' With a code selected, only accounts whose code matches an LSKMZX LIKE pattern for that
        ' code are exported.
        If Me.mZRCode <> "" Then
            sSQL += ",  " & fn_TBName("LSKMZX") & " x"
            sSQL += " where x.F_CODE =" & LC_Quote(mZRCode)
            sSQL += " and k.F_KMBH LIKE x.F_LIKE"

        End If
        sSQL += " Order by 1"       '科目排序
        ' iMaxProjectCount is passed along, so OnTranProjectType must have run first.
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, Me.mFormInfo.MyP8Client, _
            sSQL, pAvi, , CType(iMaxProjectCount, Long)) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' Exports opening balances in one of two layouts, chosen by OnIsZZGLBal. The first layout
    ''' writes one query per period with amounts and quantities. The second writes a single UNION
    ''' ALL of balances at BegPeriod, one branch per dimension table, with the dimension codes
    ''' spread across iMaxProjectCount columns.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        On Error Resume Next
        Dim sSQL As String = ""
        OnTranGLBal = False

        Dim i, j As Integer
        Dim l As Integer
        Dim l_Ye As String, m_Sl As String
        Dim l_YE_C As String, m_Sl_C As String
        Dim l_YE_D As String, m_Sl_D As String


        ' Per-period layout: each period from BegPeriod to EndPeriod is queried separately and
        ' sent to the same export type.
        If clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            For l = BegPeriod To EndPeriod
                sSQL = ""
                ' Period 1 opens from the prior-year carry-over column. Later periods use the
                ' previous period's closing balance, so l=3 reads a.F_YE02.
                If l = 1 Then
                    l_Ye = "a.F_SNJZ"
                Else
                    l_Ye = "a.F_YE" & Format(l - 1, "00")
                End If
                ' The balance is signed by the account direction, matching the sign used in
                ' OnTranAccount.
                l_Ye = l_Ye & " * (case when k.F_YEFX='J' or k.F_YEFX is null or k.F_YEFX='' then 1 else -1 end )"


                If l = 1 Then
                    m_Sl = "s.F_SNSL "
                Else
                    m_Sl = "s.F_SL" & Format(l - 1, "00")
                End If


                m_Sl = m_Sl & " * (case when k.F_YEFX='J' or k.F_YEFX is null or k.F_YEFX='' then 1 else -1 end )"
                ' Example for l=3: the query selects period 3, a.F_YE02 and s.F_SL02, then F_JF03
                ' and F_DF03 from amounts and F_JS03 and F_DS03 from quantities.
                sSQL = "SELECT " & LC_DM_V5("a.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
                sSQL += "," & l
                sSQL += "," & l_Ye
                sSQL += "," & m_Sl
                sSQL += ",a.F_JF" & Format(l, "00")
                sSQL += ",a.F_DF" & Format(l, "00")
                sSQL += ",s.F_JS" & Format(l, "00")
                sSQL += ",s.F_DS" & Format(l, "00")
                sSQL += "  FROM  " & fn_TBName("ACKMJE", "a")
                sSQL += ", " & fn_TBName("ACKMSL", "s")
                sSQL += ", " & fn_TBName("LSKMXX", "k")
                sSQL += " where a.F_KMBH = k.F_KMBH"
                If Me.mZRCode <> "" Then
                    sSQL += " and a.F_CODE = " & LC_Quote(mZRCode)
                End If
                ' Quantity rows are outer joined, so accounts without a quantity row still appear.
                ' Oracle uses (+) and the others use *=.
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sSQL += " and a.F_CODE = s.F_CODE(+)"
                    sSQL += " and a.F_KMBH = s.F_KMBH(+)"
                Else
                    sSQL += " and a.F_CODE *= s.F_CODE"
                    sSQL += " and a.F_KMBH *= s.F_KMBH"
                End If
                sSQL += " order by 1"
                ' Only the first period's call omits the trailing True argument. Each later period
                ' passes True to the same export type.
                If l = BegPeriod Then
                    If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function
                Else
                    If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sSQL, pAvi, True) Then Exit Function
                End If
            Next
            ' One progress step covers the whole loop, matching the single step counted for this
            ' file.
            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
        Else
            ' Combined layout: every branch yields the truncated code, iMaxProjectCount dimension
            ' columns, the signed balance and the signed quantity, all at BegPeriod.
            sSQL = ""
            If BegPeriod = 1 Then
                l_Ye = "a.F_SNJZ"
            Else
                l_Ye = "a.F_YE" & Format(BegPeriod - 1, "00")
            End If
            l_Ye = l_Ye & " * (case when k.F_YEFX='J' or k.F_YEFX is null or k.F_YEFX='' then 1 else -1 end )"


            If BegPeriod = 1 Then
                m_Sl = "s.F_SNSL "
            Else
                m_Sl = "s.F_SL" & Format(BegPeriod - 1, "00")
            End If


            m_Sl = m_Sl & " * (case when k.F_YEFX='J' or k.F_YEFX is null or k.F_YEFX='' then 1 else -1 end )"
            sSQL = "SELECT " & LC_DM_V5("a.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            ' Account totals carry an empty string in every dimension column.
            For i = 1 To iMaxProjectCount
                sSQL += ",''"
            Next
            sSQL = sSQL + "," + l_Ye
            sSQL = sSQL + "," + m_Sl
            sSQL += " FROM  " & fn_TBName("ACKMJE", "a")
            sSQL += ", " & fn_TBName("ACKMSL", "s")
            sSQL += ", " & fn_TBName("LSKMXX", "k")
            sSQL += " where a.F_KMBH = k.F_KMBH"
            If Me.mZRCode <> "" Then
                sSQL += " and a.F_CODE = " & LC_Quote(mZRCode)
            End If
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL += " and a.F_CODE = s.F_CODE(+)"
                sSQL += " and a.F_KMBH = s.F_KMBH(+)"
            Else
                sSQL += " and a.F_CODE *= s.F_CODE"
                sSQL += " and a.F_KMBH *= s.F_KMBH"
            End If
            sSQL += vbCrLf & " UNION ALL "
            ' Cross-dimension accounts, with F_CROS '1', split their combined F_FZBH code into one
            ' column per definition.
            sSQL = sSQL + " SELECT " + LC_DM_V5("a.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            ' Length is end minus start plus one. For example, F_QSW 3 and F_JSW 6 take characters
            ' 3 to 6 of F_FZBH.
            For i = 0 To iMaxProjectCount - 1
                sSQL += "," & DBExpand.xSQL_SubString(m_DataBaseType, "a.F_FZBH", vProj.rows(i).item(7), _
                    vProj.rows(i).item(8) - vProj.rows(i).item(7) + 1)
            Next
            sSQL = sSQL + "," + l_Ye
            sSQL = sSQL + "," + m_Sl
            sSQL = sSQL + " From " + fn_TBName("ACFZJE", "a")
            sSQL += ", " & fn_TBName("ACFZSL", "s")
            sSQL += ", " & fn_TBName("LSKMXX", "k")
            sSQL += " where a.F_KMBH = k.F_KMBH"
            ' The branches after this one cover accounts with F_CROS '0'. Each puts its own code
            ' in one of seven fixed dimension positions and '' in the others. UNION ALL needs the
            ' same column count as the first branch, so their seven columns line up with a
            ' definition count of seven.
            sSQL += " and k.F_CROS ='1'"
            If Me.mZRCode <> "" Then
                sSQL += " and a.F_CODE = " & LC_Quote(mZRCode)
            End If
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL += " and a.F_CODE = s.F_CODE(+)"
                sSQL += " and a.F_KMBH = s.F_KMBH(+)"
                sSQL += " and a.F_FZBH = s.F_FZBH(+)"
            Else
                sSQL += " and a.F_CODE *= s.F_CODE"
                sSQL += " and a.F_KMBH *= s.F_KMBH"
                sSQL += " and a.F_FZBH *= s.F_FZBH"
            End If

            ' Only accounts flagged with F_DW contribute here, with the code in the first
            ' dimension position.
            sSQL += vbCrLf & " UNION ALL "
            sSQL = sSQL + " SELECT " + LC_DM_V5("a.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            sSQL += ",a.F_DWBH"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL = sSQL + "," + l_Ye
            sSQL = sSQL + "," + m_Sl

            sSQL = sSQL + " From " + fn_TBName("ACWLJE", "a")
            sSQL += ", " & fn_TBName("ACWLSL", "s")
            sSQL += ", " & fn_TBName("LSKMXX", "k")
            sSQL += " where a.F_KMBH = k.F_KMBH"
            ' The branch is limited to non-cross accounts so cross-dimension balances are not
            ' counted twice.
            sSQL += " and k.F_CROS ='0'"
            sSQL += " and k.F_DW =1"
            If Me.mZRCode <> "" Then
                sSQL += " and a.F_CODE = " & LC_Quote(mZRCode)
            End If
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL += " and a.F_CODE = s.F_CODE(+)"
                sSQL += " and a.F_KMBH = s.F_KMBH(+)"
                sSQL += " and a.F_DWBH = s.F_DWBH(+)"
            Else
                sSQL += " and a.F_CODE *= s.F_CODE"
                sSQL += " and a.F_KMBH *= s.F_KMBH"
                sSQL += " and a.F_DWBH *= s.F_DWBH"
            End If

            sSQL += vbCrLf & " UNION ALL "

            sSQL = sSQL + " SELECT " + LC_DM_V5("a.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            sSQL += ",''"
            sSQL += ",a.F_ZGBH"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"

            ' LSZGJE has no quantity table, so quantity is a literal 0; the ACXJJE branch below
            ' does the same.
            sSQL = sSQL + "," + l_Ye
            sSQL = sSQL & "," & CStr(0)


            sSQL += " From " & fn_TBName("LSZGJE", "a")
            sSQL += ", " & fn_TBName("LSKMXX", "k")
            sSQL += " where a.F_KMBH = k.F_KMBH"
            sSQL += " and k.F_CROS ='0'"
            sSQL += " and k.F_GR =1"
            If mZRCode <> "" Then
                ' This table is filtered through ACBMZD entries whose F_CODE starts with the
                ' selected code, instead of by its own F_CODE.
                sSQL += " and a.F_ZGBH in ("
                sSQL += " select z.F_ZGBH "
                sSQL += " from " & fn_TBName("LSZGZD", "z")
                sSQL += " ," & fn_TBName("ACBMZD", "b")
                sSQL += " where b.F_CODE like " & LC_Quote(mZRCode & "%")
                sSQL += " and z.F_DWBH = b.F_BMBH"
                sSQL += " )"
            End If
            sSQL += vbCrLf & " UNION ALL "

            sSQL = sSQL + " SELECT " + LC_DM_V5("a.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",a.F_XJBH"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL = sSQL + "," + l_Ye
            sSQL = sSQL & "," & CStr(0)


            sSQL += " From " + fn_TBName("ACXJJE", "a")
            sSQL += ", " + fn_TBName("LSKMXX", "k")
            sSQL += " where a.F_KMBH = k.F_KMBH"
            sSQL += " and k.F_CROS ='0'"
            sSQL += " and k.F_XJLL =1"
            If mZRCode <> "" Then
                sSQL += " and a.F_CODE = " & LC_Quote(mZRCode)
            End If

            sSQL += vbCrLf & " UNION ALL "
            sSQL = sSQL + " SELECT " + LC_DM_V5("a.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",a.F_CBBH"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL = sSQL + "," + l_Ye
            sSQL = sSQL + "," + m_Sl
            sSQL += " From " + fn_TBName("ACCBJE", "a")
            sSQL += ", " + fn_TBName("ACCBSL", "s")
            sSQL += ", " + fn_TBName("LSKMXX", "k")
            sSQL += " where a.F_KMBH = k.F_KMBH"
            sSQL += " and k.F_CROS ='0'"
            sSQL += " and k.F_CBZX =1"
            If mZRCode <> "" Then
                sSQL += " and a.F_CODE = " & LC_Quote(mZRCode)
            End If
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL += " and a.F_CODE = s.F_CODE(+)"
                sSQL += " and a.F_KMBH = s.F_KMBH(+)"
                sSQL += " and a.F_CBBH = s.F_CBBH(+)"
            Else
                sSQL += " and a.F_CODE *= s.F_CODE"
                sSQL += " and a.F_KMBH *= s.F_KMBH"
                sSQL += " and a.F_CBBH *= s.F_CBBH"
            End If
            sSQL += vbCrLf & " UNION ALL "

            sSQL = sSQL + " SELECT " + LC_DM_V5("a.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",a.F_CPBH"
            sSQL += ",''"
            sSQL += ",''"
            sSQL = sSQL + "," + l_Ye
            sSQL = sSQL + "," + m_Sl
            sSQL += " From " + fn_TBName("ACCPJE", "a")
            sSQL += ", " + fn_TBName("ACCPSL", "s")
            sSQL += ", " + fn_TBName("LSKMXX", "k")
            sSQL += " where a.F_KMBH = k.F_KMBH"
            sSQL += " and k.F_CROS ='0'"
            sSQL += " and k.F_CPHS =1"
            If mZRCode <> "" Then
                sSQL += " and a.F_CODE = " & LC_Quote(mZRCode)
            End If
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL += " and a.F_CODE = s.F_CODE(+)"
                sSQL += " and a.F_KMBH = s.F_KMBH(+)"
                sSQL += " and a.F_CPBH = s.F_CPBH(+)"
            Else
                sSQL += " and a.F_CODE *= s.F_CODE"
                sSQL += " and a.F_KMBH *= s.F_KMBH"
                sSQL += " and a.F_CPBH *= s.F_CPBH"
            End If
            sSQL += vbCrLf & " UNION ALL "

            sSQL = sSQL + " SELECT " + LC_DM_V5("a.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL = sSQL + ",a.F_BMBH"
            sSQL += ",''"
            sSQL = sSQL + "," + l_Ye
            sSQL = sSQL + "," + m_Sl
            sSQL += " From " + fn_TBName("LSBMJE", "a")
            sSQL += ", " + fn_TBName("LSBMSL", "s")
            sSQL += ", " + fn_TBName("LSKMXX", "k")
            sSQL += " where a.F_KMBH = k.F_KMBH"
            sSQL += " and k.F_CROS ='0'"
            sSQL += " and k.F_BMHS =1"
            ' LSBMJE joins its quantities on account and F_BMBH only, without F_CODE.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL += " and a.F_KMBH = s.F_KMBH(+)"
                sSQL += " and a.F_BMBH = s.F_BMBH(+)"
            Else
                sSQL += " and a.F_KMBH *= s.F_KMBH"
                sSQL += " and a.F_BMBH *= s.F_BMBH"
            End If
            ' Like the LSZGJE branch, this one filters through ACBMZD by code prefix.
            If mZRCode <> "" Then
                sSQL += " and a.F_BMBH in ("
                sSQL += " select F_BMBH "
                sSQL += " from " & fn_TBName("ACBMZD")
                sSQL += " where F_CODE like " & LC_Quote(mZRCode & "%")
                sSQL += " )"
            End If
            sSQL += vbCrLf & " UNION ALL "

            sSQL = sSQL + " SELECT " + LC_DM_V5("a.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL += ",''"
            sSQL = sSQL + ",a.F_HSBH"
            sSQL = sSQL + "," + l_Ye
            sSQL = sSQL + "," + m_Sl
            sSQL += " From " + fn_TBName("ACHSJE", "a")
            sSQL += ", " + fn_TBName("ACHSSL", "s")
            sSQL += ", " + fn_TBName("LSKMXX", "k")
            sSQL += " where a.F_KMBH = k.F_KMBH"
            sSQL += " and k.F_CROS ='0'"
            sSQL += " and k.F_FLBH <>''"
            If mZRCode <> "" Then
                sSQL += " and a.F_CODE = " & LC_Quote(mZRCode)
            End If
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL += " and a.F_CODE = s.F_CODE(+)"
                sSQL += " and a.F_KMBH = s.F_KMBH(+)"
                sSQL += " and a.F_HSBH = s.F_HSBH(+)"
            Else
                sSQL += " and a.F_CODE *= s.F_CODE"
                sSQL += " and a.F_KMBH *= s.F_KMBH"
                sSQL += " and a.F_HSBH *= s.F_HSBH"
            End If

            ' ORDER BY 1 is followed by each dimension column, so a count of 3 gives "order by
            ' 1,2,3,4".
            sSQL += " order by 1"

            For i = 1 To iMaxProjectCount
                sSQL += "," & CType(i + 1, String)
            Next

            If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, _
                sSQL, pAvi, , CType(iMaxProjectCount, Long), "") Then Exit Function
            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function


    ''' <summary>
    ''' Exports voucher lines from LSPZK1 between sBegDate and sEndDate, outer joined to their
    ''' LSHSPZ dimension splits. A split line replaces the voucher line's amount and quantity with
    ''' its own, so one voucher line can yield several rows.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        On Error Resume Next
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        Dim i, j As Integer
        Dim sTmp As String

        sSQL = ""
        ' The first column is a literal NULL.
        sSQL = "SELECT NULL"
        ' LC_Date turns the stored yyyymmdd value into yyyy-mm-dd, and characters 5 and 6 give the
        ' period month.
        sSQL += "," & LC_Date("p.F_DATE")
        sSQL += "," & DBExpand.xSQL_SubString(m_DataBaseType, "p.F_DATE", 5, 2)
        ' The voucher type name is taken from LSPZBH rows in the same yyyymm and of the same type.
        sSQL += ",(select F_PZMC"
        sSQL += " from " + fn_TBName("LSPZBH")
        sSQL += " where ( " & DBExpand.xSQL_SubString(m_DataBaseType, _
            "F_DATE", 1, 6) & " = " & _
            DBExpand.xSQL_SubString(m_DataBaseType, "p.F_DATE", 1, 6) & ")"
        sSQL += " And F_PZLX = p.F_PZLX "
        sSQL += ") "
        sSQL += ",p.F_PZBH"
        sSQL += ",p.F_FDZS"
        sSQL += "," & LC_DM_V5("p.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
        sSQL += ",h.F_DW_BH"
        sSQL += ",h.F_ZG_BH"
        sSQL += ",h.F_XJBH"
        sSQL += ",h.F_CBBH"
        sSQL += ",h.F_CPBH"
        sSQL += ",h.F_BMBH"
        sSQL += ",h.F_HSBH"
        sSQL += ",p.F_JY"
        ' Debit and credit columns each take h's values when a split row exists and p's values
        ' when F_FZBH is null. A side that does not match the entry direction gets 0.
        sSQL += ",case when h.F_FZBH is null "
        sSQL += " then case when p.F_JZFX = 'J' then p.F_JE else 0 end"
        sSQL += " else case when h.F_JZFX = 'J' then h.F_JE else 0 end"
        sSQL += " end"
        sSQL += ",case when h.F_FZBH is null "
        sSQL += " then case when p.F_JZFX = 'D' then p.F_JE else 0 end"
        sSQL += " else case when h.F_JZFX = 'D' then h.F_JE else 0 end"
        sSQL += " end"
        sSQL += ",case when h.F_FZBH is null "
        sSQL += " then case when p.F_JZFX = 'J' then p.F_SL else 0 end"
        sSQL += " else case when h.F_JZFX = 'J' then h.F_SL else 0 end"
        sSQL += " end"
        sSQL += ",case when h.F_FZBH is null "
        sSQL += " then case when p.F_JZFX = 'D' then p.F_SL else 0 end"
        sSQL += " else case when h.F_JZFX = 'D' then h.F_SL else 0 end"
        sSQL += " end"
        sSQL += ",p.F_ZDXM"
        sSQL += " FROM  " + fn_TBName("LSKMXX", "k")
        sSQL += "," + fn_TBName("LSPZK1", "p")
        sSQL += "," + fn_TBName("LSHSPZ", "h")
        sSQL += " Where ( p.F_KMBH =k.F_KMBH) "
        ' Vouchers are matched by code prefix with LIKE, so any code starting with the selected
        ' one is included.
        If mZRCode <> "" Then
            sSQL += " And ( p.F_CODE LIKE " & LC_Quote(mZRCode & "%") & ") "
        End If
        ' The bounds are literal yyyymmdd strings and compare correctly only against F_DATE stored
        ' the same way. OnMyTranProc must have set them first.
        sSQL += " and ( p.F_DATE between '" & sBegDate & "' and '" & sEndDate & "') "
        ' The outer join keeps voucher lines with no split row. In those rows h.F_FZBH is null,
        ' which drives the CASE expressions above.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL += " and p.F_CODE = h.F_CODE(+)"
            sSQL += " and p.F_DATE = h.F_DATE(+)"
            sSQL += " and p.F_PZBH = h.F_PZBH(+)"
            sSQL += " and p.F_FLBH = h.F_FLBH(+)"
        Else
            sSQL += " and p.F_CODE *= h.F_CODE"
            sSQL += " and p.F_DATE *= h.F_DATE"
            sSQL += " and p.F_PZBH *= h.F_PZBH"
            sSQL += " and p.F_FLBH *= h.F_FLBH"
        End If
        ' Sorted by date, number, line and split so the rows of each voucher come out together in
        ' order.
        sSQL += " Order by p.F_DATE,p.F_PZBH,p.F_FLBH,h.F_FZBH"

        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, sSQL, pAvi, , CType(iMaxProjectCount, Long)) Then Exit Function

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Exports the account held in vAcct. It writes the main definition file, computes the date
    ''' range, and then runs each selected data step in order. It returns True only when every step
    ''' that runs succeeds. A runtime error writes a log entry to the export folder and returns
    ''' False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        On Error GoTo L0
        Dim sSQL As String = ""
        OnMyTranProc = False
        Dim sAcct As String
        Dim sDB As String
        Dim vServer As String
        Dim vDbType As DBExpand.eDataBaseType
        Dim i, j As Long
        Dim ds As DataTable
        Dim lYearLen As Long

        ' vAcct must already be set by OnLoadTreeItem or iniTranPar. m_strYear still holds the
        ' value from the last OnLoadPeriod.
        sAcct = vAcct(0)
        sDB = vAcct(2)
        vServer = vAcct(3)
        ' Year, periods, export path and export kinds are read again from the base form, since the
        ' field initializers ran only once.
        CurYear = Me.iCurYear
        BegPeriod = Me.iBegPeriod
        EndPeriod = Me.iEndPeriod
        sExportPath = Me.sTmpExportPath
        iExportInfo = Me.mArrExportInfo
        m_DataBaseType = vAcct(4)
        ' Rebuilds m_sConn and m_sOwner for this account, which every helper and query below
        ' relies on.
        If Not LC_Owner(sAcct, vServer, sDB) Then Exit Function
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call pAvi.xSetTipText("正在创建主文件...")
        ' The main file must succeed before any data file is attempted.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, Me.m_DataBaseType, Me.iExportInfo, _
                        Me.lPeriodCount, Me.CurYear, Me.BegPeriod, Me.EndPeriod) Then Exit Function
        pAvi.xAddStep()
        ' ZW_LSYJRQ is read for CurYear and passed to both date helpers as the third argument.
        lYearLen = Val(LC_Option("ZW_LSYJRQ", CurYear))
        ' The dashes are removed from the formatted dates, so "2014-03-01" becomes "20140301", the
        ' form the voucher BETWEEN range expects.
        sBegDate = Replace(clsComm.xFormat(clsComm.xOnGetBegDate(CurYear, BegPeriod, lYearLen)), "-", "")
        sEndDate = Replace(clsComm.xFormat(clsComm.xOnGetEndDate(CurYear, EndPeriod, lYearLen)), "-", "")
        ' Only the financial export kind drives the data files. Without it, only the definition
        ' file is written before OnExportOK.
        If Me.iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' A failing step stops the later files, and False is returned.
            ' The order matters, because the category step fills vProj and iMaxProjectCount
            ' for the steps after it.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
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
        ' Reached only when no step failed and no error occurred.
        mExportClass.OnExportOK()
        OnMyTranProc = True
        Exit Function
L0:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' True when the numeric value of the file type is in the list of file types the user selected.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Turns a logical table name into a real one. The owner prefix and year suffix are added,
    ''' except that LSCONF never gets the suffix. A probe query then checks that the name can be
    ''' selected, and the unsuffixed name is used when it cannot. An alias, when given, follows
    ''' after a space.
    ''' </summary>
    Private Function fn_TBName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        On Error Resume Next
        Dim clsDb = New P8Client(m_DataBaseType)
        Dim sSQL, sTBName As String
        ' Example: owner "dbo", suffix "2014" and table LSKMXX give "dbo.LSKMXX2014". With no
        ' owner the result is "LSKMXX2014".
        If m_sOwner <> "" Then
            If UCase(sTable) = "LSCONF" Then
                sTBName = m_sOwner & "." & sTable
            Else
                sTBName = m_sOwner & "." & sTable & m_strYear
            End If
        Else
            If UCase(sTable) = "LSCONF" Then
                sTBName = sTable
            Else
                sTBName = sTable & m_strYear
            End If
        End If
        ' The WHERE 1=2 condition returns no rows, so the query only checks that the table exists,
        ' using m_sConn. Every call runs one such probe.
        sSQL = "select * from " & sTBName & " where 1=2"
        clsDb.CommandText = sSQL
        clsDb.ConnectionString = m_sConn
        ' The code treats any non-empty result from Exec as a failed probe and falls back to the
        ' name without suffix, so "dbo.LSKMXX" is used when the yearly table is absent.
        If clsDb.Exec() <> "" Then
            If m_sOwner = "" Then
                sTBName = sTable
            Else
                sTBName = m_sOwner & "." & sTable
            End If
        End If
        fn_TBName = sTBName
        ' The alias follows the name after a space, as in "dbo.ACKMJE2014 a".
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function
    ''' <summary>
    ''' Sets m_sConn and m_sOwner for one account set and returns False only on a runtime error.
    ''' With an empty account code, the database named by the row is used directly. Otherwise the
    ''' code is looked up in the LSZTXX catalog to find the data database.
    ''' </summary>
    Private Function LC_Owner(ByVal sAcctCode As String, ByVal sServer As String, ByVal sDBName As String) As Boolean
        Dim clsDb As New P8Client(m_DataBaseType)
        Dim ds As New DataTable
        On Error GoTo L0
        LC_Owner = False
        Dim sConn As String
        Dim sSQL As String
        ' Both are cleared first, so no earlier selection's connection or schema survives into
        ' this one.
        m_sOwner = ""
        m_sConn = ""

        ' Empty codes come from the database scan and from data files.
        If sAcctCode = "" Then
            ' On Oracle the connection goes to the system database, and the row's database name is
            ' used as the schema owner.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, _
                        "system", sServer, "", "", Me.txtUID.Text, Me.txtPWD.Text)
                Else
                    m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, _
                                   "system", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, _
                       Me.txtUID.Text, Me.txtPWD.Text)
                End If
                ' Example: database name "CW01" makes fn_TBName produce "CW01.LSKMXX".
                m_sOwner = sDBName
            Else
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sDBName, sServer, "", _
                                        "", Me.txtUID.Text, Me.txtPWD.Text)
                Else
                    m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
                End If
                ' The other types find the owner of LSCONF through sysobjects and sysusers, and
                ' that owner becomes the prefix for every table.
                sSQL = "select  sysusers.name "
                sSQL += " from sysobjects ,sysusers "
                sSQL += " Where sysobjects.uid = sysusers.uid "
                sSQL += " and sysobjects.name ='LSCONF'"
                clsDb.CommandText = sSQL
                clsDb.ConnectionString = m_sConn
                m_sOwner = CommLib.clsComm.xFormat(clsDb.GetValue())
            End If
        Else
            ' A known code goes through a catalog connection first: system on Oracle, the given
            ' database on AnyWhere, and cwmaster otherwise.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                If bolConWithServer Then
                    sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "system", sServer, "", _
                        "", Me.txtUID.Text, Me.txtPWD.Text)
                Else
                    sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "system", _
                Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
                End If
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                If bolConWithServer Then
                    sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sDBName, sServer, "", _
                        "", Me.txtUID.Text, Me.txtPWD.Text)
                Else
                    sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
                End If
            Else
                If bolConWithServer Then
                    sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "cwmaster", sServer, "", _
                        "", Me.txtUID.Text, Me.txtPWD.Text)
                Else
                    sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "cwmaster", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
                End If
            End If
            ' The catalog row gives the name of the database that holds this account set.
            sSQL = "select F_NAME from LSZTXX where F_ZTBH =  " & LC_Quote(sAcctCode)
            clsDb.CommandText = sSQL
            clsDb.ConnectionString = sConn
            ds = clsDb.GetDataTable
            ' No matching row makes Rows(0) fail, which shows the error and returns False. An
            ' empty F_NAME leaves m_sConn empty and still returns True, and m_sOwner always stays
            ' empty on this path.
            If clsComm.xFormat(clsDb.GetDataTable.Rows(0)(0)) <> "" Then
                sDBName = clsComm.xFormat(ds.Rows(0).Item(0))
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sDBName, sServer, "", _
                        "", Me.txtUID.Text, Me.txtPWD.Text)
                Else
                    m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
                End If
            End If
        End If
        ' Reached when the connection setup finished without a runtime error.
        LC_Owner = True
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Reads one F_VAL by key from LSCONF with m_sConn. Errors are skipped, so a failed read
    ''' returns "".
    ''' </summary>
    Private Function LC_Option(ByVal sName As String, Optional ByVal iYear As Long = 0) As String
        On Error Resume Next
        Dim clsDb As New P8Client(m_DataBaseType)
        LC_Option = ""
        Dim sSQL As String
        Dim sTb As String = "LSCONF"
        ' The year suffix is used only when a year is passed and a past year is selected. With
        ' m_strYear "2014", iYear 2014 reads LSCONF2014, while iYear 0 always reads plain LSCONF.
        If iYear <> 0 And m_strYear <> "" Then sTb += CStr(iYear)
        ' The owner prefix comes from LC_Owner, so "dbo" gives "dbo.LSCONF2014".
        If m_sOwner <> "" Then
            sTb = m_sOwner & "." & sTb
        End If
        ' The key is quoted with LC_Quote, so a key containing a quote still forms valid SQL.
        sSQL = "SELECT F_VAL "
        sSQL += " from " & sTb
        sSQL += " Where F_VKEY=" & LC_Quote(sName)
        clsDb.CommandText = sSQL
        clsDb.ConnectionString = m_sConn
        Dim rstRTemp = clsDb.GetValue()
        LC_Option = clsComm.xFormat(rstRTemp)
    End Function
    ''' <summary>
    ''' Builds an SQL expression that turns an eight-character yyyymmdd column into yyyy-mm-dd using
    ''' the dialect's concatenation, so '20140315' becomes '2014-03-15'.
    ''' </summary>
    Private Function LC_Date(ByVal sFiled As String) As String
        Select Case m_DataBaseType
            ' Oracle joins with ||, and every other type joins with +.
            Case DBExpand.eDataBaseType.eDB_Oracle
                LC_Date = DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 1, 4) _
                    & " || '-' || " & DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 5, 2) _
                    & " || '-' || " & DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 7, 2)
            Case Else
                LC_Date = DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 1, 4) _
                    & " + '-' + " & DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 5, 2) _
                    & " + '-' + " & DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 7, 2)
        End Select
    End Function
    ''' <summary>
    ''' Builds a CASE expression that cuts a code to the cumulative length of its level. sStructural
    ''' is a string of digits, each giving one level's length. Levels beyond the string, or a level
    ''' value that matches no WHEN, return the whole code.
    ''' </summary>
    Private Function LC_DM_V5(ByVal sDM_Field As String, ByVal sJS_Field As String, ByVal sStructural As String) As String
        Dim i As Long, j As Long
        LC_DM_V5 = "(case when 1=0 then '' "
        i = 0
        ' An empty structure string adds no WHEN branches, so the expression returns the field
        ' unchanged.
        For j = 1 To Len(sStructural)
            i = i + Val(Mid(sStructural, j, 1))
            ' The running total i is the prefix length for level j. With "422", level 1 keeps 4
            ' characters, level 2 keeps 6 and level 3 keeps 8, so '10020103' at level 2 becomes
            ' '100201'.
            LC_DM_V5 = LC_DM_V5 & " when cast(" & sJS_Field & " as int) = " & j & " then " & DBExpand.xSQL_SubString(m_DataBaseType, sDM_Field, 1, i)
            ' A second test compares the level as text, so both numeric and character level
            ' columns match.
            LC_DM_V5 = LC_DM_V5 & " when " & sJS_Field & " = '" & j & "' then " & DBExpand.xSQL_SubString(m_DataBaseType, sDM_Field, 1, i)
        Next
        ' The leading "when 1=0" branch never matches; it lets every real case be added as another
        ' WHEN.
        LC_DM_V5 = LC_DM_V5 & " else " & sDM_Field & " end)"
    End Function
    ''' <summary>
    ''' Builds a CASE expression for the parent prefix of a code. Level '1' has no parent, and level
    ''' j+1 keeps the cumulative length of the first j levels. Unlike LC_DM_V5, it compares the
    ''' level only as text.
    ''' </summary>
    Private Function LC_PDM_V5(ByVal sDM_Field As String, ByVal sJS_Field As String, ByVal sStructural As String) As String
        Dim i As Long, j As Long
        LC_PDM_V5 = "(case "
        ' Top-level items get an empty parent.
        LC_PDM_V5 = LC_PDM_V5 & " when " & sJS_Field & " = '1' then ''"
        i = 0
        For j = 1 To Len(sStructural)
            i = i + Val(Mid(sStructural, j, 1))
            ' With "422", level '2' keeps the first 4 characters and level '3' keeps the first 6,
            ' so '10020103' at level 3 gives parent '100201'.
            LC_PDM_V5 = LC_PDM_V5 & " when " & sJS_Field & " = '" & j + 1 & "' then " & DBExpand.xSQL_SubString(m_DataBaseType, sDM_Field, 1, i)
        Next
        LC_PDM_V5 = LC_PDM_V5 & " else " & sDM_Field & " end)"
    End Function
    ''' <summary>
    ''' Wraps a value in single quotes and doubles any quote inside it, so a'b becomes 'a''b'.
    ''' </summary>
    Private Function LC_Quote(ByVal sValue As String) As String
        Return "'" & Replace(sValue, "'", "''") & "'"
    End Function

End Class
