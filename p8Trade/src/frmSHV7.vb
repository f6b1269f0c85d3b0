' Lets the user pick account sets of a financial system, lists each set's responsibility centers
' in a tree, and exports the chosen centers' periods, auxiliary kinds and items, subjects,
' balances and vouchers to files. Account sets come from the lscw.ini file, the master database's
' LSZTXX list, a database scan or an AnyWhere .db file, and every source yields rows with the same
' eight columns in the same order. Selecting a center fills vAcct and mZRCode. LC_Owner then sets
' m_sConn and m_sOwner, and OnLoadPeriod sets m_strYear. fn_TBName and LC_Option build table names
' from those three fields, so they must be set first. An export runs on a background worker:
' GetNode walks the tree, each checked center leaf goes through iniTranPar to the base batch
' routine, and OnMyTranProc reconnects and runs the selected export steps in a fixed order, each
' advancing the shared progress helper.
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports p8Form
Imports System.Data.SqlClient

Public Class frmSHV7


    ''' <summary>
    ''' Form description handed to the base class in OnP8Start. Its database type is rewritten while
    ''' the ini file is parsed, and its MyP8Client runs most export queries once OnMyTranProc gives
    ''' it m_sConn.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm

    '窗体变量定义
    Dim vAcct As DataRow            '帐套
    ''' <summary>
    ''' Progress and worker helper created anew by each OnTranProc. The export steps call Stoped and
    ''' AddStep on it, and WorkProc disposes it when the tree walk ends, whether or not the walk
    ''' failed.
    ''' </summary>
    Dim TranPgr As SysProg.AsyncHelper   '专用进度条
    Dim lPeriodCount As Integer     '业务日期数量
    Dim lDays As Integer            '并发线程数


    '传入参数
    'MDI传入用于条件过滤的参数
    Dim CurYear As Integer = iCurYear          '核算年度
    ''' <summary>
    ''' Initialized from the base values when the form is built, then reloaded in OnMyTranProc
    ''' before each export. OnTranGLBal uses BegPeriod to choose the opening-balance column and both
    ''' bounds for its per-period loop.
    ''' </summary>
    Dim BegPeriod As Integer = iBegPeriod       '开始期间 
    Dim EndPeriod As Integer = iEndPeriod       '结束期间
    ''' <summary>
    ''' Chooses the SQL dialect: Oracle gets || concatenation, to_number and (+) outer joins, every
    ''' other type gets +, convert and *=. It is copied from mFormInfo in OnLoadTree and from the
    ''' selected row's DBType column in OnLoadYear and OnMyTranProc. The P8Client objects built in
    ''' LC_Owner, LC_Option and fn_TBName also take it.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType     '数据库类型
    Dim iExportInfo As System.Collections.ArrayList = mArrExportInfo        '导出类型
    ''' <summary>
    ''' Number of auxiliary columns carried by each subject, balance and voucher row. It is set to
    ''' 17 in OnMyTranProc and OnTranProjectType and passed to the exporter. OnTranGLBal emits this
    ''' many blank columns in its summary row and builds its ORDER BY from it.
    ''' </summary>
    Dim iMaxProjectCount As Integer '最大辅助数量.
    ''' <summary>
    ''' Connection string to the current account-set database, rebuilt by LC_Owner, OnLoadZR and
    ''' OnLoadAcct. fn_TBName, LC_Option and fn_Check all connect with it, so whichever of those
    ''' builders ran last decides which database they see.
    ''' </summary>
    Dim m_sConn As String           '数据库连接字符串
    Dim m_DataConn As String        '帐套数据库所在服务器
    Dim BegDate As String           '开始日期 202007
    Dim EndDate As String           '截止日期 20200709
    Dim m_Curdbname As String
    Dim m_PK_Corp As String = ""
    Dim vProj As Object
    ''' <summary>
    ''' Owner prefix put in front of table names by fn_TBName and LC_Option. LC_Owner clears it and
    ''' refills it only when it is called without an account-set code.
    ''' </summary>
    Dim m_sOwner As String
    ''' <summary>
    ''' Database of the account row being added in OnLoadTree, read by OnLoadZR. OnLoadYear and
    ''' OnMyTranProc declare locals of the same name that hide it.
    ''' </summary>
    Dim sDBName As String
    Dim mLC_Version As Double '软件版本号(V5 V6)
    ''' <summary>
    ''' Year suffix for year-split tables, set by OnLoadPeriod from the selected year. fn_TBName
    ''' appends it and falls back to the bare name when the suffixed table cannot be read. LC_Option
    ''' appends a year only while this field is non-empty.
    ''' </summary>
    Dim m_strYear As String                 '帐套年度
    Dim i_LastYear As Long          '最后年度
    Dim i_FirstYear As Long          '起始年度
    ''' <summary>
    ''' Year-month bounds in yyyyMM form, built in OnMyTranProc. For example, 2020 with periods 3 to
    ''' 5 gives 202003 and 202005. The voucher query compares the first six characters of the
    ''' voucher date against them.
    ''' </summary>
    Dim sBegDate As String          '开始期间
    Dim sEndDate As String          '截止期间
    ''' <summary>
    ''' Code of the selected responsibility center, taken from column 8 of the center row. Balance
    ''' and voucher queries filter on it; where a filter is guarded by a non-empty test, an empty
    ''' code exports every center.
    ''' </summary>
    Dim mZRCode As String           '责任中心编码
    ''' <summary>
    ''' Server used by OnLoadZR, taken from the ServerName column while the tree is built. OnLoadZR
    ''' falls back to the server combo text when it is empty.
    ''' </summary>
    Dim mServer As String           '数据服务器
    ''' <summary>
    ''' True when the center row's ZRMX column converts to a non-zero integer. The voucher query
    ''' then matches the center code exactly instead of by prefix.
    ''' </summary>
    Dim bZRMX As Boolean            '是否只包含当前责任中心

    ''' <summary>
    ''' Calls the base once with Nothing, fills mFormInfo, then calls the base again with the filled
    ''' object. The base therefore sees the supported database types, the Fin export type and the
    ''' ini and .db file patterns that the search and loading methods below rely on.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.AccountFormat_Quarters
        ' Only these four database kinds are offered. SQL Server is the default until
        ' OnLoadAcctFile sets the type from the ini file's DBMS entries.
        mFormInfo.IntArrDataBaseType = New Integer() {
                                                    DBExpand.eDataBaseType.eDB_SQLServer, _
                                                    DBExpand.eDataBaseType.eDB_Oracle, _
                                                    DBExpand.eDataBaseType.eDB_Sybase, _
                                                    DBExpand.eDataBaseType.eDB_AnyWhere}

        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer

        ' Both files are looked up by bare name rather than a stored path; OnAutoSearch later
        ' stores a full path to the ini file.
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "lscw.ini"
        mFormInfo.AcctFileCaption = "软件帐套文件(lscw.ini)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.db"
        mFormInfo.DataFileCaption = "Anywhere数据文件(*.db)"


        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Finds installations by walking HKEY_LOCAL_MACHINE\SOFTWARE two levels deep. A first-level
    ''' key must match the first pattern and a second-level key the second, and the second-level
    ''' key's HOME value must name a folder that holds lscw.ini. Each hit becomes a hashtable with
    ''' sName for display and sPara for the folder, and the hits are returned in enumeration order.
    ''' No hit gives an empty list.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim sColl As New Hashtable
        Dim arrColl As New ArrayList
        Dim i, j, iCount1, iCount2 As Integer
        Dim sHome As String = ""
        Dim arrName1() As String
        Dim arrName2() As String

        arrName1 = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE", "")
        iCount1 = arrName1.Length


        Dim sTmp1 As String
        Dim sTmp2 As String
        For i = 0 To iCount1 - 1
            If arrName1(i).ToString Like "*普安联盟*" Then
                arrName2 = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\" & arrName1(i).ToString, "")
            Else
                ' A non-matching first-level key gets a zero-length array, so the inner loop runs
                ' zero times instead of reusing the previous key's names.
                ReDim arrName2(-1)
            End If

            iCount2 = arrName2.Length
            For j = 0 To iCount2 - 1

                If arrName2(j).ToString Like "*财务管理信息系统*" Then
                    sTmp1 = xFormat(arrName1(i), clsComm.iDataFormat.iString, Nothing, 0)
                    sTmp2 = xFormat(arrName2(j), clsComm.iDataFormat.iString, Nothing, 0)
                    sHome = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\" & sTmp1 & "\" & sTmp2, "HOME", "")
                    sHome = xFormat(sHome, clsComm.iDataFormat.iString, Nothing, 0)
                    If System.IO.File.Exists(sHome & "\lscw.ini") Then
                        sColl = New Hashtable
                        ' The inherited sName is shown when it is set; otherwise the second-level
                        ' key name is shown.
                        sColl.Add("sName", IIf(sName = "", sTmp2, sName))
                        sColl.Add("sPara", sHome)
                        arrColl.Add(sColl)
                    End If
                End If
            Next
        Next

        Return arrColl
    End Function

    ''' <summary>
    ''' Takes a folder, not a file. When the folder holds lscw.ini, the full path becomes the
    ''' account file and is shown in the server box, and True is returned. An empty argument, a
    ''' missing file or any runtime error returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        OnAutoSearch = False

        If StartPara = "" Then Exit Function
        Dim sFile As String
        sFile = StartPara & "\lscw.ini"


        If System.IO.File.Exists(sFile) Then
            mFormInfo.AcctFile = sFile
            OnAutoSearch = True
            cobServer.Text = sFile
        End If

L0:

    End Function


    ''' <summary>
    ''' 装载责任中心信息
    ''' </summary>
    Private Function OnLoadZR() As DataTable

' Returns the centers of the account set named by sDBName, one row per center: code, code|name,
' name and the F_MX flag, sorted by code. An error also shows a message box. The connection is
' built into the shared m_sConn, which later users of m_sConn then see.
On Error GoTo L0
        ' The result starts as an empty table, so the empty-name exit, the empty-result exit and
        ' the error path all return a table rather than Nothing.
        OnLoadZR = New DataTable
        Dim dt As New DataTable
        Dim myclient As New CommLib.P8Client(m_DataBaseType)
        Dim sSQL As String

        If sDBName = "" Then Exit Function
        If mServer = "" Then mServer = cobServer.Text

        '处理连接字符串!
        If bolConWithServer Then
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, sDBName, mServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        ' Column 1 joins code and name with a bar. OnLoadTree shows it as the node text, and
        ' OnLoadTreeItem and iniTranPar take the part after the bar as the company name.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL = "Select F_CODE,F_CODE ||'|'|| F_STMC,F_STMC,F_MX "
        Else
            sSQL = "Select F_CODE,F_CODE +'|'+ F_STMC,F_STMC,F_MX "
        End If
        ' fn_TBName probes the table with the current m_sConn, m_sOwner and m_strYear, so the name
        ' resolves against the connection built just above.
        sSQL = sSQL & " FROM " & fn_TBName("ACZRZX")
        sSQL = sSQL & " order by 1"
        myclient.CommandText = sSQL
        myclient.ConnectionString = m_sConn

        dt = myclient.GetDataTable

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            Exit Function
        End If

        Return dt

L0:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly, "")
    End Function


    ''' <summary>
    ''' Forwards an empty list to the base in place of the supplied database names; the v argument
    ''' is passed on unchanged.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim aa As New ArrayList

        MyBase.OnTranTableProc(aa, v)

    End Sub
    ''' <summary>
    ''' Reads lscw.ini. Every section whose name starts with SQLCA, in any case, is an account set,
    ''' and it becomes a row only when both its ZtName and DBMS keys are non-empty. An empty path
    ''' returns Nothing silently, and a missing file returns Nothing with a message. When no section
    ''' qualifies, a table with no rows is returned and a message is shown.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim sID, dbname, server_name, dbms, tmp As String
        Dim vAcct As Object
        Dim i, iCount As Long
        If sFile = "" Then Exit Function
        If Not System.IO.File.Exists(sFile) Then
            Call MsgBox("配置文件丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        Call CommLib.DBExpand.xReadProFileSectionNames(sFile, vAcct)

        iCount = 0
        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dt.Columns.Add("UID")
        dt.Columns.Add("PWD")
        dt.Columns.Add("DispName")

        For i = LBound(vAcct) To UBound(vAcct)

            If UCase(Strings.Left(vAcct(i), 5)) = "SQLCA" Then
                '帐套编号
                sID = Trim(CommLib.DBExpand.xReadProFile(sFile, vAcct(i), "ZtBh"))
                ' Without a ZtBh key, the number is the section name minus its five-letter prefix;
                ' for example, SQLCA01 gives 01.
                If sID = "" Then
                    sID = vAcct(i)
                    sID = Strings.Right(sID, Len(sID) - 5)
                End If
                '帐套名称
                tmp = Trim(CommLib.DBExpand.xReadProFile(sFile, vAcct(i), "ZtName"))
                tmp = clsComm.xFormat(tmp, clsComm.iDataFormat.iString, Nothing, 0)

                ' DB
                server_name = Trim(CommLib.DBExpand.xReadProFile(sFile, vAcct(i), "ServerName"))
                dbms = Trim(CommLib.DBExpand.xReadProFile(sFile, vAcct(i), "DBMS"))
                dbname = Trim(CommLib.DBExpand.xReadProFile(sFile, vAcct(i), "Database"))

                ' Sections lacking a name or DBMS are skipped without a message and are not
                ' counted.
                If tmp <> "" And dbms <> "" Then
                    Dim row1 As DataRow
                    row1 = dt.NewRow
                    row1.Item("ZtBh") = sID
                    row1.Item("ZtName") = tmp
                    row1.Item("ServerName") = server_name
                    row1.Item("Database") = dbname
                    ' The type comes from the first three letters of DBMS, and any other value is
                    ' treated as AnyWhere. Each row gets that type's default user and password.
                    ' mFormInfo.eDataBaseType is overwritten per row, so after the loop it holds
                    ' the type of the last qualifying section.
                    Select Case UCase(Strings.Left(dbms, 3))
                        Case "SYC"
                            row1.Item("DBType") = DBExpand.eDataBaseType.eDB_Sybase
                            mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Sybase
                            row1.Item("UID") = "sa"
                            row1.Item("PWD") = ""
                        Case "ORA"
                            row1.Item("DBType") = DBExpand.eDataBaseType.eDB_Oracle
                            mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle
                            row1.Item("UID") = "system"
                            row1.Item("PWD") = "manager"
                        Case "MSS"
                            row1.Item("DBType") = DBExpand.eDataBaseType.eDB_SQLServer
                            mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
                            row1.Item("UID") = "sa"
                            row1.Item("PWD") = ""
                        Case Else
                            row1.Item("DBType") = DBExpand.eDataBaseType.eDB_AnyWhere
                            mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere
                            row1.Item("UID") = "dba"
                            row1.Item("PWD") = "sql"
                    End Select
                    '显示名称
                    row1.Item("DispName") = IIf(sID <> "", sID & "|" & tmp, tmp) & _
                                            " (" & xGetDatabaseTypeName(row1.Item("DBType")) & ")"

                    iCount = iCount + 1
                    dt.Rows.Add(row1)
                End If
            End If
        Next

        OnLoadAcctFile = dt
        If iCount = 0 Then Call MsgBox("无可用帐套信息!", MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Builds one account row per database that xSQL_FindDB reports for the table name ACZRZX. The
    ''' database name serves as name, database and display text, and the server and credentials come
    ''' from the form's boxes. Only the first element of the returned list is used, cast to a
    ''' DataTable. When it has no rows, a message is shown and the still-empty table is returned.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim MyCollect As New System.Collections.ArrayList
        Dim dt As New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dt.Columns.Add("UID")
        dt.Columns.Add("PWD")

        dt.Columns.Add("DispName")

        OnLoadAcctMore = dt

        MyCollect = xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "ACZRZX", 0)

        Dim nr As DataRow
        Dim i As Integer
        If CType(MyCollect(0), DataTable).Rows.Count = 0 Then
            Call MsgBox("无可用帐套信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        For i = 0 To CType(MyCollect(0), DataTable).Rows.Count - 1

            nr = dt.NewRow
            nr.Item("ZtBh") = ""
            nr.Item("ZtName") = CType(MyCollect(0), DataTable).Rows(i).Item(0)
            nr.Item("Database") = CType(MyCollect(0), DataTable).Rows(i).Item(0)
            nr.Item("ServerName") = cobServer.Text
            nr.Item("DBType") = m_DataBaseType
            nr.Item("UID") = txtUID.Text
            nr.Item("PWD") = txtPWD.Text
            nr.Item("DispName") = CType(MyCollect(0), DataTable).Rows(i).Item(0)
            dt.Rows.Add(nr)

        Next

        OnLoadAcctMore = dt


    End Function

    ''' <summary>
    ''' Produces a single account row for an AnyWhere data file. The file name without extension is
    ''' the display name, and the full path is the Database column. For any other database type, the
    ''' returned table has the columns but no rows.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable
        OnLoadDataFile = New DataTable

        OnLoadDataFile = Nothing

        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dt.Columns.Add("UID")
        dt.Columns.Add("PWD")
        dt.Columns.Add("DispName")

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            Dim nr As DataRow
            nr = dt.NewRow
            nr.Item("ZtBh") = ""
            nr.Item("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            nr.Item("ServerName") = ""
            nr.Item("Database") = sFile
            nr.Item("DBType") = m_DataBaseType
            nr.Item("UID") = txtUID.Text
            nr.Item("PWD") = txtPWD.Text
            nr.Item("DispName") = CommLib.clsComm.xGetFileNameWOExt(sFile)

            dt.Rows.Add(nr)
        End If

        OnLoadDataFile = dt


    End Function

    ''' <summary>
    ''' Lists the account sets registered in the master database's LSZTXX table, ordered by number.
    ''' The master is the database named system on Oracle and cwmaster on SQL Server and Sybase;
    ''' other types leave the name empty. F_NAME becomes the Database column, and every row takes
    ''' the server and credentials from the form.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        Dim sSQL As String    ' SQL 语句
        Dim DBName As String = ""    ' 数据库名
        Dim ds As New DataTable

        Select Case m_DataBaseType
            Case DBExpand.eDataBaseType.eDB_Oracle
                DBName = "system"
            Case DBExpand.eDataBaseType.eDB_SQLServer
                DBName = "cwmaster"
            Case DBExpand.eDataBaseType.eDB_Sybase
                DBName = "cwmaster"
        End Select


        ' This overwrites the shared m_sConn with the master connection; LC_Owner rebuilds it for
        ' the account database before any year loading or export.
        If bolConWithServer Then
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, DBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, DBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        sSQL = "Select F_ZTBH,F_ZTMC,F_NAME "
        sSQL = sSQL & " from LSZTXX "
        sSQL = sSQL & " order by F_ZTBH"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        ds = mFormInfo.MyP8Client.GetDataTable

        Dim nr As DataRow
        Dim i As Integer

        OnLoadAcct = New DataTable
        OnLoadAcct.TableName = "AcctData"
        OnLoadAcct.Columns.Add("ZtBh")
        OnLoadAcct.Columns.Add("ZtName")
        OnLoadAcct.Columns.Add("Database")
        OnLoadAcct.Columns.Add("ServerName")
        OnLoadAcct.Columns.Add("DBType")
        OnLoadAcct.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        OnLoadAcct.Columns.Add("UID")
        OnLoadAcct.Columns.Add("PWD")
        OnLoadAcct.Columns.Add("DispName")

        For i = 0 To ds.Rows.Count - 1
            ' Rows with a blank account number are dropped.
            If xFormat(ds.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                nr = OnLoadAcct.NewRow

                nr.Item("ZtBh") = xFormat(ds.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                nr.Item("ZtName") = xFormat(ds.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)

                nr.Item("ServerName") = cobServer.Text
                nr.Item("Database") = xFormat(ds.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                nr.Item("DBType") = m_DataBaseType
                nr.Item("UID") = txtUID.Text
                nr.Item("PWD") = txtPWD.Text
                ' Display text here is number|name without the database type name, unlike the ini
                ' loader.
                nr.Item("DispName") = xFormat(ds.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) & "|" & xFormat(ds.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                OnLoadAcct.Rows.Add(nr)
            End If
        Next


    End Function


    ''' <summary>
    ''' Starts an export. After OnCheckInput passes, the transfer controls are disabled, a fresh
    ''' progress helper is wired to WorkProc and CompleteProc, and the worker is started. The method
    ''' returns while the export still runs, and its return value is left at the default False.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If Not OnCheckInput() Then Exit Function

        EnableTranStatus(False)
        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The step total comes from ProgStepManage for this form, and each AddStep call in the
        ' export methods moves one step.
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        ' mFormInfo keeps the same helper, so code working from the form description reports to
        ' the same progress display.
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()

    End Function

    ''' <summary>
    ''' Runs on the worker thread. Any exception from the tree walk becomes its message in e.Result,
    ''' which CompleteProc reads, and the progress display is disposed in every case.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            '导出数据
            GetNode(TVItems)
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the worker ends and re-enables the controls first, so they return even after a
    ''' failure. A non-null result is the error text from WorkProc; it is shown and OnTranBatchOK is
    ''' skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        '显示按钮
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Depth-first walk over a TreeView or TreeNode passed as Object, so Nodes is late-bound. A
    ''' checked node with no children and a DataRow tag is a center leaf and starts one export
    ''' through iniTranPar; every other node is searched recursively. Account nodes carry string
    ''' tags, so a checked account without centers exports nothing. The result is True only when a
    ''' leaf is found directly at this level, because the recursive results are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim s As TreeNode
        For Each s In e.Nodes
            If s.Checked = True AndAlso s.Nodes.Count = 0 AndAlso s.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(s)
            Else
                GetNode(s)
            End If
        Next
    End Function

    '自动化类型，需要通过选择的行来确定筛选条件
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' Copies the leaf's state into the fields the export reads. vAcct is the leaf's
        ' twelve-column row, with account columns 0 to 7 and center columns 8 to 11. mZRCode is
        ' its center code, and bZRMX its ZRMX flag, where any non-zero number means True.
        vAcct = e.Tag
        mZRCode = vAcct(8)
        bZRMX = xFormat(vAcct(11), clsComm.iDataFormat.iInteger, Nothing, 0)

        ' The node text is code|name, so the company name is the text after the first bar; for
        ' example, 0101|Sales gives Sales. Text without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' Each checked center triggers its own base batch run, with the fields above already set
        ' for it.
        MyBase.OnTranBatch()

    End Function
    ''' <summary>
    ''' Rebuilds the tree from scratch: one node per account row, with one child per responsibility
    ''' center. In account mode the source is the ini file; otherwise it is an AnyWhere data file
    ''' or, depending on the load type, the master list or the database scan. A runtime error stops
    ''' loading with a message and leaves the nodes built so far.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        MyBase.OnLoadTree(Nothing)

        Dim dt As DataTable
        Dim strtmp As String = ""

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        dt = Nothing

        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            ' vData is stored as the account file only when it names an existing file; the file
            ' actually read is mFormInfo.AcctFile.
            If System.IO.File.Exists(vData) Then
                mFormInfo.mAcctFile = vData
            End If

            dt = OnLoadAcctFile(mFormInfo.AcctFile)

        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                dt = OnLoadDataFile(vData)
            Else
                ' The load type picks the master list or the database scan; any other load type
                ' leaves dt Nothing, so the tree stays empty.
                If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then  '只加载帐套
                    dt = OnLoadAcct()
                ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
                    dt = OnLoadAcctMore()
                End If

            End If
        End If

        Dim acctnode As TreeNode    '帐套结点
        Dim mNode As TreeNode       '责任中心结点
        Dim i, mycount As Integer
        Dim dtzr As DataTable
        Dim sSYDW As String
        Dim dr As DataRow

        '加载帐套
        If IsNothing(dt) Then Exit Sub
        ' Columns are read by position (2 Database, 3 ServerName, 5 UID, 6 PWD, 7 DispName), so
        ' every loader must keep the same eight-column order.
        For i = 0 To dt.Rows.Count - 1
            ' Reset for each account because OnLoadZR and the fn_TBName calls inside it build
            ' clients with m_DataBaseType.
            m_DataBaseType = mFormInfo.eDataBaseType

            acctnode = New TreeNode()
            ' Account nodes get the display text as a string tag, which is what keeps GetNode and
            ' OnLoadTreeItem from treating them as center leaves.
            acctnode.Text = dt.Rows(i).Item(7)
            acctnode.Tag = dt.Rows(i).Item(7)
            TVItems.Nodes.Add(acctnode)
            sDBName = dt.Rows(i).Item(2)
            mServer = dt.Rows(i).Item(3)
            ' Credentials typed by the user take priority. The row's defaults fill only empty
            ' boxes, and once filled, those values carry over to later accounts.
            If txtUID.Text = "" Then txtUID.Text = dt.Rows(i).Item(5)
            If txtPWD.Text = "" Then txtPWD.Text = dt.Rows(i).Item(6)
            ' OnLoadZR reads the sDBName and mServer values set just above, so these assignments
            ' must stay before the call.
            dtzr = OnLoadZR()
            dtzr.TableName = "AcctData"

            ' An account without centers keeps its node but gets no children.
            If IsNothing(dtzr) OrElse dtzr.Rows.Count = 0 Then Continue For

            For mycount = 0 To dtzr.Rows.Count - 1
                ' The unit-name option is appended in parentheses to each center's name column and
                ' node text when it is non-empty. It is read once per center through the current
                ' m_sConn.
                sSYDW = LC_Option("CW_SYDWMC")
                ' Each center gets its own one-row table, so the DataRow stored in the node's Tag
                ' stays valid on its own.
                Dim mdt As New DataTable
                mdt.TableName = "AcctData"
                mdt.Columns.Add("ZtBh")
                mdt.Columns.Add("ZtName")
                mdt.Columns.Add("Database")
                mdt.Columns.Add("ServerName")
                mdt.Columns.Add("DBType")
                mdt.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
                mdt.Columns.Add("UID")
                mdt.Columns.Add("PWD")
                mdt.Columns.Add("DispName")
                ' The four extra columns hold the center's code, code|name with the unit suffix,
                ' name and F_MX flag, at positions 8 to 11, where iniTranPar and OnLoadTreeItem
                ' read them.
                mdt.Columns.Add("ZRBH")
                mdt.Columns.Add("ZRXS")
                mdt.Columns.Add("ZRMC")
                mdt.Columns.Add("ZRMX")
                dr = mdt.NewRow
                dr(0) = dt.Rows(i).Item(0)
                dr(1) = dt.Rows(i).Item(1)
                dr(2) = dt.Rows(i).Item(2)
                dr(3) = dt.Rows(i).Item(3)
                dr(4) = dt.Rows(i).Item(4)
                dr(5) = dt.Rows(i).Item(5)
                dr(6) = dt.Rows(i).Item(6)
                dr(7) = dt.Rows(i).Item(7)
                dr(8) = xFormat(dtzr.Rows(mycount).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                dr(9) = xFormat(dtzr.Rows(mycount).Item(1), clsComm.iDataFormat.iString, Nothing, 0) & IIf(sSYDW = "", "", "(" & sSYDW & ")")
                dr(10) = xFormat(dtzr.Rows(mycount).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                dr(11) = xFormat(dtzr.Rows(mycount).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                mdt.Rows.Add(dr)
                mNode = New TreeNode
                mNode.Text = dtzr.Rows(mycount).Item(1) & IIf(sSYDW = "", "", "(" & sSYDW & ")")
                ' The DataRow type of this tag is how GetNode and OnLoadTreeItem recognise a
                ' center leaf.
                mNode.Tag = mdt.Rows(0)
                acctnode.Nodes.Add(mNode)
            Next

        Next
        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Only center leaves, those with DataRow tags, change state: the row becomes vAcct, its code
    ''' becomes mZRCode, and the years and periods are reloaded for that account set. Unlike
    ''' iniTranPar, this does not set bZRMX.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0
        MyBase.OnLoadTreeItem(Nothing)
        '加载责任中心
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mZRCode = vAcct(8)
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            ' OnLoadYear connects and fixes the year range before OnLoadPeriod builds the periods
            ' of the chosen year, so this order must be kept.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
L0:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Connects to the selected account set through LC_Owner and derives the selectable year range
    ''' from its option table. The begin year is the first four characters of ZW_CSNDQJ. The end
    ''' year is ZW_KJRQ's year plus one or, when that is zero, ZW_KJND's year. If either is still
    ''' zero, both come from ZW_QSDATE and from ZW_LSCWRQ plus one. For example, ZW_CSNDQJ 201801
    ''' and ZW_KJRQ 20200709 give 2018 to 2021.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        Call MyBase.OnLoadYear(0, 0)
        Dim sDBName As String
        Dim sAcctCode As String
        Dim sServer As String
        Dim sUid, sPwd As String
        ' Columns 0, 2, 3, 4, 5 and 6 are the number, Database, ServerName, DBType, UID and PWD of
        ' the account the center belongs to.
        sDBName = vAcct(0)
        sAcctCode = vAcct(2)
        sServer = vAcct(3)
        m_DataBaseType = vAcct(4)
        sUid = vAcct(5)
        sPwd = vAcct(6)


        ' Defaults apply only while the user box is empty: AnyWhere and Oracle get fixed defaults,
        ' and other types get the row's own credentials.
        If txtUID.Text = "" Then
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                Me.txtUID.Text = "dba"
                Me.txtPWD.Text = "sql"
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                Me.txtUID.Text = "system"
                Me.txtPWD.Text = "manager"
            Else
                Me.txtUID.Text = sUid
                Me.txtPWD.Text = sPwd
            End If
        End If

        ' The arguments are the row's columns 0, 3 and 2 in that order, and LC_Owner takes the
        ' first as the account-set code. A False result leaves the year list as the base call
        ' above left it.
        If LC_Owner(sDBName, sServer, sAcctCode) = False Then Exit Function


        iBegYear = Val(Strings.Left(LC_Option("ZW_CSNDQJ"), 4))
        iEndYear = Val(Strings.Left(LC_Option("ZW_KJRQ"), 4))
        If iEndYear <> 0 Then iEndYear = iEndYear + 1

        If iEndYear = 0 Then iEndYear = Val(Strings.Left(LC_Option("ZW_KJND"), 4))

        If iBegYear = 0 Or iEndYear = 0 Then
            iBegYear = Val(Strings.Left(LC_Option("ZW_QSDATE"), 4))
            iEndYear = Val(Strings.Left(LC_Option("ZW_LSCWRQ"), 4)) + 1
        End If


        ' Kept so that OnLoadPeriod can compare the selected year against i_FirstYear.
        i_LastYear = iEndYear
        i_FirstYear = iBegYear

        MyBase.OnLoadYear(iBegYear, iEndYear)
        Exit Function
L0:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Builds the period list for the year in mFormInfo.iBegYear and records that year in
    ''' m_strYear, which changes the table suffix for every later fn_TBName and LC_Option call.
    ''' Periods run to 16, and only the first year starts at the month in characters 5 and 6 of
    ''' ZW_QSDATE. For example, with first year 2018 and ZW_QSDATE 20180401, 2018 lists 4 to 16 and
    ''' 2019 lists 1 to 16. A zero year returns after the base call without building a list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim arrPeriod1 As New ArrayList
        Dim i As Integer
        Dim iBegPeriod As Long
        Dim iEndPeriod As Long
        i = mFormInfo.iBegYear

        If i = 0 Then Exit Function

        m_strYear = CStr(i)

        If i = i_FirstYear Then
            iBegPeriod = Val(Mid(LC_Option("ZW_QSDATE"), 5, 2))
        End If

        If iBegPeriod = 0 Then iBegPeriod = 1
        ' The local end period always starts at zero, so it is always set to 16. These locals hide
        ' the class fields of the same name, and the arrPeriod argument is not read.
        If iEndPeriod = 0 Then iEndPeriod = 16

        For i = iBegPeriod To iEndPeriod
            arrPeriod1.Add(i)
        Next

        MyBase.OnLoadPeriod(arrPeriod1)
        Exit Function
L0:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    ''' <summary>
    ''' Writes the period file as 16 monthly periods for CurYear, whatever BegPeriod and EndPeriod
    ''' are, then advances one progress step. It returns False when the exporter fails or the run
    ''' was stopped.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean

        Dim sSQL As String
        sSQL = ""
        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 16, 0, CurYear, TranPgr, mFormInfo.MyP8Client) Then Exit Function

        If TranPgr.Stoped() Then Exit Function
        TranPgr.AddStep()


        OnTranPeriod = True

    End Function

    ''' <summary>
    ''' Exports the auxiliary kind list as code and name, ordered by code: six fixed kinds, the
    ''' enabled custom categories from LSZDFZLB, and ZX.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        On Error Resume Next
        Dim sSQL As String
        sSQL = ""
        OnTranProjectType = False

        ' There are 17 project slots: six fixed kinds, ten custom flags F_ZF01 to F_ZF10, and
        ' 'ZX'. The subject, balance and voucher exports pass this value on. OnMyTranProc also
        ' sets it, for when this step is not run.
        iMaxProjectCount = 17

        ' SELECT DISTINCT of constants returns one row when the master table has any rows and none
        ' when it is empty, so a fixed kind is listed only if it has items.
        sSQL = "SELECT distinct 'DW'"
        sSQL = sSQL & ",'往来单位'"
        sSQL = sSQL & " FROM " & fn_TBName("LSWLDW")
        '个人
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " SELECT distinct 'GR'"
        sSQL = sSQL & ",'个人核算'"
        sSQL = sSQL & " FROM " & fn_TBName("LSZGZD")
        '现金流量
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " SELECT distinct 'XJ'"
        sSQL = sSQL & ",'现金流量'"
        sSQL = sSQL & " FROM " & fn_TBName("ACXJLL")
        '成本中心
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " SELECT distinct 'CB'"
        sSQL = sSQL & ",'成本中心'"
        sSQL = sSQL & " FROM " & fn_TBName("ACCBZX")
        '产品核算
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " SELECT distinct 'CP'"
        sSQL = sSQL & ",'产品核算'"
        sSQL = sSQL & " FROM " & fn_TBName("LSCPZD")
        '部门核算
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " SELECT distinct 'BM'"
        sSQL = sSQL & ",'部门核算'"
        sSQL = sSQL & " FROM " & fn_TBName("ACBMZD")
        '自定义辅助
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        ' Custom categories use their own number and name and are limited to enabled ones (F_SYZT
        ' = '1'). The same filter in OnTranProject decides which item tables are exported.
        sSQL = sSQL & " SELECT F_LBBH,F_LBMC"
        sSQL = sSQL & " FROM " & fn_TBName("LSZDFZLB")
        sSQL = sSQL & " Where F_SYZT='1' "
        '专项核算
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        ' 'ZX' is tested against LSHSZD, so it appears only when that table has rows.
        sSQL = sSQL & " SELECT distinct 'ZX'"
        sSQL = sSQL & ",'专项核算'"
        sSQL = sSQL & " FROM " & fn_TBName("LSHSZD")

        sSQL = sSQL & " Order by 1"

        ' These two lookup files pass 1 where the subject, balance and voucher exports pass
        ' iMaxProjectCount.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped() Then Exit Function
        TranPgr.AddStep()


        OnTranProjectType = True
    End Function

    '导出项目辅助核算.
    Private Function OnTranProject() As Boolean
        ' Exports every auxiliary item as kind, code, name, an empty column and two '1' columns,
        ' ordered by kind and code. The enabled custom categories are read first so that one union
        ' branch per category can be added.
        On Error Resume Next

        Dim sSQL As String
        Dim i As Integer
        sSQL = ""
        OnTranProject = False

        sSQL = ""
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            ' Column 2 is each category's item table name, LSZFXM followed by its number. For
            ' example, category 03 gives LSZFXM03, which fn_TBName later resolves with the owner
            ' and year.
            sSQL = sSQL & " SELECT F_LBBH ,'LSZFXM'||F_LBBH"
        Else
            sSQL = sSQL & " SELECT F_LBBH,'LSZFXM'+F_LBBH"
        End If
        sSQL = sSQL & ",F_LBMC"
        sSQL = sSQL & " FROM " & fn_TBName("LSZDFZLB")
        sSQL = sSQL & " Where F_SYZT='1' "
        mFormInfo.MyP8Client.CommandText = sSQL
        ' Declared as Object, so Rows and Item below are late-bound; if it stays Nothing, no
        ' custom branches are added.
        Dim dt As Object = mFormInfo.MyP8Client.GetDataTable

        sSQL = ""
        '客商
        sSQL = "SELECT distinct 'DW'"
        sSQL = sSQL & ",F_DWBH,F_DWMC,'','1','1'"
        sSQL = sSQL & " FROM " & fn_TBName("LSWLDW")
        '个人
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " SELECT distinct 'GR'"
        sSQL = sSQL & ",F_ZGBH,F_NAME,'','1','1'"
        sSQL = sSQL & " FROM " & fn_TBName("LSZGZD")
        sSQL = sSQL & " Where F_SYZT='1'"
        '现金流量
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " SELECT distinct 'XJ'"
        sSQL = sSQL & ",F_XJBH,F_XJMC,'','1','1'"
        sSQL = sSQL & " FROM " & fn_TBName("ACXJLL")
        '成本中心
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " SELECT distinct 'CB'"
        sSQL = sSQL & ",F_CBBH,F_CBMC,'','1','1'"
        sSQL = sSQL & " FROM " & fn_TBName("ACCBZX")
        '产品核算
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " SELECT distinct 'CP'"
        sSQL = sSQL & ",F_CPBH,F_CPMC,'','1','1'"
        sSQL = sSQL & " FROM " & fn_TBName("LSCPZD")
        '部门核算
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " SELECT distinct 'BM'"
        sSQL = sSQL & ",F_BMBH,F_BMMC,'','1','1'"
        sSQL = sSQL & " FROM " & fn_TBName("ACBMZD")
        '自定义辅助
        If Not IsNothing(dt) Then
            If dt.Rows.Count = 0 Then

            Else
                For i = 0 To dt.Rows.Count - 1
                    sSQL = sSQL & vbNewLine & " union all " & vbNewLine
                    sSQL = sSQL & " SELECT distinct '" & dt.rows(i).Item(0) & "'"
                    sSQL = sSQL & ", F_ZFBH "
                    sSQL = sSQL & ", F_ZFMC"
                    sSQL = sSQL & ",''"
                    sSQL = sSQL & ",'1'"
                    sSQL = sSQL & ",'1'"
                    ' Each branch uses the category number as its kind, so custom items sort among
                    ' the fixed kinds by that number.
                    sSQL = sSQL & " FROM  " & fn_TBName(dt.rows(i).Item(1), "")
                Next
            End If
        End If

        '专项核算
        sSQL = sSQL & vbNewLine & " union all " & vbNewLine
        sSQL = sSQL & " SELECT distinct 'ZX'"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            ' Special items are keyed by category plus item number and named with the category
            ' name, a dash and the item name. The left join keeps items whose category has no row
            ' in LSHSFL.
            sSQL = sSQL & ",a.F_HSLB || a.F_HSBH"
            sSQL = sSQL & ",b.F_FLMC || '-' || a.F_HSMC,'','1','1'"
        Else
            sSQL = sSQL & ",a.F_HSLB + a.F_HSBH"
            sSQL = sSQL & ",b.F_FLMC + '-' + a.F_HSMC,'','1','1'"
        End If

        sSQL = sSQL & " FROM " & fn_TBName("LSHSZD", "a")
        sSQL = sSQL & " Left join " & fn_TBName("LSHSFL", "b")
        sSQL = sSQL & " on a.F_HSLB=b.F_HSLB "
        sSQL = sSQL & " where  a.F_SYZT='1'"

        sSQL = sSQL & vbNewLine & " order by 1,2 "
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped() Then Exit Function
        TranPgr.AddStep()

        OnTranProject = True

    End Function

    ''' <summary>
    ''' Exports one row per subject of LSKMXX, ordered by code. Each row holds the code, name,
    ''' attribute, a balance direction, the number of auxiliary columns in use, sixteen kind columns
    ''' and a trailing ZX.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        On Error Resume Next

        Dim sSQL As String
        Dim i As Integer
        Dim dt As New DataTable

        sSQL = ""
        OnTranAccount = False

        sSQL = " SELECT distinct F_KMBH"
        sSQL = sSQL & ",F_KMMC"
        sSQL = sSQL & ",F_KMSX"

        ' The direction is 1 when this center's opening balances (F_SNJZ) over the subject and
        ' every code starting with it sum above zero, and -1 otherwise, including a zero or null
        ' sum. The subquery names the outer table by the string fn_TBName returns, which matches
        ' the FROM clause because both calls resolve the same way.
        sSQL = sSQL & " ,case when (SELECT sum(F_SNJZ) from " & fn_TBName("ACKMJE")
        sSQL = sSQL & "  where F_CODE='" & fn_SQLValue(mZRCode) & "' "
        sSQL = sSQL & " and (F_KMBH=" & fn_TBName("LSKMXX") & ".F_KMBH "
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL = sSQL & " or F_KMBH like " & fn_TBName("LSKMXX") & ".F_KMBH || '%') )>0 then 1 else -1 end "
        Else
            sSQL = sSQL & " or F_KMBH like " & fn_TBName("LSKMXX") & ".F_KMBH + '%') )>0 then 1 else -1 end "
        End If


        ' The count adds the sixteen 0/1 flags plus one for the ZX column that every row carries;
        ' for example, a subject with only F_DW and F_BMHS set gives 3. The flags are converted to
        ' integers so they add instead of concatenating.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL = sSQL & ", to_number(F_DW)"
            sSQL = sSQL & "+  to_number(F_GR)"
            sSQL = sSQL & "+  to_number(F_XJLL)"
            sSQL = sSQL & "+  to_number(F_CBZX)"
            sSQL = sSQL & "+  to_number(F_CPHS)"
            sSQL = sSQL & "+  to_number(F_BMHS)"
            sSQL = sSQL & "+ to_number(F_ZF01)"
            sSQL = sSQL & "+ to_number(F_ZF02)"
            sSQL = sSQL & "+ to_number(F_ZF03)"
            sSQL = sSQL & "+ to_number(F_ZF04)"
            sSQL = sSQL & "+ to_number(F_ZF05)"
            sSQL = sSQL & "+ to_number(F_ZF06)"
            sSQL = sSQL & "+ to_number(F_ZF07)"
            sSQL = sSQL & "+ to_number(F_ZF08)"
            sSQL = sSQL & "+ to_number(F_ZF09)"
            sSQL = sSQL & "+ to_number(F_ZF10)"
        Else
            sSQL = sSQL & ", convert(int, F_DW)"
            sSQL = sSQL & "+  convert(int, F_GR)"
            sSQL = sSQL & "+  convert(int, F_XJLL)"
            sSQL = sSQL & "+  convert(int, F_CBZX)"
            sSQL = sSQL & "+  convert(int, F_CPHS)"
            sSQL = sSQL & "+  convert(int, F_BMHS)"
            sSQL = sSQL & "+ convert(int, F_ZF01)"
            sSQL = sSQL & "+ convert(int, F_ZF02)"
            sSQL = sSQL & "+ convert(int, F_ZF03)"
            sSQL = sSQL & "+ convert(int, F_ZF04)"
            sSQL = sSQL & "+ convert(int, F_ZF05)"
            sSQL = sSQL & "+ convert(int, F_ZF06)"
            sSQL = sSQL & "+ convert(int, F_ZF07)"
            sSQL = sSQL & "+ convert(int, F_ZF08)"
            sSQL = sSQL & "+ convert(int, F_ZF09)"
            sSQL = sSQL & "+ convert(int, F_ZF10)"
        End If

        '个数
        sSQL = sSQL & "+ 1 "

        '科目辅助
        sSQL = sSQL & ",case when F_DW=1 then 'DW' else '' end "
        sSQL = sSQL & ",case when F_GR=1 then 'GR' else '' end "
        sSQL = sSQL & ",case when F_XJLL=1 then 'XJ' else '' end "
        sSQL = sSQL & ",case when F_CBZX=1 then 'CB' else '' end "
        sSQL = sSQL & ",case when F_CPHS=1 then 'CP' else '' end "
        sSQL = sSQL & ",case when F_BMHS=1 then 'BM' else '' end "

        sSQL = sSQL & ",case when F_ZF01=1 then '01' else '' end "
        sSQL = sSQL & ",case when F_ZF02=1 then '02' else '' end "
        sSQL = sSQL & ",case when F_ZF03=1 then '03' else '' end "
        sSQL = sSQL & ",case when F_ZF04=1 then '04' else '' end "
        sSQL = sSQL & ",case when F_ZF05=1 then '05' else '' end "
        sSQL = sSQL & ",case when F_ZF06=1 then '06' else '' end "
        sSQL = sSQL & ",case when F_ZF07=1 then '07' else '' end "
        sSQL = sSQL & ",case when F_ZF08=1 then '08' else '' end "
        sSQL = sSQL & ",case when F_ZF09=1 then '09' else '' end "
        sSQL = sSQL & ",case when F_ZF10=1 then '10' else '' end "

        sSQL = sSQL & ", 'ZX'"

        sSQL = sSQL & " FROM  " & fn_TBName("LSKMXX")
        sSQL = sSQL & " Order by 1"


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped() Then Exit Function
        TranPgr.AddStep()


        OnTranAccount = True

    End Function

    ''' <summary>
    ''' Exports subject balances as of the start of BegPeriod. When clsFormExpand.OnIsZZGLBal
    ''' approves the form, the exporter is called once per period with an empty query. Otherwise,
    ''' one union query yields a summary row per subject plus detail rows per auxiliary item, each
    ''' tagged with a row kind from 1 to 9.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        On Error Resume Next

        Dim sSQL As String
        Dim i As Integer
        Dim sJE As String
        Dim sSL As String
        Dim sYJE1 As String
        Dim sYSL As String

        sSQL = ""
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSQL = ""

                ' The first period starts a new file and every later period appends to it.
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then Exit Function
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, True, 1, "") Then Exit Function
                End If

            Next

            If TranPgr.Stoped() Then Exit Function
            TranPgr.AddStep()
        Else

            '总帐余额
            If BegPeriod = 1 Then
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sJE = "sum(to_number(a.F_SNJZ))"
                Else
                    sJE = "sum(a.F_SNJZ)"
                End If
            Else
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sJE = "sum(to_number(a.F_YE" & Format(BegPeriod - 1, "00") & "))"
                Else
                    sJE = "sum(a.F_YE" & Format(BegPeriod - 1, "00") & ")"
                End If
            End If
            sJE = sJE


            '数量
            If BegPeriod = 1 Then
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sSL = "sum(to_number(s.F_SNSL)) "
                Else
                    sSL = "sum(s.F_SNSL) "
                End If
            Else
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sSL = "sum(to_number(s.F_SL" & Format(BegPeriod - 1, "00") & "))"
                Else
                    sSL = "sum(s.F_SL" & Format(BegPeriod - 1, "00") & ")"
                End If
            End If
            sSL = sSL

            '余额
            If BegPeriod = 1 Then
                ' The summary row uses the absolute value of the summed balance, while detail rows
                ' keep the sign. These forms are unqualified because they run in subqueries over a
                ' single table.
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sYJE1 = "abs(sum(to_number(F_SNJZ)))"
                Else
                    sYJE1 = "abs(sum(F_SNJZ))"
                End If
            Else
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sYJE1 = "abs(sum(to_number(F_YE" & Format(BegPeriod - 1, "00") & ")))"
                Else
                    sYJE1 = "abs(sum(F_YE" & Format(BegPeriod - 1, "00") & "))"
                End If
            End If
            sYJE1 = sYJE1

            '数量
            If BegPeriod = 1 Then
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sYSL = "sum(to_number(F_SNSL)) "
                Else
                    sYSL = "sum(F_SNSL) "
                End If
            Else
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sYSL = "sum(to_number(F_SL" & Format(BegPeriod - 1, "00") & "))"
                Else
                    sYSL = "sum(F_SL" & Format(BegPeriod - 1, "00") & ")"
                End If
            End If
            sYSL = sYSL


            '第一行
            sSQL = " SELECT F_KMBH "
            '项目
            For i = 1 To iMaxProjectCount
                sSQL = sSQL & ",''"
            Next
            '科目余额
            sSQL = sSQL & ",(SELECT " & sYJE1 & " from " & fn_TBName("ACKMJE")
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then

                sSQL = sSQL & " where F_CODE='" & fn_SQLValue(mZRCode) & "' and (F_KMBH like " & fn_TBName("LSKMXX") & ".F_KMBH || '%' or F_KMBH= " & fn_TBName("LSKMXX") & ".F_KMBH))"
            Else

                sSQL = sSQL & " where F_CODE='" & fn_SQLValue(mZRCode) & "' and (F_KMBH like " & fn_TBName("LSKMXX") & ".F_KMBH +'%' or F_KMBH= " & fn_TBName("LSKMXX") & ".F_KMBH))"
            End If
            sSQL = sSQL & ",(SELECT  " & sYSL & "  from " & fn_TBName("ACKMSL")
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then

                sSQL = sSQL & " where F_CODE='" & fn_SQLValue(mZRCode) & "' and (F_KMBH like " & fn_TBName("LSKMXX") & ".F_KMBH || '%' or F_KMBH= " & fn_TBName("LSKMXX") & ".F_KMBH))"
            Else

                sSQL = sSQL & " where F_CODE='" & fn_SQLValue(mZRCode) & "' and (F_KMBH like " & fn_TBName("LSKMXX") & ".F_KMBH +'%' or F_KMBH= " & fn_TBName("LSKMXX") & ".F_KMBH))"
            End If

            '科目余额
            sSQL = sSQL & " ,1 FROM  " & fn_TBName("LSKMXX")
            sSQL = sSQL & " group by F_KMBH "


            '第二行科目+往来单位
            sSQL = sSQL & vbNewLine & " UNION ALL "
            sSQL = sSQL & " SELECT a.F_KMBH "
            '项目
            sSQL = sSQL & ",a.F_DWBH"
            sSQL = sSQL & ",a.F_ZGBH"
            sSQL = sSQL & ",a.F_XJBH"
            sSQL = sSQL & ",a.F_CBBH"
            sSQL = sSQL & ",a.F_CPBH"
            sSQL = sSQL & ",a.F_BMBH"

            '自定义辅助
            sSQL = sSQL & ",a.F_ZF01"
            sSQL = sSQL & ",a.F_ZF02"
            sSQL = sSQL & ",a.F_ZF03"
            sSQL = sSQL & ",a.F_ZF04"
            sSQL = sSQL & ",a.F_ZF05"
            sSQL = sSQL & ",a.F_ZF06"
            sSQL = sSQL & ",a.F_ZF07"
            sSQL = sSQL & ",a.F_ZF08"
            sSQL = sSQL & ",a.F_ZF09"
            sSQL = sSQL & ",a.F_ZF10"
            '专项核算
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL = sSQL & ",a.F_HSLB || a.F_HSBH"
            Else
                sSQL = sSQL & ",a.F_HSLB + a.F_HSBH"
            End If
            '科目余额
            sSQL = sSQL & "," & sJE

            sSQL = sSQL & ", 0 "
            sSQL = sSQL & " ,2 From " & fn_TBName("ACFZJE", "a")
            sSQL = sSQL & ", " & fn_TBName("LSKMXX", "k")

            sSQL = sSQL & " where a.F_KMBH = k.F_KMBH"
            sSQL = sSQL & " and k.F_CROS ='1'"


            ' Detail rows filter by center only when one is set; an empty code exports all
            ' centers.
            If mZRCode <> "" Then
                sSQL = sSQL & " and a.F_CODE = '" & fn_SQLValue(mZRCode) & "'"
            End If

            sSQL = sSQL & " group by "
            sSQL = sSQL & " a.F_KMBH "

            '项目
            sSQL = sSQL & ",a.F_DWBH"
            sSQL = sSQL & ",a.F_ZGBH"
            sSQL = sSQL & ",a.F_XJBH"
            sSQL = sSQL & ",a.F_CBBH"
            sSQL = sSQL & ",a.F_CPBH"
            sSQL = sSQL & ",a.F_BMBH"
            '自定义辅助
            sSQL = sSQL & ",a.F_ZF01"
            sSQL = sSQL & ",a.F_ZF02"
            sSQL = sSQL & ",a.F_ZF03"
            sSQL = sSQL & ",a.F_ZF04"
            sSQL = sSQL & ",a.F_ZF05"
            sSQL = sSQL & ",a.F_ZF06"
            sSQL = sSQL & ",a.F_ZF07"
            sSQL = sSQL & ",a.F_ZF08"
            sSQL = sSQL & ",a.F_ZF09"
            sSQL = sSQL & ",a.F_ZF10"
            '专项核算
            sSQL = sSQL & ",a.F_HSLB,a.F_HSBH"


            '第三行科目+往来单位+数量
            sSQL = sSQL & vbNewLine & " UNION ALL "
            sSQL = sSQL & " SELECT a.F_KMBH "
            '项目
            sSQL = sSQL & ",a.F_DWBH"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            '自定义辅助
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            '专项核算
            sSQL = sSQL & ",''"
            '科目余额+数量
            sSQL = sSQL & "," & sJE
            sSQL = sSQL & "," & sSL

            ' Row kind 3 is for subjects with F_DW = 1. It pairs amounts in ACWLJE with quantities
            ' in ACWLSL on center, subject and unit code.
            sSQL = sSQL & " ,3 From " & fn_TBName("ACWLJE", "a")
            sSQL = sSQL & ", " & fn_TBName("ACWLSL", "s")
            sSQL = sSQL & ", " & fn_TBName("LSKMXX", "k")
            sSQL = sSQL & " where a.F_KMBH = k.F_KMBH"
            sSQL = sSQL & " and k.F_CROS ='0'"
            sSQL = sSQL & " and k.F_DW =1"


            If mZRCode <> "" Then
                sSQL = sSQL & " and a.F_CODE = '" & fn_SQLValue(mZRCode) & "'"
            End If

            ' Quantities come through an outer join, so an amount row without a quantity row is
            ' still exported. Oracle uses (+) and the other dialects use *=.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL = sSQL & " and a.F_CODE = s.F_CODE(+)"
                sSQL = sSQL & " and a.F_KMBH = s.F_KMBH(+)"
                sSQL = sSQL & " and a.F_DWBH = s.F_DWBH(+)"
            Else
                sSQL = sSQL & " and a.F_CODE *= s.F_CODE"
                sSQL = sSQL & " and a.F_KMBH *= s.F_KMBH"
                sSQL = sSQL & " and a.F_DWBH *= s.F_DWBH"
            End If

            sSQL = sSQL & " group by a.F_KMBH,a.F_DWBH "


            '第四行科目+个人
            sSQL = sSQL & vbNewLine & " UNION ALL "
            sSQL = sSQL & " SELECT a.F_KMBH "
            '项目
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",a.F_ZGBH"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            '自定义辅助
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            '专项核算
            sSQL = sSQL & ",''"
            '科目余额+数量
            sSQL = sSQL & "," & sJE
            sSQL = sSQL & "," & 0

            sSQL = sSQL & " ,4 From " & fn_TBName("ACZGJE", "a")

            sSQL = sSQL & ", " & fn_TBName("LSKMXX", "k")
            sSQL = sSQL & " where a.F_KMBH = k.F_KMBH"
            sSQL = sSQL & " and k.F_CROS ='0'"
            ' The personal row always applies a prefix match, so an empty center code matches
            ' every center and 01 also matches 0101.
            sSQL = sSQL & " and k.F_GR =1" & " and a.F_CODE like '" & fn_SQLValue(mZRCode) & "%'"

            sSQL = sSQL & " group by a.F_KMBH,a.F_ZGBH "

            '第五行科目+现金流量+数量
            sSQL = sSQL & vbNewLine & " UNION ALL "
            sSQL = sSQL & " SELECT a.F_KMBH "
            '项目
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",a.F_XJBH"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            '自定义辅助
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            '专项核算
            sSQL = sSQL & ",''"
            '科目余额
            sSQL = sSQL & "," & sJE
            ' Cash-flow rows have no quantity table and export 0.
            sSQL = sSQL & "," & 0

            sSQL = sSQL & " ,5 From " & fn_TBName("ACXJJE", "a")

            sSQL = sSQL & ", " & fn_TBName("LSKMXX", "k")
            sSQL = sSQL & " where a.F_KMBH = k.F_KMBH"
            sSQL = sSQL & " and k.F_CROS ='0'"
            sSQL = sSQL & " and k.F_XJLL =1"

            If mZRCode <> "" Then
                sSQL = sSQL & " and a.F_CODE = '" & fn_SQLValue(mZRCode) & "'"
            End If

            sSQL = sSQL & " group by a.F_KMBH,a.F_XJBH "


            '第4行科目+成本中心+数量
            sSQL = sSQL & vbNewLine & " UNION ALL "
            sSQL = sSQL & " SELECT a.F_KMBH "
            '项目
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",a.F_CBBH"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            '自定义辅助
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            '专项核算
            sSQL = sSQL & ",''"
            '科目余额+数量
            sSQL = sSQL & "," & sJE
            sSQL = sSQL & "," & sSL

            sSQL = sSQL & " ,6 From " & fn_TBName("ACCBJE", "a")
            sSQL = sSQL & ", " & fn_TBName("ACCBSL", "s")
            sSQL = sSQL & ", " & fn_TBName("LSKMXX", "k")
            sSQL = sSQL & " where a.F_KMBH = k.F_KMBH"
            sSQL = sSQL & " and k.F_CROS ='0'"
            sSQL = sSQL & " and k.F_CBZX =1"
            If mZRCode <> "" Then
                sSQL = sSQL & " and a.F_CODE = '" & fn_SQLValue(mZRCode) & "'"
            End If
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL = sSQL & " and a.F_CODE = s.F_CODE(+)"
                sSQL = sSQL & " and a.F_KMBH = s.F_KMBH(+)"
                sSQL = sSQL & " and a.F_CBBH = s.F_CBBH(+)"
            Else
                sSQL = sSQL & " and a.F_CODE *= s.F_CODE"
                sSQL = sSQL & " and a.F_KMBH *= s.F_KMBH"
                sSQL = sSQL & " and a.F_CBBH *= s.F_CBBH"
            End If
            sSQL = sSQL & " group by a.F_KMBH,a.F_CBBH "

            '第5行科目+产品核算+数量
            sSQL = sSQL & vbNewLine & " UNION ALL "
            sSQL = sSQL & " SELECT a.F_KMBH "
            '项目
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",a.F_CPBH"
            sSQL = sSQL & ",''"
            '自定义辅助
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            '专项核算
            sSQL = sSQL & ",''"
            '科目余额+数量
            sSQL = sSQL & "," & sJE
            sSQL = sSQL & "," & sSL

            sSQL = sSQL & " ,7 From " & fn_TBName("ACCPJE", "a")
            sSQL = sSQL & ", " & fn_TBName("ACCPSL", "s")
            sSQL = sSQL & ", " & fn_TBName("LSKMXX", "k")
            sSQL = sSQL & " where a.F_KMBH = k.F_KMBH"
            sSQL = sSQL & " and k.F_CROS ='0'"
            sSQL = sSQL & " and k.F_CPHS =1"
            If mZRCode <> "" Then
                sSQL = sSQL & " and a.F_CODE = '" & fn_SQLValue(mZRCode) & "'"
            End If
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL = sSQL & " and a.F_CODE = s.F_CODE(+)"
                sSQL = sSQL & " and a.F_KMBH = s.F_KMBH(+)"
                sSQL = sSQL & " and a.F_CPBH = s.F_CPBH(+)"
            Else
                sSQL = sSQL & " and a.F_CODE *= s.F_CODE"
                sSQL = sSQL & " and a.F_KMBH *= s.F_KMBH"
                sSQL = sSQL & " and a.F_CPBH *= s.F_CPBH"
            End If
            sSQL = sSQL & " group by a.F_KMBH,a.F_CPBH "

            '第6行科目+部门+数量
            sSQL = sSQL & vbNewLine & " UNION ALL "
            sSQL = sSQL & " SELECT a.F_KMBH "
            '项目
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",a.F_BMBH"
            '自定义辅助
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            '专项核算
            sSQL = sSQL & ",''"
            '科目余额+数量
            sSQL = sSQL & "," & sJE
            sSQL = sSQL & "," & sSL

            sSQL = sSQL & " ,8 From " & fn_TBName("ACBMJE", "a")
            sSQL = sSQL & ", " & fn_TBName("ACBMSL", "s")
            sSQL = sSQL & ", " & fn_TBName("LSKMXX", "k")
            sSQL = sSQL & " where a.F_KMBH = k.F_KMBH"
            sSQL = sSQL & " and k.F_CROS ='0'"
            sSQL = sSQL & " and k.F_BMHS =1"
            ' Department quantities are joined only on subject and department, not on center code.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL = sSQL & " and a.F_KMBH = s.F_KMBH(+)"
                sSQL = sSQL & " and a.F_BMBH = s.F_BMBH(+)"
            Else
                sSQL = sSQL & " and a.F_KMBH *= s.F_KMBH"
                sSQL = sSQL & " and a.F_BMBH *= s.F_BMBH"
            End If

            ' Department rows are filtered through the department master instead: only departments
            ' whose center code starts with mZRCode are kept.
            If mZRCode <> "" Then
                sSQL = sSQL & " and a.F_BMBH in ("
                sSQL = sSQL & " select F_BMBH "
                sSQL = sSQL & " from " & fn_TBName("ACBMZD")
                sSQL = sSQL & " where F_CODE like '" & fn_SQLValue(mZRCode) & "%'"
                sSQL = sSQL & " )"
            End If

            sSQL = sSQL & " group by a.F_KMBH,a.F_BMBH "

            '第7行科目+专项+数量
            sSQL = sSQL & vbNewLine & " UNION ALL "
            sSQL = sSQL & " SELECT a.F_KMBH "
            '项目
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            '自定义辅助
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL = sSQL & ",a.F_HSLB || a.F_HSBH"
            Else
                sSQL = sSQL & ",a.F_HSLB + a.F_HSBH"
            End If
            sSQL = sSQL & "," & sJE
            sSQL = sSQL & "," & sSL

            sSQL = sSQL & " ,9 From " & fn_TBName("ACHSJE", "a")
            sSQL = sSQL & ", " & fn_TBName("ACHSSL", "s")
            sSQL = sSQL & ", " & fn_TBName("LSKMXX", "k")
            sSQL = sSQL & " where a.F_KMBH = k.F_KMBH"
            sSQL = sSQL & " and k.F_CROS ='0'"

            If mZRCode <> "" Then
                sSQL = sSQL & " and a.F_CODE = '" & fn_SQLValue(mZRCode) & "'"
            End If

            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL = sSQL & " and a.F_CODE = s.F_CODE(+)"
                sSQL = sSQL & " and a.F_KMBH = s.F_KMBH(+)"
                sSQL = sSQL & " and a.F_HSBH = s.F_HSBH(+)"
            Else
                sSQL = sSQL & " and a.F_CODE *= s.F_CODE"
                sSQL = sSQL & " and a.F_KMBH *= s.F_KMBH"
                sSQL = sSQL & " and a.F_HSBH *= s.F_HSBH"
            End If
            sSQL = sSQL & " group by a.F_KMBH,a.F_HSLB,a.F_HSBH "

            ' The sort is by subject, then the 17 project columns at positions 2 to 18, then the
            ' row kind at position 21, after the balance at 19 and quantity at 20. With 17
            ' projects the clause reads 1,2,...,18,21; the fixed 21 assumes iMaxProjectCount is
            ' 17.
            sSQL = sSQL & " order by 1"
            For i = 1 To iMaxProjectCount
                sSQL = sSQL & "," & (i + 1)
            Next
            sSQL = sSQL & ",21"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then Exit Function
            If TranPgr.Stoped() Then Exit Function
            TranPgr.AddStep()

        End If

        OnTranGLBal = True

    End Function
    ''' <summary>
    ''' Appends the text under a balance header and a blank line to a log file at a fixed path, in
    ''' the system's default encoding. On Error Resume Next makes any write failure silent.
    ''' </summary>
    Private Sub OnOutputSQLInfo(ByVal sText As String)
        On Error Resume Next
        Dim sBills As System.IO.StreamWriter
        sBills = New System.IO.StreamWriter("c:\SQLInfo.log", True, System.Text.Encoding.Default)
        sBills.WriteLine("[科目余额]")
        sBills.WriteLine(sText)
        sBills.WriteLine("")
        sBills.Flush()
        sBills.Close()
        sBills.Dispose()

    End Sub

    ''' <summary>
    ''' Exports this center's voucher entries for CurYear between sBegDate and sEndDate, one row per
    ''' entry and auxiliary row. The columns are a blank, the date as yyyy-mm-dd, the month, the
    ''' voucher type name, voucher number, F_FDZS, subject, the 17 auxiliary codes, F_JY, amounts
    ''' and quantities split by direction, and F_SHXM.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        On Error Resume Next

        Dim sSQL, tmp As String
        sSQL = ""
        OnTranGLVoucher = False
        sSQL = "SELECT ''"

        ' When LSPZK1 has an F_VDATE column, it supplies the exported date, a join key and the
        ' year and period filter; otherwise F_DATE does. fn_Check queries the database again at
        ' each of these uses.
        If fn_Check(fn_TBName("LSPZK1"), "F_VDATE") Then
            sSQL = sSQL & "," & LC_Date("p.F_VDATE")
        Else
            sSQL = sSQL & "," & LC_Date("p.F_DATE")
        End If

        ' The month always comes from characters 5 and 6 of F_DATE, even when the exported date
        ' comes from F_VDATE.
        sSQL = sSQL & "," & xSQL_SubString(m_DataBaseType, "p.F_DATE", 5, 2)

        '凭证名称
        sSQL = sSQL & ",(select F_PZMC"
        sSQL = sSQL & " from " & fn_TBName("LSPZBH")
        sSQL = sSQL & " where ( " & xSQL_SubString(m_DataBaseType, "F_DATE", 1, 6) & " = " & xSQL_SubString(m_DataBaseType, "p.F_DATE", 1, 6) & ")"

        sSQL = sSQL & " And F_PZLX = " & "p.F_PZLX "
        sSQL = sSQL & ") "

        sSQL = sSQL & "," & "p.F_PZBH"
        sSQL = sSQL & "," & "p.F_FDZS"
        sSQL = sSQL & "," & "p.F_KMBH"
        sSQL = sSQL & "," & "h.F_DW_BH"
        sSQL = sSQL & "," & "h.F_ZG_BH"
        sSQL = sSQL & "," & "h.F_XJBH"
        sSQL = sSQL & "," & "h.F_CBBH"
        sSQL = sSQL & "," & "h.F_CPBH"
        sSQL = sSQL & "," & "h.F_BMBH"
        sSQL = sSQL & "," & "h.F_ZF01"
        sSQL = sSQL & "," & "h.F_ZF02"
        sSQL = sSQL & "," & "h.F_ZF03"
        sSQL = sSQL & "," & "h.F_ZF04"
        sSQL = sSQL & "," & "h.F_ZF05"
        sSQL = sSQL & "," & "h.F_ZF06"
        sSQL = sSQL & "," & "h.F_ZF07"
        sSQL = sSQL & "," & "h.F_ZF08"
        sSQL = sSQL & "," & "h.F_ZF09"
        sSQL = sSQL & "," & "h.F_ZF10"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL = sSQL & ",h.F_HSLB || h.F_HSBH"
        Else
            sSQL = sSQL & ",h.F_HSLB + h.F_HSBH"
        End If

        sSQL = sSQL & "," & "p.F_JY"
        ' Entries with direction J fill the first amount and quantity columns, and entries with D
        ' fill the second. Each takes the auxiliary row's value and falls back to the entry's own
        ' value when that is null, as it is for entries without auxiliary rows.
        sSQL = sSQL & ",case when p.F_JZFX = 'J' then " & xSQL_IsNull(m_DataBaseType, "h.F_JE", "p.F_JE") & "else 0 end "
        sSQL = sSQL & ",case when p.F_JZFX = 'D' then " & xSQL_IsNull(m_DataBaseType, "h.F_JE", "p.F_JE") & "else 0 end "
        sSQL = sSQL & ",case when p.F_JZFX = 'J' then " & xSQL_IsNull(m_DataBaseType, "h.F_SL", "p.F_SL") & "else 0 end "
        sSQL = sSQL & ",case when p.F_JZFX = 'D' then " & xSQL_IsNull(m_DataBaseType, "h.F_SL", "p.F_SL") & "else 0 end "
        sSQL = sSQL & "," & "p.F_SHXM"


        sSQL = sSQL & " FROM  "
        sSQL = sSQL & fn_TBName("LSPZK1", "p")
        sSQL = sSQL & "," & fn_TBName("LSHSPZ", "h")

        sSQL = sSQL & " where "

        ' The outer join on the shared keys lets an entry without auxiliary rows export once with
        ' blank auxiliary columns. An entry with several auxiliary rows exports once per row.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL = sSQL & "  p.F_CODE = h.F_CODE(+)"
            If fn_Check(fn_TBName("LSPZK1"), "F_VDATE") Then sSQL = sSQL & " and p.F_VDATE = h.F_VDATE(+)"
            sSQL = sSQL & " and p.F_DATE = h.F_DATE(+)"
            sSQL = sSQL & " and p.F_PZBH = h.F_PZBH(+)"
            sSQL = sSQL & " and p.F_FLBH = h.F_FLBH(+)"
        Else
            sSQL = sSQL & "  p.F_CODE *= h.F_CODE"
            If fn_Check(fn_TBName("LSPZK1"), "F_VDATE") Then sSQL = sSQL & " and p.F_VDATE *= h.F_VDATE"
            sSQL = sSQL & " and p.F_DATE *= h.F_DATE"
            sSQL = sSQL & " and p.F_PZBH *= h.F_PZBH"
            sSQL = sSQL & " and p.F_FLBH *= h.F_FLBH"
        End If

        '责任中心判断 
        If mZRCode <> "" Then
            ' With bZRMX set, the center must match exactly; otherwise it is a prefix match, so
            ' center 01 also exports 0101 and 0102.
            If bZRMX Then
                sSQL = sSQL & " And ( p.F_CODE = '" & fn_SQLValue(mZRCode) & "') "
            Else
                sSQL = sSQL & " And ( p.F_CODE LIKE '" & fn_SQLValue(mZRCode) & "%') "
            End If
        End If

        If fn_Check(fn_TBName("LSPZK1"), "F_VDATE") Then
            ' The period filter compares six-character year-months as strings, for example between
            ' 202003 and 202005; this orders correctly because the month is zero-padded.
            sSQL = sSQL & " and " & xSQL_SubString(m_DataBaseType, "p.F_VDATE", 1, 4) & " = '" & CurYear & "'"
            sSQL = sSQL & " and (" & xSQL_SubString(m_DataBaseType, "p.F_VDATE", 1, 6) & " between '" & sBegDate & "' and '" & sEndDate & "') "
            sSQL = sSQL & " Order by p.F_DATE,p.F_PZBH,p.F_FLBH ,h.F_FZBH"
        Else
            sSQL = sSQL & " and " & xSQL_SubString(m_DataBaseType, "p.F_DATE", 1, 4) & " = '" & CurYear & "'"
            sSQL = sSQL & " and (" & xSQL_SubString(m_DataBaseType, "p.F_DATE", 1, 6) & " between '" & sBegDate & "' and '" & sEndDate & "') "
            sSQL = sSQL & " Order by p.F_DATE,p.F_PZBH,p.F_FLBH ,h.F_FZBH"

        End If

        ' Passes iMaxProjectCount, matching the 17 auxiliary columns the query lists between
        ' subject and F_JY.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped() Then Exit Function
        TranPgr.AddStep()

        OnTranGLVoucher = True

    End Function


    ''' <summary>
    ''' Performs the export for the row in vAcct. It reloads year, periods and path from the base,
    ''' reconnects through LC_Owner and writes the definition file. It then runs each selected Fin
    ''' step in order: periods, auxiliary kinds, items, subjects, balances and vouchers. A step
    ''' returning False stops the run before OnExportOK, and a runtime error is written to the
    ''' export log; both return False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L1

        OnMyTranProc = False
        Dim sDBName As String
        Dim sAcctCode As String
        Dim sServer As String
        Dim lVDate As Long      '开始日期（按当期规则为2000105）
        sDBName = vAcct(0)
        sAcctCode = vAcct(2)
        sServer = vAcct(3)

        CurYear = iCurYear                          '核算年度=年份
        BegPeriod = iBegPeriod                      '记账凭证开始期间
        EndPeriod = iEndPeriod                      '记账凭证结束期间
        sExportPath = sTmpExportPath                '导出路径
        ' The subject and voucher exports always carry the 17 project columns.
        iMaxProjectCount = 17
        iExportInfo = mArrExportInfo                '导出类型
        m_DataBaseType = vAcct(4)    '数据库类型

        ' This resets m_sConn and m_sOwner for the account set, and the shared client below plus
        ' every fn_TBName and LC_Option call depend on them.
        If LC_Owner(sDBName, sServer, sAcctCode) = False Then Exit Function

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        TranPgr.SetTipText("正在创建主文件...")
        ' The period count passed is EndPeriod - BegPeriod + 1, for example 3 for periods 3 to 5.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        TranPgr.AddStep()

        lVDate = Val(LC_Option("ZW_LSYJRQ", CurYear))

        sBegDate = CurYear & Format(BegPeriod, "00")
        sEndDate = CurYear & Format(EndPeriod, "00")

        ' Each step runs only when its file type is selected. The balance and voucher steps rely
        ' on iMaxProjectCount, the period fields and the date bounds set above.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            '导出辅助核算.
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
        Exit Function
L1:
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function

    End Function

    ''' <summary>
    '''  检查导出文件类型
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean

        ' The selected types are stored as numbers, so the enum is converted with Val before the
        ' lookup.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))

    End Function

    '得到数据库表名称
    '兼容新旧体系下数据库的表明
    Private Function fn_TBName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        ' Resolves a table name for the current account set. It first tries owner.table plus the
        ' year suffix and probes it with a query that returns no rows. When the probe returns any
        ' text, the name without the year is used instead. For example, owner dbo, ACKMJE and year
        ' 2020 try dbo.ACKMJE2020 and otherwise give dbo.ACKMJE. An alias is appended after a
        ' space. Each call builds its own client, so every table reference in a query costs one
        ' probe.
        On Error Resume Next

        Dim tmp As String
        Dim vAcct1 As P8Client = New P8Client(m_DataBaseType)
        Dim sCmd, sTBName As String

        If Not m_sOwner = "" Then
            'table name
            sTBName = m_sOwner & "." & sTable & m_strYear
        Else
            sTBName = sTable & m_strYear
        End If

        sCmd = "select * from " & sTBName & " where 1=2"
        vAcct1.CommandText = sCmd
        vAcct1.ConnectionString = m_sConn
        tmp = vAcct1.Exec()

        If tmp <> "" Then
            If m_sOwner = "" Then
                sTBName = sTable
            Else
                sTBName = m_sOwner & "." & sTable
            End If
        End If

        fn_TBName = sTBName
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName

    End Function

    '获取数据库所有者及连接字符串
    Private Function LC_Owner(ByVal sAcctCode As String, ByVal sServer As String, ByVal sDBName As String) As Boolean
        ' Sets m_sConn, and m_sOwner where it can. With an empty code, the third argument is the
        ' database: Oracle uses it as the owner, and other types read the owner of LSCONF from
        ' sysobjects and sysusers. With a code, the master database (system on Oracle, the given
        ' database on AnyWhere, cwmaster otherwise) is asked for the database name in LSZTXX.
        ' m_sConn then points to that database, and m_sOwner stays empty. Errors show a message
        ' and return False.
        Dim vAcct1 As P8Client = New P8Client(m_DataBaseType)
        Dim sConn, strSQL As String
        Dim dt As New DataTable


        On Error GoTo L0
        LC_Owner = False
        m_sOwner = ""
        ' 数据库帐套密码
        m_sConn = ""

        If sAcctCode = "" Then
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then   '数据库为Oracle
                If bolConWithServer Then    '数据库在服务器上
                    m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, sDBName, sServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If

                m_sOwner = sDBName
            Else
                If bolConWithServer Then    '数据库在服务器上

                    m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, sDBName, sServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")

                Else
                    m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If

                strSQL = "select  sysusers.name "
                strSQL = strSQL & " from sysobjects ,sysusers "
                strSQL = strSQL & " Where sysobjects.uid = sysusers.uid "
                strSQL = strSQL & " and sysobjects.name ='LSCONF'"

                vAcct1.CommandText = strSQL
                vAcct1.ConnectionString = m_sConn

                ' The owner of LSCONF becomes the prefix for every table name; an empty result
                ' leaves names unprefixed.
                m_sOwner = xFormat(vAcct1.GetValue(), clsComm.iDataFormat.iString, Nothing, 0)

            End If
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                If bolConWithServer Then    '数据库在服务器上

                    sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "system", sServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")

                Else
                    sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "system", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If

            Else
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                    If bolConWithServer Then    '数据库在服务器上
                        sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, sDBName, sServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                    Else
                        sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                    End If
                Else
                    If bolConWithServer Then    '数据库在服务器上
                        sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "cwmaster", sServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                    Else
                        sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "cwmaster", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                    End If
                End If
            End If

            ' The code is inserted without quotes, so it is compared as written. No matching row
            ' makes Rows(0) raise, which jumps to the handler and returns False.
            strSQL = "select F_NAME from LSZTXX where F_ZTBH =  " & sAcctCode

            vAcct1.CommandText = strSQL
            vAcct1.ConnectionString = sConn
            dt = vAcct1.GetDataTable()
            If xFormat(vAcct1.GetDataTable.Rows(0).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then

                sDBName = xFormat(dt.Rows(0).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                If bolConWithServer Then    '数据库在服务器上
                    m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, sDBName, sServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If

            End If
        End If



        LC_Owner = True
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")


    End Function
    '获取系统选项值
    Private Function LC_Option(ByVal sName As String, Optional ByVal iYear As Long = 0) As String
        ' Returns the F_VAL of one option key from LSCONF, with the owner prefix; an error or a
        ' missing key gives an empty string, which callers passing the result to Val read as zero.
        On Error Resume Next
        Dim vAcct1 As P8Client = New P8Client(m_DataBaseType)
        LC_Option = ""
        Dim sSQL As String
        Dim sTableName As String
        sTableName = "LSCONF"

        ' A year is appended only when one is passed and m_strYear is set. For example, key
        ' ZW_LSYJRQ with year 2020 and owner dbo reads dbo.LSCONF2020, while calls without a year
        ' read LSCONF itself.
        If iYear <> 0 And Not m_strYear = "" Then
            sTableName = sTableName & iYear
        End If

        If Not m_sOwner = "" Then
            sTableName = m_sOwner & "." & sTableName
        End If

        sSQL = "SELECT F_VAL "
        sSQL = sSQL & " from " & sTableName
        sSQL = sSQL & " Where F_VKEY='" & fn_SQLValue(sName) & "'"
        vAcct1.CommandText = sSQL
        vAcct1.ConnectionString = m_sConn

        LC_Option = xFormat(vAcct1.GetValue, clsComm.iDataFormat.iString, Nothing, 0)



    End Function


    ''' <summary>
    ''' Builds a CASE expression that cuts a code down to the prefix for its level. Each digit of
    ''' sStructural is a segment length, and level i keeps the sum of the first i digits. With 422,
    ''' level '1' gives 4 characters, '2' gives 6 and '3' gives 8. An empty structure or an unknown
    ''' level keeps the whole code.
    ''' </summary>
    Private Function LC_DM_V5(ByVal sDM_Field As String, ByVal sJS_Field As String, ByVal sStructural As String) As String
        Dim i As Long
        Dim j As Long
        LC_DM_V5 = "(case when 1=0 then '' "
        j = 0
        If Len(sStructural) > 0 Then
            For i = 1 To Len(sStructural)
                j = j + Val(Mid(sStructural, i, 1))
                LC_DM_V5 = LC_DM_V5 & " when " & sJS_Field & " = '" & i & "' then " & xSQL_SubString(m_DataBaseType, sDM_Field, 1, j)
            Next
        Else
            LC_DM_V5 = LC_DM_V5 & " when 1 = 1 then " & sDM_Field
        End If
        LC_DM_V5 = LC_DM_V5 & " else " & sDM_Field & " end)"

    End Function


    ''' <summary>
    ''' Turns a yyyymmdd text column into a yyyy-mm-dd expression, using || on Oracle and +
    ''' elsewhere; for example, 20200709 becomes 2020-07-09.
    ''' </summary>
    Private Function LC_Date(ByVal sFiled As String) As String
        Select Case m_DataBaseType
            Case DBExpand.eDataBaseType.eDB_Oracle
                LC_Date = xSQL_SubString(m_DataBaseType, sFiled, 1, 4) & " || '-' || " & xSQL_SubString(m_DataBaseType, sFiled, 5, 2) & " || '-' || " & xSQL_SubString(m_DataBaseType, sFiled, 7, 2)
            Case Else
                LC_Date = xSQL_SubString(m_DataBaseType, sFiled, 1, 4) & " + '-' + " & xSQL_SubString(m_DataBaseType, sFiled, 5, 2) & " + '-' + " & xSQL_SubString(m_DataBaseType, sFiled, 7, 2)
        End Select

    End Function

    '转义SQL字符串中的单引号
    Private Function fn_SQLValue(ByVal sValue As String) As String
        ' Doubles each single quote so the value can sit inside a quoted SQL literal; for example,
        ' a'b becomes a''b.
        fn_SQLValue = Replace(sValue, "'", "''")
    End Function

    ''' <summary>
    ''' A successful open returns True, and any error jumps to L0 and returns False. The values 3
    ''' and 1 are ADO's static cursor and read-only lock. The query has no WHERE clause, so every
    ''' row of the table is fetched on each call.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        '仅检查是否存储该字段
        On Error GoTo L0

        Dim bIsHaveTable As Boolean = False

        Dim sSql As String = " select " & sField & " from " & sTable
        Dim rs = CreateObject("ADODB.Recordset")
        rs.Open(sSql, m_sConn, 3, 1)
        rs.Close()

        Return True

L0:

        Return bIsHaveTable

    End Function

End Class
