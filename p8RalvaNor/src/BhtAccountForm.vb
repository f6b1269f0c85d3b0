' Lists account sets and their units from an accounting system kept either in a single .cwd Access
' file or in SQL Server databases, and exports the chosen units' ledgers through mExportClass.
' OnP8Search reads installed versions from the registry as "type|location" strings, and
' OnAutoSearch turns such a string back into a database type and a server or directory. OnLoadTree
' builds the tree: account-set nodes with unit nodes under them, each unit node tagged with its
' DataRow. Selecting a unit node sets mDBName, mUnitNo and m_sConn and loads its year and periods.
' Export walks every checked unit node and calls OnTranBatch for each; OnMyTranProc then writes
' the files in a fixed order, and OnTranProjectType must run before the later steps because it
' fills vPro and iMaxProjectCount.
Option Strict Off
Option Explicit On
Imports p8Form.frmP8Form
Imports p8Form.clsForm
Imports CommLib.DBExpand

Public Class BhtAccountForm
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings object handed to the base form in OnP8Start. Its MyP8Client is one shared
    ''' connection, and every query method below repoints it by setting ConnectionString and
    ''' CommandText before use.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Keeps the last argument given to OnLoadTree.
    ''' </summary>
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row from a unit table built by OnLoadUnit (ZtBh, ZtName, Database, ServerName, DBType,
    ''' DispName). Column 2 gives the database or file to open and column 0 gives the unit code.
    ''' </summary>
    Private vAcct As DataRow ' 选中的帐套
    ''' <summary>
    ''' Progress object created in OnTranProc and shared by all units of one run. Every OnTran* step
    ''' calls xAddStep on it and stops early when xStoped reports a cancel.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer '当前期间数
    Private lDays As Integer    '当前天数
    ''' <summary>
    ''' These three start from the inherited values at construction. OnMyTranProc reloads them
    ''' before each export, because OnLoadPeriod overwrites BegPeriod and EndPeriod with 1 and 12.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Copy of mFormInfo.eDataBaseType, refreshed in OnLoadTree. It picks the Access or SQL Server
    ''' form of each SQL fragment (iif versus case) and fills every DBType column.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' List of export kinds, reloaded from mArrExportInfo in OnMyTranProc; OnMyTranProc checks it
    ''' for the finance kind before exporting any ledger file.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo 'ExportInfo
    ''' <summary>
    ''' Set by OnTranProjectType to the number of auxiliary groups read. It bounds every loop over
    ''' vPro and is passed to the exporter as the number of group columns.
    ''' </summary>
    Dim iMaxProjectCount As Integer '辅助核算最大方数
    Dim mDBName As String = "" '数据库名
    Dim m_sConn As String ' 连接字符串
    Dim vUnit As Object '所有可选单位
    ''' <summary>
    ''' Unit code with single quotes doubled, ready to be placed inside the HDO='...' literals of
    ''' every export query.
    ''' </summary>
    Dim mUnitNo As String '单位编号
    Dim mAcctPos As Long
    ''' <summary>
    ''' Two-dimensional array from xSQL_GetRows, indexed (column, row). Column 0 holds the group
    ''' code n that names table CWPRG_FZn and columns Kn in the ledger queries.
    ''' </summary>
    Dim vPro As Object '所有辅助项目段


    ''' <summary>
    ''' The base is first given Nothing and, at the end, the filled mFormInfo, so the base only sees
    ''' the settings after all of them are set. The form offers Access and SQL Server, exports only
    ''' the finance kind, defaults to Access and filters both file pickers to *.cwd.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        Call MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Int32() {CommLib.DBExpand.eDataBaseType.eDB_Access, CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Int32() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
        ' Taken here so the DBType column has a value even before OnLoadTree refreshes it.
        m_DataBaseType = mFormInfo.eDataBaseType


        mFormInfo.DataUsePath = False
        mFormInfo.AcctFile = "*.cwd"
        mFormInfo.AcctFileCaption = "保会通数据文件 (*.cwd)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.cwd"
        mFormInfo.DataFileCaption = "保会通数据文件 (*.cwd)"

        Call MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Enumerates the version subkeys under the program's registry key. Each matching subkey
    ''' becomes a Hashtable with a display name "sName" and a parameter "sPara" shaped
    ''' "DBType|location". For example, DBType "1" with DSN "X", whose ODBC entry has Server "SRV1",
    ''' gives "1|SRV1". Any other DBType gives the DBType followed by "|" and the DataDir value.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim NewItems As New Hashtable()
        Dim arrNew As New ArrayList()
        Dim sSN As String = "" ' 系统编号
        Dim sSP As String = "" ' 系统名 
        Dim sDatabase As String = ""
        Dim sServerName As String = ""

        Dim sName() As String
        Dim i As Long
        sName = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\bhtsoft\Smcw", "")
        If sName.Length > 0 Then
            For i = 0 To sName.Length - 1
                ' Like "*6.*" accepts any subkey name that contains "6.", such as "6.0" or "V6.5".
                If sName(i) Like "*6.*" Then
                    ' A new table for each match, so each entry in arrNew is a separate object;
                    ' adding the same keys to one table twice would raise an error.
                    NewItems = New Hashtable()
                    sSP = "保会通财务软件 Ver" + sName(i)
                    sSN = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\bhtsoft\Smcw\" + sName(i), "DBType", ""))
                    If sSN = "1" Then
                        ' For the database type, the stored DSN name is looked up under ODBC.INI,
                        ' first for the current user and then for the machine, to find its Server
                        ' value.
                        sDatabase = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\bhtsoft\Smcw\" + sName(i), "DSN", ""))
                        sServerName = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_CURRENT_USER, "SOFTWARE\ODBC\ODBC.INI\" + sDatabase, "Server", ""))
                        If sServerName = "" Then sServerName = CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "Software\ODBC\ODBC.INI\" + sDatabase, "Server", ""))
                        sSN = sSN + "|" + sServerName
                    Else
                        sSN = sSN + "|" + CommLib.clsComm.OnlyText(CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\bhtsoft\Smcw\" + sName(i), "DataDir", ""))
                    End If
                    NewItems.Add("sName", sSP)
                    NewItems.Add("sPara", sSN)
                    arrNew.Add(NewItems)
                End If
            Next
        End If
        ' An empty list when the key has no subkeys or none match.
        Return arrNew
    End Function

    ''' <summary>
    ''' Reads the "type|location" string made by OnP8Search. "1|SRV1" selects SQL Server and puts
    ''' "SRV1" in cobServer; any other number selects Access and puts the directory there. Text that
    ''' is not a number, or a string with no "|", raises an error that ErrProc turns into False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrProc

        Dim vPara() As String
        Dim iDBType As Double

        OnAutoSearch = False

        ' An empty parameter changes nothing and returns False.
        If StartPara = "" Then Exit Function

        vPara = Split(StartPara, "|")
        iDBType = vPara(0)
        If iDBType = 1 Then
            mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
            cobServer.Text = vPara(1)
        Else
            mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
            cobServer.Text = vPara(1)
        End If
        Return True
ErrProc:
        OnAutoSearch = False
    End Function

    '根据选择的服务器，获取数据库账套信息
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrProc

        Dim oNewTable As New DataTable '新帐套信息

        Dim rs As DataTable '帐套信息

        Dim sSQL As String
        Dim i As Integer
        Dim sConn As String

        ' The early returns and the error path return this first, column-less table, not the one
        ' built below.
        OnLoadAcct = oNewTable

        ' bolConWithServer chooses between the server name in cobServer and the IP, instance and
        ' port fields. The other connection-building methods repeat the same choice.
        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        sSQL = "select substring(name,4,4) "
        sSQL += ",name as fZtName "
        sSQL += ",name as fDatabase "
        sSQL += " from sysdatabases "
        sSQL += " where name like 'cwd____[0-9][0-9][0-9][0-9]' "
        sSQL += " order by name "
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        rs = mFormInfo.MyP8Client.GetDataTable

        oNewTable = New DataTable
        oNewTable.TableName = "sAcctData"
        oNewTable.Columns.Add("ZtBh")
        oNewTable.Columns.Add("ZtName")
        oNewTable.Columns.Add("Database")
        oNewTable.Columns.Add("ServerName")
        oNewTable.Columns.Add("DBType")
        oNewTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        oNewTable.Columns.Add("DispName")


        ' With no matching database the user is told and the empty table goes back.
        If IsNothing(rs) OrElse rs.Rows.Count = 0 Then

            CommLib.ModPub.MsgBox("保会通财务软件系统帐套信息丢失!", MsgBoxStyle.Information, "")
            Return OnLoadAcct
        End If
        Dim vDRTemp As DataRow ' 临时变量
        For i = 0 To rs.Rows.Count - 1
            ' Rows whose code column formats to an empty string are skipped.
            If CommLib.clsComm.xFormat(rs.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vDRTemp = oNewTable.NewRow
                vDRTemp("ZtBh") = CommLib.clsComm.xFormat(rs.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vDRTemp("ZtName") = CommLib.clsComm.xFormat(rs.Rows(i)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vDRTemp("Database") = CommLib.clsComm.xFormat(rs.Rows(i)(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vDRTemp("ServerName") = cobServer.Text
                vDRTemp("DBType") = m_DataBaseType
                vDRTemp("DispName") = CommLib.clsComm.xFormat(rs.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "|" & CommLib.clsComm.xFormat(rs.Rows(i)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                oNewTable.Rows.Add(vDRTemp)
            End If
        Next
        Return oNewTable
ErrProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    '根据选择的服务器，获取数据库账套信息
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrProc

        Dim oNewTable As New DataTable '新帐套信息

        Dim rs As DataTable '帐套信息

        Dim sRs As New ArrayList

        Dim i As Integer
        Dim sConn As String

        OnLoadAcctMore = oNewTable

        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn

        sRs = CommLib.DBExpand.xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "CWBOOK1", 0)

        ' An empty result list means no database was found, and the empty table is returned.
        If sRs.Count = 0 Then
            CommLib.ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
            Return OnLoadAcctMore
        End If
        rs = sRs.Item(0)

        oNewTable = New DataTable
        oNewTable.TableName = "sAcctData"
        oNewTable.Columns.Add("ZtBh")
        oNewTable.Columns.Add("ZtName")
        oNewTable.Columns.Add("Database")
        oNewTable.Columns.Add("ServerName")
        oNewTable.Columns.Add("DBType")
        oNewTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        oNewTable.Columns.Add("DispName")


        If IsNothing(rs) OrElse rs.Rows.Count = 0 Then

            CommLib.ModPub.MsgBox("无保会通财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return OnLoadAcctMore
        End If
        Dim vDRTemp As DataRow ' 临时变量
        For i = 0 To rs.Rows.Count - 1
            If CommLib.clsComm.xFormat(rs.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vDRTemp = oNewTable.NewRow
                ' Format with "000" pads the 1-based row number to three digits.
                vDRTemp("ZtBh") = Format((i + 1), "000")
                vDRTemp("ZtName") = CommLib.clsComm.xFormat(rs.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vDRTemp("Database") = CommLib.clsComm.xFormat(rs.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vDRTemp("ServerName") = cobServer.Text
                vDRTemp("DBType") = m_DataBaseType
                vDRTemp("DispName") = Format((i + 1), "000") & "|" & CommLib.clsComm.xFormat(rs.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                oNewTable.Rows.Add(vDRTemp)
            End If
        Next

        Return oNewTable
ErrProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        ' The error path returns the first, column-less table.
        Return OnLoadAcctMore
    End Function
    ''' <summary>
    ''' Access case: makes at most one row, coded "001". Its Database is the full file path, and its
    ''' name and display text are the file name without extension. A missing file gives a table with
    ''' columns but no rows.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable

        Dim oNewTable As New DataTable '新帐套信息

        Dim vDRTemp As DataRow ' 临时变量

        oNewTable = New DataTable
        oNewTable.TableName = "sAcctData"
        oNewTable.Columns.Add("ZtBh")
        oNewTable.Columns.Add("ZtName")
        oNewTable.Columns.Add("Database")
        oNewTable.Columns.Add("ServerName")
        oNewTable.Columns.Add("DBType")
        oNewTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        oNewTable.Columns.Add("DispName")

        If IO.File.Exists(sFile) Then
            vDRTemp = oNewTable.NewRow
            vDRTemp("ZtBh") = ("001")
            vDRTemp("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            vDRTemp("Database") = sFile
            vDRTemp("ServerName") = cobServer.Text
            vDRTemp("DBType") = m_DataBaseType
            vDRTemp("DispName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            oNewTable.Rows.Add(vDRTemp)
        End If
        Return oNewTable

    End Function

    '获取指定帐套的所有单位
    Public Function OnLoadUnit(ByVal sDBName As String) As DataTable
        On Error GoTo ErrProc

        Dim rs As DataTable '帐套信息

        Dim sSQL As String
        Dim i As Integer
        Dim sConn As String

        ' The error path returns this empty table.
        OnLoadUnit = New DataTable

        If bolConWithServer Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        sSQL = "select d.KNO"
        sSQL += ", rtrim(t.NA) +'(' + rtrim(d.NA) + ')'"
        sSQL += " from SmDw d"
        sSQL += ",SYSTAB t"
        sSQL += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        rs = mFormInfo.MyP8Client.GetDataTable

        Dim oNewTable As DataTable
        oNewTable = New DataTable
        oNewTable.TableName = "AcctData"
        oNewTable.Columns.Add("ZtBh")
        oNewTable.Columns.Add("ZtName")
        oNewTable.Columns.Add("Database")
        oNewTable.Columns.Add("ServerName")
        oNewTable.Columns.Add("DBType")
        oNewTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        oNewTable.Columns.Add("DispName")

        ' Fallback when there are no units: one row per SYSTAB name, with an empty code and a
        ' display text without "|". Selecting such a row makes mUnitNo empty, so the export
        ' filters HDO='' match only the rows that carry no unit code.
        If IsNothing(rs) OrElse rs.Rows.Count = 0 Then
            sSQL = "select ''"
            sSQL += ",rtrim(NA)"
            sSQL += " from SYSTAB "
            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = sSQL
            rs = mFormInfo.MyP8Client.GetDataTable

            If IsNothing(rs) OrElse rs.Rows.Count = 0 Then
                CommLib.ModPub.MsgBox("无保会通财务软件帐套信息!", MsgBoxStyle.Information, "")
                Return OnLoadUnit
            End If
            Dim vDRTemp1 As DataRow ' 临时变量
            For i = 0 To rs.Rows.Count - 1
                If CommLib.clsComm.xFormat(rs.Rows(i)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    vDRTemp1 = oNewTable.NewRow
                    vDRTemp1("ZtBh") = ""
                    vDRTemp1("ZtName") = CommLib.clsComm.xFormat(rs.Rows(i)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    vDRTemp1("Database") = sDBName
                    vDRTemp1("ServerName") = cobServer.Text
                    vDRTemp1("DBType") = m_DataBaseType
                    vDRTemp1("DispName") = CommLib.clsComm.xFormat(rs.Rows(i)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)

                    oNewTable.Rows.Add(vDRTemp1)
                End If
            Next
            Return oNewTable
        End If


        Dim vDRTemp As DataRow ' 临时变量
        For i = 0 To rs.Rows.Count - 1
            If CommLib.clsComm.xFormat(rs.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vDRTemp = oNewTable.NewRow
                vDRTemp("ZtBh") = CommLib.clsComm.xFormat(rs.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vDRTemp("ZtName") = CommLib.clsComm.xFormat(rs.Rows(i)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                vDRTemp("Database") = sDBName
                vDRTemp("ServerName") = cobServer.Text
                vDRTemp("DBType") = m_DataBaseType
                vDRTemp("DispName") = CommLib.clsComm.xFormat(rs.Rows(i)(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "|" & CommLib.clsComm.xFormat(rs.Rows(i)(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)

                oNewTable.Rows.Add(vDRTemp)
            End If
        Next

        Return oNewTable
ErrProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    '装载年度
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is called with zeros before the real year is read.
        MyBase.OnLoadYear(0, 0)

        Dim fEndYear As Integer
        Dim fStartYear As Integer
        On Error GoTo ErrProc

        fStartYear = OnGetOption("PY")
        fEndYear = OnGetOption("PY")

        If fStartYear <= 0 Then
            CommLib.ModPub.MsgBox("年度信息丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        Call MyBase.OnLoadYear(fStartYear, fEndYear)
        Exit Function
ErrProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '装载期间
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrProc

        Call MyBase.OnLoadPeriod(Nothing)

        Dim arr As New ArrayList()
        Dim iCurYear As Integer
        iCurYear = mFormInfo.iBegYear

        BegPeriod = 1
        EndPeriod = 12

        Dim IndexI As Integer
        For IndexI = BegPeriod To EndPeriod
            arr.Add(IndexI)
        Next
        Call MyBase.OnLoadPeriod(arr)
        Exit Function
ErrProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Rebuilds the tree. Each account set becomes a root node whose Tag is its code string, and
    ''' each unit from OnLoadUnit becomes a child whose Tag is the whole DataRow. Column 5
    ''' (DispName) is the node text and column 2 (Database) is the database or file passed to
    ''' OnLoadUnit. The first entry is then selected through OnSelectFristAcct.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrProc
        Dim datAcct As DataTable '账套信息
        Dim ItmCom As TreeNode '帐套层
        Dim ItmUnit As TreeNode '单位层
        Dim i As Integer


        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        datAcct = Nothing
        '装载帐套
        '如果是文件数据，则只有一个数据文件
        m_sFile = sFile
        ' An Access source has only the one data file; for SQL Server the base load type chooses
        ' between the named-pattern search and the CWBOOK1 search.
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            datAcct = OnLoadDataFile(sFile)
        Else
            If MyBase.m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
                datAcct = OnLoadAcct()
            ElseIf MyBase.m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
                datAcct = OnLoadAcctMore()
            End If
        End If
        Dim vDTTemp As DataTable ' 临时变量


        For i = 0 To datAcct.Rows.Count - 1
            ItmCom = TVItems.Nodes.Add(datAcct.Rows(i)(5))
            ' A String tag marks an account-set node, which OnLoadTreeItem ignores and GetNode
            ' only descends into.
            ItmCom.Tag = datAcct.Rows(i)(0)
            vDTTemp = OnLoadUnit(datAcct.Rows(i)(2))
            ' An account set whose units cannot be read keeps its root node but gets no children.
            If IsNothing(vDTTemp) OrElse vDTTemp.Rows.Count = 0 Then
                'tip: 未被枚举到
                Continue For
            End If
            vDTTemp.TableName = "AcctData"
            Dim icount As Integer
            For icount = 0 To vDTTemp.Rows.Count - 1
                ItmUnit = ItmCom.Nodes.Add(vDTTemp.Rows(icount)(5))
                ItmUnit.Tag = vDTTemp.Rows(icount)
            Next
            ItmCom.Expand()
        Next

        iCompanyLevel = 1 '默认为第一公司辅助核算

        Call Me.OnSelectFristAcct(TVItems)
        Exit Sub
ErrProc:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Acts only on unit nodes. It records the row, database and quoted unit code, takes the text
    ''' after "|" as the company name ("01|Main(HQ)" gives "Main(HQ)"), builds m_sConn for that
    ''' database and points the shared client at it. Only after that can OnLoadYear read SYSTAB.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            ' Doubling quotes lets a code such as O'K appear in SQL as 'O''K'.
            mUnitNo = CStr(vAcct(0)).Replace("'", "''")

            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, _
                                        mFormInfo.eDataBaseType, _
                                        mDBName, _
                                        cobServer.Text, _
                                        "", "", _
                                        txtUID.Text, _
                                        txtPWD.Text, _
                                        "", "", "")

            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, _
                                        mFormInfo.eDataBaseType, _
                                        mDBName, _
                                        txtIP.Text, _
                                        txtInstance.Text, _
                                        txtPort.Text, _
                                        txtUID.Text, _
                                        txtPWD.Text, _
                                        "", "", "")

            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        Else
        End If

    End Sub

    ''' <summary>
    ''' Depth-first walk over a TreeView or TreeNode through late binding. Each checked node with no
    ''' children and a DataRow tag is exported through iniTranPar; any other node is searched below.
    ''' A checked node that has children is not exported itself. The True result is kept only for
    ''' the level where a leaf was found, since the recursive results are dropped.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim nd As TreeNode
        For Each nd In e.Nodes
            If nd.Checked AndAlso nd.Nodes.Count = 0 AndAlso _
          nd.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Me.iniTranPar(nd)
            Else
                GetNode(nd)
            End If
        Next
    End Function
    ''' <summary>
    ''' Same unit setup and connection as OnLoadTreeItem; it ends by running OnTranBatch for this
    ''' one unit.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        mUnitNo = CStr(vAcct(0)).Replace("'", "''")

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, _
                                    mFormInfo.eDataBaseType, _
                                    mDBName, _
                                    cobServer.Text, _
                                    "", "", _
                                    txtUID.Text, _
                                    txtPWD.Text, _
                                    "", "", "")

        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, _
                                    mFormInfo.eDataBaseType, _
                                    mDBName, _
                                    txtIP.Text, _
                                    txtInstance.Text, _
                                    txtPort.Text, _
                                    txtUID.Text, _
                                    txtPWD.Text, _
                                    "", "", "")

        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Units are exported one after another, and each call overwrites the shared fields vAcct,
        ' mUnitNo, m_sConn and the client connection.
        Call OnTranBatch()
    End Function
    ''' <summary>
    ''' Stops when OnCheckInput fails. Otherwise it creates one progress bar sized by clsProStep,
    ''' exports every checked unit through GetNode, and then calls OnTranBatchOK once.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim vProStep As p8Form.clsProStep

        If Not OnCheckInput() Then
            Exit Function
        End If

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        vProStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vProStep.OnGetSetp(), 0)
        Call GetNode(TVItems)

        OnTranBatchOK()

    End Function
    ''' <summary>
    ''' Reloads the year, period range, export path and export kinds from the inherited values. It
    ''' then writes the definition file, whose period count is EndPeriod - BegPeriod + 1 (periods 3
    ''' to 5 give 3), followed by each ledger file.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(MyBase.m_ClsMenu, sExportPath, _
                  mFormInfo.eDataBaseType, _
                  iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "", 1L, 0L, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()

        '如果需要导出凭证，则通过编号查找凭证信息
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then

            ' Each file is written only when its type is selected, and the first failure or cancel
            ' leaves without OnExportOK. The order matters: the project, account, balance and
            ' voucher steps read the vPro and iMaxProjectCount that OnTranProjectType sets.
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not Me.OnTranPeriod() Then Exit Function
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not Me.OnTranProjectType() Then Exit Function ' 辅助核算方案
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not Me.OnTranProject() Then Exit Function ' 辅助核算
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not Me.OnTranAccount() Then Exit Function ' 科目计划
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not Me.OnTranGLBal() Then Exit Function ' 科目余额
            If Me.CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not Me.OnTranGLVoucher() Then Exit Function ' 单据

        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Exports twelve monthly periods of CurYear through xExportPeriod on the shared client, then
    ''' advances the progress bar. Any failure or cancel returns False.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        Dim i As Integer

        OnTranPeriod = False

        sSQL = "select fPeriod"
        sSQL += "," & fn_Date("fBeg")
        sSQL += "," & fn_Date("fEnd")
        sSQL += " from ("
        sSQL += " select x.MM as fPeriod"
        sSQL += "," & CommLib.DBExpand.xSQL_IsNull(m_DataBaseType, "b.T0", "x.T0") & " as fBeg"
        sSQL += "," & CommLib.DBExpand.xSQL_IsNull(m_DataBaseType, "b.T1", "x.T1") & " as fEnd"
        sSQL += " from ("
        ' The loop joins twelve one-row selects from SYSTAB, one per month, each with month text
        ' "01" to "12", nType 1, the year and a start date as YYYYMMDD. The outer query left-joins
        ' BHTMONTH so stored dates take the place of the computed ones where a row exists.
        i = 1
        Do
            sSQL = sSQL & IIf(i = 1, "", vbCrLf & "  union all " & vbCrLf)
            sSQL += " select '" & Format(i, "00") & "' as MM"
            sSQL += " , 1 as nType"
            sSQL += " , '" & CurYear & "' as YY"
            sSQL += ",'" & Format(DateSerial(CurYear, i, 1), "YYYYMMDD") & "' as T0"
            sSQL += ",'" & Format(CommLib.clsComm.xFormat(DateAdd("m", 1, DateSerial(CurYear, i, 1)), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) - 1, "YYYYMMDD") & "' as T1"
            sSQL += " from SYSTAB"
            i = i + 1
        Loop Until i > 12

        sSQL += " ) x"
        sSQL += " left join BHTMONTH b on b.nType=x.nType And b.YY=x.YY and b.MM=x.MM "
        sSQL += " ) x"
        sSQL += " order by 1"
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    '辅助核算方案
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False

        iMaxProjectCount = 5

        sSQL = "SELECT KNO"
        sSQL += "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "NA=''", "KNO", "NA")
        sSQL += " FROM CWPRG_FZ_GRP"
        sSQL = sSQL + " where (HDO='" & mUnitNo & "' or HDO='')"
        sSQL += " and FNO=''"
        sSQL += " Order By 1"
        mFormInfo.MyP8Client.CommandText = sSQL
        vPro = CommLib.DBExpand.xSQL_GetRows(mFormInfo.MyP8Client, "")
        ' The second dimension of vPro runs over rows, so its upper bound plus one is the row
        ' count.
        iMaxProjectCount = UBound(vPro, 2) + 1

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, _
                                        mFormInfo.MyP8Client, _
                                        sSQL, _
                                        pAvi, False, 1L, "") Then

            Exit Function
        End If
        If pAvi.xStoped() Then Exit Function

        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    '辅助核算
    Private Function OnTranProject() As Boolean
        Dim i As Integer
        Dim sTable As String
        Dim sSQL As String = ""
        OnTranProject = False

        sSQL = ""
        For i = 0 To iMaxProjectCount - 1
            sTable = "CWPRG_FZ" & CommLib.clsComm.xFormat(vPro(0, i), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            If sSQL <> "" Then
                sSQL = sSQL & " union all "
            End If

            sSQL = sSQL & " select '" & CommLib.clsComm.xFormat(vPro(0, i), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
            sSQL += "'"
            sSQL += " ,KNO"
            sSQL += " ,NA"
            sSQL += " ,FNO"

            sSQL += " ,(select count(0) from " & sTable & _
                " where (HDO='' or HDO='" & mUnitNo & "') and rtrim(a.KNO) like rtrim(KNO) + '_%') + 1 "
            ' Access has no CASE, so iif is used there for the same 0/1 leaf flag.
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sSQL += " ,(select iif(count(0)>0,0,1) from " & sTable & _
                    " where (HDO='' or HDO='" & mUnitNo & "') and rtrim(KNO) like rtrim(a.KNO) + '_%') "
            Else
                sSQL += " ,(select case when count(0)>0 then 0 else 1 end from " & sTable & _
                    " where (HDO='' or HDO='" & mUnitNo & "') and rtrim(KNO) like rtrim(a.KNO) + '_%') "
            End If

            sSQL = sSQL & " from " & sTable & " a"
            sSQL = sSQL & " where HDO='' or HDO='" & mUnitNo & "'"

        Next
        ' With no groups the SQL stays empty; otherwise rows are sorted by group and then by item
        ' code.
        If sSQL <> "" Then
            sSQL = sSQL & " order by 1,2 "
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, _
                                       mFormInfo.MyP8Client, _
                                       sSQL, _
                                       pAvi, False, iMaxProjectCount, "") Then

            Exit Function
        End If
        If pAvi.xStoped() Then Exit Function

        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Exports accounts from CWPRG10 for this unit or for no unit, with the first character of the
    ''' code as a category column. The subquery b marks, per account and group, whether any posting
    ''' of the year has that group's K column filled. Their sum gives the number of groups used, and
    ''' one column per group holds the group code or ''. For groups 1 and 3, an account posted only
    ''' with K1 gives 1, '1', ''. Accounts with no postings get NULLs from the left join.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim i As Integer
        Dim sSQL As String = ""

        OnTranAccount = False

        sSQL = "SELECT a.KNO"
        sSQL += ",a.NA"
        sSQL += "," & CommLib.DBExpand.xSQL_SubString(m_DataBaseType, "a.KNO", 1, 1)
        sSQL += ",a.F"
        ' The first group opens a new column and the rest are added to it with "+", so these terms
        ' make up a single summed column.
        For i = 0 To iMaxProjectCount - 1
            If i = 0 Then
                sSQL = sSQL & " ,b.k" & CommLib.clsComm.xFormat(vPro(0, i), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            Else
                sSQL = sSQL & " +b.k" & CommLib.clsComm.xFormat(vPro(0, i), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            End If
        Next
        For i = 0 To iMaxProjectCount - 1
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sSQL = sSQL & " ,iif(b.k" & CommLib.clsComm.xFormat(vPro(0, i), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) & _
                 ">0,'" & CommLib.clsComm.xFormat(vPro(0, i), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "','')"
            Else
                sSQL = sSQL & " ,case when b.k" & CommLib.clsComm.xFormat(vPro(0, i), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) & _
                 ">0 then '" & CommLib.clsComm.xFormat(vPro(0, i), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "' else '' end"
            End If
        Next
        sSQL += " ,a.FNO"
        ' The level counts the other accounts whose code is a prefix of this one, plus one; the
        ' leaf flag below is 1 when no account names this one as FNO.
        sSQL += " ,(select count(1) from CWPRG10 where (HDO='" & mUnitNo & "' or HDO='') and rtrim(a.KNO) like rtrim(KNO)+'%' and KNO <> a.KNO)+1"
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sSQL += " ,(select iif(count(1)<>0,0,1) from CWPRG10 where (HDO='" & mUnitNo & "' or HDO='') and a.KNO=FNO)"
        Else
            sSQL += " ,(select case when count(1)<>0 then 0 else 1 end from CWPRG10 where (HDO='" & mUnitNo & "' or HDO='') and a.KNO=FNO)"
        End If
        sSQL += " FROM CWPRG10 a"
        sSQL += " left join ("
        sSQL += " Select KNO"

        For i = 0 To iMaxProjectCount - 1
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sSQL += " ,MAX(iif(K" & CommLib.clsComm.xFormat(vPro(0, i), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) & "='',0,1)) as K" & CommLib.clsComm.xFormat(vPro(0, i), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            Else
                sSQL += " ,MAX(case when K" & CommLib.clsComm.xFormat(vPro(0, i), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) & "='' then 0 else 1 end) as K" & CommLib.clsComm.xFormat(vPro(0, i), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            End If
        Next
        sSQL += " from CWBOOK1 "
        ' TT values begin with the year, so this prefix match keeps every period of CurYear.
        sSQL = sSQL + " where TT like '" & CurYear & "%'"
        sSQL = sSQL + " and (HDO='" & mUnitNo & "' or HDO='')"
        sSQL += " group by KNO"
        sSQL += " ) b on a.KNO = b.KNO"
        sSQL = sSQL + " where (HDO='" & mUnitNo & "' or HDO='')"
        sSQL += " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount2, _
                                      mFormInfo.MyP8Client, _
                                      sSQL, _
                                      pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then Exit Function

        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' Writes balances in one of two layouts chosen by OnIsZZGLBal. Every amount is rolled up to
    ''' ancestor accounts through b.KNO LIKE rtrim(a.KNO)+'%', so a parent account sums all of its
    ''' descendants. The sign of each opening amount comes from b.f times the account's F.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""

        OnTranGLBal = False

        Dim i As Integer

        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' One query and one write for each period. Each row holds the account, the period, and
            ' the opening amount and quantity, plus debit and credit turnover in amount and
            ' quantity. Only the first period is written with False as the fifth export argument;
            ' later periods pass True.
            For i = BegPeriod To EndPeriod
                sSQL = "select KNO,"
                sSQL += i & ","
                sSQL = sSQL & "sum(qcje),sum(qcsl),sum(jffs),sum(dffs),sum(jfsl),sum(dfsl) from ("
                ' The loop reaches i = 1 only when BegPeriod is 1. The opening balance is then
                ' taken from the rows of period 01 flagged ye='0'. For a later period, such as 4,
                ' it is every posting with TT before year+"04".
                If i = 1 Then
                    sSQL += "select a.KNO"
                    sSQL += ",sum(b.MY * b.f * a.F) as qcje"
                    sSQL += ",sum(b.NU * b.f * a.F) as qcsl"

                    sSQL += ",0 as jffs"
                    sSQL += ",0 as dffs"
                    sSQL += ",0 as jfsl"
                    sSQL += ",0 as dfsl"


                    sSQL += " FROM CWPRG10 a"

                    sSQL += ",CWBOOK1 b "
                    sSQL += " where b.KNO LIKE rtrim(a.KNO) + '%' "
                    sSQL = sSQL & " and b.TT = '" & CurYear & "" & Format(BegPeriod, "00") & "'"
                    sSQL = sSQL & " and b.HDO='" & mUnitNo & "'"
                    sSQL = sSQL & " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                    sSQL += " and b.ye='0'"
                    sSQL += " group by a.KNO"
                Else
                    sSQL += " select a.KNO"
                    sSQL += ",sum(b.MY * b.f * a.F) as qcje"
                    sSQL += ",sum(b.NU * b.f * a.F) as qcsl"

                    sSQL += ",0 as jffs"
                    sSQL += ",0 as dffs"
                    sSQL += ",0 as jfsl"
                    sSQL += ",0 as dfsl"

                    sSQL += " FROM CWPRG10 a"

                    sSQL += ",CWBOOK1 b "
                    sSQL += " where b.KNO LIKE rtrim(a.KNO) + '%' "
                    sSQL = sSQL & " and (b.TT < '" & CurYear & "" & Format(i, "00") & "')"
                    sSQL = sSQL & " and b.HDO='" & mUnitNo & "'"
                    sSQL = sSQL & " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                    sSQL += " group by a.KNO"
                End If
                sSQL += " union all "
                sSQL += "select a.KNO"
                sSQL += ",0"
                sSQL += ",0"

                ' xSQL_Case sends the amount to the debit column when b.f=1 and to the credit
                ' column otherwise, and likewise for quantity.
                sSQL += ",sum(" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "b.f=1", "b.MY", "0") & ")"
                sSQL += ",sum(" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "b.f=1", "0", "b.MY") & ")"
                sSQL += ",sum(" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "b.f=1", "b.NU", "0") & ")"
                sSQL += ",sum(" & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "b.f=1", "0", "b.NU") & ")"

                ' Turnover comes from voucher headers in CWDIR1 that belong to this unit, joined
                ' to their CWBOOK1 lines in the same period and voucher.
                sSQL += " FROM ((CWDIR1 m"
                sSQL += " INNER JOIN CWBOOK1 b on m.TT=b.TT and m.CER=b.CER"
                sSQL += " )LEFT JOIN CWBOOK1 f on b.TT=f.TT and b.CER=f.CER and b.KNO=f.KNO and b.F=f.F and f.MY=(b.MY-b.MY))"

                sSQL += " inner join CWPRG10 a on b.KNO LIKE rtrim(a.KNO) + '%' "

                sSQL = sSQL & " where m.HDO='" & mUnitNo & "'"
                sSQL = sSQL & " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                sSQL = sSQL & " and m.TT between '" & CurYear & "" & Format(i, "00") & "' and '" & _
                 CurYear & "" & Format(i, "00") & "'"
                ' Lines with a zero amount are left out of the turnover.
                sSQL += " and b.MY<>0 group by a.KNO) v"
                sSQL += " group by KNO"
                sSQL += " order by 1"

                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                                      mFormInfo.MyP8Client, _
                                      sSQL, _
                                      pAvi, (i > BegPeriod), 1L, "") Then
                    Exit Function
                End If
                If pAvi.xStoped() Then Exit Function
                '处理下一期间
            Next
            pAvi.xAddStep()
        Else
            ' Layout without periods: opening balances are written once. The first part gives
            ' totals per account with NULL group columns, and the second part gives totals per
            ' account and group combination for postings with at least one group filled. When
            ' BegPeriod is 1 the opening takes period-01 rows flagged ye='0' and also earlier TT
            ' rows; otherwise it takes every TT before the start period.
            If BegPeriod = 1 Then
                '期初余额表放在第一条记录中
                sSQL = "select a.KNO"
                For i = 1 To iMaxProjectCount
                    sSQL += ",NULL"
                Next
                sSQL += ",sum(b.MY * b.f * a.F)"
                sSQL += ",sum(b.NU * b.f * a.F)"
                sSQL += " FROM CWPRG10 a"

                sSQL += ",CWBOOK1 b "
                sSQL += " where b.KNO LIKE rtrim(a.KNO) + '%' "
                sSQL = sSQL & " and ((b.TT = '" & CurYear & "" & Format(BegPeriod, "00") & "' and b.ye='0')"
                sSQL = sSQL & " or b.TT < '" & CurYear & "" & Format(BegPeriod, "00") & "')"
                sSQL = sSQL & " and b.HDO='" & mUnitNo & "'"
                sSQL = sSQL & " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                sSQL += " group by a.KNO"

                sSQL += vbCrLf & " union all" & vbCrLf

                sSQL += " select a.KNO"
                For i = 1 To iMaxProjectCount
                    ' Auxiliary columns here are named by group code, as in the other
                    ' queries.
                    sSQL += ",b.K" & CommLib.clsComm.xFormat(vPro(0, i - 1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
                Next

                sSQL += ",sum(b.MY * b.f * a.F)"
                sSQL += ",sum(b.NU * b.f * a.F)"
                sSQL = sSQL + " FROM CWPRG10 a"
                sSQL = sSQL + ",CWBOOK1 b "
                sSQL = sSQL + " where b.KNO LIKE rtrim(a.KNO) + '%' "
                sSQL = sSQL + " and b.TT = '" & CurYear & "" & Format(BegPeriod, "00") & "'"
                sSQL = sSQL + " and b.HDO='" & mUnitNo & "'"
                sSQL = sSQL + " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                sSQL = sSQL + " and ("
                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & IIf(i = 1, "", " or ") & "b.K" & CommLib.clsComm.xFormat(vPro(0, i - 1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) & "<>''"
                Next
                sSQL = sSQL + " )"
                sSQL = sSQL + " and b.ye='0'"
                sSQL = sSQL + " group by a.KNO"
                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & ",b.K" & CommLib.clsComm.xFormat(vPro(0, i - 1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
                Next
                ' Rows are sorted by account and then by each group column, so with two groups
                ' this ends as ORDER BY 1,2,3.
                sSQL = sSQL & " ORDER BY 1"
                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & "," & (i + 1)
                Next
            Else
                sSQL = "select a.KNO"
                For i = 1 To iMaxProjectCount
                    sSQL += ",NULL"
                Next
                sSQL += ",sum(b.MY * b.f * a.F)"
                sSQL += ",sum(b.NU * b.f * a.F)"
                sSQL += " FROM CWPRG10 a"

                sSQL += ",CWBOOK1 b "
                sSQL += " where b.KNO LIKE rtrim(a.KNO) + '%' "
                sSQL = sSQL & " and (b.TT < '" & CurYear & "" & Format(BegPeriod, "00") & "')"
                sSQL = sSQL & " and b.HDO='" & mUnitNo & "'"
                sSQL = sSQL & " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                sSQL += " group by a.KNO"
                sSQL += vbCrLf & " union all" & vbCrLf

                sSQL += " select a.KNO"
                For i = 1 To iMaxProjectCount
                    sSQL += ",b.K" & CommLib.clsComm.xFormat(vPro(0, i - 1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
                Next

                sSQL += ",sum(b.MY * b.f * a.F)"
                sSQL += ",sum(b.NU * b.f * a.F)"
                sSQL = sSQL + " FROM CWPRG10 a"
                sSQL = sSQL + ",CWBOOK1 b "
                sSQL = sSQL + " where b.KNO LIKE rtrim(a.KNO) + '%' "
                sSQL = sSQL + " and (b.TT < '" & CurYear & "" & Format(BegPeriod, "00") & "')"
                sSQL = sSQL + " and b.HDO='" & mUnitNo & "'"
                sSQL = sSQL + " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                sSQL = sSQL + " and ("
                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & IIf(i = 1, "", " or ") & "b.K" & CommLib.clsComm.xFormat(vPro(0, i - 1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0) & "<>''"
                Next
                sSQL = sSQL + " )"
                sSQL = sSQL + " group by a.KNO"
                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & ",b.K" & CommLib.clsComm.xFormat(vPro(0, i - 1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
                Next
                sSQL = sSQL & " ORDER BY 1"
                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & "," & (i + 1)
                Next
            End If
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                                  mFormInfo.MyP8Client, _
                                  sSQL, _
                                  pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped() Then Exit Function


            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports the voucher lines of this unit within the chosen periods that have a nonzero amount
    ''' and a non-empty CER. The columns include the date as YYYY-MM-DD from f.t, the period from
    ''' characters 5 and 6 of TT, CER, f.PN, the account, one column per group, the summary, and
    ''' debit and credit split on f=1. The last column is the OPR name whose OPNO matches OPR0.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim i As Integer
        Dim sSQL As String = ""

        OnTranGLVoucher = False

        sSQL = "SELECT NULL"
        sSQL += "," & fn_Date("f.t")
        sSQL += "," & CommLib.DBExpand.xSQL_SubString(m_DataBaseType, "f.TT", 5, 2)
        sSQL += ",NULL"
        sSQL += ",f.CER"
        sSQL += ",f.PN"
        sSQL += ",f.KNO"

        For i = 0 To iMaxProjectCount - 1
            sSQL = sSQL & ",f.K" & CommLib.clsComm.xFormat(vPro(0, i), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
        Next
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sSQL += ",iif(isnull(f.MRY),f.MRYCK,f.MRY)"
        Else
            ' On SQL Server both NULL and empty MRY fall back to MRYCK; the Access branch checks
            ' only for NULL, so there an empty MRY is kept.
            sSQL += ",case when isnull(f.MRY,'')='' then f.MRYCK else f.MRY end"
        End If

        sSQL += "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "f.f=1", "f.MY", "0")
        sSQL += "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "f.f=1", "0", "f.MY")
        sSQL += "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "f.f=1", "f.NU", "0")
        sSQL += "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, "f.f=1", "0", "f.NU")
        sSQL += ",(select NA from OPR where OPNO = f.OPR0)"
        sSQL += " FROM CWBOOK1 f "
        sSQL += " where f.HDO='" & mUnitNo & "'"
        sSQL += " and f.TT between '" & CurYear & "" & _
          Format(BegPeriod, "00") & "' and '" & CurYear & "" & _
          Format(EndPeriod, "00") & "'"
        sSQL += " and f.MY<>0"
        sSQL += " and f.CER<>''"
        ' Sorting on 2,3,4,5 orders by date, period, the NULL column and CER.
        sSQL += " order by 2,3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, _
                                      mFormInfo.MyP8Client, _
                                      sSQL, _
                                      pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped() Then Exit Function

        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' True when the numeric value of the file type is in the selected list mArrExportFileType;
    ''' every step in OnMyTranProc is gated by it.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Reads the column named sKey from SYSTAB as text over m_sConn, which is only set once a unit
    ''' node has been selected.
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String) As String
        Dim sSQL As String
        sSQL = "select " & sKey & " from SYSTAB"

        Return GetSQLValues(m_sConn, sSQL)

    End Function

    ''' <summary>
    ''' Uses its own client of the current type, so the shared mFormInfo.MyP8Client keeps its
    ''' command text. Both a NULL result (ToString on Nothing raises an error) and any other error
    ''' end as "".
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo ErrProc
        Dim sTemp As String
        Dim mP8Client As New CommLib.P8Client(m_DataBaseType)

        GetSQLValues = ""
        mP8Client.ConnectionString = sConn
        mP8Client.CommandText = sSQL

        sTemp = CommLib.clsComm.xFormat(mP8Client.GetValue().ToString(), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
        If sTemp <> "" Then
            Return sTemp
        End If
        Return GetSQLValues
ErrProc:
        Return GetSQLValues
    End Function

    ''' <summary>
    ''' Builds a SQL expression that turns 8-character YYYYMMDD text into YYYY-MM-DD by joining
    ''' substrings 1-4, 5-6 and 7-8 with '+'. For example, "12345678" gives "1234-56-78".
    ''' </summary>
    Private Function fn_Date(ByVal fDate As String) As String
        fn_Date = CommLib.DBExpand.xSQL_SubString(m_DataBaseType, fDate, 1, 4) & _
                "+'-'+" & _
                          CommLib.DBExpand.xSQL_SubString(m_DataBaseType, fDate, 5, 2) & _
                "+'-'+" & _
                          CommLib.DBExpand.xSQL_SubString(m_DataBaseType, fDate, 7, 2)
    End Function

End Class
