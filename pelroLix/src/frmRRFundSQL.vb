' Connects to a SQL Server instance, finds the databases that hold a user table named ZPEROID,
' lists their accounts in a tree, and exports an account's periods, analysis items, chart of
' accounts, balances and vouchers through the shared export class. OnLoadTree builds the account
' table with OnLoadAcct or OnLoadAcctMore, depending on the load type, and stores each DataRow as
' a node's Tag. Selecting a node in OnLoadTreeItem points m_sConn at that database and loads its
' years and periods. OnTranProc passes the checked nodes through GetNode, and iniTranPar sets the
' connection and company name for each account before calling the base batch routine. OnMyTranProc
' writes the define file, then runs the selected exports in a fixed order and stops at the first
' failure. Every query shares mFormInfo.MyP8Client, so each one sets ConnectionString and
' CommandText just before reading.
Option Strict Off
Option Explicit On 

Imports CommLib
Imports p8Form
Imports Microsoft.VisualBasic.Compatibility.VB6
Public Class frmRRFundSQL
#Region "  Define  "
    ''' <summary>
    ''' Holds the settings registered with the base in OnP8Start. Its MyP8Client is the one data
    ''' client that every query in the form reuses by resetting ConnectionString and CommandText.
    ''' </summary>
    Private mFormInfo As clsForm = New clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the AcctData table for the account being read or exported; column 2 of the row is its
    ''' Database.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc; every export method reads xStoped from it and calls
    ''' xAddStep on it, so it must exist before OnMyTranProc runs.
    ''' </summary>
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer

    ''' <summary>
    ''' Year and period range for the export. They start from the shared iCurYear, iBegPeriod and
    ''' iEndPeriod values, and OnMyTranProc reloads them from those values on each run, while
    ''' OnLoadPeriod overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Copied from mFormInfo.eDataBaseType in OnLoadTree and written into the DBType column of each
    ''' account row.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Column count passed to the account, balance and voucher exports; 3 matches the three item
    ''' kinds B, C and A.
    ''' </summary>
    Private iMaxProjectCount As Integer = 3
    Private iItemCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    Private m_DataConn As String
    Private sVersion As String

    Private BegDate As String
    Private EndDate As String
    Private m_Curdbname As String
    Private GetZTDB As String
    ''' <summary>
    ''' Connection string for the selected or exported account database. OnLoadTreeItem and
    ''' iniTranPar set it, and the year, period and company-name queries read it.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Database name, taken from column 2 of the current account row.
    ''' </summary>
    Private mDBName As String = ""

#End Region

#Region "  OnP8Start  初次启动窗体  "

    ''' <summary>
    ''' Calls the base hook once with Nothing, then marks the form as collecting from a database,
    ''' offering only the finance export and only SQL Server, and passes those settings to the base.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub
#End Region

#Region "  OnP8Search  初次提取软件平台的信息提供给用户选择  "

    ''' <summary>
    ''' Reads a comma-separated registry value and returns a list with at most one Hashtable, whose
    ''' sName is the prefixed first part and whose sPara is empty; when that first part is empty,
    ''' the list comes back empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim hs As New Hashtable
        Dim cT As ArrayList = New ArrayList
        Dim sPara As String = ""
        Dim str() As String = Split(CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Readsoft\RsNetProduct", "Fund2006", "")), ",")
        sName = str(0)
        If sName <> "" Then
            sName = "瑞软财务软件@" & sName
            hs.Add("sName", sName)
            hs.Add("sPara", sPara)
            cT.Add(hs)
        End If

        Return cT
    End Function
#End Region

#Region "  OnAutoSearch  根据条件自动搜寻帐套  "
    ''' <summary>
    ''' Fills the server box with this machine's host name when no start parameter is given,
    ''' otherwise with the parameter. Returns True only for a non-empty parameter, and any error
    ''' ends the method with False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err
        OnAutoSearch = False
        Dim sPath As String
        If StartPara = "" Then
            sPath = Net.Dns.GetHostName
            If sPath <> "" Then
                cobServer.Text = sPath
            End If
        Else
            sPath = StartPara
            cobServer.Text = sPath
        End If

        If StartPara <> "" Then
            Return True
        End If

        Exit Function
Err:
    End Function
#End Region

#Region "  OnLoadAcct  读取帐套信息  "
    ''' <summary>
    ''' Finds account sets in three queries run through master: first the accessible databases, then
    ''' those holding a user table named ZPEROID, then the zAccountM rows of each of those. When any
    ''' step comes back empty, a message is shown and the empty table made for dtCent is returned,
    ''' not Nothing, so OnLoadTree goes on and builds an empty tree.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err
        Dim vAcc As DataTable
        Dim dt As DataTable
        Dim sTmpConn As String
        Dim sSql As String
        Dim dtCent As New DataTable
        Dim dtMyDb As New DataTable
        Dim dtMyConfig As New DataTable

        ' dt keeps pointing at the original empty table after dtCent is reassigned below, so every
        ' early return hands back an empty table.
        dt = dtCent
        ' bolConWithServer chooses between the server box alone and an explicit IP, instance and
        ' port; the same choice recurs wherever a connection string is built.
        If bolConWithServer = True Then
            sTmpConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                                                        "master", cobServer.Text, _
                                                                              "", "", _
                                                                        txtUID.Text, txtPWD.Text, _
                                                                        "", "", "")
        Else
            sTmpConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                                                        "master", txtIP.Text, _
                                                                        txtInstance.Text, txtPort.Text, _
                                                                        txtUID.Text, txtPWD.Text, _
                                                                        "", "", "")
        End If
        '读取所有数据库 (the login's online ones: one it can't open would fail the probe below)
        sSql = "select name from sysdatabases where has_dbaccess(name) = 1 order by 1"
        ' These queries run on the master connection; each probe below names its database
        ' explicitly, so no switch of database is needed.
        mFormInfo.MyP8Client.ConnectionString = sTmpConn
        mFormInfo.MyP8Client.CommandText = sSql
        dtMyDb = mFormInfo.MyP8Client.GetDataTable
        sSql = ""
        If Not IsNothing(dtMyDb) = True AndAlso dtMyDb.Rows.Count <> 0 Then
        Else
            ModPub.MsgBox("无瑞软财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return dt
        End If

        ' Builds one UNION ALL query with one branch per database; a branch returns its database
        ' name only when that database's sysobjects has a user table named ZPEROID in any letter
        ' case. For a database named a'b]c the branch reads select 'a''b]c' DBName from
        ' [a'b]]c].dbo.sysobjects.
        For iRow As Integer = 0 To dtMyDb.Rows.Count - 1
            If sSql <> "" Then sSql &= " Union All "
            sSql &= "select '" & SqlText(clsComm.xFormat(dtMyDb.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' DBName"
            sSql &= " from " & SqlName(clsComm.xFormat(dtMyDb.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & ".dbo.sysobjects"
            sSql &= " where upper(name)='ZPEROID'"
            sSql &= " and type= 'U'"
        Next

        mFormInfo.MyP8Client.ConnectionString = sTmpConn
        mFormInfo.MyP8Client.CommandText = sSql
        dtMyConfig = mFormInfo.MyP8Client.GetDataTable
        sSql = ""
        If Not IsNothing(dtMyConfig) = True AndAlso dtMyConfig.Rows.Count <> 0 Then
        Else
            ModPub.MsgBox("无瑞软财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return dt
        End If
        ' Second UNION ALL, one branch per database found above, reading every account in that
        ' database's zAccountM. The columns are the database name, the display text, sAccID and
        ' the name with its start year; for example, sAccID 01, sAccName Demo and a dtBegin in
        ' 2006 give 01|Demo(2006) and Demo(2006).
        For iRow As Integer = 0 To dtMyConfig.Rows.Count - 1
            If sSql <> "" Then sSql &= " Union All "
            sSql &= "select distinct '" & SqlText(clsComm.xFormat(dtMyConfig.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' DBName"
            sSql &= ",sAccID + '|' + sAccName + '(' + convert(nvarchar(4),year(dtBegin)) + ')'"
            sSql &= ",sAccID"
            sSql &= ",sAccName + '(' + convert(nvarchar(4),year(dtBegin)) + ')'"
            sSql &= " From " & SqlName(clsComm.xFormat(dtMyConfig.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & ".dbo.zAccountM"
        Next

        mFormInfo.MyP8Client.ConnectionString = sTmpConn
        mFormInfo.MyP8Client.CommandText = sSql
        dtCent = mFormInfo.MyP8Client.GetDataTable
        ' Column layout is shared with OnLoadAcctMore. iniTranPar and OnLoadTreeItem read Database
        ' by position 2, so the column order must stay as it is.
        vAcc = New DataTable
        vAcc.TableName = "AcctData"
        vAcc.Columns.Add("ZtBh")
        vAcc.Columns.Add("ZtName")
        vAcc.Columns.Add("Database")
        vAcc.Columns.Add("ServerName")
        vAcc.Columns.Add("DBType")
        vAcc.Columns.Item("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vAcc.Columns.Add("UID")
        vAcc.Columns.Add("PWD")
        vAcc.Columns.Add("DispName")


        If Not IsNothing(dtCent) = True AndAlso dtCent.Rows.Count <> 0 Then
        Else
            ModPub.MsgBox("无瑞软财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return dt
        End If

        ' Maps query columns into the row: 2 to ZtBh, 3 to ZtName, 0 to Database and 1 to
        ' DispName. Server, type and login come from the form's inputs at load time, so rows keep
        ' the values entered when the tree was built.
        For iRow As Integer = 0 To dtCent.Rows.Count - 1
            If clsComm.xFormat(dtCent.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim dr As DataRow
                dr = vAcc.NewRow
                dr.Item("ZtBh") = clsComm.xFormat(dtCent.Rows(iRow).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                dr.Item("ZtName") = clsComm.xFormat(dtCent.Rows(iRow).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                dr.Item("Database") = clsComm.xFormat(dtCent.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                dr.Item("ServerName") = cobServer.Text
                dr.Item("DBType") = Me.m_DataBaseType
                dr.Item("UID") = txtUID.Text
                dr.Item("PWD") = txtPWD.Text
                dr.Item("DispName") = clsComm.xFormat(dtCent.Rows(iRow).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                vAcc.Rows.Add(dr)
            End If
        Next
        Return vAcc
' Any runtime error lands here, shows its text and returns the empty table.
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return dt
    End Function
#End Region

#Region "  OnLoadAcctMore  读取帐套信息  "
    ''' <summary>
    ''' Variant of OnLoadAcct that treats each database holding a ZPEROID user table as one account,
    ''' without reading zAccountM. Here dt stays Nothing, so early returns give Nothing, and
    ''' OnLoadTree then leaves the cleared tree untouched.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo Err
        Dim vAcc As DataTable
        Dim dt As DataTable
        Dim sTmpConn As String
        Dim sSql As String
        Dim dtCent As DataTable = Nothing
        Dim dtMyDb As DataTable = Nothing

        dt = dtCent
        If bolConWithServer = True Then
            sTmpConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                                                        "master", cobServer.Text, _
                                                                              "", "", _
                                                                        txtUID.Text, txtPWD.Text, _
                                                                        "", "", "")
        Else
            sTmpConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                                                        "master", txtIP.Text, _
                                                                        txtInstance.Text, txtPort.Text, _
                                                                        txtUID.Text, txtPWD.Text, _
                                                                        "", "", "")
        End If
        '读取所有数据库
        sSql = " Select name "
        ' Reads from master's sysdatabases, since the connection built above names master.
        sSql &= " from sysdatabases "
        ' System and sample databases, and those the login can't open, are skipped before probing.
        sSql &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') and has_dbaccess(name) = 1 "
        sSql &= " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sTmpConn
        mFormInfo.MyP8Client.CommandText = sSql
        dtMyDb = mFormInfo.MyP8Client.GetDataTable
        sSql = ""
        If Not IsNothing(dtMyDb) = True AndAlso dtMyDb.Rows.Count <> 0 Then
        Else
            ModPub.MsgBox("无瑞软财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return dt
        End If

        ' Each branch returns the database name in columns n0, n1 and n3 with an empty n2, and
        ' only when the ZPEROID table exists in that database.
        For iRow As Integer = 0 To dtMyDb.Rows.Count - 1
            If sSql <> "" Then sSql &= " Union All "
            sSql &= " select '" & SqlText(clsComm.xFormat(dtMyDb.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' n0"
            sSql &= ",'" & SqlText(clsComm.xFormat(dtMyDb.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' n1"
            sSql &= ",'' n2"
            sSql &= ",'" & SqlText(clsComm.xFormat(dtMyDb.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' n3"
            sSql &= " from " & SqlName(clsComm.xFormat(dtMyDb.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & ".dbo.sysobjects "
            sSql &= " where upper(name)='ZPEROID' and type= 'U'"
        Next

        mFormInfo.MyP8Client.ConnectionString = sTmpConn
        mFormInfo.MyP8Client.CommandText = sSql
        dtCent = mFormInfo.MyP8Client.GetDataTable
        vAcc = New DataTable
        vAcc.TableName = "AcctData"
        vAcc.Columns.Add("ZtBh")
        vAcc.Columns.Add("ZtName")
        vAcc.Columns.Add("Database")
        vAcc.Columns.Add("ServerName")
        vAcc.Columns.Add("DBType")
        vAcc.Columns.Item("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vAcc.Columns.Add("UID")
        vAcc.Columns.Add("PWD")
        vAcc.Columns.Add("DispName")


        If Not IsNothing(dtCent) = True AndAlso dtCent.Rows.Count <> 0 Then
        Else
            ModPub.MsgBox("无瑞软财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return dt
        End If

        ' ZtBh is a three-digit running number taken from the row index; for example, the second
        ' row gets 002 and DispName 002|name. Numbers follow the order in which the UNION ALL
        ' returns rows, which has no ORDER BY, and a skipped row still uses up its number.
        For iRow As Integer = 0 To dtCent.Rows.Count - 1
            If clsComm.xFormat(dtCent.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim dr As DataRow
                dr = vAcc.NewRow
                dr.Item("ZtBh") = Format(iRow + 1, "000")
                dr.Item("ZtName") = clsComm.xFormat(dtCent.Rows(iRow).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                dr.Item("Database") = clsComm.xFormat(dtCent.Rows(iRow).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                dr.Item("ServerName") = cobServer.Text
                dr.Item("DBType") = Me.m_DataBaseType
                dr.Item("UID") = txtUID.Text
                dr.Item("PWD") = txtPWD.Text
                dr.Item("DispName") = Format(iRow + 1, "000") & "|" & clsComm.xFormat(dtCent.Rows(iRow).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                vAcc.Rows.Add(dr)
            End If
        Next
        Return vAcc
' On error the message text is shown and Nothing is returned.
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return dt
    End Function
#End Region

    ''' <summary>
    ''' Recursively walks the nodes under e, which is late-bound and so may be the TreeView or a
    ''' TreeNode. A checked leaf whose Tag is a DataRow is exported through iniTranPar, and any
    ''' other node is searched for such leaves. The return value is True only for a match found
    ''' directly under e, because the recursive call's value is not used.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim nodS As TreeNode
        For Each nodS In e.Nodes
            If nodS.Checked = True AndAlso nodS.Nodes.Count = 0 AndAlso nodS.Tag.GetType Is GetType(DataRow) = True Then
                GetNode = True
                iniTranPar(nodS)
            Else
                GetNode(nodS)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one account for export. It takes the database from column 2 of the node's row and
    ''' sets the company name from the node text between the first and second |; for example,
    ''' 01|Demo(2006) gives Demo(2006), and text without a | is used whole after trimming. It then
    ''' points the shared client at that database and calls the base OnTranBatch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                                                        mDBName, cobServer.Text, _
                                                                        "", "", _
                                                                        txtUID.Text, txtPWD.Text, _
                                                                        "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                                                        mDBName, txtIP.Text, _
                                                                        txtInstance.Text, txtPort.Text, _
                                                                        txtUID.Text, txtPWD.Text, _
                                                                        "", "", "")
        End If
        ' Set here because the export methods pass mFormInfo.MyP8Client to xExport_ToFile without
        ' setting a connection themselves.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

#Region "  OnTranProc  按用户选择的数据满帐套导出  "
    ''' <summary>
    ''' Stops when the base input check fails. Otherwise it creates the single-bar progress, sizes
    ''' its steps from clsProStep, exports every checked account through GetNode and then calls
    ''' OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If MyBase.OnCheckInput() = False Then : Exit Function : End If

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mvClsProStep As New clsProStep(Me)

        pAvi.xSetProgressStep(mvClsProStep.OnGetSetp(), 0)
        ' TVItems is passed as the root, so GetNode starts from the tree's top-level nodes.
        GetNode(TVItems)

        MyBase.OnTranBatchOK()
    End Function
#End Region
#Region "  OnLoadTree  加载帐套信息到树  "
    ''' <summary>
    ''' Rebuilds the tree with one top-level node per account row, taking the text from DispName and
    ''' setting the Tag to the DataRow itself, which later code checks by type. A load type other
    ''' than Acct or AcctMore leaves dt Nothing and the tree empty.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim dt As DataTable = Nothing
        If m_eLoadType = frmP8Form.eLoadType.Acct Then
            dt = OnLoadAcct()
        ElseIf m_eLoadType = frmP8Form.eLoadType.AcctMore Then
            dt = OnLoadAcctMore()
        End If
        If IsNothing(dt) Then Exit Sub
        Dim nod As TreeNode
        For iRow As Integer = 0 To dt.Rows.Count - 1
            nod = TVItems.Nodes.Add(dt.Rows(iRow).Item(dt.Columns.IndexOf("DispName")))
            nod.Tag = dt.Rows(iRow)
        Next
        TVItems.ExpandAll()
        ' Reached with the filled tree; an empty table from OnLoadAcct also gets here, with no
        ' nodes in the tree.
        OnSelectFristAcct(TVItems)
        Exit Sub
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
#End Region

#Region "  OnLoadTreeItem  加载树节点后的其他动作  "
    ''' <summary>
    ''' For a node carrying an account row, builds m_sConn for its database, reloads the years and
    ''' then the periods, and fills the customer name. Nodes with a Tag of any other type are
    ''' ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim str As String = ""
        If e.Tag.GetType Is GetType(DataRow) = True Then
            vAcct = e.Tag
            mDBName = vAcct(2)


            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                                                            mDBName, cobServer.Text, _
                                                                            "", "", _
                                                                            txtUID.Text, txtPWD.Text, _
                                                                            "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                                                            mDBName, txtIP.Text, _
                                                                            txtInstance.Text, txtPort.Text, _
                                                                            txtUID.Text, txtPWD.Text, _
                                                                            "", "", "")
            End If

            ' OnLoadYear and OnLoadPeriod both query m_sConn, so it must be set first.
            ' OnLoadPeriod takes its year from mFormInfo.iBegYear, not from an argument.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            '个性化----单位名称处理
            If OnGet_DWMC("sEnter", m_sConn) = "" Then
                txtCustName.Text = e.Text
            Else
                txtCustName.Text = OnGet_DWMC("sEnter", m_sConn)
            End If
            '个性化----单位名称处理 end
        End If
    End Sub
#End Region

#Region "  OnLoadYear  加载年度信息  "
    ''' <summary>
    ''' Clears the base year range with 0, 0, then reads the distinct nYear values of the account's
    ''' zPeroid in ascending order and passes the first and last as the range; for example, 2005,
    ''' 2006 and 2007 give 2005 to 2007. With no rows, a message is shown and the 0, 0 call stands.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        On Error GoTo Err
        Dim sSql As String
        Dim iMinYear As Integer
        Dim iMaxYear As Integer
        Dim dtConfig As DataTable

        sSql = "Select distinct nYear"
        sSql &= " from zPeroid"
        sSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        dtConfig = mFormInfo.MyP8Client.GetDataTable
        If Not IsNothing(dtConfig) = True AndAlso dtConfig.Rows.Count <> 0 Then
        Else
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        iMinYear = dtConfig.Rows(0).Item(0)
        iMaxYear = dtConfig.Rows(dtConfig.Rows.Count - 1).Item(0)
        MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
#End Region

#Region "  OnLoadPeriod  加载期间信息  "
    ''' <summary>
    ''' Clears the base period list, then lists in order the periods of mFormInfo.iBegYear whose end
    ''' date is not before the account's dtBegin. If the periods were calendar months and the
    ''' account began on 1 April, periods 1 to 3 would end too early and 4 to 12 would be listed.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo Err
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String
        Dim dt As DataTable = Nothing
        Dim dt1 As DataTable = Nothing
        Dim arrP As ArrayList = New ArrayList

        ' Overwrites the CurYear field, which OnMyTranProc later resets from iCurYear.
        CurYear = mFormInfo.iBegYear
        sSql = "Select p.byPeroid"
        sSql &= " from zPeroid p"
        sSql &= " ,zAccountM a"
        sSql &= " where p.nYear = " & CurYear
        sSql &= " and p.dtEnd >= a.dtBegin"
        sSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        dt = mFormInfo.MyP8Client.GetDataTable
        If Not IsNothing(dt) = True AndAlso dt.Rows.Count <> 0 Then
        Else
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        For iRow As Integer = 0 To dt.Rows.Count - 1
            arrP.Add(dt.Rows(iRow).Item(0))
        Next
        MyBase.OnLoadPeriod(arrP)
        Exit Function
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
#End Region

#Region "  OnMyTranProc  正真的数据导出  "
    ''' <summary>
    ''' Exports one account. It refreshes the year, the period range, the export path and the info
    ''' list from the shared values, writes the define file with the period count, then runs each
    ''' selected finance export in a fixed order. Any failure or stop returns False at once, and
    ''' OnExportOK is called only after all of them succeed.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim ReVal As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        ReVal = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The count argument is EndPeriod - BegPeriod + 1; for example, periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()

        ' Each export runs only if its file type is selected according to CheckExportFile; because
        ' of AndAlso, a type that is not selected is never called and cannot stop the chain.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not Me.OnTranPeriod() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not Me.OnTranProjectType() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not Me.OnTranProject() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not Me.OnTranAccount() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not Me.OnTranGLBal() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not Me.OnTranGLVoucher() Then Exit Function
        End If


        mExportClass.OnExportOK()
        ReVal = True
        Return ReVal
    End Function

    ''' <summary>
    ''' Writes the period number, begin date and end date for every period of CurYear, not only the
    ''' chosen range. Returns False if the export fails or the progress reports stopped, and adds a
    ''' progress step only on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        Dim ReVal As Boolean = False

        sSql = "Select byPeroid"
        sSql &= ",dtBegin"
        sSql &= ",dtEnd"
        sSql &= " from zPeroid"
        sSql &= " Where nYear = " & CurYear
        sSql &= " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, _
                                             clsExportTran.eExportFileType.iExportPeriod, _
                                             mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        ReVal = True
        Return ReVal
    End Function

    ''' <summary>
    ''' Writes the list of item kinds: B for Enter, C for Dept and A for Person. A SELECT DISTINCT
    ''' of constants yields one row when its table has any rows and none when the table is empty, so
    ''' a kind appears only if it has members.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        ' The other exports pass iMaxProjectCount as their column count. It starts at 3 where it
        ' is declared, so it is the same when this method is skipped.
        iMaxProjectCount = 3
        Dim ReVal As Boolean = False

        sSql = "SELECT distinct 'B','往来核算'"
        sSql &= " from Enter "
        sSql &= " Union All"
        sSql &= " SELECT distinct 'C','部门核算'"
        sSql &= " from Dept "
        sSql &= " Union All "
        sSql &= " SELECT distinct 'A','人员核算'"
        sSql &= " from Person "
        If mExportClass.xExport_ToFile(sExportPath, _
                                             clsExportTran.eExportFileType.iExportProjectType, _
                                             mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        ReVal = True
        Return ReVal
    End Function

    ''' <summary>
    ''' Writes one item row per Enter, Dept and Person record, with its ID and name, under the same
    ''' letters B, C and A, so items match the kinds above and the account flags below. The blank
    ''' and the two 1s are the same for every row.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        sSql = "SELECT distinct 'B',sEnterID,sEnterName,'',1,1"
        sSql &= " from Enter "
        sSql &= " Union All"
        sSql &= " SELECT distinct 'C',sDeptID,sDeptName,'',1,1"
        sSql &= " from Dept "
        sSql &= " Union All "
        sSql &= " SELECT distinct 'A',sPersonID,sName,'',1,1"
        sSql &= " from Person "

        Dim ReVal As Boolean = False
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        ReVal = True
        Return ReVal
    End Function

    ''' <summary>
    ''' Writes the chart of accounts ordered by code. The third column is the code's first
    ''' character, so 1002 gives 1, and the direction is 1 when bDirect is 1 and -1 for any other
    ''' value. The next columns count the kinds named in sAssBook and give their letters in B, C, A
    ''' order; for example, sAssBook BA gives 2, B, empty, A.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        Dim ReVal As Boolean = False

        sSql = "SELECT sCode"
        sSql &= ",sCodeName"
        sSql &= ",left(sCode,1)"
        sSql &= ",case when bDirect=1 then 1 else -1 end"
        sSql &= ",(case when sAssBook like '%B%' then 1 else 0 end) + "
        sSql &= " (case when sAssBook like '%C%' then 1 else 0 end) + "
        sSql &= " (case when sAssBook like '%A%' then 1 else 0 end)  "
        sSql &= ",case when sAssBook like '%B%' then 'B' else '' end"
        sSql &= ",case when sAssBook like '%C%' then 'C' else '' end"
        sSql &= ",case when sAssBook like '%A%' then 'A' else '' end"
        sSql &= " FROM Code"
        sSql &= " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        ReVal = True
        Return ReVal
    End Function

    ''' <summary>
    ''' Has two modes, chosen by clsFormExpand.OnIsZZGLBal: account totals for each period in the
    ''' range, or the opening balances of BegPeriod only, with item detail.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim ReVal As Boolean = False
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            ' Runs one query and one xExport_ToFile call per period. The flag is False only for
            ' the first period and True after it, so periods 3 to 5 pass False, True, True. The
            ' period number goes into the second column as a literal, and one progress step covers
            ' the whole loop.
            For i As Integer = BegPeriod To EndPeriod
                sSql = "SELECT a.sCode,"
                sSql &= i
                sSql &= ",b.mBegin "
                sSql &= ",b.dAmtBegin"
                sSql &= ",b.mDebet "
                sSql &= ",b.mCredit "
                sSql &= ",b.dAmtDebet"
                sSql &= ",b.dAmtCredit"
                sSql &= " FROM  AccSum b"
                sSql &= " inner join Code a on b.lCodeID=a.lId"
                sSql &= " where b.byPeroid= " & i
                sSql &= " ORDER BY 1"
                If mExportClass.xExport_ToFile(sExportPath, _
                                               clsExportTran.eExportFileType.iExportGLBal, _
                                               mFormInfo.MyP8Client, _
                                               sSql, _
                                               pAvi, _
                                               i > BegPeriod, 1, "") = False Then
                    Exit Function
                End If
                If pAvi.xStoped = True Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Columns in opening mode are the code, three item IDs, the opening money and the
            ' opening quantity; account rows come from AccSum and item rows from AssAcc for the
            ' same period.
            sSql = "SELECT a.sCode"
            sSql &= ",''"
            sSql &= ",''"
            sSql &= ",''"
            sSql &= ",b.mBegin "
            sSql &= ",b.dAmtBegin"
            sSql &= " FROM  AccSum b"
            sSql &= " inner join Code a on b.lCodeID=a.lId"
            sSql &= " where b.byPeroid= " & BegPeriod
            ' The first half gives one account-level row with blank item columns. The second adds
            ' a row per item balance; Enter, Dept and Person are outer joins, so an item kind the
            ' balance lacks stays blank, as in the voucher lines.
            sSql &= " union all"
            sSql &= " SELECT a.sCode"
            sSql &= ",c.sEnterID"
            sSql &= ",c1.sDeptID"
            sSql &= ",c2.sPersonID"
            sSql &= ",sum(b.mBegin) "
            sSql &= ",sum(b.dBegin)"
            sSql &= " FROM  AssAcc b"
            sSql &= " inner join Code  a on b.lCodeID=a.lId"
            sSql &= " left join Enter c on b.lEnterID=c.lId"
            sSql &= " left join Dept c1 on b.lDeptID=c1.lId"
            sSql &= " left join Person c2 on b.lPersonID=c2.lId"
            sSql &= " where b.byPeroid= " & BegPeriod
            ' Item balances are summed per account and per partner, department and person ID, so
            ' several AssAcc rows for the same combination become one line.
            sSql &= " group by b.lCodeID,b.lEnterID,a.sCode,c.sEnterID,c1.sDeptID,c2.sPersonID"
            ' An empty string sorts before any ID, so each account-level row comes ahead of its
            ' item rows that name a partner (one without a partner, NULL there, sorts first).
            sSql &= " ORDER BY 1,2"

            If mExportClass.xExport_ToFile(sExportPath, _
                                           clsExportTran.eExportFileType.iExportGLBal, _
                                           mFormInfo.MyP8Client, _
                                           sSql, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()

        End If
        ReVal = True
        Return ReVal
    End Function

    ''' <summary>
    ''' Writes voucher lines from two header-and-line table pairs, RegMain/RegSub and
    ''' UnregMain/UnregSub, with identical columns, limited to periods BegPeriod to EndPeriod. Lines
    ''' join Code by lCodeId and Sign by sSign with inner joins, so a line with no match in either
    ''' table is left out.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        Dim ReVal As Boolean = False

        sSql = "SELECT m.lTieId"
        sSql &= ",m.dtBill"
        sSql &= ",m.byPeroid"
        sSql &= ",t.sSignName"
        sSql &= ",m.lRegId"
        sSql &= ",m.nDocu"
        sSql &= ",a.sCode"
        sSql &= ",c.sEnterID"
        sSql &= ",c1.sDeptID"
        sSql &= ",c2.sPersonID"
        sSql &= ",b.sDigest"
        ' Amounts are split by bDirect: 1 fills the debit columns, 0 fills the credit columns, and
        ' any other value leaves both at zero. For example, bDirect 0 with mMoney 500 gives 0 and
        ' 500.
        sSql &= ",case when b.bDirect=1 then b.mMoney else 0 end"
        sSql &= ",case when b.bDirect=0 then b.mMoney else 0 end"
        sSql &= ",case when b.bDirect=1 then b.dAmount else 0 end"
        sSql &= ",case when b.bDirect=0 then b.dAmount else 0 end"
        sSql &= ",m.lUBill"
        sSql &= ",b.nRow"
        sSql &= " FROM RegMain m"
        sSql &= " ,RegSub b"
        sSql &= " ,Code a"
        sSql &= " ,Sign t"
        sSql &= " ,Enter c"
        sSql &= " ,Dept c1"
        sSql &= " ,Person c2"
        sSql &= " where m.byPeroid between " & BegPeriod & " and " & EndPeriod
        sSql &= " and m.lTieId = b.lTieId"
        sSql &= " and b.lCodeId = a.lId"
        sSql &= " and m.sSign = t.sSign"
        ' *= is the older SQL Server outer-join form, so lines with no partner, department or
        ' person still appear, with those IDs NULL.
        sSql &= " and b.lEnterId *= c.lId"
        sSql &= " and b.lDeptId *= c1.lId"
        sSql &= " and b.lPersonId *= c2.lId"
        sSql &= " union all"
        sSql &= " SELECT m.lTieId"
        sSql &= ",m.dtBill"
        sSql &= ",m.byPeroid"
        sSql &= ",t.sSignName"
        sSql &= ",m.lRegId"
        sSql &= ",m.nDocu"
        sSql &= ",a.sCode"
        sSql &= ",c.sEnterID"
        sSql &= ",c1.sDeptID"
        sSql &= ",c2.sPersonID"
        sSql &= ",b.sDigest"
        sSql &= ",case when b.bDirect=1 then b.mMoney else 0 end"
        sSql &= ",case when b.bDirect=0 then b.mMoney else 0 end"
        sSql &= ",case when b.bDirect=1 then b.dAmount else 0 end"
        sSql &= ",case when b.bDirect=0 then b.dAmount else 0 end"
        sSql &= ",m.lUBill"
        sSql &= ",b.nRow"
        sSql &= " FROM UnregMain m"
        sSql &= " ,UnregSub b"
        sSql &= " ,Code a"
        sSql &= " ,Sign t"
        sSql &= " ,Enter c"
        sSql &= " ,Dept c1"
        sSql &= " ,Person c2"
        sSql &= " where m.byPeroid between " & BegPeriod & " and " & EndPeriod
        sSql &= " and m.lTieId = b.lTieId"
        sSql &= " and b.lCodeId = a.lId"
        sSql &= " and m.sSign = t.sSign"
        sSql &= " and b.lEnterId *= c.lId"
        sSql &= " and b.lDeptId *= c1.lId"
        sSql &= " and b.lPersonId *= c2.lId"
        ' Sorts the combined rows by period, voucher type name, lRegId and then nRow, so lines
        ' follow their voucher number and then their row number.
        sSql &= " order by 3,4,5,17"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        ReVal = True
        Return ReVal
    End Function
#End Region


    ''' <summary>
    ''' True when the selected file-type list holds the numeric value of i as produced by Val.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

#Region "  OnGet_DWMC  取单位名称  "
    ''' <summary>
    ''' Returns the sKey column of zAccountM read through the current account connection m_sConn;
    ''' sKey is placed into the query as a column name. An empty value or any error gives an empty
    ''' string.
    ''' </summary>
    Private Function OnGet_DWMC(ByVal sKey As String, ByVal sConn As String) As String
        On Error GoTo Err
        Dim ReVal As String = ""
        OnGet_DWMC = ""
        Dim sCmdText As String = ""

        sCmdText = "select " & sKey & " from zAccountM"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sCmdText
        ReVal = mFormInfo.MyP8Client.GetValue
        If ReVal <> "" Then
            Return ReVal
        End If
        Exit Function
Err:
        Return ""
    End Function

#End Region

#Region "  SQL 文本与名称转义  "
    ''' <summary>
    ''' Doubles single quotes so that a value can sit inside a '...' SQL literal; for example, a'b
    ''' becomes a''b.
    ''' </summary>
    Private Function SqlText(ByVal v As Object) As String
        Return Replace(CStr(v), "'", "''")
    End Function

    ''' <summary>
    ''' Wraps a value in brackets as a SQL Server identifier and doubles any ] inside it; for
    ''' example, x]y becomes [x]]y].
    ''' </summary>
    Private Function SqlName(ByVal v As Object) As String
        Return "[" & Replace(CStr(v), "]", "]]") & "]"
    End Function
#End Region

End Class
