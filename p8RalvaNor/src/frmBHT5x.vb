' Reads account sets, units and ledger data from a finance program's SQL Server databases or
' Access data folders and passes them to the shared export class. OnP8Search finds installs in the
' registry, and OnAutoSearch turns the chosen entry into a database type and a server or folder.
' OnLoadTree then fills TVItems with account-set nodes and their unit nodes, and OnLoadTreeItem
' connects to the picked node and loads the year and periods. OnTranProc walks the checked unit
' nodes, and iniTranPar sets mUnitNo and the connection before each batch. OnMyTranProc then runs
' the period, item, account, balance, voucher and wage queries in that fixed order through
' mFormInfo.MyP8Client.
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand
Imports CommLib.ModPub
Imports System.Math
Imports System.IO
Imports SysProg
Imports p8Form

''' <summary>
''' Each export query is filtered by mUnitNo and by CurYear with BegPeriod to EndPeriod, so these
''' fields must be set for the current unit before OnMyTranProc runs.
''' </summary>
Public Class frmBHT5x
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Passed to the base form in OnP8Start, and its MyP8Client carries the connection string used
    ''' by every load and export query below.
    ''' </summary>
    Private mFormInfo As New clsForm  '窗体信息

    ''' <summary>
    ''' Holds whatever was last passed to OnLoadTree.
    ''' </summary>
    Dim m_sFile As String = ""

    '需要传递到导出类的变量
    Dim vAcct As DataRow                '选择了的帐套
    ''' <summary>
    ''' Created in OnTranProc before any unit is exported, and every export step advances it and
    ''' stops the run once xStoped reports True.
    ''' </summary>
    Dim pAvi As clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' These three start from the shared globals when the form is built, and OnMyTranProc copies
    ''' them again for each unit, so a change of year or periods between units is picked up.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' OnP8Start sets SQL Server as the starting value, and OnLoadTree replaces it with
    ''' mFormInfo.eDataBaseType. The xSQL_* helpers read it to choose the SQL dialect, and
    ''' GetSQLValues uses it to build its own client.
    ''' </summary>
    Dim m_DataBaseType As eDataBaseType

    ''' <summary>
    ''' Refreshed from mArrExportInfo in OnMyTranProc, then checked there to decide whether the
    ''' finance block and the wage block run.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Set to 5 in OnMyTranProc and again in OnTranProjectType, so the account, balance and
    ''' voucher exports get their five item columns when the project types are not exported.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim mDBName As String = ""
    ''' <summary>
    ''' Built in OnLoadTreeItem and iniTranPar, and OnGetOption queries through it, so year lookups
    ''' only work after one of those has run.
    ''' </summary>
    Dim m_sConn As String '选择的帐套对应的数据库  
    Dim vUnit
    ''' <summary>
    ''' Column 0 of the selected row, which is spliced into the HDO filter of every export query as
    ''' a quoted literal.
    ''' </summary>
    Dim mUnitNo As String
    Dim mAcctPos As Long
    ''' <summary>
    ''' The base start is called twice: first with Nothing, then again once mFormInfo holds the
    ''' collect mode, export kinds, database types and data-file filter.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        '传送常规导出信息
        With mFormInfo
            .eCollectType = eCollectType.DataBase '卡片采集模式
            ' Only finance and wage exports are offered, matching the two blocks in OnMyTranProc.
            .IntArrExportInfo = {eExportInfo.iExportInfo_Fin, eExportInfo.iExportInfo_Wag}
            .IntArrDataBaseType = {eDataBaseType.eDB_Access, eDataBaseType.eDB_SQLServer}
            m_DataBaseType = eDataBaseType.eDB_SQLServer
            .DataUsePath = False
            .DataFile = "*.CWD"
            .DataFileCaption = "保会通数据文件 (*.CWD)"

        End With
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Each registry subkey whose name contains "5." yields one entry, and its sPara is
    ''' "DBType|location". For example, DBType "1" with a DSN whose Server value is "SRV1" gives
    ''' "1|SRV1", and any other DBType gives DBType followed by "|" and the DataDir value.
    ''' OnAutoSearch later splits this string.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim rArr As New ArrayList            '返回的结果集
        Dim rHash As New Hashtable           '返回的结果集的项
        Dim sPara As String = ""      '连接数据库的一些参数
        Dim sName As String = ""
        Dim sDBType As String = ""
        Dim sDSN As String = ""
        Dim sServer As String = ""

        '检查数据库版本, 查找 HKEY_CURRENT_USER\Software\bhtsoft\Smcw\5.x
        'Software\ODBC\ODBC.INI\dsn_c2008  Server=运行sql的机器名,数据库类型

        Dim iArr() As String = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\bhtsoft\Smcw", "")

        ' When no subkeys are found, the list is returned empty.
        If iArr.Length > 0 Then
            Dim i As Long = 0
            For i = 0 To iArr.Length - 1
                If iArr(i) Like "*5.*" Then
                    sName = "保会通财务软件 Ver" + iArr(i)
                    sPara = clsComm.OnlyText(CType(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\bhtsoft\Smcw\" + iArr(i), "DBType", ""), String))
                    If sPara = "1" Then
                        sDSN = clsComm.OnlyText(CType(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\bhtsoft\Smcw\" + iArr(i), "DSN", ""), String))
                        ' The DSN's server is looked up in the per-user ODBC settings first, and
                        ' only if that is blank, in the machine-wide settings.
                        sServer = clsComm.OnlyText(CType(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "SOFTWARE\ODBC\ODBC.INI\" + sDSN, "Server", ""), String))
                        If sServer = "" Then
                            sServer = clsComm.OnlyText(CType(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "Software\ODBC\ODBC.INI\" + sDSN, "Server", ""), String))
                        End If
                        sPara = sPara + "|" + sServer
                    Else
                        sPara = sPara + "|" + clsComm.OnlyText(CType(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\bhtsoft\Smcw\" + iArr(i), "DataDir", ""), String))
                    End If

                    ' A new Hashtable is made for each match so that entries added to rArr do not
                    ' share one table.
                    rHash = New Hashtable
                    rHash.Add("sName", sName)
                    rHash.Add("sPara", sPara)
                    rArr.Add(rHash)

                End If
            Next i
        End If

        Return rArr
    End Function

    ''' <summary>
    ''' Splits the sPara string built by OnP8Search. An iArr(0) of 1 selects SQL Server, and
    ''' anything else selects Access, and either way iArr(1), the server or the data folder, goes
    ''' into cobServer. Any error, such as a string without "|", jumps to L0 and leaves the result
    ''' False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        '退回给主框架可操作的项目
        On Error GoTo L0
        OnAutoSearch = False
        If StartPara <> "" Then
            Dim iArr() As String = Split(StartPara, "|")

            ' iArr(0) is a string compared with the integer 1, so Visual Basic converts it before
            ' comparing, and "1" matches.
            If iArr(0) = 1 Then  '工作在SQL Server模式
                mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer
                cobServer.Text = iArr(1)
            Else
                mFormInfo.eDataBaseType = eDataBaseType.eDB_Access
                cobServer.Text = iArr(1)
            End If

            OnAutoSearch = True
        End If
        Exit Function
L0:
    End Function


    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim sConn As String
        Dim sSql As String
        Dim tbSource As New DataTable
        Dim sAcctData As New DataTable
        ' The return value is set to an empty table first, so the early exit and the error path
        ' hand back an empty table and not Nothing.
        OnLoadAcct = tbSource

        ' Both connection forms target master, because the account sets are found by listing the
        ' server's databases.
        If bolConWithServer = True Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        '系统数据库
        sSql = "select substring(name,4,4) "
        sSql = sSql + ",name"
        sSql = sSql + ",name "
        sSql = sSql + " from sysdatabases "
        ' This keeps only names made of "cwd", any four characters and four digits. For
        ' cwd00012004, substring(name,4,4) gives "0001" as the ZtBh.
        sSql = sSql + " where name like 'cwd____[0-9][0-9][0-9][0-9]' "
        sSql = sSql + " order by name "
        '获取财务帐套数据
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        tbSource = mFormInfo.MyP8Client.GetDataTable

        '显示可选数据
        '创建数据表格式
        sAcctData = New DataTable
        sAcctData.TableName = "sAcctData"
        sAcctData.Columns.Add("ZtBh")
        sAcctData.Columns.Add("ZtName")
        sAcctData.Columns.Add("Database")
        sAcctData.Columns.Add("ServerName")
        sAcctData.Columns.Add("DBType")
        sAcctData.Columns("DBType").DataType = GetType(eDataBaseType)
        sAcctData.Columns.Add("DispName")
        ' When there are no matching databases, a message is shown and the empty table from the
        ' start of the method is returned.
        If IsNothing(tbSource) OrElse tbSource.Rows.Count = 0 Then
            MsgBox("保会通财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Exit Function
        End If
        Dim i As Integer
        Dim dr As DataRow
        For i = 0 To tbSource.Rows.Count - 1
            ' Rows with a blank code are skipped.
            If xFormat(tbSource.Rows(i)(0), iDataFormat.iString) <> "" Then
                dr = sAcctData.NewRow
                dr.Item("ZtBh") = xFormat(tbSource.Rows(i)(0), iDataFormat.iString)
                dr.Item("ZtName") = xFormat(tbSource.Rows(i)(1), iDataFormat.iString)
                dr.Item("Database") = xFormat(tbSource.Rows(i)(2), iDataFormat.iString)
                dr.Item("ServerName") = Me.cobServer
                dr.Item("DBType") = m_DataBaseType
                ' DispName is "code|name". The tree shows it as node text, and iniTranPar takes
                ' the part after "|" as the company name.
                dr.Item("DispName") = xFormat(tbSource.Rows(i)(0), iDataFormat.iString) + "|" + xFormat(tbSource.Rows(i)(1), iDataFormat.iString)
                sAcctData.Rows.Add(dr)
            End If
        Next

        OnLoadAcct = sAcctData
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Lists every database on the server except the system and sample ones named below. Rows are
    ''' numbered by their position in the result, not read from the name.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim sConn As String
        Dim sSql As String
        Dim tbSource As New DataTable
        Dim sAcctData As New DataTable
        OnLoadAcctMore = tbSource
        If bolConWithServer = True Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        '系统数据库
        mFormInfo.MyP8Client.ConnectionString = sConn

        sSql = "select name"
        sSql = sSql + ",name"
        sSql = sSql + ",name "
        sSql = sSql + " from sysdatabases "
        sSql = sSql + " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSql = sSql + " order by name "

        '创建数据表格式
        sAcctData = New DataTable
        sAcctData.TableName = "sAcctData"
        sAcctData.Columns.Add("ZtBh")
        sAcctData.Columns.Add("ZtName")
        sAcctData.Columns.Add("Database")
        sAcctData.Columns.Add("ServerName")
        sAcctData.Columns.Add("DBType")
        sAcctData.Columns("DBType").DataType = GetType(eDataBaseType)
        sAcctData.Columns.Add("DispName")


        '获取财务帐套数据
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        tbSource = mFormInfo.MyP8Client.GetDataTable

        '显示可选数据
        If IsNothing(tbSource) OrElse tbSource.Rows.Count = 0 Then
            MsgBox("无保会通财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If
        Dim i As Integer
        Dim dr As DataRow
        For i = 0 To tbSource.Rows.Count - 1
            If xFormat(tbSource.Rows(i)(0), iDataFormat.iString) <> "" Then
                dr = sAcctData.NewRow
                ' Numbering uses the source row index, so the third database is "003" even if an
                ' earlier row was skipped for a blank name.
                dr.Item("ZtBh") = Format(i + 1, "000")
                dr.Item("ZtName") = xFormat(tbSource.Rows(i)(0), iDataFormat.iString)
                dr.Item("Database") = xFormat(tbSource.Rows(i)(0), iDataFormat.iString)
                dr.Item("ServerName") = cobServer
                dr.Item("DBType") = m_DataBaseType
                dr.Item("DispName") = Format(i + 1, "000") + "|" + xFormat(tbSource.Rows(i)(0), iDataFormat.iString)
                sAcctData.Rows.Add(dr)

            End If
        Next
        OnLoadAcctMore = sAcctData
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Access mode yields at most one row. A row is added only when sFile is an existing directory,
    ''' and otherwise the table comes back with its columns but no rows.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim tbSource As DataTable = Nothing
        Dim sAcctData As DataTable
        Dim dr As DataRow

        '创建导出数据表导出信息格式
        sAcctData = New DataTable
        sAcctData.TableName = "sAcctData"
        sAcctData.Columns.Add("ZtBh")
        sAcctData.Columns.Add("ZtName")
        sAcctData.Columns.Add("Database")
        sAcctData.Columns.Add("ServerName")
        sAcctData.Columns.Add("DBType")
        sAcctData.Columns("DBType").DataType = GetType(eDataBaseType)
        sAcctData.Columns.Add("DispName")

        '选择的是Access 数据库档
        If System.IO.Directory.Exists(sFile) = True Then
            dr = sAcctData.NewRow
            dr.Item("ZtBh") = "001"
            dr.Item("ZtName") = xGetFileNameWOExt(sFile)
            dr.Item("Database") = sFile
            dr.Item("ServerName") = Me.cobServer.Text
            dr.Item("DBType") = m_DataBaseType
            dr.Item("DispName") = "001|" + xGetFileNameWOExt(sFile)
            sAcctData.Rows.Add(dr)
        End If

        Return sAcctData

    End Function

    ''' <summary>
    ''' Connects to the given account-set database and lists its units for the tree. Each row keeps
    ''' sDBName in Database, so a unit node carries the connection target its export needs.
    ''' </summary>
    Public Function OnLoadUnit(ByVal sDBName As String) As DataTable
        On Error GoTo L0
        Dim sConn As String
        Dim sSql As String
        Dim TbSource As New DataTable
        Dim tb As New DataTable
        Dim sAcctData As New DataTable
        OnLoadUnit = tb
        If bolConWithServer = True Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        '帐套单位信息
        sSql = "select d.KNO"
        ' The unit's display name is "system name(unit name)", and because the FROM lists SmDw and
        ' SYSTAB with no join condition, every unit row is paired with the SYSTAB row.
        sSql = sSql + ",rtrim(t.NA) +'(' + rtrim(d.NA) + ')'"
        sSql = sSql + " from SmDw d"
        sSql = sSql + ",SYSTAB t"
        sSql = sSql + " order by 1"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql

        TbSource = mFormInfo.MyP8Client.GetDataTable


        sAcctData = New DataTable
        sAcctData.TableName = "AcctData"
        sAcctData.Columns.Add("ZtBh")
        sAcctData.Columns.Add("ZtName")
        sAcctData.Columns.Add("Database")
        sAcctData.Columns.Add("ServerName")
        sAcctData.Columns.Add("DBType")
        sAcctData.Columns("DBType").DataType = GetType(eDataBaseType)
        sAcctData.Columns.Add("DispName")
        Dim dr As DataRow
        Dim i As Integer
        ' When no unit rows come back, a second query reads the names in SYSTAB, and if that is
        ' empty too, a message is shown and an empty table is returned.
        If IsNothing(TbSource) OrElse TbSource.Rows.Count = 0 Then
            sSql = "select ''"
            sSql = sSql + ",rtrim(NA)"
            sSql = sSql + " from SYSTAB "


            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = sSql

            tb = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(tb) OrElse tb.Rows.Count = 0 Then
                MsgBox("无保会通财务软件帐套信息!", MsgBoxStyle.Information)
                Exit Function
            End If

            For i = 0 To tb.Rows.Count - 1
                If xFormat(tb.Rows(i)(0), iDataFormat.iString) <> "" Then
                    dr = sAcctData.NewRow
                    dr.Item("ZtBh") = "001"
                    dr.Item("ZtName") = xFormat(tb.Rows(i)(1), iDataFormat.iString)
                    dr.Item("Database") = sDBName
                    dr.Item("ServerName") = Me.cobServer
                    dr.Item("DBType") = m_DataBaseType
                    dr.Item("DispName") = "001|" + xFormat(tb.Rows(i)(1), iDataFormat.iString)
                    sAcctData.Rows.Add(dr)
                End If
            Next
            Return sAcctData
        End If

        For i = 0 To TbSource.Rows.Count - 1
            If xFormat(TbSource.Rows(i)(0), iDataFormat.iString) <> "" Then
                dr = sAcctData.NewRow
                dr.Item("ZtBh") = xFormat(TbSource.Rows(i)(0), iDataFormat.iString)
                dr.Item("ZtName") = xFormat(TbSource.Rows(i)(1), iDataFormat.iString)
                dr.Item("Database") = sDBName
                dr.Item("ServerName") = Me.cobServer
                dr.Item("DBType") = m_DataBaseType
                dr.Item("DispName") = xFormat(TbSource.Rows(i)(0), iDataFormat.iString) + "|" + xFormat(TbSource.Rows(i)(1), iDataFormat.iString)
                sAcctData.Rows.Add(dr)
            End If
        Next

        OnLoadUnit = sAcctData
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    '载入可选择的会计年度
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        '默认调用显示可选择的帐套
        '参数可以传的为0
        MyBase.OnLoadYear(0, 0)
        ' MyBase.OnLoadYear(0, 0) above runs before error handling starts, and only the reads
        ' below are covered by L0.
        On Error GoTo L0

        '首先加载帐套的有关信息.
        Dim iBegYear As Integer = CInt(OnGetOption("PY"))       '取开始日期
        ' Both the first and last year come from the same PY option, so only one year is offered.
        ' For example, a PY of 2004 gives the range 2004 to 2004. A blank option makes CInt fail,
        ' and control goes to L0.
        Dim iLastYear As Integer = CInt(OnGetOption("PY"))       '取开始日期

        ' A year of zero or below stops the load with a message, before the base method is given a
        ' range.
        If iBegYear <= 0 Then MsgBox("年度信息丢失!", MsgBoxStyle.Critical) : Exit Function

        MyBase.OnLoadYear(iBegYear, iLastYear)

        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' The argument is ignored, and periods 1 through 12 are always offered after the base list is
    ''' cleared by the call with Nothing.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        Dim iCurYear As Integer
        Dim iBegPeriod As Integer '本省给的默认开始年月
        Dim iEndPeriod As Integer  '本省给的默认终止年月

        Dim Ar As New ArrayList

        iCurYear = mFormInfo.iBegYear
        iBegPeriod = 1
        iEndPeriod = 12

        '处理其用法的第二个参数!
        Dim i As Integer
        For i = iBegPeriod To iEndPeriod
            Ar.Add(i)
        Next

        '默认调用显示可选择的月度
        MyBase.OnLoadPeriod(Ar)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' The source of the tree depends on the database type and, for SQL Server, on m_eLoadType.
    ''' Each top node is tagged with its account-set row, and its children are tagged with the unit
    ''' rows from OnLoadUnit. Both kinds of node therefore carry DataRows, which OnLoadTreeItem and
    ''' GetNode rely on.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()


        Dim iDataTable As DataTable = Nothing

        Dim i As Integer
        Dim j As Integer
        Dim Gid As TreeNode
        Dim Child As TreeNode
        Dim sCurFile As String
        Dim vSource As DataTable
        m_sFile = sFile

        If m_DataBaseType = eDataBaseType.eDB_Access Then
            iDataTable = OnLoadDataFile(sFile)
        Else
            If Me.m_eLoadType = eLoadType.Acct Then
                iDataTable = OnLoadAcct()
            ElseIf Me.m_eLoadType = eLoadType.AcctMore Then
                iDataTable = OnLoadAcctMore()
            End If

        End If

        For i = 0 To iDataTable.Rows.Count - 1
            ' Column 5 is DispName, the "code|name" text.
            Gid = TVItems.Nodes.Add(iDataTable.Rows(i)(5))
            Gid.Tag = iDataTable.Rows(i)

            ' Item 2 of the tag is the Database column, so units are read from that account set's
            ' own database.
            vSource = OnLoadUnit(Gid.Tag.item(2))
            If Not IsNothing(vSource) AndAlso vSource.Rows.Count <> 0 Then


                '首先加载单位列表
                vSource.TableName = "AcctData"

                For j = 0 To vSource.Rows.Count - 1
                    Child = Gid.Nodes.Add(vSource.Rows(j)(5))
                    Child.Tag = vSource.Rows(j)
                Next


            End If
            Gid.Expand()
        Next
        TVItems.ExpandAll()
        ' Selects the first account after the whole tree is built and expanded.
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim j As Integer
        ' Nodes whose tag is not a DataRow do nothing.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            ' Column 0 is the unit code for a unit node, and the account-set code for a top node.
            mUnitNo = vAcct(0)


            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If

            ' The connection is set before OnLoadYear, because OnGetOption reads PY through
            ' m_sConn.
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            Me.OnLoadYear(0, 0)

            Me.OnLoadPeriod(Nothing)
            Exit Sub

        Else


        End If
    End Sub


    '一些处理函数
    Private Function GetNode(ByVal e) As Boolean
        Dim o As TreeNode
        ' Recursive walk. Each node that is checked, has no children and carries a DataRow goes to
        ' iniTranPar, so one batch runs per checked unit. Any other node is searched further, so a
        ' checked account set that has units is not exported itself, but its checked units are.
        For Each o In e.Nodes
            If o.Checked = True AndAlso o.Nodes.Count = 0 AndAlso (o.Tag.GetType Is GetType(DataRow)) Then
                GetNode = True
                iniTranPar(o)
            Else
                GetNode(o)
            End If
        Next
    End Function

    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' The node's row sets the database and unit, so the queries in OnMyTranProc work on this
        ' unit.
        vAcct = e.Tag
        mDBName = vAcct(2)
        ' Single quotes are doubled because mUnitNo is placed inside quoted SQL literals. For
        ' example, A'B becomes A''B.
        mUnitNo = Replace(CStr(vAcct(0)), "'", "''")

        ' For text "001|Name(Unit)", the company name is "Name(Unit)", and text without "|" is
        ' used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        ' The shared client is pointed at this unit's database before the batch starts, so every
        ' export query in the batch reads from it.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Me.OnTranBatch()
    End Function

    '执行导出
    Public Overrides Function OnTranProc() As Boolean
        ' Nothing is created or exported when the input check fails.
        If Not OnCheckInput() Then Exit Function

        ' The progress bar must exist before GetNode, because every export step calls pAvi.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pCls As New clsProStep(Me)
        ' The step count comes from clsProStep before any unit runs.
        pAvi.xSetProgressStep(pCls.OnGetSetp)

        GetNode(TVItems)
        ' Runs once, after every checked unit has been handled.
        OnTranBatchOK()

    End Function
    '执行导出一个帐套
    Public Overrides Function OnMyTranProc() As Boolean
        Dim b As Boolean = False


        ' The period settings and export list are re-read for each unit, and the define file is
        ' written before any data file.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath '设置导出路径.
        iExportInfo = mArrExportInfo '设置导出信息


        OnMyTranProc = False
        b = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1. For example, periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If
        '普通信息
        pAvi.xAddStep()
        ' The account, balance and voucher queries read the five item columns K0 to K4.
        iMaxProjectCount = 5
        ' Within the finance block, the steps run in the order period, item type, item, account,
        ' balance, voucher. Each runs only if CheckExportFile selects its file type, and the first
        ' step that fails returns False, so later steps and OnExportOK are skipped for this unit.
        b = iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin)
        If b = True Then
            If CheckExportFile(eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportProjectType) = True Then
                If Not OnTranProjectType() Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportProject) = True Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportAccount) = True Then
                If Not OnTranAccount() Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportGLBal) = True Then
                If Not OnTranGLBal() Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        '工资数据
        b = iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag)
        If b = True Then
            If CheckExportFile(eExportFileType.iExportWage) = True Then
                If Not OnTranWage() Then Exit Function
            End If
        End If
        ' Only reached when every selected step succeeded.
        mExportClass.OnExportOK()
        OnMyTranProc = True

    End Function

    '一些具体的导出函数

    Private Function OnTranPeriod() As Boolean
        '检查帐套里某一年度所有的月份信息
        Dim mSql As String = ""
        Dim mPeriod As Integer
        OnTranPeriod = False
        mSql = "select fPeriod"
        mSql = mSql + "," + fn_Date("fBeg")
        mSql = mSql + "," + fn_Date("fEnd")
        mSql = mSql + " from ("
        mSql = mSql + " select x.MM as fPeriod"
        mSql = mSql + "," + xSQL_IsNull(m_DataBaseType, "b.T0", "x.T0") + " as fBeg"
        mSql = mSql + "," + xSQL_IsNull(m_DataBaseType, "b.T1", "x.T1") + " as fEnd"
        mSql = mSql + " from ("

        For mPeriod = 1 To 12
            mSql = mSql & IIf(mPeriod = 1, "", vbCrLf + "  union all " + vbCrLf)

            mSql = mSql + " select '" + Format(mPeriod, "00") + "' as MM"
            mSql = mSql + " , 1 as nType"
            mSql = mSql + " , '" + CStr(CurYear) + "' as YY"
            mSql = mSql + ",'" + Format(DateSerial(CurYear, mPeriod, 1), "YYYYMMDD") + "' as T0"
            mSql = mSql + ",'" + Format(DateAdd("d", -1, DateAdd("m", 1, DateSerial(CurYear, mPeriod, 1))), "YYYYMMDD") + "' as T1"
            mSql = mSql + " from SYSTAB"
        Next
        mSql = mSql + " ) x"
        mSql = mSql + " left join BHTMONTH b on b.nType=x.nType And b.YY=x.YY and b.MM=x.MM "
        mSql = mSql + " ) x"
        mSql = mSql + " order by 1"

        ' The period export is given the month type, 12 periods, CurYear and the shared client.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, Me.CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        ' A stop requested by the user makes the step return False without advancing the bar,
        ' which ends OnMyTranProc for this unit.
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True

    End Function
    Private Function OnTranProjectType() As Boolean
        Dim mSql As String = ""
        OnTranProjectType = False

        '科目表格式增加了二个字段大项目、小项目
        iMaxProjectCount = 5


        ' Item types are the CWPRG11 rows with an empty FNO. If a type has no name, its code is
        ' shown instead.
        mSql = "SELECT KNO"
        mSql = mSql + "," + xSQL_Case(m_DataBaseType, "NA=''", "KNO", "NA")            '名称
        mSql = mSql + " FROM CWPRG11"
        ' Rows with an empty HDO are shared, so they are exported for every unit together with the
        ' unit's own rows.
        mSql = mSql + " where (HDO='" & mUnitNo & "' or HDO='')"
        mSql = mSql + " and FNO=''"
        mSql = mSql + " Order By 1"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, mSql, pAvi) = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim mSql As String = ""
        OnTranProject = False

        ' Items are the CWPRG11 rows with a non-empty FNO, grouped under the first character of
        ' FNO. The fourth column is blank when FNO is a single character.
        mSql = "SELECT left(v.FNO,1)"
        mSql = mSql + ",v.KNO"
        mSql = mSql + ",v.NA"
        mSql = mSql + "," + xSQL_Case(m_DataBaseType, "len(rtrim(FNO))=1", "''", "FNO")            '名称
        '计算出该科目有多少个子科目
        mSql = mSql + ",(select count(*)"
        mSql = mSql + " from CWPRG11"
        mSql = mSql + " where (HDO='" & mUnitNo & "' or HDO='')"
        mSql = mSql + " and FNO<>''"
        mSql = mSql + " and v.KNO like rtrim(KNO)+'%')"
        ' SUB=0 gives 1, which marks a detail item.
        mSql = mSql + "," + xSQL_Case(m_DataBaseType, "SUB=0", 1, 0)        '是否明细级   1 : 0 
        mSql = mSql + " FROM CWPRG11 v"
        mSql = mSql + " where (v.HDO='" & mUnitNo & "' or v.HDO='')"
        mSql = mSql + " and v.FNO<>''"
        mSql = mSql + " Order By 1,2"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, mSql, pAvi, , iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        '科目余额信息从  科目表(cwPRG10)中取数据信息
        '科目表cwprg10
        ',F,K1,K2,K3,K4,K5,K6,K7,K8,K9
        Dim mSql As String = ""
        OnTranAccount = False
        mSql = "SELECT KNO"
        mSql = mSql + ",NA"
        ' The first character of the account code is exported as the account category.
        mSql = mSql + "," + xSQL_SubString(m_DataBaseType, "KNO", 1, 1)            '科目类别 1.资产 2.负债 3 成本 4 损益 5 所有者权益
        mSql = mSql + ",F"
        Dim j As Integer
        '从前往后检查到第1个为空（如K1=''），则：子科目=前面的所有有值的K
        For j = 1 To iMaxProjectCount
            ' This adds 1 for each of the first iMaxProjectCount characters of CK that is not
            ' empty. For example, with 5 positions and CK = '11', positions 3 to 5 are empty, so
            ' the sum is 2.
            mSql = mSql & IIf(j = 1, ",", "+") & xSQL_Case(m_DataBaseType, xSQL_SubString(m_DataBaseType, "CK", j, 1) + "=''", 0, 1)
        Next

        For j = 1 To iMaxProjectCount
            ' Each flag character of CK is then exported on its own, one column per item slot.
            mSql = mSql + "," + xSQL_SubString(m_DataBaseType, "CK", j, 1)
        Next

        mSql = mSql + " FROM CWPRG10"
        mSql = mSql + " where (HDO='" & mUnitNo & "' or HDO='')"
        mSql = mSql + " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, mSql, pAvi, , iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        '入参数，返回年末余额数据文件
        '表名 ZwWbye
        '账套号,月份,科目,外币币别,期初余额,累计借方,累计贷方,期末余额
        '  1,  200401,K1000000,1,       ,       ,       ,
        Dim mSql As String = ""
        Dim j As Integer
        Dim i As Integer
        OnTranGLBal = False

        '1 参数期初余额和期初累计数
        If OnIsZZGLBal(Me.mFormInfo) = True Then
            For i = BegPeriod To EndPeriod
                ' The outer query adds the three inner parts for each account, so each row holds
                ' the balance before the period, the opening entries and the period's debit and
                ' credit totals.
                mSql = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                mSql = mSql + " FROM ( "
                mSql = mSql + " select a.KNO as KMDM,"
                mSql = mSql & i & " AS QJ "
                ' The signed amount is MY times the entry direction b.f times the account
                ' direction a.F. For example, for an account with F=1, a debit of 100 (f=1) and a
                ' credit of 40 (f=-1) give a balance of 60.
                mSql = mSql + ",sum(b.MY * b.f * a.F) AS QCYE"
                mSql = mSql + ",sum(b.NU * b.f * a.F) AS QCSL"
                mSql = mSql + ", 0 AS JFLJJE "
                mSql = mSql + ", 0 AS DFLJJE "
                mSql = mSql + ", 0 AS JFLJSL "
                mSql = mSql + ", 0 AS DFLJSL "
                mSql = mSql + " from CWPRG10 a"
                ' The prefix LIKE joins each account to its own entries and those of all codes
                ' that start with it, so parent accounts include their sub-accounts.
                mSql = mSql + " left join CWBOOK1 b on b.KNO LIKE rtrim(a.KNO) + '%'"
                ' TT is compared as a YYYYMM string. For example, CurYear 2004 and period 3 give
                ' '200403', so this part covers everything before March.
                mSql = mSql + " where b.tt<'" & CurYear & Format(i, "00") & "'"
                mSql = mSql + " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                mSql = mSql + " group by a.KNO"
                mSql = mSql + " UNION ALL "
                mSql = mSql + " select a.KNO as KMDM,"
                mSql = mSql & i & " AS QJ "
                mSql = mSql + ",sum(b.MY * b.f * a.F) AS QCYE"
                mSql = mSql + ",sum(b.NU * b.f * a.F) AS QCSL"
                mSql = mSql + ", 0 AS JFLJJE "
                mSql = mSql + ", 0 AS DFLJJE "
                mSql = mSql + ", 0 AS JFLJSL "
                mSql = mSql + ", 0 AS DFLJSL "
                mSql = mSql + " from CWPRG10 a"
                mSql = mSql + " left join CWBOOK1 b on b.KNO LIKE rtrim(a.KNO) + '%'"
                ' Entries with ye='0' in the period itself count as opening balance, not as
                ' movement.
                mSql = mSql + " where b.tt = '" & CurYear & Format(i, "00") & "' and b.ye='0'"
                mSql = mSql + " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                mSql = mSql + " group by a.KNO"
                mSql = mSql + " UNION ALL "
                mSql = mSql + " select a.KNO as KMDM,"
                mSql = mSql & i & " AS QJ "
                mSql = mSql + ", 0 AS QCYE "
                mSql = mSql + ", 0 AS QCSL "
                ' Entries with F=1 go to the debit totals and entries with F=-1 go to the credit
                ' totals, for both money and quantity.
                mSql = mSql + ", SUM(CASE WHEN B.F=1 THEN B.MY ELSE 0 END)  AS JFLJJE "
                mSql = mSql + ", SUM(CASE WHEN B.F=-1 THEN B.MY ELSE 0 END) AS DFLJJE "
                mSql = mSql + ", SUM(CASE WHEN B.F=1 THEN B.NU ELSE 0 END) AS JFLJSL "
                mSql = mSql + ", SUM(CASE WHEN B.F=-1 THEN B.NU ELSE 0 END) AS DFLJSL "
                mSql = mSql + " from CWPRG10 a"
                mSql = mSql + " left join CWBOOK1 b on b.KNO LIKE rtrim(a.KNO) + '%'"
                mSql = mSql + " where b.tt='" & CurYear & Format(i, "00") & "'"
                mSql = mSql + " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                mSql = mSql + " group by a.KNO"
                mSql = mSql + " )V "
                mSql = mSql + " GROUP BY V.KMDM"
                mSql = mSql + " order by 1,2"

                ' The sixth argument is False only for the first period and True for later ones,
                ' and the last argument is 1.
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mSql, pAvi, (i > BegPeriod), 1) = False Then Exit Function
                If pAvi.xStoped() = True Then Exit Function
            Next
            pAvi.xAddStep()
        Else


            '1 参数期初余额
            '  期初余额 Z.借 - Z.贷 
            mSql = "select a.kno"

            '2 参数期初数量
            '  期初数量 Z.借数量 - Z.贷数量
            '3 计算帐套第一期s期初借方累计
            '      从帐套第一期初(NNmm)到BegPeriod-1月，汇总发生额 
            '4 计算帐套第一期s期初贷方累计
            '      从帐套第一年到BegPeriod-1月 汇总发生额，生成贷方累计数据（帐套第一期初(NNmm)到BegPeriod-1月，汇总发生额 
            For j = 1 To iMaxProjectCount
                ' One NULL is added per item slot, so every part has the same column count as the
                ' K0 to K4 parts below.
                mSql = mSql + ",NULL"
            Next
            '包括科目本身(科目总帐)及其所有下级科目(科目明细帐).
            mSql = mSql + ",sum(b.MY * b.f * a.F)"
            mSql = mSql + ",sum(b.NU * b.f * a.F)"
            mSql = mSql + " from CWPRG10 a"
            mSql = mSql + " left join CWBOOK1 b on b.KNO LIKE rtrim(a.KNO) + '%'"
            mSql = mSql + " where b.tt<'" & CurYear & Format(BegPeriod, "00") & "'"
            mSql = mSql + " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
            mSql = mSql + " group by a.KNO"
            mSql = mSql + " Union All"
            mSql = mSql + " select a.kno"
            For j = 1 To iMaxProjectCount
                mSql = mSql + ",NULL"
            Next
            mSql = mSql + ",sum(b.MY * b.f * a.F)"
            mSql = mSql + ",sum(b.NU * b.f * a.F)"
            mSql = mSql + " from CWPRG10 a"
            mSql = mSql + " left join CWBOOK1 b on b.KNO LIKE rtrim(a.KNO) + '%'"
            mSql = mSql + " where b.tt = '" & CurYear & Format(BegPeriod, "00") & "' and b.ye='0'"
            mSql = mSql + " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
            '2004.12.24 group by的不是下面的 Case时， 科目编号上级科目编号相同，所隶属的大、小项目不相同时，会将不同明细科目的数据加起来
            '                                                                        而不是作为单独的一行输出。
            mSql = mSql + " group by a.KNO"
            '前10期借方累计
            '匹配的依据为科目表的明细科目项(前10期借方累计),表明该合同科目属于那个项目下的，为是否满足过滤条件的依据
            mSql = mSql + " union all "
            mSql = mSql + " select a.KNO"
            For j = 1 To iMaxProjectCount
                mSql = mSql + ",b.K" & (j - 1)
            Next
            mSql = mSql + ",sum(b.MY * b.f * a.F)"
            mSql = mSql + ",sum(b.NU * b.f * a.F)"
            mSql = mSql + " FROM CWPRG10 a"
            mSql = mSql + ",CWBOOK1 b "
            mSql = mSql + " where b.KNO LIKE rtrim(a.KNO) + '%' "
            mSql = mSql + " and (b.TT < '" & CurYear & Format(BegPeriod, "00") & "')"
            ' The item breakdown also requires the entry's own HDO to be this unit, while the
            ' account may be shared.
            mSql = mSql + " and b.HDO='" & mUnitNo & "'"
            mSql = mSql + " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
            mSql = mSql + " and ("
            For j = 1 To iMaxProjectCount
                ' With 5 slots, this gives "b.K0<>'' or b.K1<>'' or … or b.K4<>''".
                mSql = mSql & IIf(j = 1, "", " or ") & "b.K" & (j - 1) & "<>''"
            Next
            mSql = mSql + " )"
            mSql = mSql + " group by a.KNO"
            For j = 1 To iMaxProjectCount
                mSql = mSql + ",b.K" & (j - 1)
            Next

            mSql = mSql + " union all "
            mSql = mSql + " select a.KNO"
            For j = 1 To iMaxProjectCount
                mSql = mSql + ",b.K" & (j - 1)
            Next
            mSql = mSql + ",sum(b.MY * b.f * a.F)"
            mSql = mSql + ",sum(b.NU * b.f * a.F)"
            mSql = mSql + " FROM CWPRG10 a"
            mSql = mSql + ",CWBOOK1 b "
            mSql = mSql + " where b.KNO LIKE rtrim(a.KNO) + '%' "
            mSql = mSql + " and (b.TT = '" & CurYear & Format(BegPeriod, "00") & "' and b.ye='0')"
            mSql = mSql + " and b.HDO='" & mUnitNo & "'"
            mSql = mSql + " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
            mSql = mSql + " and ("
            For j = 1 To iMaxProjectCount
                mSql = mSql & IIf(j = 1, "", " or ") & "b.K" & (j - 1) & "<>''"
            Next
            mSql = mSql + " )"
            mSql = mSql + " group by a.KNO"
            For j = 1 To iMaxProjectCount
                mSql = mSql + ",b.K" & (j - 1)
            Next

            ' Sorting by the code and then each item column gives "order by 1,2,3,4,5,6" when
            ' there are 5 slots.
            mSql = mSql + " order by 1"
            For j = 1 To iMaxProjectCount
                mSql = mSql + "," & j + 1
            Next
            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mSql, pAvi, , iMaxProjectCount) = False Then Exit Function
            If pAvi.xStoped() = True Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim mSql As String = ""
        Dim j As Integer
        OnTranGLVoucher = False
        ' The first column is NULL, followed by the date as YYYY-MM-DD, the month from characters
        ' 5 and 6 of TT, and the voucher type taken from CERCLS where CER starts with CNO.
        mSql = "SELECT NULL"
        mSql = mSql + "," + fn_Date("m.T")       '年-月-日
        mSql = mSql + "," + xSQL_SubString(m_DataBaseType, "m.TT", 5, 2)          '月    '清除年(第一个字符到第四个字符)
        mSql = mSql + ",(select NA from CERCLS where m.CER like rtrim(CNO)+'%')"    '凭证类型
        mSql = mSql + ",m.CER"
        mSql = mSql + ",m.PN"                     '摘要

        '科目编码
        mSql = mSql + ",b.KNO"
        '自定义余额字段小项目
        For j = 1 To iMaxProjectCount
            mSql = mSql + ",b.K" & (j - 1)
        Next


        ' When no matching zero-amount line exists, the currency is b.MRY. When one exists and
        ' b.MRY is not blank, it becomes "f.MRY(b.MRY)", and otherwise it is f.MRY.
        mSql = mSql + "," + xSQL_Case(m_DataBaseType, "f.MRY is null", "b.MRY", xSQL_IsNull(m_DataBaseType, "b.MRY", "''") + "<>''", "rtrim(f.MRY) + '('+rtrim(b.MRY)+')'", "f.MRY")  '币别(币种)
        ' A line with f=1 fills the debit columns, and any other line fills the credit columns.
        mSql = mSql + "," + xSQL_Case(m_DataBaseType, "b.f=1", "b.MY", "0")      '原币借方
        mSql = mSql + "," + xSQL_Case(m_DataBaseType, "b.f=1", "0", "b.MY")      '原币贷方  '注意：科目总帐中 正数 贷、负数借
        mSql = mSql + "," + xSQL_Case(m_DataBaseType, "b.f=1", "b.NU", "0")      '数量借
        mSql = mSql + "," + xSQL_Case(m_DataBaseType, "b.f=1", "0", "b.NU")      '数量贷
        mSql = mSql + ",(select NA from OPR where OPNO = m.OPP)"        ' 操作员

        mSql = mSql + " FROM (CWDIR1 m"
        mSql = mSql + "  INNER JOIN CWBOOK1 b on m.TT=b.TT and m.CER=b.CER"
        ' f.MY=(b.MY-b.MY) means f.MY=0, so f is a zero-amount line with the same period, voucher,
        ' account and direction.
        mSql = mSql + ") LEFT JOIN CWBOOK1 f on b.TT=f.TT and b.CER=f.CER and b.KNO=f.KNO and b.F=f.F and f.MY=(b.MY-b.MY)"

        mSql = mSql + " where m.HDO='" & mUnitNo & "'"
        ' For example, CurYear 2004 with periods 1 to 3 selects TT between '200401' and '200403'.
        mSql = mSql + " and m.TT between '" & CurYear & Format(BegPeriod, "00") & "' and '" & CurYear & Format(EndPeriod, "00") & "'"
        ' Zero-amount lines are not exported as lines, and they only supply the currency through
        ' f.
        mSql = mSql + " and b.MY<>0"
        ' Lines are ordered by their matching zero line's RN when one exists, so they stay next to
        ' it.
        mSql = mSql + " order by m.TT,m.CER," + xSQL_IsNull(m_DataBaseType, "f.RN", "b.RN") + ",b.RN"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, mSql, pAvi, , iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    '工资数据开始

    Private Function OnTranWage() As Boolean
        Dim sSQL As String = ""
        Dim j As Integer

        OnTranWage = False
        ' GzVal
        sSQL = "select " & xSQL_SubString(m_DataBaseType, "v.TT", 5, 2)
        sSQL = sSQL + ",v.KNO"
        ' The employee name is matched on unit, period and code, so a name is read for the same
        ' month as the value.
        sSQL = sSQL + ",(select NA from GzMen where HDO=v.HDO and TT=v.TT and KNO=v.KNO)"
        sSQL = sSQL + ",(select NA from GzDw where HDO=v.HDO and KNO=v.DW)"
        sSQL = sSQL + ",1"
        sSQL = sSQL + ",(select NA from GzCol where FMT=v.FMT and KNO=v.COL)"
        sSQL = sSQL + ",v.MY"
        sSQL = sSQL + " from GzVal v"
        sSQL = sSQL + " where v.HDO='" & mUnitNo & "'"
        sSQL = sSQL + " and v.TT between '" & CurYear & Format(BegPeriod, "00") & "' and '" & CurYear & Format(EndPeriod, "00") & "'"
        sSQL = sSQL + " order by v.TT,v.KNO,v.COL"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportWage, mFormInfo.MyP8Client, sSQL, pAvi) = False Then Exit Function
        If pAvi.xStoped() = True Then Exit Function

        pAvi.xAddStep()
        OnTranWage = True
    End Function

    '工资数据结束
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the selected list of export file types holds this type.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    '从财务数据库获取相应的选项信息
    Private Function OnGetOption(ByVal sKey As String) As String
        ' sKey is placed into the SQL as a column name, so it must be a column of SYSTAB. The
        ' single value comes back as text, or "" when there is none.
        Dim sSQL As String = "select " & sKey & " from SYSTAB"
        OnGetOption = GetSQLValues(m_sConn, sSQL)
    End Function

    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo L0
        ' A separate client is built with the current m_DataBaseType, so the connection of
        ' mFormInfo.MyP8Client is not changed.
        Dim p8 As New P8Client(m_DataBaseType)
        GetSQLValues = ""
        p8.ConnectionString = sConn
        p8.CommandText = sSQL
        ' A blank value and any error both leave the result as "".
        Dim iValue As String = CStr(xFormat((p8.GetValue).ToString, iDataFormat.iString))
        If iValue <> "" Then
            GetSQLValues = iValue
            Exit Function
        End If
L0:
    End Function

    '返回日期串 YYYY-MM-DD
    Private Function fn_Date(ByVal fDate As String) As String
        ' Builds a SQL expression that turns an 8-character YYYYMMDD column into YYYY-MM-DD. For
        ' example, '20040315' becomes '2004-03-15'.
        fn_Date = xSQL_SubString(m_DataBaseType, fDate, 1, 4) + "+'-'+" + xSQL_SubString(m_DataBaseType, fDate, 5, 2) + "+'-'+" + xSQL_SubString(m_DataBaseType, fDate, 7, 2)
    End Function
End Class
