' Lists the account sets held in an existing finance database and exports the chosen sets' data
' into files through mExportClass. Account sets come from an ini file, an Anywhere data file or a
' database query, and each becomes a TVItems node whose Tag is a DataRow with the columns ZtBh,
' ZtName, Database, ServerName, DBType, UID, PWD and DispName. Selecting an account runs LC_Owner,
' which clears and refills m_sConn, m_sOwner and mLC_Version; LC_Option and fn_TBName read those
' fields, so LC_Owner must run before them. On export, OnTranProc walks the checked nodes, and
' OnMyTranProc runs the V8 chain when the version is above 6 and the V5 chain otherwise. Most
' steps build one SQL string, hand it to mExportClass and advance the shared progress pAvi, and
' temporary views or tables created for a step are dropped after its export succeeds.
Option Strict Off
Imports CommLib
Imports CommLib.clsComm
Imports SysProg
Imports p8Form

Public Class frmSYV5x

#Region "定义"
    Private mFormInfo As New p8Form.clsForm    'p8窗体
    ''' <summary>
    ''' The current account's row, read by index elsewhere: 0 is the code, 2 the database, 3 the
    ''' server, 4 the database type, 5 the UID and 6 the PWD, in the column order that every
    ''' OnLoadAcct* method builds.
    ''' </summary>
    Private vAcct As DataRow                   '帐套信息
    Private pAvi As clsProgress                'avi窗体
    Private lPeriodCount As Integer            '期数
    Private lDays As Integer                   '天数
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the shared globals when the form is built.
    ''' OnMyTranProc copies them again before an export, so the export steps see the values chosen
    ''' at that moment and not the values from construction.
    ''' </summary>
    Private CurYear As Integer = iCurYear      '当前年
    Private BegPeriod As Integer = iBegPeriod  '开始期间
    Private EndPeriod As Integer = iEndPeriod  '结束期间
    Private m_DataBaseType As DBExpand.eDataBaseType '数据库类型
    ''' <summary>
    ''' Holds the selected eExportInfo groups. OnTranProcV5 and OnTranProcV8 run a group's steps
    ''' only when the group is in this list.
    ''' </summary>
    Private iExportInfo As ArrayList = mArrExportInfo           '导出 信息
    ''' <summary>
    ''' The number of project slots in the account, balance and voucher files. It is set to 4 by the
    ''' V5 chain and to 8 by the V8 chain before those steps read it.
    ''' </summary>
    Private iMaxProjectCount As Integer '最大核算项目个数

    ''' <summary>
    ''' The connection to the selected account's database. LC_Owner clears and rebuilds it, and
    ''' OnLoadAcct also sets it. LC_Option, fn_TBName, the temporary-view helpers and every export
    ''' step read it, together with the schema owner in m_sOwner.
    ''' </summary>
    Private m_sConn As String     '全局数据连接字符串
    Private m_DataConn As String  '数据文件的数据连接字符串
    Private BegDate As String
    Private EndDate As String
    Private m_Curdbname As String '当前账套
    Private m_PK_Corp As String = ""

    Dim vProj     '辅助客户，供应商，顶单，职员项目
    '2007-2-18*********************
    Private m_sOwner As String '数据库模式
    '******************************
    Private sDBName As String
    ''' <summary>
    ''' Set by LC_Owner from the account's option table. A value above 6 selects the ZW* queries of
    ''' the V8 chain and offers four export groups; any other value selects the V5 chain and the
    ''' finance group only.
    ''' </summary>
    Private mLC_Version As Double '浪潮版本号
    ''' <summary>
    ''' The year suffix that fn_TBName appends to table names and that LC_Option checks before it
    ''' uses a year table. OnLoadPeriod leaves it empty for the last year, so the last year reads
    ''' the unsuffixed tables.
    ''' </summary>
    Private m_strYear As String
    '2007-3-13Add*******************************
    Dim i_LastYear As Long, i_FirstYear As Long
    ''' <summary>
    ''' sBegDate and sEndDate are the period bounds as strings. OnTranProcV5 and OnTranProcV8 fill
    ''' them, and the voucher, inventory and wage queries compare them as text in their BETWEEN
    ''' filters.
    ''' </summary>
    Private sBegDate As String
    Private sEndDate As String
    Private mServer As String
    '*******************************************
#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Sets up how the form collects data: collection from a database, the four selectable database
    ''' types, only the finance export group at first, SQL Server as the default type, and the file
    ''' names and captions for the ini account file and the Anywhere data file.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called twice: first here with Nothing, and again at the end with mFormInfo
        ' after every setting on it is filled in.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer, CommLib.DBExpand.eDataBaseType.eDB_Oracle, CommLib.DBExpand.eDataBaseType.eDB_Sybase, CommLib.DBExpand.eDataBaseType.eDB_AnyWhere}
        ' LC_Owner widens this list to four groups once it reads a version above 6.
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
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
    ''' 自动搜索相关内容
    ''' </summary>
    ''' <returns>自动搜索相关内容</returns>
    ''' <remarks></remarks>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        ' The result is a list of Hashtables with the keys sName and sPara. The list stays empty
        ' when the uninstall entry is missing, does not match, or has no install path.
        Dim mHT As New Hashtable
        Dim mclsAllInfo As New ArrayList
        Dim sPath As String = ""

        '浪潮 
        sName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Product_Name", "DisplayName", "")
        ' The display name must be non-empty and must match at least one of the three Like
        ' patterns before the install path is looked up.
        If sName <> "" And (sName Like "*中油*" Or sName Like "*中石化*" Or sName Like "*中石油*") Then
            ' An empty path means no install location was found, and then nothing is added to the
            ' result.
            sPath = xGetUninstallPath("Product_Name", " ")

            If sPath <> "" Then
                mHT.Add("sName", sName)
                mHT.Add("sPara", sPath)
                mclsAllInfo.Add(mHT)

            End If
        End If

        Return mclsAllInfo
    End Function

    ''' <summary>
    ''' 自动搜索的相关处理
    ''' </summary>
    ''' <param name="StartPara"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' StartPara is treated as a folder and is accepted only when lscw.ini exists inside it. On
        ' success the full ini path becomes the account file and is shown in cobServer. An empty
        ' StartPara, a missing file or any runtime error leaves the result False, because errors
        ' jump straight to L0.
        On Error GoTo L0
        OnAutoSearch = False
        Dim m As String
        If StartPara = "" Then Exit Function
        m = StartPara & "\lscw.ini"
        If System.IO.File.Exists(m) Then
            mFormInfo.AcctFile = m
            OnAutoSearch = True
            cobServer.Text = m
        End If
L0:
    End Function

    ''' <summary>
    ''' The base receives a new, empty table list in place of dbname; only v is passed through
    ''' unchanged.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim aTable As New ArrayList
        MyBase.OnTranTableProc(aTable, v)
    End Sub

    ''' <summary>
    ''' Reads the ini account file section by section and returns one AcctData row for each usable
    ''' section. Only sections whose name starts with SQLCA, in any case, are read, and a section is
    ''' kept only when both its ZtName and DBMS values are non-empty.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim NewTable As DataTable = Nothing
        ' An empty file name, or a missing file after its message, leaves the result Nothing;
        ' OnLoadTree checks for Nothing and stops without building a tree.
        If sFile = "" Then Exit Function

        If System.IO.File.Exists(sFile) = False Then
            ModPub.MsgBox("浪潮数据库配置文件丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If

        Dim sNames As Object = Nothing
        ' sNames receives the section names as an array, which the loop below walks from LBound to
        ' UBound.
        DBExpand.xReadProFileSectionNames(sFile, sNames)

        Dim i, ii As Long
        ii = 0
        Dim sZtName, sZtBH, sBaseName, sServerName, sDBMS As String
        Dim vRows As DataRow
        NewTable = New DataTable
        NewTable.TableName = "AcctData"
        NewTable.Columns.Add("ZtBh")
        NewTable.Columns.Add("ZtName")
        NewTable.Columns.Add("Database")
        NewTable.Columns.Add("ServerName")
        NewTable.Columns.Add("DBType")
        NewTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        NewTable.Columns.Add("UID")
        NewTable.Columns.Add("PWD")
        NewTable.Columns.Add("DispName")
        For i = LBound(sNames) To UBound(sNames)
            If UCase(Strings.Left(sNames(i), 5)) = "SQLCA" Then
                sZtBH = Trim(DBExpand.xReadProFile(sFile, sNames(i), "ZtBh"))
                ' Without a ZtBh key, the code is the section name minus its first five
                ' characters. For example, a section named SQLCA01 gives the code 01.
                If sZtBH = "" Then
                    sZtBH = sNames(i)
                    sZtBH = Strings.Right(sZtBH, Len(sZtBH) - 5)
                End If
                sZtName = clsComm.xFormat(Trim(DBExpand.xReadProFile(sFile, sNames(i), "ZtName")))
                sServerName = Trim(DBExpand.xReadProFile(sFile, sNames(i), "ServerName"))
                sDBMS = Trim(DBExpand.xReadProFile(sFile, sNames(i), "DBMS"))
                sBaseName = Trim(DBExpand.xReadProFile(sFile, sNames(i), "Database"))
                If sZtName <> "" And sDBMS <> "" Then
                    vRows = NewTable.NewRow
                    vRows("ZtBh") = sZtBH
                    vRows("ZtName") = sZtName
                    vRows("ServerName") = sServerName
                    vRows("Database") = sBaseName

                    'data type from.
                    Select Case UCase(Strings.Left(sDBMS, 3))
                        ' The first three letters of DBMS, upper-cased, choose the type: SYC gives
                        ' Sybase, ORA Oracle, MSS SQL Server, and anything else Anywhere. Each
                        ' branch also fills default login values and sets mFormInfo.eDataBaseType,
                        ' so after the loop the form's type is that of the last section kept.
                        Case "SYC"
                            vRows("DBType") = DBExpand.eDataBaseType.eDB_Sybase
                            mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Sybase
                            vRows("UID") = "sa"
                            vRows("PWD") = ""
                        Case "ORA"
                            vRows("DBType") = DBExpand.eDataBaseType.eDB_Oracle
                            mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle
                            vRows("UID") = "system"
                            vRows("PWD") = "manager"
                        Case "MSS"
                            vRows("DBType") = DBExpand.eDataBaseType.eDB_SQLServer
                            mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
                            vRows("UID") = "sa"
                            vRows("PWD") = ""
                        Case Else
                            vRows("DBType") = DBExpand.eDataBaseType.eDB_AnyWhere
                            mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere
                            vRows("UID") = "dba"
                            vRows("PWD") = "sql"
                    End Select
                    ' DispName joins the code and the name with | when there is a code, then adds
                    ' the type name in brackets. For example, code 01 and name N give 01|N
                    ' followed by the name that xGetDatabaseTypeName returns for the type.
                    vRows("DispName") = IIf(sZtBH <> "", sZtBH & "|" & sZtName, sZtName) & " (" & DBExpand.xGetDatabaseTypeName(CInt(vRows("DBType"))) & ")"
                    ii = ii + 1
                    NewTable.Rows.Add(vRows)
                End If
            End If
        Next

        OnLoadAcctFile = NewTable

        ' The table is returned even when it has no rows; the count only decides whether the
        ' warning is shown.
        If ii = 0 Then
            ModPub.MsgBox("无可用帐套信息!", MsgBoxStyle.Critical)
        End If
    End Function

    ''' <summary>
    ''' Lists every database on the server that xSQL_FindDB reports for LSCONF and returns one row
    ''' per database. NewTable is assigned as the result before any query runs, so every early exit
    ''' still returns this table, possibly with no rows.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim arr As New ArrayList
        Dim NewTable As New DataTable
        NewTable.TableName = "AcctData"
        NewTable.Columns.Add("ZtBh")
        NewTable.Columns.Add("ZtName")
        NewTable.Columns.Add("Database")
        NewTable.Columns.Add("ServerName")
        NewTable.Columns.Add("DBType")
        NewTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        NewTable.Columns.Add("UID")
        NewTable.Columns.Add("PWD")
        NewTable.Columns.Add("DispName")
        OnLoadAcctMore = NewTable
        '*** 从软件中读取
        arr = DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "LSCONF", 0)
        Dim i As Integer

        If CType(arr(0), DataTable).Rows.Count = 0 Then
            ModPub.MsgBox("无可用帐套信息!", MsgBoxStyle.Critical)
            Exit Function
        End If

        Dim vRows As DataRow
        Dim sZtBh As String
        For i = 0 To CType(arr(0), DataTable).Rows.Count - 1
            ' LC_Owner connects to this database and resets m_sConn. If it fails, the GoTo leaves
            ' the whole function; because the result already refers to NewTable, the rows added
            ' before the failure are still returned.
            If LC_Owner("", cobServer.Text, CType(arr(0), DataTable).Rows(i).Item(0)) = False Then GoTo L0
            ' A non-empty CW_SYDWMC value from this database is added to ZtName after a |. For
            ' example, database D with the value U gives ZtName D|U, while DispName stays D.
            sZtBh = LC_Option("CW_SYDWMC", 0)
            vRows = NewTable.NewRow
            ' ZtBh stays empty, so when the row is selected OnLoadYear calls LC_Owner with an
            ' empty code, and LC_Owner works from the database name directly.
            vRows("ZtBh") = ""
            vRows("ZtName") = CType(arr(0), DataTable).Rows(i).Item(0) & IIf(sZtBh <> "", "|" & sZtBh, "")
            vRows("Database") = CType(arr(0), DataTable).Rows(i).Item(0)
            vRows("ServerName") = cobServer.Text
            vRows("DBType") = m_DataBaseType
            vRows("UID") = txtUID.Text
            vRows("PWD") = txtPWD.Text
            vRows("DispName") = CType(arr(0), DataTable).Rows(i).Item(0)
            NewTable.Rows.Add(vRows)
        Next
        OnLoadAcctMore = NewTable
L0:
    End Function

    ''' <summary>
    ''' Builds a one-row AcctData table for an Anywhere data file, named after the file without its
    ''' extension. For any other database type, the table comes back with no rows. When LC_Owner
    ''' fails, the result is Nothing.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim NewTable As New DataTable

        OnLoadDataFile = Nothing
        Dim Table As New DataTable
        Table.TableName = "AcctData"
        Table.Columns.Add("ZtBh")
        Table.Columns.Add("ZtName")
        Table.Columns.Add("Database")
        Table.Columns.Add("ServerName")
        Table.Columns.Add("DBType")
        Table.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        Table.Columns.Add("UID")
        Table.Columns.Add("PWD")
        Table.Columns.Add("DispName")

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            Dim vRows As DataRow
            Dim sZtBh As String
            vRows = Table.NewRow
            ' GoTo L0 skips the assignment of Table to the result, so the function returns the
            ' Nothing set at its start.
            If LC_Owner("", cobServer.Text, sFile) = False Then GoTo L0
            sZtBh = LC_Option("CW_SYDWMC", 0)
            vRows("ZtBh") = ""
            vRows("ZtName") = clsComm.xGetFileNameWOExt(sFile) & IIf(sZtBh <> "", "|" & sZtBh, "")
            vRows("ServerName") = ""
            ' Database holds the full file path, which OnLoadYear later passes to LC_Owner as the
            ' database name.
            vRows("Database") = sFile
            vRows("DBType") = m_DataBaseType
            vRows("UID") = txtUID.Text
            vRows("PWD") = txtPWD.Text
            vRows("DispName") = clsComm.xGetFileNameWOExt(sFile)
            Table.Rows.Add(vRows)
        End If
        OnLoadDataFile = Table
L0:
    End Function

    ''' <summary>
    ''' Reads LSZTXX from a catalog database and returns one row per entry with a non-empty code, in
    ''' code order. The catalog is system on Oracle and cwmaster on SQL Server and Sybase; other
    ''' types get no database name. Building the connection also overwrites m_sConn.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        Dim pTable As New DataTable
        Dim NewTable As DataTable
        '--定义连接数据库--
        Dim sOwner As String
        Dim sSql As String
        sOwner = ""

        Select Case m_DataBaseType
            Case DBExpand.eDataBaseType.eDB_Oracle
                sOwner = "system"
            Case DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_Sybase
                sOwner = "cwmaster"
        End Select
        ' bolConWithServer chooses between the server name in cobServer and the separate IP,
        ' instance and port boxes. LC_Owner uses the same switch.
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sOwner, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sOwner, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        '-----数据库库接定义结束---
        sSql = "Select F_ZTBH,F_ZTMC,F_NAME "
        sSql = sSql & " from LSZTXX "
        sSql = sSql & " order by F_ZTBH"
        ' The shared client now points at the catalog connection. LC_Owner replaces that
        ' connection when an account is opened.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        pTable = mFormInfo.MyP8Client.GetDataTable()
        Dim P8Row As DataRow

        NewTable = New DataTable
        NewTable.TableName = "AcctData"
        NewTable.Columns.Add("ZtBh")
        NewTable.Columns.Add("ZtName")
        NewTable.Columns.Add("Database")
        NewTable.Columns.Add("ServerName")
        NewTable.Columns.Add("DBType")
        NewTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        NewTable.Columns.Add("UID")
        NewTable.Columns.Add("PWD")
        NewTable.Columns.Add("DispName")

        Dim i As Integer
        For i = 0 To pTable.Rows.Count - 1
            ' Rows with an empty code are skipped. DispName is code|name, and Database takes the
            ' third column, F_NAME.
            If clsComm.xFormat(pTable.Rows(i).Item(0)) <> "" Then
                P8Row = NewTable.NewRow
                P8Row("ZtBh") = clsComm.xFormat(pTable.Rows(i).Item(0))
                P8Row("ZtName") = clsComm.xFormat(pTable.Rows(i).Item(1))
                P8Row("ServerName") = cobServer.Text
                P8Row("Database") = clsComm.xFormat(pTable.Rows(i).Item(2))
                P8Row("DBType") = m_DataBaseType
                P8Row("UID") = txtUID.Text
                P8Row("PWD") = txtPWD.Text
                P8Row("DispName") = clsComm.xFormat(pTable.Rows(i).Item(0)) & "|" & clsComm.xFormat(pTable.Rows(i).Item(1))
                NewTable.Rows.Add(P8Row)
            End If
        Next
        OnLoadAcct = NewTable
    End Function

    ''' <summary>
    ''' Starts an export. It stops at once when OnCheckInput fails. Otherwise it creates the
    ''' single-bar progress that every step shares, walks the tree so that each checked account goes
    ''' through OnTranBatch, and then calls OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        ' The progress length comes from clsProStep.OnGetSetp, and the export steps advance it
        ' with xAddStep.
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        ' pAvi and mFormInfo.TranPgr must exist before the tree walk, because the steps of each
        ' account's export call pAvi.
        GetNode(TVItems)
        OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Walks the tree depth first. A checked node with no children whose Tag is a DataRow is
    ''' exported through iniTranPar; every other node is searched recursively, so checked children
    ''' under unchecked parents are still reached. The result is True once any node has been
    ''' exported, and otherwise stays at the default False.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim eNode As TreeNode
        ' e is typed Object and bound late under Option Strict Off, so the same call accepts the
        ' TreeView at the top and a TreeNode lower down.
        For Each eNode In e.Nodes
            If eNode.Checked = True AndAlso eNode.Nodes.Count = 0 AndAlso eNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(eNode)
            Else
                GetNode(eNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Makes the node's row the current account and sets sCompanyName to the trimmed text after the
    ''' first |, or to the whole text when there is no |. For example, 01 | Name gives Name. It then
    ''' runs OnTranBatch for this account.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        OnTranBatch()
    End Function

    ''' <summary>
    ''' Rebuilds TVItems from one source. Account style reads the ini file; otherwise Anywhere reads
    ''' a data file, and other types run OnLoadAcct or OnLoadAcctMore according to m_eLoadType. Each
    ''' row becomes a root node that shows ZtName and has the row as its Tag. The first account is
    ''' then selected, and any error is shown in a message.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        MyBase.OnLoadTree(Nothing)
        Dim pTable As DataTable
        Dim SQL_dev_where As String = ""
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        pTable = Nothing
        Dim NewNode As TreeNode
        ' m_DataBaseType was copied from the form just above, and the Anywhere branch below
        ' depends on it.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            ' vData replaces the stored account file only when it names an existing file;
            ' otherwise the earlier mAcctFile is used again.
            If System.IO.File.Exists(vData) Then
                mFormInfo.mAcctFile = vData
            End If
            pTable = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                pTable = OnLoadDataFile(vData)
            Else
                If m_eLoadType = frmP8Form.eLoadType.Acct Then
                    pTable = OnLoadAcct()
                ElseIf m_eLoadType = frmP8Form.eLoadType.AcctMore Then
                    pTable = OnLoadAcctMore()
                End If
            End If
        End If
        Dim RowNums As Integer
        ' Nothing comes back for a missing file, a failed LC_Owner in OnLoadDataFile, or an
        ' m_eLoadType that matches neither branch. In those cases the tree stays empty.
        If IsNothing(pTable) Then Exit Sub
        For RowNums = 0 To pTable.Rows.Count - 1
            m_DataBaseType = mFormInfo.eDataBaseType
            NewNode = TVItems.Nodes.Add(pTable.Rows(RowNums).Item(1))
            NewNode.Tag = pTable.Rows(RowNums)
            ' sDBName and mServer are overwritten for every row, so after the loop they hold the
            ' last row's values.
            sDBName = CStr(pTable.Rows(RowNums).Item(2))
            mServer = CStr(pTable.Rows(RowNums).Item(3))
            ' The login boxes are filled only while they are empty. The first row's UID and PWD
            ' therefore win, and anything the user typed is kept.
            If txtUID.Text = "" Then
                txtUID.Text = pTable.Rows(RowNums).Item(5)
            End If
            If txtPWD.Text = "" Then
                txtPWD.Text = pTable.Rows(RowNums).Item(6)
            End If
            NewNode.Expand()

        Next

        OnSelectFristAcct(TVItems)
        Return
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Runs when a node is chosen. For an account node it stores the row, sets sCompanyName from
    ''' the text after |, then loads the years and after that the periods. The order matters because
    ''' OnLoadPeriod compares against the first and last years that OnLoadYear stores. A node whose
    ''' Tag is not a DataRow only reaches the base calls.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        On Error GoTo L0
        MyBase.OnLoadTreeItem(Nothing)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
        MyBase.OnLoadTreeItem(Nothing)
        Return
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Opens the selected account through LC_Owner, creates a fresh P8Client on its connection, and
    ''' reads the first and last years from option values before passing them to the base. The two
    ''' parameters are not used; both years are recomputed.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        MyBase.OnLoadYear(0, 0)
        '===================================
        Dim sZtBh, sName, sServer, sUID, sPWD As String
        ' The row is read by index: 0 code, 2 database, 3 server, 4 type, 5 UID, 6 PWD. The type
        ' is stored in m_DataBaseType before LC_Owner runs, because LC_Owner builds its clients
        ' from it.
        sZtBh = vAcct(0)
        sName = vAcct(2)
        sServer = vAcct(3)
        m_DataBaseType = CInt(vAcct(4))
        sUID = vAcct(5)
        sPWD = vAcct(6)
        ' Empty login boxes get fixed defaults for Anywhere and Oracle. For other types they get
        ' the UID and PWD stored in the row.
        If txtUID.Text = "" Then
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                txtUID.Text = "dba"
                txtPWD.Text = "sql"
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                txtUID.Text = "system"
                txtPWD.Text = "manager"
            Else
                txtUID.Text = sUID
                txtPWD.Text = sPWD
            End If
        End If
        ' When LC_Owner fails, the years stay as the first base call left them, with zeros.
        If LC_Owner(sZtBh, sServer, sName) = False Then Exit Function
        '创建p8客户端***************************************************************
        mFormInfo.MyP8Client = New P8Client(mFormInfo.eDataBaseType)
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Each year is Val of the first four characters of an option value, so a value that starts
        ' with 1234 gives 1234, and an empty or non-numeric value gives 0. ZW_KJND is tried when
        ' ZW_KJRQ gives 0. If either year is still 0, both are read again from ZW_QSDATE and
        ' ZW_LSCWRQ.
        iBegYear = CInt(Val(Strings.Left(LC_Option("ZW_CSNDQJ", 0), 4)))
        iEndYear = CInt(Val(Strings.Left(LC_Option("ZW_KJRQ", 0), 4)))
        If iEndYear = 0 Then iEndYear = CInt(Val(Strings.Left(LC_Option("ZW_KJND", 0), 4)))
        If iBegYear = 0 Or iEndYear = 0 Then
            iBegYear = CInt(Val(Strings.Left(LC_Option("ZW_QSDATE", 0), 4)))
            iEndYear = CInt(Val(Strings.Left(LC_Option("ZW_LSCWRQ", 0), 4)))
        End If

        ' OnLoadPeriod compares the chosen year with these two values.
        i_LastYear = iEndYear : i_FirstYear = iBegYear

        MyBase.OnLoadYear(iBegYear, iEndYear)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function


    ''' <summary>
    ''' Lists the periods offered for the chosen year. lMaxPeriod is never assigned before its
    ''' check, so the list always ends at 12. The list starts at 1, except in the first year, where
    ''' the start comes from ZW_QSDATE.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        Dim lYear As Integer
        Dim arr As New ArrayList
        Dim lMinPeriod As Long, lMaxPeriod As Long

        MyBase.OnLoadPeriod(Nothing)
        lYear = mFormInfo.iBegYear
        ' Year 0 means no year has been chosen, and the base keeps the empty list from its Nothing
        ' call.
        If lYear = 0 Then Exit Function
        ' The year as text for earlier years and an empty string for the last year. This decides
        ' whether fn_TBName and LC_Option use year-suffixed tables.
        m_strYear = CStr(IIf(lYear = i_LastYear, "", lYear))
        ' The start is Val of characters five and six of ZW_QSDATE. For example, 07 in those
        ' positions gives periods 7 to 12, while 00 or non-numeric text falls back to 1.
        If lYear = i_FirstYear Then lMinPeriod = CLng(Val(Mid(LC_Option("ZW_QSDATE", 0), 5, 2)))
        If lMinPeriod = 0 Then lMinPeriod = 1
        If lMaxPeriod = 0 Then lMaxPeriod = 12

        Dim i As Integer
        For i = lMinPeriod To lMaxPeriod
            arr.Add(i)
        Next

        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
#Region "From V5"       '********************** From V5.x 导出帐 开始*********************************

    ''' <summary>
    ''' 导出期数
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranPeriod() As Boolean
        ' Writes twelve monthly periods for CurYear through xExportPeriod. Like every step in the
        ' chains, it returns False when the export fails or the user has stopped the progress, and
        ' only a completed step calls xAddStep and returns True.
        Dim sSql As String = ""
        OnTranPeriod = False

        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' 5.0 核算项目类别
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectTypeV5() As Boolean
        ' Builds the project type list. The C, E and D rows each appear only when their source
        ' table has at least one row, because SELECT distinct of constants returns one row for a
        ' non-empty table and none for an empty one. One P row is added per LSHSFL entry, coded P
        ' followed by F_FLBH.
        On Error Resume Next
        Dim sSql As String = ""
        OnTranProjectTypeV5 = False

        ' Four slots: C, E, D and one custom type, the same four project columns that
        ' OnTranAccountV5 fills.
        iMaxProjectCount = 4 '最大核算项目为4

        sSql = ""
        ' Anywhere gets English labels and the other types the Chinese ones; the codes are the
        ' same in both branches.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            sSql &= " SELECT distinct 'C','Customer'"
            sSql &= " from " & fn_TBName("LSWLDW")
            sSql &= " union all"
            sSql &= " SELECT distinct 'E','Employee'"
            sSql &= " from " & fn_TBName("LSZGZD")
            sSql &= " union all"
            sSql &= " SELECT distinct 'D','Department'"
            sSql &= " from " & fn_TBName("LSDWZD")
        Else
            sSql &= " SELECT distinct 'C','往来核算'"
            sSql &= " from " & fn_TBName("LSWLDW")
            sSql &= " union all"
            sSql &= " SELECT distinct 'E','个人核算'"
            sSql &= " from " & fn_TBName("LSZGZD")
            sSql &= " union all"
            sSql &= " SELECT distinct 'D','部门核算'"
            sSql &= " from " & fn_TBName("LSDWZD")
        End If

        '自定义核算类型
        sSql &= " union all"
        ' Oracle joins strings with || and the other types with +. The same switch appears
        ' wherever a P code is built.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSql &= " SELECT 'P'||F_FLBH"
        Else
            sSql &= " SELECT 'P'+F_FLBH"
        End If
        sSql &= ",F_FLMC"
        sSql &= " from " & fn_TBName("LSHSFL")

        '排序
        sSql &= " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()
        OnTranProjectTypeV5 = True
    End Function

    ''' <summary>
    ''' 5.0 核算项目
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectV5() As Boolean
        ' Builds the project list in six columns: type code, project code, name, parent code,
        ' level and detail flag. C, E and D rows are flat, with an empty parent, level 1 and flag
        ' 1. Custom rows from LSHSZD take a code cut by LC_DM_V5, a parent from LC_PDM_V5, the
        ' level F_HSJS and the flag F_MX, sorted by type and then code.
        On Error Resume Next
        Dim sSql As String = ""
        OnTranProjectV5 = False

        sSql = ""
        sSql &= " SELECT 'C'"
        sSql &= ",F_DWBH"
        sSql &= ",F_DWMC"
        sSql &= ",''"
        sSql &= ",'1'"
        sSql &= ",1"
        sSql &= " FROM  " & fn_TBName("LSWLDW")
        sSql &= " union all"
        sSql &= " SELECT 'E'"
        sSql &= ",F_ZGBH"
        sSql &= ",F_NAME"
        sSql &= ",''"
        sSql &= ",'1'"
        sSql &= ",1"
        sSql &= " from " & fn_TBName("LSZGZD")
        sSql &= " union all"
        sSql &= " SELECT 'D'"
        sSql &= ",F_DWBH"
        sSql &= ",F_DWMC"
        sSql &= ",''"
        sSql &= ",'1'"
        sSql &= ",1"
        sSql &= " from " & fn_TBName("LSDWZD")
        sSql &= " union all"
        '自定义核算类型
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSql &= " SELECT 'P'||F_FLBH"
        Else
            sSql &= " SELECT 'P'+F_FLBH"
        End If
        ' The structure string is read with CurYear, so LC_Option reads the year's option table
        ' whenever m_strYear is set.
        sSql &= "," & LC_DM_V5("F_HSBH", "F_HSJS", LC_Option("ZW_HSSTRU", CurYear))
        sSql &= ",F_HSMC"
        sSql &= "," & LC_PDM_V5("F_HSBH", "F_HSJS", LC_Option("ZW_HSSTRU", CurYear))
        sSql &= ",F_HSJS"
        sSql &= ",F_MX"
        sSql &= " FROM  " & fn_TBName("LSHSZD")

        '排序
        sSql &= " ORDER BY 1,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()
        OnTranProjectV5 = True
    End Function
    ''' <summary>
    ''' 5.0 科目
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranAccountV5() As Boolean
        ' Builds the account file. It holds the code cut to its level's length, the name, F_KMSX,
        ' a direction of 1 for F_KMSX 01 or 04 and -1 otherwise, a count of project types, and the
        ' four project slots C, E, D and P.
        On Error Resume Next
        Dim sSql As String = "", pTable As New DataTable
        OnTranAccountV5 = False

        sSql = ""
        sSql = "SELECT " & LC_DM_V5("F_KMBH", "F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
        sSql &= ",F_KMMC"
        sSql &= ",F_KMSX"
        sSql &= ",case when F_KMSX='01' or F_KMSX='04' then 1 else -1 end"
        ' The count adds F_DW, F_GR twice, and 1 for a non-empty F_FLBH, with null flags counted
        ' as 0; the E and D slots both follow F_GR. For example, F_DW 1, F_GR 1 and F_FLBH 05 give
        ' 1+1+1+1 = 4 with slots C, E, D and P05. F_DW 1 alone gives 1 with only C.
        sSql &= "," & DBExpand.xSQL_IsNull(m_DataBaseType, "F_DW", "0")
        sSql &= "+" & DBExpand.xSQL_IsNull(m_DataBaseType, "F_GR", "0")
        sSql &= "+" & DBExpand.xSQL_IsNull(m_DataBaseType, "F_GR", "0")
        sSql &= "+case when F_FLBH<>'' then 1 else 0 end "
        sSql &= ",case when F_DW=1 then 'C' else NULL end "
        sSql &= ",case when F_GR=1 then 'E' else NULL end "
        sSql &= ",case when F_GR=1 then 'D' else NULL end "
        sSql &= ",case when F_FLBH<> '' then "
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSql &= " 'P'||F_FLBH"
        Else
            sSql &= " 'P'+F_FLBH"
        End If
        sSql &= " else NULL end"
        sSql &= " FROM  " & fn_TBName("LSKMZD")
        sSql &= " Order by F_KMBH"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()
        OnTranAccountV5 = True
    End Function

    ''' <summary>
    ''' 5.0 科目余额 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLBalV5() As Boolean
        ' Writes balances in one of two layouts chosen by clsFormExpand.OnIsZZGLBal. The first
        ' runs one query per period, with the opening amount and quantity and that period's debit
        ' and credit movements. The second runs one query for the opening balance of BegPeriod,
        ' broken down by project.
        On Error Resume Next
        Dim i As Integer
        Dim sSql As String = ""
        OnTranGLBalV5 = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' The opening values for period i are the closing columns of period i-1, or F_SNJZ and
            ' F_SNSL for period 1. For example, period 3 reads F_YE02 and F_SL02 with the
            ' movements F_jf03, F_df03, F_js03 and F_ds03.
            For i = BegPeriod To EndPeriod
                sSql = "SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
                sSql &= "," & CStr(i)
                If i = 1 Then
                    sSql &= ",b.F_SNJZ "
                Else
                    sSql &= ",b.F_YE" & Format(i - 1, "00")
                End If
                ' Amounts and quantities are multiplied by +1 for F_KMSX 01 or 04 and by -1
                ' otherwise, the same sign that OnTranAccountV5 exports as the direction.
                sSql &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"
                If i = 1 Then
                    sSql &= ",s.F_SNSL "
                Else
                    sSql &= ",s.F_SL" & Format(i - 1, "00")
                End If
                sSql &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"
                sSql &= ",b.F_jf" & Format(i, "00")
                sSql &= ",b.F_df" & Format(i, "00")

                sSql &= ",s.F_js" & Format(i, "00")
                sSql &= ",s.F_ds" & Format(i, "00")
                sSql &= " FROM  " & fn_TBName("LSKMZD", "b")
                sSql &= ", " & fn_TBName("LSKMSL", "s")
                ' The outer join keeps accounts that have no quantity row. It is written with (+)
                ' on Oracle and *= on the other types.
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                    sSql &= " where b.F_KMBH = s.F_KMBH(+)"
                Else
                    sSql &= " where b.F_KMBH *= s.F_KMBH"
                End If
                sSql &= " order by 1,2"
                ' The BegPeriod query is exported with the default call, and every later period
                ' passes True as the extra argument. A failure in any period ends the step without
                ' xAddStep.
                If i = BegPeriod Then
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
                Else
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, True) = False Then Exit Function
                End If
            Next
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        Else
            ' In the opening layout the columns are code, four project slots, amount and quantity.
            ' Four queries are joined by UNION ALL: accounts with empty slots; F_DW accounts per
            ' LSWLJE row, filling slot one; F_GR accounts per LSZGJE row, filling slots two and
            ' three with quantity 0; and accounts with F_FLBH per custom project, filling slot
            ' four.
            sSql = ""
            sSql = "SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            sSql &= ",''"
            sSql &= ",''"
            sSql &= ",''"
            sSql &= ",''"
            ' BegPeriod 1 reads F_SNJZ and F_SNSL; any later BegPeriod reads the closing columns
            ' of the period before it. For example, BegPeriod 4 reads F_YE03 and F_SL03.
            If BegPeriod = 1 Then
                sSql &= ",b.F_SNJZ "
            Else
                sSql &= ",b.F_YE" & Format(BegPeriod - 1, "00")
            End If
            sSql &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"
            If BegPeriod = 1 Then
                sSql &= ",s.F_SNSL "
            Else
                sSql &= ",s.F_SL" & Format(BegPeriod - 1, "00")
            End If
            sSql &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"
            sSql &= " FROM  " & fn_TBName("LSKMZD", "b")
            sSql &= ", " & fn_TBName("LSKMSL", "s")
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSql &= " where b.F_KMBH = s.F_KMBH(+)"
            Else
                sSql &= " where b.F_KMBH *= s.F_KMBH"
            End If

            sSql &= vbCrLf & " UNION ALL " & vbCrLf

            sSql &= " SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            sSql &= ",a.F_DWBH"
            sSql &= ",''"
            sSql &= ",''"
            sSql &= ",''"
            If BegPeriod = 1 Then
                sSql &= ",a.F_SNJZ"
            Else
                sSql &= ",a.F_YE" & Format(BegPeriod - 1, "00")
            End If
            sSql &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"
            If BegPeriod = 1 Then
                sSql &= ",s.F_SNSL "
            Else
                sSql &= ",s.F_SL" & Format(BegPeriod - 1, "00")
            End If
            sSql &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"
            sSql &= " From " & fn_TBName("LSKMZD", "b")
            sSql &= ", " & fn_TBName("LSWLJE", "a")
            sSql &= ", " & fn_TBName("LSWLSL", "s")
            sSql &= " where b.F_DW=1"
            sSql &= " and a.F_KMBH = b.F_KMBH"
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSql &= " and a.F_KMBH = s.F_KMBH(+)"
                sSql &= " and a.F_DWBH = s.F_DWBH(+)"
            Else
                sSql &= " and a.F_KMBH *= s.F_KMBH"
                sSql &= " and a.F_DWBH *= s.F_DWBH"
            End If

            sSql &= vbCrLf & " UNION ALL " & vbCrLf

            sSql &= " SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            sSql &= ",''"
            sSql &= ",w.F_ZGBH"
            sSql &= ",w.F_DWBH"
            sSql &= ",''"
            If BegPeriod = 1 Then
                sSql &= ",a.F_SNJZ"
            Else
                sSql &= ",a.F_YE" & Format(BegPeriod - 1, "00")
            End If
            sSql &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"
            sSql &= ",0"

            sSql &= " From " & fn_TBName("LSKMZD", "b")
            sSql &= ", " & fn_TBName("LSZGZD", "w")
            sSql &= ", " & fn_TBName("LSZGJE", "a")
            sSql &= " where b.F_GR=1"
            sSql &= " and b.F_KMBH = a.F_KMBH"
            sSql &= " and w.F_ZGBH = a.F_ZGBH"

            sSql &= vbCrLf & " UNION ALL " & vbCrLf
            '自定义核算类型
            Dim sTemp As String
            sSql &= " SELECT " & LC_DM_V5("b.F_KMBH", "b.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
            sSql &= ",''"
            sSql &= ",''"
            sSql &= ",''"
            sSql &= "," & LC_DM_V5("b.F_HSBH", "b.F_HSJS", LC_Option("ZW_HSSTRU", CurYear))

            If BegPeriod = 1 Then
                sSql &= ",a.F_SNJZ"
            Else
                sSql &= ",a.F_YE" & Format(BegPeriod - 1, "00")
            End If
            sSql &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"
            If BegPeriod = 1 Then
                sSql &= ",s.F_SNSL "
            Else
                sSql &= ",s.F_SL" & Format(BegPeriod - 1, "00")
            End If
            sSql &= " * (case when b.F_KMSX='01' or b.F_KMSX='04' then 1 else -1 end)"

            ' The product of accounts and custom projects goes through LC_Make_View. On Anywhere
            ' and Sybase it becomes a real view; on other types it becomes an inline subquery. In
            ' both cases it is aliased b.
            sTemp = " select b.*,w.F_HSJS,w.F_HSBH"
            sTemp &= " From " & fn_TBName("LSKMZD", "b")
            sTemp &= ", " & fn_TBName("LSHSZD", "w")
            sTemp &= " Where b.F_FLBH = w.F_FLBH"
            sTemp = LC_Make_View(sTemp)

            sSql &= " From " & sTemp & " b"
            sSql &= ", " & fn_TBName("LSHSJE", "a")
            sSql &= ", " & fn_TBName("LSHSSL", "s")
            sSql &= " where b.F_FLBH <> ''"

            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSql &= " and b.F_KMBH = a.F_KMBH(+)"
                sSql &= " and b.F_HSBH = a.F_HSBH(+)"

                sSql &= " and b.F_KMBH = s.F_KMBH(+)"
                sSql &= " and b.F_HSBH = s.F_HSBH(+)"
            Else
                sSql &= " and b.F_KMBH *= a.F_KMBH"
                sSql &= " and b.F_HSBH *= a.F_HSBH"

                sSql &= " and b.F_KMBH *= s.F_KMBH"
                sSql &= " and b.F_HSBH *= s.F_HSBH"
            End If
            ' The rows are ordered by code and every project slot. With iMaxProjectCount 4 the
            ' loop adds ,2,3,4,5, so the clause reads order by 1,2,3,4,5.
            sSql &= " order by 1"
            For i = 1 To iMaxProjectCount
                sSql &= "," & i + 1
            Next

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) = False Then Exit Function
            ' LC_Drop_View has to follow each LC_Make_View, because the next LC_Make_View on
            ' Anywhere or Sybase creates a view with the same fixed name.
            LC_Drop_View()

            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBalV5 = True
    End Function

    ''' <summary>
    ''' 5.0 凭证
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLVoucherV5() As Boolean
        ' Exports the voucher lines dated between sBegDate and sEndDate. Each line carries its
        ' date through LC_Date, its month, voucher type name and number, the account code cut by
        ' LC_DM_V5, its project codes and the summary text, then debit and credit amounts and
        ' quantities, and finally its line and custom codes.
        On Error Resume Next
        Dim sSql As String = ""
        OnTranGLVoucherV5 = False

        sSql = ""
        sSql = "SELECT NULL"
        sSql &= "," & LC_Date("p.F_DATE")
        ' The month is characters 5 and 6 of F_DATE, the same slice LC_Date uses for the middle
        ' part.
        sSql &= "," & DBExpand.xSQL_SubString(m_DataBaseType, "p.F_DATE", 5, 2)
        sSql &= ",g.F_PZMC"
        sSql &= ",p.F_PZBH"
        sSql &= ",p.F_FDZS"
        sSql &= "," & LC_DM_V5("k.F_KMBH", "k.F_KMJS", LC_Option("ZW_KMSTRU", CurYear))
        sSql &= ",p.F_DWBH"
        sSql &= ",z.F_ZGBH"
        sSql &= ",z.F_DWBH"
        sSql &= ",h.F_HSBH"
        sSql &= ",p.F_JY"

        ' Each amount and quantity column takes the line's own value when no custom row joined
        ' (h.F_HSBH is null) and the custom row's value otherwise, on the side given by F_JZFX.
        ' For example, a line with F_JZFX D and F_JE 100 and no custom rows gives debit 0 and
        ' credit 100. With custom rows J 40 and J 60 it gives two lines, with debits 40 and 60.
        sSql &= ",case when h.F_HSBH is null "
        sSql &= " then case when p.F_JZFX = 'J' then p.F_JE else 0 end "
        sSql &= " else case when h.F_JZFX = 'J' then h.F_JE else 0 end "
        sSql &= " end"

        sSql &= ",case when h.F_HSBH is null "
        sSql &= " then case when p.F_JZFX = 'D' then p.F_JE else 0 end "
        sSql &= " else case when h.F_JZFX = 'D' then h.F_JE else 0 end "
        sSql &= " end"
        sSql &= ",case when h.F_HSBH is null "
        sSql &= " then case when p.F_JZFX = 'J' then p.F_SL else 0 end"
        sSql &= " else case when h.F_JZFX = 'J' then h.F_SL else 0 end"
        sSql &= " end"

        sSql &= ",case when h.F_HSBH is null "
        sSql &= " then case when p.F_JZFX = 'D' then p.F_SL else 0 end"
        sSql &= " else case when h.F_JZFX = 'D' then h.F_SL else 0 end"
        sSql &= " end"


        sSql &= ",p.F_ZDXM"
        sSql &= ",p.F_FLBH"
        sSql &= ",h.F_HSBH"
        sSql &= " FROM  " & fn_TBName("LSKMZD", "k")
        sSql &= "," & fn_TBName("LSPZK1", "p")
        sSql &= "," & fn_TBName("LSPZBH", "g")
        sSql &= "," & fn_TBName("LSZGZD", "z")
        '自定制核算类型
        Dim sTemp As String
        ' The custom source h joins LSHSPZ to LSHSZD and LSKMZD so that each project code is cut
        ' to its level's length by LC_DM_V5. LC_Make_View then makes it a view or a subquery.
        sTemp = "select " & LC_DM_V5("h.F_HSBH", "w.F_HSJS", LC_Option("ZW_HSSTRU", CurYear)) & " F_HSBH"
        sTemp &= ",h.F_DATE,h.F_PZBH,h.F_FLBH,h.F_JZFX,h.F_JE,h.F_SL"
        sTemp &= " from " & fn_TBName("LSHSPZ", "h")
        sTemp &= "," & fn_TBName("LSHSZD", "w")
        sTemp &= "," & fn_TBName("LSKMZD", "k")
        sTemp &= " where h.F_KMBH = k.F_KMBH"
        sTemp &= " and w.F_HSBH = h.F_HSBH"
        sTemp &= " and w.F_FLBH = k.F_FLBH"
        sTemp = LC_Make_View(sTemp)

        sSql &= "," & sTemp & " h"
        sSql &= " Where ( p.F_KMBH =k.F_KMBH) "
        ' Voucher types are matched on the first six characters of both dates together with
        ' F_PZLX.
        sSql &= " And ( " & DBExpand.xSQL_SubString(m_DataBaseType, "p.F_DATE", 1, 6) & " = " & DBExpand.xSQL_SubString(m_DataBaseType, "g.F_DATE", 1, 6) & ") "
        sSql &= " And ( p.F_PZLX = g.F_PZLX) "

        ' The bounds are compared as strings, so they only select correctly when they are in the
        ' same text form as F_DATE.
        sSql &= " and ( p.F_DATE between '" & sBegDate & "' and '" & sEndDate & "') "

        ' The outer joins keep lines that have no custom project rows or no employee row.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSql &= " and p.F_DATE = h.F_DATE(+)"
            sSql &= " and p.F_PZBH = h.F_PZBH(+)"
            sSql &= " and p.F_FLBH = h.F_FLBH(+)"
            sSql &= " and p.F_ZGBH = z.F_ZGBH(+)"
        Else
            sSql &= " and p.F_DATE *= h.F_DATE"
            sSql &= " and p.F_PZBH *= h.F_PZBH"
            sSql &= " and p.F_FLBH *= h.F_FLBH"
            sSql &= " and p.F_ZGBH *= z.F_ZGBH"
        End If

        ' Sorted by date, voucher type name and number, then by line and custom code, so the lines
        ' of one voucher stay together.
        sSql &= " Order by 2,4,5"
        sSql &= ",p.F_FLBH"
        sSql &= ",h.F_HSBH"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) = False Then Exit Function

        ' The view is dropped before the stop check, so a run that the user stopped still removes
        ' it.
        LC_Drop_View()
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucherV5 = True
    End Function

#End Region     '********************** From V5.x 导出帐 结束*********************************

#Region "From V8"       '********************** From ZZ 帐 开始*********************************
    ''' <summary>
    ''' 8.0 核算项目类别
    ''' arr clsACCCODE.dbo.ICCATE
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectTypeV8() As Boolean
        ' Lists project types from the V8 tables: one P row per ZWXMLB entry, then C, D and E
        ' rows, each of which appears only when ZWWLDW, ZWBMZD_BASE or ZWZGZD respectively has
        ' rows, all sorted by code.
        On Error Resume Next
        Dim sSql As String = ""
        OnTranProjectTypeV8 = False

        ' Eight slots: C, E, D and five custom slots, matching the five ZWKMZX subqueries in
        ' OnTranAccountV8.
        iMaxProjectCount = 8 '最大核算项目为8

        sSql = ""
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSql &= " SELECT 'P'||ZWXMLB_LBBH"
        Else
            sSql &= " SELECT 'P'+ZWXMLB_LBBH"
        End If
        sSql &= ",ZWXMLB_LBMC"
        sSql &= " from " & fn_TBName("ZWXMLB")

        sSql &= " union all"
        ' Only Anywhere gets English labels; the codes C, D and E are the same for every type.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            sSql &= " SELECT distinct 'C','Customer'"
            sSql &= " from " & fn_TBName("ZWWLDW")
            sSql &= " union all"
            sSql &= " SELECT distinct 'D','Department'"
            sSql &= " from " & fn_TBName("ZWBMZD_BASE")
            sSql &= " union all"
            sSql &= " SELECT distinct 'E','Employee'"
            sSql &= " from " & fn_TBName("ZWZGZD")
        Else
            sSql &= " SELECT distinct 'C','往来核算'"
            sSql &= " from " & fn_TBName("ZWWLDW")
            sSql &= " union all"
            sSql &= " SELECT distinct 'D','部门核算'"
            sSql &= " from " & fn_TBName("ZWBMZD_BASE")
            sSql &= " union all"
            sSql &= " SELECT distinct 'E','人员核算'"
            sSql &= " from " & fn_TBName("ZWZGZD")
        End If

        sSql &= " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()
        OnTranProjectTypeV8 = True
    End Function

    ''' <summary>
    ''' 8.0 核算项目
    ''' arr clsACCCODE.dbo.ICWARE, clsACCCODE.dbo.ICWARES
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectV8() As Boolean
        ' Uses the same six-column layout as OnTranProjectV5. Customer and employee rows are flat.
        ' Departments come from LSBMZD joined to ZWBMZD_BASE on the code and carry a parent code,
        ' a level and a detail flag. Custom projects from ZWHSXM get their parent in the same way
        ' from ZW_ZXSTRU.
        On Error Resume Next
        Dim sSql As String = ""
        OnTranProjectV8 = False

        sSql = ""
        sSql &= " SELECT 'C'"
        sSql &= ",ZWWLDW_DWBH"
        sSql &= ",ZWWLDW_DWMC"
        sSql &= ",''"
        sSql &= ",'1'"
        sSql &= ",1"
        sSql &= " FROM  " & fn_TBName("ZWWLDW")

        sSql &= " union all"
        sSql &= " SELECT 'D'"
        sSql &= ",b.LSBMZD_BMBH"
        sSql &= ",b.LSBMZD_BMMC"
        ' xGetParentCode returns a SQL expression that derives the parent from the code column and
        ' the ZW_BMSTRU structure, which is read without a year (iYear 0).
        sSql &= "," & clsComm.xGetParentCode(m_DataBaseType, "b.LSBMZD_BMBH", LC_Option("ZW_BMSTRU", 0))
        sSql &= ",b.LSBMZD_JS"
        sSql &= ",z.ZWBMZD_MX"
        sSql &= " FROM  " & fn_TBName("ZWBMZD_BASE", " z")
        sSql &= "," & fn_TBName("LSBMZD", "b")
        sSql &= " where b.LSBMZD_BMBH = z.ZWBMZD_BMBH"

        sSql &= " union all"
        sSql &= " SELECT 'E'"
        sSql &= ",ZWZGZD_ZGBH"
        sSql &= ",ZWZGZD_ZGXM"
        sSql &= ",''"
        sSql &= ",'1'"
        sSql &= ",1"
        sSql &= " FROM  " & fn_TBName("ZWZGZD")

        '自定义核算类型
        sSql &= " union all"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSql &= " SELECT 'P'||ZWHSXM_LBBH"
        Else
            sSql &= " SELECT 'P'+ZWHSXM_LBBH"
        End If
        sSql &= ",ZWHSXM_XMBH"
        sSql &= ",ZWHSXM_XMMC"
        sSql &= "," & clsComm.xGetParentCode(m_DataBaseType, "ZWHSXM_XMBH", LC_Option("ZW_ZXSTRU", 0))
        sSql &= ",ZWHSXM_JS"
        sSql &= ",ZWHSXM_MX"
        sSql &= " FROM  " & fn_TBName("ZWHSXM")

        '排序
        sSql &= " ORDER BY 1,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()
        OnTranProjectV8 = True
    End Function


    ''' <summary>
    ''' 8.0 科目
    ''' arr clsACCCODE.dbo.ICACCT
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranAccountV8() As Boolean
        ' Builds the account file with eight project slots. It holds the code, the name and
        ' ZWKMZD_SX, a direction of 1 for ZWKMZD_YEFX 1 and -1 otherwise, a count, the C, E and D
        ' slots from three flags, and five slots from the ZWKMZX rows with ZWKMZX_XMSX 1 to 5.
        On Error Resume Next
        Dim sSql As String = "", pTable As New DataTable
        Dim i As Integer
        OnTranAccountV8 = False

        sSql = "SELECT a.ZWKMZD_KMBH"
        sSql &= ",a.ZWKMZD_KMMC"
        sSql &= ",a.ZWKMZD_SX"
        ' The direction here comes from ZWKMZD_YEFX and not from the property column, unlike the
        ' V5 query.
        sSql &= ",case when a.ZWKMZD_YEFX='1' then 1 else -1 end"
        sSql &= ",case when a.ZWKMZD_DWWL='1' then 1 else 0 end "
        sSql &= "+case when a.ZWKMZD_GRWL='1' then 1 else 0 end "
        sSql &= "+case when a.ZWKMZD_BMHS='1' then 1 else 0 end "

        ' The count adds the account's ZWKMZX rows, but only when ZWKMZD_ZXHS is 1. For example,
        ' DWWL 1 and BMHS 1 with three ZWKMZX rows and ZXHS 1 give 1+0+1+3 = 5.
        sSql &= "+ ( select count(*) "
        sSql &= " from " & fn_TBName("ZWKMZX")
        sSql &= " where ZWKMZX_KMBH= a.ZWKMZD_KMBH"
        sSql &= " and a.ZWKMZD_ZXHS='1'"
        sSql &= ") "

        sSql &= ",case when a.ZWKMZD_DWWL='1' then 'C' else NULL end "
        sSql &= ",case when a.ZWKMZD_GRWL='1' then 'E' else NULL end "
        sSql &= ",case when a.ZWKMZD_BMHS='1' then 'D' else NULL end "

        '自定义核算类型
        For i = 1 To 5
            ' Each pass adds one scalar subquery that picks the ZWKMZX row whose ZWKMZX_XMSX
            ' equals the pass number; the third slot, for example, reads XMSX 3. The slot is NULL
            ' when ZXHS is not 1 or when no row has that number.
            sSql &= ",("
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSql &= " select 'P' || ZWKMZX_LBBH "
            Else
                sSql &= " select 'P' + ZWKMZX_LBBH "
            End If
            sSql &= " from " & fn_TBName("ZWKMZX")
            sSql &= " where ZWKMZX_KMBH= a.ZWKMZD_KMBH"
            sSql &= " and ZWKMZX_XMSX= '" & i & "'"
            sSql &= " and a.ZWKMZD_ZXHS='1'"
            sSql &= ")"
        Next i

        sSql &= " FROM  " & fn_TBName("ZWKMZD", "a")
        '排序
        sSql &= " Order by a.ZWKMZD_KMBH"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function

        pAvi.xAddStep()
        OnTranAccountV8 = True
    End Function

    ''' <summary>
    ''' 8.0 科目余额
    ''' arr clsACCCODE.dbo.ICBAL
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLBalV8() As Boolean
        ' Balances in the same two layouts as OnTranGLBalV5, read for CurYear from ZWKMJE, or from
        ' LC_GET_BAL for the opening layout.
        On Error Resume Next
        Dim sSql As String = ""
        Dim i As Integer
        OnTranGLBalV8 = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSql = " SELECT  a.ZWKMZD_KMBH fAcctCode"
                sSql &= "," & i
                ' The opening amount is derived back from the period's balance and movements: DQYE
                ' - JFFS + DFFS when ZWKMZD_YEFX is 1, and JFFS - DQYE - DFFS otherwise. For
                ' example, DQYE 500, JFFS 200 and DFFS 50 give 350 in the first case and -350 in
                ' the second.
                sSql &= ",case when a.ZWKMZD_YEFX='1' "
                sSql &= " then b.ZWKMJE_DQYE - b.ZWKMJE_JFFS + b.ZWKMJE_DFFS "
                sSql &= " else b.ZWKMJE_JFFS - b.ZWKMJE_DQYE - b.ZWKMJE_DFFS "
                sSql &= " end fAmt"

                ' In this layout the quantity and the two quantity movement columns are fixed at
                ' 0.
                sSql &= ",0 fQty"
                sSql &= ",b.ZWKMJE_JFFS"
                sSql &= ",b.ZWKMJE_DFFS"
                sSql &= ",0"
                sSql &= ",0"

                sSql &= " from " & fn_TBName("ZWKMZD") & " a "
                sSql &= " ," & fn_TBName("ZWKMJE") & " b "
                sSql &= " Where a.ZWKMZD_KMBH=b.ZWKMJE_KMBH "
                ' The year is padded to four digits and the period to two, so period 3 matches
                ' ZWKMJE_KJQJ 03.
                sSql &= " and b.ZWKMJE_KJND='" & Format(CurYear, "0000") & "'"
                sSql &= " and b.ZWKMJE_KJQJ='" & Format(i, "00") & "'"
                If i = BegPeriod Then
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
                Else
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, True) = False Then Exit Function
                End If
            Next
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        Else
            ' In the opening layout, LC_GET_BAL supplies rows of fAcctCode, fProj1 to fProjN, fAmt
            ' and fQty. The outer query sums amount and quantity for each code and project
            ' combination and keeps only groups in which either sum is non-zero.
            sSql = "select fAcctCode"
            For i = 1 To iMaxProjectCount
                sSql &= ",fProj" & i
            Next
            sSql &= ",sum(fAmt)"
            sSql &= ",sum(fQty)"
            ' LC_GET_BAL may create a view or a tempdb table, which LC_DROP_BAL removes once the
            ' export succeeds.
            sSql &= " from  " & LC_GET_BAL(CurYear, BegPeriod, iMaxProjectCount)
            sSql &= " group by fAcctCode"
            For i = 1 To iMaxProjectCount
                sSql &= ",fProj" & i
            Next
            sSql &= " having sum(fAmt)<>0 or sum(fQty)<>0"
            sSql &= " order by fAcctCode"
            ' The sort covers the code and every project column; with eight slots the clause ends
            ' with ,fProj8.
            For i = 1 To iMaxProjectCount
                sSql &= ",fProj" & i
            Next

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) = False Then Exit Function
            LC_DROP_BAL()

            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBalV8 = True
    End Function

    ''' <summary>
    ''' 8.0 凭证
    ''' arr clsACCCODE.dbo.ICVOUCHER
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLVoucherV8() As Boolean
        ' Exports the voucher lines for CurYear in periods BegPeriod to EndPeriod, keeping only
        ' vouchers with ZWPZK_ZFF 0. Each line is outer-joined to its aux rows in the LC_GET_FZYS
        ' view. A line without aux rows gives one row with its own amount, and each aux row gives
        ' one row with the aux amount.
        On Error Resume Next
        Dim sSql As String = ""
        Dim i As Integer
        OnTranGLVoucherV8 = False

        sSql = "SELECT p.ZWPZK_PZNM"
        sSql &= "," & LC_Date("p.ZWPZK_PZRQ")
        sSql &= ",p.ZWPZK_KJQJ"
        sSql &= ",t.ZWPZLX_LXMC"
        ' The number is four characters of ZWPZK_PZBH, starting right after the type prefix
        ' ZWPZLX_PZZ. With a two-character prefix the substring starts at position 3, so AB0012
        ' gives 0012.
        sSql &= "," & DBExpand.xSQL_SubString(m_DataBaseType, "p.ZWPZK_PZBH", DBExpand.xSQL_Len(m_DataBaseType, "t.ZWPZLX_PZZ") & " + 1", 4)
        sSql &= ",p.ZWPZK_FJZS"
        sSql &= ",f.ZWPZFL_KMBH"
        sSql &= ",y.ZWFZYS_DWBH"
        sSql &= ",y.ZWFZYS_ZGBH"
        sSql &= ",y.ZWFZYS_BMBH"

        For i = 1 To 5
            ' The five custom codes come from the ZWHSXM_XMBH1 to ZWHSXM_XMBH5 columns that
            ' LC_GET_FZYS adds to its view.
            sSql &= ",y.ZWHSXM_XMBH" & i
        Next
        sSql &= ",f.ZWPZFL_ZY"

        ' The two xSQL_Case calls are nested. The outer one tests the side, 1 for debit and 2 for
        ' credit; the inner one tests whether an aux row joined. For example, ZWPZFL_JZFX 2 with
        ' JE 80 and no aux row gives debit 0 and credit 80. The two quantity columns use the same
        ' pattern.
        sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, New String() {"f.ZWPZFL_JZFX = '1'", DBExpand.xSQL_Case(m_DataBaseType, New String() {"y.ZWFZYS_YSBH is null", "f.ZWPZFL_JE", "y.ZWFZYS_JE"}), "0"})
        sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, New String() {"f.ZWPZFL_JZFX = '2'", DBExpand.xSQL_Case(m_DataBaseType, New String() {"y.ZWFZYS_YSBH is null", "f.ZWPZFL_JE", "y.ZWFZYS_JE"}), "0"})

        sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, New String() {"f.ZWPZFL_JZFX = '1'", DBExpand.xSQL_Case(m_DataBaseType, New String() {"y.ZWFZYS_YSBH is null", "f.ZWPZFL_SL", "y.ZWFZYS_SL"}), "0"})
        sSql &= "," & DBExpand.xSQL_Case(m_DataBaseType, New String() {"f.ZWPZFL_JZFX = '2'", DBExpand.xSQL_Case(m_DataBaseType, New String() {"y.ZWFZYS_YSBH is null", "f.ZWPZFL_SL", "y.ZWFZYS_SL"}), "0"})

        sSql &= ",p.ZWPZK_ZDR "
        sSql &= ",f.ZWPZFL_FLBH"
        sSql &= ",y.ZWFZYS_YSBH"
        sSql &= " FROM " & fn_TBName("ZWPZK", "p")
        sSql &= "," & fn_TBName("ZWPZFL", "f")
        sSql &= "," & fn_TBName("ZWPZLX", "t")
        ' LC_GET_FZYS creates a real view on every database type, so LC_DROP_FZYS must remove it
        ' before the view can be created again.
        sSql &= "," & LC_GET_FZYS("y")
        ' The year is padded to four digits and the periods to two, so the string range 03 to 05
        ' selects periods 3 to 5.
        sSql &= " where p.ZWPZK_KJND='" & Format(CurYear, "0000") & "' "
        sSql &= " and p.ZWPZK_KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sSql &= " and p.ZWPZK_ZFF='0'"
        sSql &= " and p.ZWPZK_LXBH=t.ZWPZLX_LXBH"
        sSql &= " and p.ZWPZK_PZNM=f.ZWPZFL_PZNM"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            ' The outer join on both the voucher number and the line number keeps lines that have
            ' no aux rows.
            sSql &= " and f.ZWPZFL_PZNM =y.ZWFZYS_PZNM(+)"
            sSql &= " And f.ZWPZFL_FLNM =y.ZWFZYS_FLNM(+)"
        Else
            sSql &= " and f.ZWPZFL_PZNM*=y.ZWFZYS_PZNM"
            sSql &= " And f.ZWPZFL_FLNM*=y.ZWFZYS_FLNM"
        End If

        sSql &= " Order by p.ZWPZK_PZNM,f.ZWPZFL_FLBH,y.ZWFZYS_YSBH"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) = False Then Exit Function
        ' The view is dropped only after the export call succeeds, and before the stop check.
        LC_DROP_FZYS()

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucherV8 = True
    End Function

#End Region     '********************** From ZZ 8.帐 结束*********************************

#Region "IC函数"
    ''' <summary>
    ''' 导出核算项目类别
    ''' arr clsIC.dbo.ICCATE
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICCate() As Boolean
        ' Writes the item category codes and names from LSWLLB, sorted by code.
        Dim sSql As String = ""
        OnTranICCate = False

        sSql = "SELECT LSWLLB_LBBH"

        sSql &= ",LSWLLB_LBMC"
        sSql &= " FROM " & fn_TBName("LSWLLB")

        sSql &= " Order by LSWLLB_LBBH"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICCate, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranICCate = True
    End Function

    ''' <summary>
    ''' 导出核算项目类型
    ''' arr clsIC.dbo.ICTYPE
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICType() As Boolean
        Dim sSql As String = ""
        OnTranICType = False

        sSql = "SELECT '1' fCode,'原材料' fName" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSql &= " UNION ALL SELECT '2','半成品'" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSql &= " UNION ALL SELECT '3','产成品'" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSql &= " UNION ALL SELECT '4','劳务费用'" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")

        sSql &= " Order by 1"

        If mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportICType, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranICType = True
    End Function

    ''' <summary>
    ''' 导出核算项目
    ''' arr clsIC.dbo.ICITEM
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICItem() As Boolean
        ' Exports the items with their unit name. The inner join on JSJLDW drops any item whose
        ' unit code has no match. The last column maps LSWLZD_JJFF as follows: 6 gives 1, 2 gives
        ' 2, 1 gives 3, 3 gives 4, 4 gives 5, 5 gives 6, and any other value gives 2.
        Dim sSql As String = ""
        OnTranICItem = False

        sSql = "SELECT w.LSWLZD_WLBH"
        sSql &= ",w.LSWLZD_WLMC"
        sSql &= ",w.LSWLZD_LBBH"
        sSql &= ",w.LSWLZD_WLXZ"
        sSql &= ",w.LSWLZD_GGXH"
        sSql &= ",j.JSJLDW_DWMC"
        sSql &= ",w.LSWLZD_JHDJ"
        sSql &= ",0"
        sSql &= ",0"
        sSql &= ",case "
        sSql &= " when w.LSWLZD_JJFF = '6' then 1"
        sSql &= " when w.LSWLZD_JJFF = '2' then 2"
        sSql &= " when w.LSWLZD_JJFF = '1' then 3 "
        sSql &= " when w.LSWLZD_JJFF = '3' then 4"
        sSql &= " when w.LSWLZD_JJFF = '4' then 5"
        sSql &= " when w.LSWLZD_JJFF = '5' then 6"
        sSql &= " else 2 end"

        sSql &= " FROM " & fn_TBName("LSWLZD") & " w"
        sSql &= "," & fn_TBName("JSJLDW") & " j"

        sSql &= " Where j.JSJLDW_DWDM = w.LSWLZD_JLDW"

        sSql &= " Order by w.LSWLZD_WLBH"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICItem, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranICItem = True
    End Function
    ''' <summary>
    ''' 导出仓库
    ''' arr clsIC.dbo.ICSTOCK
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICStock() As Boolean
        ' Only stores with LSCKZD_MX 1 are exported. The second column joins code and name with a
        ' dash, using || on Oracle and + elsewhere, so 01 and N give 01-N.
        Dim sSql As String = ""
        OnTranICStock = False

        sSql = "SELECT LSCKZD_CKBH"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSql &= ",LSCKZD_CKBH || '-' || LSCKZD_CKMC"
        Else
            sSql &= ",LSCKZD_CKBH + '-' + LSCKZD_CKMC"
        End If
        sSql &= " FROM " & fn_TBName("LSCKZD")
        sSql &= " Where LSCKZD_MX=1"
        sSql &= " Order by LSCKZD_CKBH "

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICStock, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranICStock = True
    End Function
    ''' <summary>
    ''' 导出业务类型
    ''' arr clsIC.dbo.ICVOUCHERTYPE
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICBussType() As Boolean
        ' Writes a fixed list of ten codes, F to J and N to R, each with a name and a 0 or 1 flag,
        ' built from constant SELECTs joined by UNION ALL and sorted by code.
        Dim sSql As String = ""
        OnTranICBussType = False

        '金额调整单	F	0
        '采购入库单	G	0
        '盘盈入库单	H	0
        '其他入库单	I	0
        '生产入库单	J	0
        '销售出库单	N	1
        '生产领料单	O	1
        '盘亏出库单	P	1
        '其他出库单	Q	1
        '金额调整单	R	1

        sSql = "SELECT 'F' fCode, '金额调整单' fName, 0 fInvTypeID " & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        ' Oracle needs a FROM in every SELECT, so from dual is added to each constant row there;
        ' the other types accept a SELECT without FROM.
        sSql &= " UNION ALL SELECT 'G','采购入库单',0" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSql &= " UNION ALL SELECT 'H','盘盈入库单',0" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSql &= " UNION ALL SELECT 'I','其他入库单',0" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSql &= " UNION ALL SELECT 'J','生产入库单',0" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSql &= " UNION ALL SELECT 'N','销售出库单',1" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSql &= " UNION ALL SELECT 'O','生产领料单',1" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSql &= " UNION ALL SELECT 'P','盘亏出库单',1" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSql &= " UNION ALL SELECT 'Q','其他出库单',1" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")
        sSql &= " UNION ALL SELECT 'R','金额调整单',1" & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, " from dual", "")

        sSql &= " Order by 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBussType, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranICBussType = True
    End Function

    ''' <summary>
    ''' 导出库存余额
    ''' arr clsIC.dbo.ICBAL
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICBal() As Boolean
        ' Sums stock balances per period and item over all stores for BegPeriod to EndPeriod of
        ' CurYear, pairing KCCKYE rows with the KCCYYE rows of the same year, period, store and
        ' item. The first sum is the opening quantity, SLYE - JFSL + DFSL, so 10 - 4 + 1 gives 7.
        ' Both opening amounts are derived the same way.
        Dim sSql As String = ""
        OnTranICBal = False

        sSql = "SELECT k.KCCKYE_KJQJ"
        sSql &= ",k.KCCKYE_WLBH"
        sSql &= ",sum(k.KCCKYE_SLYE-k.KCCKYE_JFSL+k.KCCKYE_DFSL)"
        sSql &= ",sum(k.KCCKYE_JEYE-k.KCCKYE_JFJE+k.KCCKYE_DFJE)"
        sSql &= ",sum(k.KCCKYE_JSLJ)"
        sSql &= ",sum(k.KCCKYE_JFLJ)"
        sSql &= ",sum(k.KCCKYE_DSLJ)"
        sSql &= ",sum(k.KCCKYE_DFLJ)"
        sSql &= ",sum(k.KCCKYE_JFSL)"
        sSql &= ",sum(k.KCCKYE_JFJE)"
        sSql &= ",sum(k.KCCKYE_DFSL)"
        sSql &= ",sum(k.KCCKYE_DFJE)"
        sSql &= ",sum(k.KCCKYE_SLYE)"
        sSql &= ",sum(k.KCCKYE_JEYE)"

        sSql &= ",sum(c.KCCYYE_JEYE-c.KCCYYE_JFJE+c.KCCYYE_DFJE)"
        sSql &= ",sum(c.KCCYYE_JFLJ)"
        sSql &= ",sum(c.KCCYYE_DFLJ)"
        sSql &= ",sum(c.KCCYYE_JFJE)"
        sSql &= ",sum(c.KCCYYE_DFJE)"
        sSql &= ",sum(c.KCCYYE_JEYE)"

        sSql &= " FROM " & fn_TBName("KCCKYE") & " k , "
        sSql &= fn_TBName("KCCYYE") & " c"
        '年度
        sSql &= " Where k.KCCKYE_KJND = '" & CurYear & "'"
        ' The year is compared as the plain text of CurYear and the periods as two-digit strings,
        ' 01 to 12.
        sSql &= " And k.KCCKYE_KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sSql &= " And c.KCCYYE_KJND = '" & CurYear & "'"
        sSql &= " And c.KCCYYE_KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSql &= " And k.KCCKYE_KJND = c.KCCYYE_KJND(+)"
            sSql &= " And k.KCCKYE_KJQJ = c.KCCYYE_KJQJ(+)"
            sSql &= " And k.KCCKYE_CKBH = c.KCCYYE_CKBH(+)"
            sSql &= " And k.KCCKYE_WLBH = c.KCCYYE_WLBH(+)"
        Else
            sSql &= " And k.KCCKYE_KJND *= c.KCCYYE_KJND"
            sSql &= " And k.KCCKYE_KJQJ *= c.KCCYYE_KJQJ"
            sSql &= " And k.KCCKYE_CKBH *= c.KCCYYE_CKBH"
            sSql &= " And k.KCCKYE_WLBH *= c.KCCYYE_WLBH"
        End If

        '期间
        sSql &= " GROUP BY k.KCCKYE_KJQJ,k.KCCKYE_WLBH "
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBal, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranICBal = True
    End Function

    ''' <summary>
    ''' 导出库存流水帐
    ''' arr clsIC.dbo.ICVOUCHER
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranICList() As Boolean
        ' Exports the receipt and issue document lines dated between sBegDate and sEndDate as one
        ' 16-column UNION ALL, sorted by type, document number, date and line (columns 2, 3, 4 and
        ' 16).
        Dim sSql As String = ""
        OnTranICList = False

        '入库单 出库单 begin 
        sSql = "SELECT NULL"
        sSql &= ",m.KCRKD1_PJLX"
        sSql &= ",m.KCRKD1_SJDH"
        sSql &= "," & LC_Date("m.KCRKD1_DJRQ")
        sSql &= ",m.KCRKD1_CKBH"
        sSql &= ",''"
        sSql &= ",c.ZWWLDW_DWMC"
        sSql &= ",b.KCRKD2_WLBH"
        sSql &= ",b.KCRKD2_DJ"
        sSql &= ",b.KCRKD2_SSSL"
        sSql &= ",b.KCRKD2_JE"
        sSql &= ",b.KCRKD2_JHDJ"
        sSql &= ",b.KCRKD2_JHJE"
        sSql &= ",m.KCRKD1_BZ"
        sSql &= ",m.KCRKD1_LRXM"
        sSql &= ",b.KCRKD2_FLBH"

        sSql &= " FROM " & fn_TBName("KCRKD1") & " m"
        sSql &= ", " & fn_TBName("KCRKD2") & " b"
        sSql &= ", " & fn_TBName("ZWWLDW") & " c"

        sSql &= " Where m.KCRKD1_PJLX=b.KCRKD2_PJLX"
        sSql &= " And   m.KCRKD1_LSBH=b.KCRKD2_LSBH"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            ' On receipts the partner name comes from ZWWLDW through an outer join, so receipt
            ' lines without a partner are kept.
            sSql &= " And   m.KCRKD1_DWBH = c.ZWWLDW_DWBH(+)"
        Else
            sSql &= " And   m.KCRKD1_DWBH *= c.ZWWLDW_DWBH"
        End If

        sSql &= " and (m.KCRKD1_DJRQ BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"

        sSql &= " Union ALL"

        sSql &= " SELECT NULL"
        sSql &= ",m.KCCKD1_PJLX"
        sSql &= ",m.KCCKD1_SJDH"
        sSql &= "," & LC_Date("m.KCCKD1_DJRQ")
        sSql &= ",m.KCCKD1_CKBH"
        sSql &= ",''"
        ' Issues take the partner name stored on the document itself, so there is no ZWWLDW join
        ' in this part.
        sSql &= ",m.KCCKD1_DWMC"
        sSql &= ",b.KCCKD2_WLBH"
        sSql &= ",b.KCCKD2_DJ"
        sSql &= ",b.KCCKD2_SL"
        sSql &= ",b.KCCKD2_JE"
        ' Issue lines have no plan price or plan amount, so those two columns are 0 here.
        sSql &= ",0"
        sSql &= ",0"
        sSql &= ",m.KCCKD1_BZ"
        sSql &= ",m.KCCKD1_LRXM"
        sSql &= ",b.KCCKD2_FLBH"

        sSql &= " FROM " & fn_TBName("KCCKD1") & " m "
        sSql &= ", " & fn_TBName("KCCKD2") & " b "

        sSql &= " Where m.KCCKD1_PJLX=b.KCCKD2_PJLX"
        sSql &= " And   m.KCCKD1_LSBH=b.KCCKD2_LSBH"
        sSql &= " and  (m.KCCKD1_DJRQ BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
        '入库单 出库单 end 
        sSql &= " ORDER BY 2,3,4,16"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICList, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranICList = True
    End Function

    ''' <summary>
    ''' 导出采购发票
    ''' arr clsIC.dbo.ICBUY
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranIC_Buy() As Boolean
        ' Exports the purchase invoice lines dated between sBegDate and sEndDate, ordered by date,
        ' invoice and line. Every join is an inner join, so a line is left out when its item,
        ' unit, currency, category or supplier row is missing.
        Dim sSql As String = ""
        OnTranIC_Buy = False

        sSql = "SELECT NULL"
        sSql &= "," & LC_Date("m.CGFP1_DJRQ")
        sSql &= ",p.CGFPLB_LBMC"
        sSql &= ",m.CGFP1_LSBH"
        sSql &= ",m.CGFP1_SJDH"
        sSql &= ",d.ZWWLDW_DWMC"
        sSql &= ",c.LSWBZD_BM"
        sSql &= ",m.CGFP1_HL"
        sSql &= ",b.CGFP2_WLBH"
        sSql &= ",b.CGFP2_SL"
        sSql &= ",u.JSJLDW_DWMC"
        sSql &= ",b.CGFP2_HSDJ"
        sSql &= ",b.CGFP2_YBHSJE"
        sSql &= ",1"
        sSql &= ",b.CGFP2_JXSL"
        sSql &= ",b.CGFP2_YBJXSE"
        sSql &= ",m.CGFP1_BZ"
        sSql &= ",''"
        sSql &= ",m.CGFP1_LRXM"

        sSql &= " FROM " & fn_TBName("CGFP1") & " m"
        sSql &= "," & fn_TBName("CGFP2") & " b"
        sSql &= "," & fn_TBName("LSWLZD") & " i"
        sSql &= "," & fn_TBName("JSJLDW") & " u"
        sSql &= "," & fn_TBName("LSWBZD") & " c"
        sSql &= "," & fn_TBName("CGFPLB") & " p"
        sSql &= "," & fn_TBName("ZWWLDW") & " d"

        ' Each line is linked to its invoice through the serial number CGFP1_LSBH.
        sSql &= " where m.CGFP1_LSBH=b.CGFP2_LSBH"
        sSql &= " and b.CGFP2_WLBH=i.LSWLZD_WLBH"
        sSql &= " and i.LSWLZD_JLDW=u.JSJLDW_DWDM"
        sSql &= " and m.CGFP1_WBBH=c.LSWBZD_WBBH"
        sSql &= " and m.CGFP1_LBBH=p.CGFPLB_LBBH"
        sSql &= " and m.CGFP1_DWBH=d.ZWWLDW_DWBH"
        sSql &= " and (m.CGFP1_DJRQ BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
        sSql &= " Order by m.CGFP1_DJRQ, m.CGFP1_LSBH,b.CGFP2_FLH"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranIC_Buy = True
    End Function

    ''' <summary>
    ''' 导出销售发票
    ''' arr clsIC.dbo.ICSale
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranIC_Sale() As Boolean
        ' Uses the same column layout as OnTranIC_Buy for sales invoices. The customer name comes
        ' from the invoice itself, so there is no partner join, and the same inner joins to item,
        ' unit, currency and type apply.
        Dim sSql As String = ""
        OnTranIC_Sale = False

        sSql = "SELECT NULL"
        sSql &= "," & LC_Date("m.XSFP_ZDRQ")
        sSql &= ",p.XSFPZL_ZLMC"
        sSql &= ",m.XSFP_FPLS"
        sSql &= ",m.XSFP_FPBH"
        sSql &= ",m.XSFP_DWMC"
        sSql &= ",c.LSWBZD_BM"
        sSql &= ",m.XSFP_HL"
        sSql &= ",b.XSFPMX_WLBH"
        sSql &= ",b.XSFPMX_ZSL"
        sSql &= ",u.JSJLDW_DWMC"
        sSql &= ",b.XSFPMX_ZHSJ"
        sSql &= ",b.XSFPMX_YHSE"
        sSql &= ",1"
        sSql &= ",b.XSFPMX_SL"
        sSql &= ",b.XSFPMX_SE"
        sSql &= ",m.XSFP_BZ"
        sSql &= ",m.XSFP_YLSH"
        sSql &= ",m.XSFP_ZDXM"

        sSql &= " FROM " & fn_TBName("XSFP") & " m"
        sSql &= "," & fn_TBName("XSFPMX") & " b"
        sSql &= "," & fn_TBName("LSWLZD") & " i"
        sSql &= "," & fn_TBName("JSJLDW") & " u"
        sSql &= "," & fn_TBName("LSWBZD") & " c"
        sSql &= "," & fn_TBName("XSFPZL") & " p"

        sSql &= " where m.XSFP_FPLS=b.XSFPMX_FPLS"
        sSql &= " and b.XSFPMX_WLBH=i.LSWLZD_WLBH"
        sSql &= " and i.LSWLZD_JLDW=u.JSJLDW_DWDM"
        sSql &= " and m.XSFP_WBBH=c.LSWBZD_WBBH"
        sSql &= " and m.XSFP_ZLBH=p.XSFPZL_ZLBH"
        sSql &= " and (m.XSFP_ZDRQ BETWEEN '" & sBegDate & "' AND '" & sEndDate & "')"
        ' Only invoices with XSFP_ZFBZ 0 are exported.
        sSql &= " and m.XSFP_ZFBZ='0'"
        sSql &= " Order by m.XSFP_ZDRQ, m.XSFP_FPLS,b.XSFPMX_FPFL"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranIC_Sale = True
    End Function
#End Region

#Region "工资"
    ''' <summary>
    ''' 导出工资
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranWage() As Boolean
        ' Runs two queries. The first collects the distinct GZJGZD_DYLM values of the items that
        ' pass the GZJGZD_DISP filter. The second turns those values into a CASE that returns, for
        ' each row, the column whose name is stored in GZJGZD_DYLM.
        Dim i As Integer
        Dim Sql As String = ""
        ' A separate P8Client on m_sConn runs the lookup; the export itself uses
        ' mFormInfo.MyP8Client.
        Dim c As New P8Client(m_DataBaseType), arrTemp As ArrayList
        OnTranWage = False

        Sql = "select distinct GZJGZD_DYLM"
        Sql = Sql & " from " & fn_TBName("GZJGZD_BAK")
        ' GZJGZD_DISP is compared as text, so the order is by characters: 30 passes because 3
        ' sorts after 2, while 1000 does not.
        Sql = Sql & " where GZJGZD_DISP>'200'"
        c.ConnectionString = m_sConn
        c.CommandText = Sql
        arrTemp = c.GetValues

        Dim sContent As String
        If arrTemp.Count <> 0 Then
            sContent = "case GZJGZD_DYLM "
            For i = 0 To arrTemp.Count - 1
                ' Each value is used twice: quoted, with its quotes doubled, as the WHEN literal,
                ' and unquoted as a column name. For example, the values A1 and A2 give case
                ' GZJGZD_DYLM when 'A1' then A1 when 'A2' then A2 else 0 end. With no values the
                ' column is the constant 0.
                sContent = sContent & " when '" & Replace(clsComm.xFormat(arrTemp(i)), "'", "''") & "' then " & clsComm.xFormat(arrTemp(i))
            Next
            sContent = sContent & " else 0 end"
        Else
            sContent = "0"
        End If

        ' The first column is characters 5 and 6 of GZBASE_DATE. Both dates are limited to
        ' sBegDate through sEndDate, and the items are sorted in GZJGZD_DISP order after the first
        ' five columns.
        Sql = "select " & DBExpand.xSQL_SubString(m_DataBaseType, "d.GZBASE_DATE", 5, 2)
        Sql = Sql & ",d.GZBASE_YGBH"
        Sql = Sql & ",d.GZBASE_YGXM"
        Sql = Sql & ",case when d.GZBASE_WJRY = '1' then '外籍人员' else '中方人员' end"
        Sql = Sql & ",l.GZLBZD_DKBZ"
        Sql = Sql & ",x.GZJGZD_XMMC"
        Sql = Sql & "," & sContent
        Sql = Sql & " from " & fn_TBName("GZBASE_BAK") & " d"
        Sql = Sql & " ," & fn_TBName("GZJGZD_BAK") & " x"
        Sql = Sql & " ," & fn_TBName("GZLBZD") & " l"
        Sql = Sql & " where l.GZLBZD_LBBH = x.GZJGZD_LBBH"
        Sql = Sql & " and l.GZLBZD_LBBH = d.GZBASE_LBBH"
        Sql = Sql & " and d.GZBASE_DATE = x.GZJGZD_DATE"
        Sql = Sql & " and x.GZJGZD_DISP>'200'"
        Sql = Sql & " and d.GZBASE_DATE between '" & sBegDate & "' and '" & sEndDate & "'"
        Sql = Sql & " and x.GZJGZD_DATE between '" & sBegDate & "' and '" & sEndDate & "'"
        Sql = Sql & " order by 1,2,3,4,5, x.GZJGZD_DISP"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportWage, mFormInfo.MyP8Client, Sql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranWage = True
    End Function
#End Region

#Region "固定资产"
    ''' <summary>
    ''' 导出固定资产类别
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranFA_Cate() As Boolean
        ' Exports the asset categories with a parent code that xGetParentCode builds from the
        ' GD_LBSTRU structure, followed by level and detail flag, sorted by code.
        Dim Sql As String = ""
        Dim sStru As String

        OnTranFA_Cate = False
        sStru = LC_Option("GD_LBSTRU", 0)

        Sql = "select m.GDZCLB_LBBH"
        Sql = Sql & ",m.GDZCLB_LBMC"
        Sql = Sql & "," & clsComm.xGetParentCode(m_DataBaseType, "m.GDZCLB_LBBH", sStru)
        Sql = Sql & ",m.GDZCLB_JS"
        Sql = Sql & ",m.GDZCLB_MX"
        Sql = Sql & " from " & fn_TBName("GDZCLB") & " m"
        Sql = Sql & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Cate, mFormInfo.MyP8Client, Sql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranFA_Cate = True
    End Function

    ''' <summary>
    ''' 导出固定资产卡片
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranFA_Card() As Boolean
        ' Exports the asset cards with their depreciation method name. GDZCZY_SYNX is multiplied
        ' by 12 and GDZCZY_JCZL divided by 100, so 5 and 4 become 60 and 0.04. The inner join
        ' drops any card whose GDZCZY_ZJBH has no GDZJFF row.
        Dim Sql As String = ""
        OnTranFA_Card = False

        Sql = "select c.GDZCZY_LBBH"
        Sql = Sql & ",c.GDZCZY_ZCNM"
        Sql = Sql & ",c.GDZCZY_ZCBH"
        Sql = Sql & ",c.GDZCZY_ZCMC"
        Sql = Sql & ",''"
        Sql = Sql & ",''"
        Sql = Sql & ",c.GDZCZY_ZCSL"
        Sql = Sql & "," & LC_Date("c.GDZCZY_RZRQ")
        Sql = Sql & ",z.GDZJFF_ZJMC"
        Sql = Sql & ",c.GDZCZY_SYNX*12"
        Sql = Sql & ",c.GDZCZY_ZCYZ"
        Sql = Sql & ",c.GDZCZY_LJZJ"
        Sql = Sql & ",c.GDZCZY_JCZL/100"

        Sql = Sql & " from " & fn_TBName("GDZCZY") & " c"
        Sql = Sql & "," & fn_TBName("GDZJFF") & " z"
        Sql = Sql & " Where c.GDZCZY_ZJBH=z.GDZJFF_ZJBH"


        Sql = Sql & " order by 1,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Card, mFormInfo.MyP8Client, Sql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranFA_Card = True
    End Function

    ''' <summary>
    ''' 导出固定资产变动单
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranFA_Depreciation() As Boolean
        ' Exports the GDZCMX rows for the chosen period range, with empty text in the columns this
        ' source does not fill.
        Dim Sql As String = ""
        OnTranFA_Depreciation = False

        Sql = "select GDZCMX_KJQJ"
        Sql = Sql & ",''"
        Sql = Sql & ",GDZCMX_ZCNM"
        Sql = Sql & ",GDZCMX_QCYZ"
        Sql = Sql & ",GDZCMX_YZJL"
        Sql = Sql & ",GDZCMX_YZJE"
        Sql = Sql & ",''"
        Sql = Sql & ",''"
        Sql = Sql & " from " & fn_TBName("GDZCMX")
        ' Periods are compared as two-digit strings, so BegPeriod 1 and EndPeriod 12 give the
        ' range 01 to 12.
        Sql = Sql & " Where GDZCMX_KJQJ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        Sql = Sql & " order by 1,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Depreciation, mFormInfo.MyP8Client, Sql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranFA_Depreciation = True
    End Function
#End Region

#Region "导出"
    ''' <summary>
    ''' 导出 Main
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnMyTranProc() As Boolean
        ' Runs the export of one account. It reads the chosen row, refreshes year, periods, path
        ' and groups from the shared globals, opens the account with LC_Owner, writes the main
        ' definition file, and then runs the V8 or V5 chain. A runtime error is logged to the
        ' export path and leaves the result False.
        On Error GoTo L0
        OnMyTranProc = False

        Dim vAcct_ZtBh, vAcct_Name, vAcct_Server As String
        ' vAcct must already hold the chosen row; OnLoadTreeItem or iniTranPar sets it.
        vAcct_ZtBh = vAcct(0)
        vAcct_Name = vAcct(2)
        vAcct_Server = vAcct(3)

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ' m_DataBaseType must be set before LC_Owner, which builds its connection strings and
        ' clients from it.
        m_DataBaseType = CInt(vAcct(4))

        '数据源设置
        If LC_Owner(vAcct_ZtBh, vAcct_Server, vAcct_Name) = False Then Exit Function
        ' The shared client is pointed at the account's connection, and every export step runs on
        ' it.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod) = False Then Exit Function
        pAvi.xAddStep()
        '导出信息
        If mLC_Version > 6 Then
            ' mLC_Version was just set by LC_Owner for this account, so a version above 6 selects
            ' the ZW* queries.
            OnMyTranProc = OnTranProcV8(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, pAvi)
        Else
            OnMyTranProc = OnTranProcV5(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, pAvi)
        End If
        ' A failed or stopped step ends the export without OnExportOK.
        If OnMyTranProc = False Then Exit Function

        mExportClass.OnExportOK()
        OnMyTranProc = True
        Exit Function
L0:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' Runs the selected V8 steps group by group. A step runs only when CheckExportFile lists its
    ''' file type, and AndAlso keeps an unlisted step from being called at all. The first step that
    ''' returns False ends the chain with False. The parameters shadow the fields of the same names,
    ''' but the steps read the fields, which OnMyTranProc has just set to the same values.
    ''' </summary>
    Private Function OnTranProcV8(ByVal sExportPath As String, ByVal CurYear As Long, ByVal BegPeriod As Long, ByVal EndPeriod As Long, ByVal iExportInfo As ArrayList, ByVal pAvi As clsProgress) As Boolean
        Dim itemp As Long
        OnTranProcV8 = False
        ' The ZW_LSYJRQ option, 0 when empty, is passed with the year and period to the clsComm
        ' date helpers, which return the string bounds sBegDate and sEndDate.
        itemp = CLng(Val(LC_Option("ZW_LSYJRQ", CurYear))) '获取临时凭证排列日期
        sBegDate = clsComm.xOnGetBegDate(CurYear, BegPeriod, itemp)
        sEndDate = clsComm.xOnGetEndDate(CurYear, EndPeriod, itemp)
        ' The account, balance and voucher exports always carry the eight project columns.
        iMaxProjectCount = 8

        '导出信息
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '导出期数
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            '导出核算项目类别
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectTypeV8() Then Exit Function
            '导出核算项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProjectV8() Then Exit Function
            '导出科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccountV8() Then Exit Function
            '导出科目余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBalV8() Then Exit Function
            '导出凭证
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucherV8() Then Exit Function
        End If

        '导出IC
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            '导出核算项目类别
            If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) AndAlso Not OnTranICCate() Then Exit Function
            '导出核算项目类型
            If CheckExportFile(clsExportTran.eExportFileType.iExportICType) AndAlso Not OnTranICType() Then Exit Function
            '导出核算项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) AndAlso Not OnTranICItem() Then Exit Function
            '导出仓库
            If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) AndAlso Not OnTranICStock() Then Exit Function
            '导出业务类型
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) AndAlso Not OnTranICBussType() Then Exit Function
            '导出库存余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) AndAlso Not OnTranICBal() Then Exit Function
            '导出库存流水帐
            If CheckExportFile(clsExportTran.eExportFileType.iExportICList) AndAlso Not OnTranICList() Then Exit Function
            '导出采购发票 【BR帐】
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) AndAlso Not OnTranIC_Buy() Then Exit Function
            '导出销售发票 【SR帐】
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) AndAlso Not OnTranIC_Sale() Then Exit Function
        End If


        '工资
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
            '导出工资
            If CheckExportFile(clsExportTran.eExportFileType.iExportWage) AndAlso Not OnTranWage() Then Exit Function
        End If

        '固定资产
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
            '导出固定资产类别
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Cate) AndAlso Not OnTranFA_Cate() Then Exit Function
            '导出固定资产卡片
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Card) AndAlso Not OnTranFA_Card() Then Exit Function
            '导出固定资产变动单
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Depreciation) AndAlso Not OnTranFA_Depreciation() Then Exit Function
        End If
        OnTranProcV8 = True
    End Function
    ''' <summary>
    ''' Runs the V5 chain, which covers only the finance group. This matches LC_Owner, which offers
    ''' only that group when the version is 6 or lower.
    ''' </summary>
    Private Function OnTranProcV5(ByVal sExportPath As String, ByVal CurYear As Long, ByVal BegPeriod As Long, ByVal EndPeriod As Long, ByVal iExportInfo As ArrayList, ByVal pAvi As clsProgress) As Boolean
        Dim itemp As Long

        OnTranProcV5 = False
        itemp = CLng(Val(LC_Option("ZW_LSYJRQ", CurYear))) '获取临时凭证排列日期
        sBegDate = clsComm.xOnGetBegDate(CurYear, BegPeriod, itemp)
        sEndDate = clsComm.xOnGetEndDate(CurYear, EndPeriod, itemp)
        ' The account, balance and voucher exports always carry the four project columns.
        iMaxProjectCount = 4

        '导出信息
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '导出期数
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            '导出核算项目类别
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectTypeV5() Then Exit Function
            '导出核算项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProjectV5() Then Exit Function
            '导出科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccountV5() Then Exit Function
            '导出科目余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBalV5() Then Exit Function
            '导出凭证
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucherV5() Then Exit Function
        End If
        OnTranProcV5 = True
    End Function

    ''' <summary>
    ''' 判断是否导出此文件
    ''' </summary>
    ''' <param name="i"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Looks up the numeric value of the file type in mclsExportFileType.mArrExportFileType,
        ' the list of file types chosen for export.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


#End Region

    ''' <summary>
    ''' Returns the table name for a query, with an optional alias after a space. LSCONF never gets
    ''' the year suffix. Any other table gets m_sOwner as its schema prefix and m_strYear as its
    ''' suffix, and a probe query then checks that name. For example, owner O, suffix S and table T
    ''' give O.TS, or O.T when the probe fails.
    ''' </summary>
    Private Function fn_TBName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        On Error Resume Next
        Dim p8 As New P8Client(m_DataBaseType), vStr As String, sName As String
        If m_sOwner <> "" Then
            If UCase(sTable) = "LSCONF" Then
                sName = m_sOwner & "." & sTable
            Else
                sName = m_sOwner & "." & sTable & m_strYear
            End If
        Else
            If UCase(sTable) = "LSCONF" Then
                sName = sTable
            Else
                sName = sTable & m_strYear
            End If
        End If

        ' where 1=2 returns no rows, so the probe only checks that the table can be queried.
        vStr = "select * from " & sName & " where 1=2"
        p8.CommandText = vStr
        p8.ConnectionString = m_sConn
        ' A non-empty string from Exec is taken as a failed probe, and the name falls back to the
        ' table without the year suffix.
        If p8.Exec <> "" Then
            If m_sOwner = "" Then
                sName = sTable
            Else
                sName = m_sOwner & "." & sTable
            End If
        End If

        fn_TBName = sName
        ' For example, fn_TBName("LSKMZD", "b") with no owner and no suffix gives LSKMZD b.
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function


    ''' <summary>
    ''' Opens an account. It clears m_sOwner and m_sConn, finds the account's database and schema
    ''' owner, reads the version, and sets the export groups on offer. It returns True on success;
    ''' an error shows a message and returns False.
    ''' </summary>
    Private Function LC_Owner(ByVal sAcctCode As String, ByVal sServer As String, ByVal sDBName As String) As Boolean
        Dim p8 As New P8Client(m_DataBaseType)
        Dim sCon As String, vTable As New DataTable

        On Error GoTo L0
        '变量初始化************************
        LC_Owner = False
        ' Clearing these fields first means a failed lookup leaves no connection from the account
        ' opened before.
        m_sOwner = ""
        m_sConn = ""
        '**********************************
        If sAcctCode = "" Then
            '******检查表是否移主******s
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                If bolConWithServer = True Then
                    sCon = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "system", sServer, "", "", txtUID.Text, txtPWD.Text)
                Else
                    sCon = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "system", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If
                ' With no account code on Oracle, the database name itself becomes the schema
                ' owner.
                m_sOwner = sDBName
            Else
                If bolConWithServer = True Then
                    ' Other types connect straight to sDBName and ask the system tables which user
                    ' owns LSCONF; that user's name becomes m_sOwner.
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sDBName, sServer, "", "", txtUID.Text, txtPWD.Text)
                Else
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If
                Dim ssql As String
                ssql = "select  sysusers.name "
                ssql = ssql & " from sysobjects ,sysusers "
                ssql = ssql & " Where sysobjects.uid = sysusers.uid "
                ssql = ssql & " and sysobjects.name ='LSCONF'"
                p8.CommandText = ssql
                p8.ConnectionString = m_sConn
                m_sOwner = clsComm.xFormat(p8.GetValue)
            End If
            '******检查表是否移主******e
        Else
            ' With an account code, the lookup goes to a catalog database: system on Oracle,
            ' sDBName on Anywhere, and cwmaster otherwise.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                If bolConWithServer = True Then
                    sCon = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "system", sServer, "", "", txtUID.Text, txtPWD.Text)
                Else
                    sCon = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "system", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If
            ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                If bolConWithServer = True Then
                    sCon = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sDBName, sServer, "", "", txtUID.Text, txtPWD.Text)
                Else
                    sCon = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If
            Else
                If bolConWithServer = True Then
                    sCon = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "cwmaster", sServer, "", "", txtUID.Text, txtPWD.Text)
                Else
                    sCon = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "cwmaster", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If
            End If

            Dim ssql As String
            ' Single quotes in the code are doubled, so the code stays a single SQL literal.
            ssql = "select * from gsdbztxx where gsdbztxx_ztbh =  '" & Replace(sAcctCode, "'", "''") & "'"
            p8.CommandText = ssql
            p8.ConnectionString = sCon
            vTable = p8.GetDataTable
            ' An unknown code ends the function here with False and m_sConn left empty.
            If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then Exit Function
            If clsComm.xFormat(p8.GetDataTable.Rows(0).Item(0)) <> "" Then
                ' gsdbztxx_base and gsdbztxx_owner give the account's database and owner. The
                ' connection is then built for that database, except on Anywhere, where the
                ' catalog connection is kept.
                sDBName = clsComm.xFormat(vTable.Rows(0).Item("gsdbztxx_base"))
                m_sOwner = clsComm.xFormat(vTable.Rows(0).Item("gsdbztxx_owner"))

                If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
                    m_sConn = sCon
                Else
                    If bolConWithServer = True Then
                        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sDBName, sServer, "", "", txtUID.Text, txtPWD.Text)
                    Else
                        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                    End If
                End If

            End If
        End If

        ' The version is tried from up to four option keys in order, stopping at the first that
        ' LC_Version turns into a non-zero number. These reads use the m_sConn and m_sOwner set
        ' just above.
        mLC_Version = LC_Version(LC_Option("ZW_VERSIO", 0))
        If mLC_Version = 0 Then mLC_Version = LC_Version(LC_Option("CW_VERSIO", 0))
        If mLC_Version = 0 Then mLC_Version = LC_Version(LC_Option("ZW_VERSION", 0))
        If mLC_Version = 0 Then mLC_Version = LC_Version(LC_Option("CW_VERSION", 0))

        ' A version above 6 offers finance, assets, wages and inventory; otherwise only finance is
        ' offered, matching the steps that OnTranProcV5 has.
        If mLC_Version > 6 Then
            mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin, CommLib.clsComm.eExportInfo.iExportInfo_FA, CommLib.clsComm.eExportInfo.iExportInfo_Wag, CommLib.clsComm.eExportInfo.iExportInfo_Inv}
        Else
            mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        End If

        Me.initChkExportInfo(mFormInfo.IntArrExportInfo)
        LC_Owner = True
        ' m_GetTableConn packs the connection, the owner and the version into one string,
        ' separated by ||.
        m_GetTableConn = m_sConn & "||" & m_sOwner & "||" & mLC_Version

        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Pulls the first number out of a version text. Digits are collected and one dot is allowed; a
    ''' second dot ends the scan, and any other character ends it once digits have begun. For
    ''' example, abc 5.1.2 gives 5.1 and x8.5a gives 8.5, while text without digits gives 0.
    ''' </summary>
    Private Function LC_Version(ByVal sVer As String) As Double
        Dim vChar, vStr As String
        Dim vLen As Long
        LC_Version = 0

        vStr = ""
        For vLen = 1 To Len(sVer)
            vChar = Mid(sVer, vLen, 1)
            Select Case vChar
                Case "0" To "9"
                    vStr = vStr & vChar
                Case "."
                    ' InStr returns a non-zero position once a dot is already collected, which
                    ' counts as True and stops the scan before a second dot is added.
                    If InStr(1, vStr, ".") Then Exit For
                    vStr = vStr & vChar
                Case Else
                    If vStr <> "" Then Exit For
            End Select
        Next

        LC_Version = Val(vStr)
    End Function


    '****************************************
    '***************更新账号相关**************
    Private Function LC_Option(ByVal sName As String, Optional ByVal iYear As Long = 0) As String
        ' Reads one option value by key and returns it as text, or an empty string when the read
        ' fails, because errors are resumed. The table name gets the year appended only when iYear
        ' is non-zero and m_strYear is non-empty, and the owner prefix is added when one is known.
        On Error Resume Next
        Dim p8 As New P8Client(m_DataBaseType), vStr As String
        LC_Option = ""
        Dim sZwConf As String   '帐套存储表

        sZwConf = "LSCONF"
        ' For example, LC_Option with CurYear in a year that is not the last reads LSCONF followed
        ' by that year's digits; in the last year it reads plain LSCONF.
        If iYear <> 0 And m_strYear <> "" Then
            sZwConf = sZwConf & iYear
        End If

        If m_sOwner <> "" Then
            sZwConf = m_sOwner & "." & sZwConf
        End If

        vStr = "SELECT F_VAL "
        vStr = vStr & " from " & sZwConf
        ' The key goes into the literal as it is; every call in this class passes a fixed key.
        vStr = vStr & " Where F_VKEY='" & sName & "'"
        p8.CommandText = vStr
        p8.ConnectionString = m_sConn
        LC_Option = clsComm.xFormat(p8.GetValue())

    End Function
    ''' <summary>
    ''' Returns SQL that turns an eight-character date text into a dashed form by slicing positions
    ''' 1 to 4, 5 to 6 and 7 to 8, so 12345678 becomes 1234-56-78. Oracle joins the parts with ||
    ''' and the other types with +.
    ''' </summary>
    Private Function LC_Date(ByVal sFiled As String) As String
        Select Case m_DataBaseType
            Case DBExpand.eDataBaseType.eDB_Oracle
                LC_Date = DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 1, 4) & " || '-' || " & DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 5, 2) & " || '-' || " & DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 7, 2)
            Case Else
                LC_Date = DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 1, 4) & " + '-' + " & DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 5, 2) & " + '-' + " & DBExpand.xSQL_SubString(m_DataBaseType, sFiled, 7, 2)
        End Select
    End Function
    ''' <summary>
    ''' Builds a SQL CASE that cuts a code to the length of its own level, using a structure string
    ''' whose digits are the lengths each level adds. For example, the structure 423 gives lengths
    ''' 4, 6 and 9, so a level-2 code keeps six characters, and a level outside the string keeps the
    ''' whole code. The when 1=0 branch is never true and only lets every real branch start with
    ''' when.
    ''' </summary>
    Private Function LC_DM_V5(ByVal sDM_Field As String, ByVal sJS_Field As String, ByVal sStructural As String) As String
        Dim i As Long
        Dim vLevel As Long

        LC_DM_V5 = "(case when 1=0 then '' "
        vLevel = 0
        For i = 1 To Len(sStructural)
            ' vLevel is the running sum of the digits; Val treats a non-digit character as 0,
            ' which adds nothing to the length.
            vLevel = CLng(vLevel + Val(Mid(sStructural, i, 1)))
            ' Each level is tested twice, once as an integer through cast(... as int) and once as
            ' a quoted string, so the level column matches whichever way it is stored.
            LC_DM_V5 = LC_DM_V5 & " when cast(" & sJS_Field & " as int) = " & i & " then " & DBExpand.xSQL_SubString(m_DataBaseType, sDM_Field, 1, vLevel)
            LC_DM_V5 = LC_DM_V5 & " when " & sJS_Field & " = '" & i & "' then " & DBExpand.xSQL_SubString(m_DataBaseType, sDM_Field, 1, vLevel)
        Next
        LC_DM_V5 = LC_DM_V5 & " else " & sDM_Field & " end)"
    End Function
    'F_HSJS,报表中用，子目为0，则置空，其余为前一级
    Private Function LC_PDM_V5(ByVal sDM_Field As String, ByVal sJS_Field As String, ByVal sStructural As String) As String
        Dim i As Long
        Dim vLevel As Long
        LC_PDM_V5 = "(case "
        ' Levels are compared here only as quoted strings, unlike LC_DM_V5, which also tests a
        ' cast to int.
        LC_PDM_V5 = LC_PDM_V5 & " when " & sJS_Field & " = '1' then ''"
        vLevel = 0
        For i = 1 To Len(sStructural)
            vLevel = CLng(vLevel + Val(Mid(sStructural, i, 1)))

            LC_PDM_V5 = LC_PDM_V5 & " when " & sJS_Field & " = '" & i + 1 & "' then " & DBExpand.xSQL_SubString(m_DataBaseType, sDM_Field, 1, vLevel)
        Next

        LC_PDM_V5 = LC_PDM_V5 & " else " & sDM_Field & " end)"
    End Function


    ''' <summary>
    ''' Builds the opening-balance source for OnTranGLBalV8 from four UNION ALL parts for CurYear
    ''' and BegPeriod: account amounts, account quantities, and the aux amounts from ZWFZJE and
    ''' quantities from ZWFZSL for detail accounts with ZWKMZD_DWWL 1. It returns a name or derived
    ''' table to use after FROM, or an empty string when an error jumps to L0.
    ''' </summary>
    Private Function LC_GET_BAL(ByVal CurYear As Long, ByVal BegPeriod As Long, ByVal iMaxProjectCount As Long) As String
        On Error GoTo L0

        Dim sSql As String, i As Long, sTemp As String
        Dim api As New P8Client(m_DataBaseType)
        LC_GET_BAL = ""

        sTemp = ""

        '核算0，只取科目余额
        sTemp &= " SELECT  a.ZWKMZD_KMBH fAcctCode"

        For i = 1 To iMaxProjectCount
            sTemp &= ",'' fProj" & i
        Next

        ' Uses the same derivation of the opening amount as the per-period query in OnTranGLBalV8.
        sTemp &= ",case when a.ZWKMZD_YEFX='1' "
        sTemp &= " then b.ZWKMJE_DQYE - b.ZWKMJE_JFFS + b.ZWKMJE_DFFS "
        sTemp &= " else b.ZWKMJE_JFFS - b.ZWKMJE_DQYE - b.ZWKMJE_DFFS "
        sTemp &= " end fAmt"

        sTemp &= ",0 fQty"

        sTemp &= " from " & fn_TBName("ZWKMZD") & " a "
        sTemp &= " ," & fn_TBName("ZWKMJE") & " b "
        sTemp &= " Where a.ZWKMZD_KMBH=b.ZWKMJE_KMBH "
        sTemp &= " and b.ZWKMJE_KJND='" & Format(CurYear, "0000") & "'"
        sTemp &= " and b.ZWKMJE_KJQJ='" & Format(BegPeriod, "00") & "'"

        '只取数量
        sTemp &= vbCrLf & " union all " & vbCrLf

        sTemp &= " SELECT  a.ZWKMZD_KMBH fAcctCode"

        For i = 1 To iMaxProjectCount
            sTemp &= ",'' fProj" & i
        Next

        sTemp &= ",0 fAmt"

        sTemp &= ",case when a.ZWKMZD_YEFX='1' "
        sTemp &= " then b.ZWKMSL_DQYE - b.ZWKMSL_JFFS + b.ZWKMSL_DFFS "
        sTemp &= " else b.ZWKMSL_JFFS - b.ZWKMSL_DQYE - b.ZWKMSL_DFFS "
        sTemp &= " end fQty"

        sTemp &= " from " & fn_TBName("ZWKMZD") & " a "
        sTemp &= " ," & fn_TBName("ZWKMSL") & " b "
        sTemp &= " Where a.ZWKMZD_KMBH=b.ZWKMSL_KMBH "
        sTemp &= " and b.ZWKMSL_KJND='" & Format(CurYear, "0000") & "'"
        sTemp &= " and b.ZWKMSL_KJQJ='" & Format(BegPeriod, "00") & "'"

        '科目和往来
        sTemp &= vbCrLf & " UNION ALL " & vbCrLf

        ' These parts have no aliases, so UNION takes the column names from the first part and
        ' matches columns by position. Their 11 columns line up only when iMaxProjectCount is 8:
        ' DWBH goes to fProj1, ZGBH to fProj2, BMBH to fProj3, and the five XM columns to fProj4
        ' through fProj8.
        sTemp &= " SELECT  a.ZWKMZD_KMBH"
        sTemp &= ",b.ZWFZJE_DWBH"

        sTemp &= ",b.ZWFZJE_ZGBH"
        sTemp &= ",b.ZWFZJE_BMBH"
        ' Each XM column holds an internal number, which a scalar subquery on ZWHSXM_XMNM turns
        ' into the ZWHSXM_XMBH code.
        sTemp &= ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM01)"
        sTemp &= ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM02)"
        sTemp &= ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM03)"
        sTemp &= ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM04)"
        sTemp &= ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZJE_XM05)"

        sTemp &= ",case when a.ZWKMZD_YEFX='1'"
        sTemp &= " then b.ZWFZJE_DQYE - b.ZWFZJE_JFFS + b.ZWFZJE_DFFS"
        sTemp &= " else b.ZWFZJE_JFFS - b.ZWFZJE_DQYE - b.ZWFZJE_DFFS"
        sTemp &= " end fAmt"

        sTemp &= ",0 fQty"

        sTemp &= " from " & fn_TBName("ZWKMZD") & " a "
        sTemp &= " , " & fn_TBName("ZWFZJE") & " b "
        ' Only accounts with ZWKMZD_DWWL 1 and ZWKMZD_MX 1 contribute aux rows.
        sTemp &= " where a.ZWKMZD_DWWL='1'"
        sTemp &= " and a.ZWKMZD_MX=1"
        sTemp &= " and a.ZWKMZD_KMBH=b.ZWFZJE_KMBH"
        sTemp &= " and b.ZWFZJE_KJND='" & Format(CurYear, "0000") & "'"
        sTemp &= " and b.ZWFZJE_KJQJ='" & Format(BegPeriod, "00") & "'"

        sTemp &= vbCrLf & " UNION ALL " & vbCrLf

        sTemp &= " SELECT  a.ZWKMZD_KMBH"
        sTemp &= ",b.ZWFZSL_DWBH"
        sTemp &= ",b.ZWFZSL_ZGBH"
        sTemp &= ",b.ZWFZSL_BMBH"
        sTemp &= ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM01)"
        sTemp &= ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM02)"
        sTemp &= ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM03)"
        sTemp &= ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM04)"
        sTemp &= ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = b.ZWFZSL_XM05)"

        sTemp &= ",0 fAmt"
        sTemp &= ",case when a.ZWKMZD_YEFX='1'"
        sTemp &= " then b.ZWFZSL_DQYE - b.ZWFZSL_JFFS + b.ZWFZSL_DFFS"
        sTemp &= " else b.ZWFZSL_JFFS - b.ZWFZSL_DQYE - b.ZWFZSL_DFFS"
        sTemp &= " end fQty"

        sTemp &= " from " & fn_TBName("ZWKMZD") & " a "
        sTemp &= " , " & fn_TBName("ZWFZSL") & " b "
        sTemp &= " where a.ZWKMZD_DWWL='1'"
        sTemp &= " and a.ZWKMZD_MX=1"
        sTemp &= " and a.ZWKMZD_KMBH=b.ZWFZSL_KMBH"
        sTemp &= " and b.ZWFZSL_KJND='" & Format(CurYear, "0000") & "'"
        sTemp &= " and b.ZWFZSL_KJQJ='" & Format(BegPeriod, "00") & "'"

        api.ConnectionString = m_sConn
        ' How the source is stored depends on the type. Anywhere gets a view named
        ' tmp_xfer_pGetData, Sybase gets a tempdb table with that name filled by INSERT from the
        ' query, and other types get an inline derived table aliased v, which needs no drop.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            sTemp = "Create view tmp_xfer_pGetData as " & vbCrLf & sTemp
            api.CommandText = sTemp
            api.Exec()
            sTemp = "tmp_xfer_pGetData"

        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
            ' The table has a varchar(30) code, a varchar(20) column for each project slot, and
            ' float amount and quantity, with one project column per slot up to iMaxProjectCount.
            sSql = "create table tempdb..tmp_xfer_pGetData("
            sSql &= " fAcctCode varchar(30)"

            For i = 1 To iMaxProjectCount
                sSql &= ",fProj" & i & " varchar(20)"
            Next
            sSql &= ",fAmt float"
            sSql &= ",fQty float)"
            api.CommandText = sSql
            api.Exec()

            ' The INSERT relies on the union's column order matching the table's column order.
            api.CommandText = "insert into tempdb..tmp_xfer_pGetData " & vbCrLf & sTemp
            api.Exec()

            sTemp = "tempdb..tmp_xfer_pGetData"
        Else
            sTemp = "(" & sTemp & ") v"
        End If

        LC_GET_BAL = sTemp
        Exit Function
L0:
    End Function
    ''' <summary>
    ''' Removes what LC_GET_BAL created: the view on Anywhere and the tempdb table on Sybase. On
    ''' other types the command stays empty and is not run. Errors are ignored.
    ''' </summary>
    Private Sub LC_DROP_BAL()
        On Error GoTo L0
        Dim api As New P8Client(m_DataBaseType), sSql As String
        sSql = ""
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            sSql = "drop view tmp_xfer_pGetData"
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
            sSql = "drop table tempdb..tmp_xfer_pGetData"
        End If
        api.CommandText = sSql
        api.ConnectionString = m_sConn

        If sSql <> "" Then api.Exec()
L0:
    End Sub

    ''' <summary>
    ''' 核算项目的帐套表
    ''' </summary>
    ''' <param name="sAliasName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LC_GET_FZYS(Optional ByVal sAliasName As String = "") As String
        ' Creates the view tmp_xfer_pGetData_ZWFZYS over ZWFZYS and returns its name followed by
        ' the alias. The view adds five columns, ZWHSXM_XMBH1 to ZWHSXM_XMBH5, that turn
        ' ZWFZYS_XM01 to ZWFZYS_XM05 into project codes. Unlike LC_Make_View, it creates a real
        ' view on every database type.
        On Error GoTo L0
        Dim i As Long
        Dim api As New P8Client(m_DataBaseType), sSql As String
        LC_GET_FZYS = ""

        sSql = "select *"
        For i = 1 To 5
            sSql &= ",(select ZWHSXM_XMBH from " & fn_TBName("ZWHSXM") & " where ZWHSXM_XMNM = y.ZWFZYS_XM0" & i & ") ZWHSXM_XMBH" & i
        Next

        '创建视图,修正系统分析问题 2/14/2007
        sSql &= " from " & fn_TBName("ZWFZYS", "y")
        ' The name has its own suffix, so this view can exist at the same time as the one named
        ' tmp_xfer_pGetData.
        sSql = "Create view tmp_xfer_pGetData_ZWFZYS as " & vbCrLf & sSql
        api.CommandText = sSql
        api.ConnectionString = m_sConn
        api.Exec()

        sSql = "tmp_xfer_pGetData_ZWFZYS " & sAliasName
        ' Trim removes the trailing space when no alias is given.
        LC_GET_FZYS = Trim(sSql)

        Exit Function
L0:
    End Function
    ''' <summary>
    ''' Drops the view that LC_GET_FZYS created; any error ends silently at L0.
    ''' </summary>
    Private Sub LC_DROP_FZYS()
        On Error GoTo L0
        Dim api As New P8Client(m_DataBaseType), sSql As String
        sSql = "drop view tmp_xfer_pGetData_ZWFZYS"
        api.CommandText = sSql
        api.ConnectionString = m_sConn

        api.Exec()
L0:
    End Sub
    ''' <summary>
    ''' 产生视图，慎用
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LC_Make_View(ByVal sql As String, Optional ByVal sName As String = "") As String
        ' On Anywhere and Sybase the query becomes a view, and sName is returned; on other types
        ' the query comes back in brackets for use as a derived table. The view is created as
        ' tmp_xfer_pGetData, so only one can exist at a time, and LC_Drop_View must run before the
        ' next call.
        On Error GoTo L0
        Dim api As New P8Client(m_DataBaseType)
        If sName = "" Then sName = "tmp_xfer_pGetData"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Or m_DataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
            api.ConnectionString = m_sConn
            ' The view shares its name with the view and tempdb table that LC_GET_BAL creates, so
            ' the two are never used within the same step.
            api.CommandText = "create view tmp_xfer_pGetData as " & sql
            api.Exec()
            LC_Make_View = sName
        Else
            LC_Make_View = "(" & sql & ")"
        End If
        Exit Function
L0:
    End Function
    Private Sub LC_Drop_View(Optional ByVal sName As String = "")
        ' Drops the view only on Anywhere and Sybase, the types on which LC_Make_View creates one;
        ' errors are ignored.
        On Error GoTo L0
        Dim api As New P8Client(m_DataBaseType)
        If sName = "" Then sName = "tmp_xfer_pGetData"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Or m_DataBaseType = DBExpand.eDataBaseType.eDB_Sybase Then
            api.ConnectionString = m_sConn
            api.CommandText = "drop view " & sName
            api.Exec()
        End If
L0:
    End Sub
End Class
