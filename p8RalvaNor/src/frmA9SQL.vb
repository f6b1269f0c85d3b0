' Lists the accounting sets found on a SQL Server database or in a data file, loads the years and
' periods of the chosen set, and exports its periods, accounting items, accounts, balances and
' vouchers to files. OnLoadTree fills TVItems with one node per set, and each node's Tag holds
' that set's DataRow. OnLoadTreeItem, and OnTranProc for each checked node, store that row in
' vAcct and point mFormInfo.MyP8Client at the set's database. OnMyTranProc then runs the export
' steps in a fixed order. The steps share the client's connection, the tz-prefixed table names
' built from vAcct, and the progress object pAvi.
Imports System.IO

Imports CommLib.clsComm

Imports p8Form
Imports CommLib
Imports SysProg

Imports CommLib.clsExportTran

Public Class frmA9SQL
    Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String
    Private vAcct As DataRow
    Private pAvi As clsProgress
    ''' <summary>
    ''' These initializers copy the global year and period values when the form is created;
    ''' OnMyTranProc copies them again before each export so it uses the current selection.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    ''' <summary>
    ''' Replaced by the current mArrExportInfo at the start of every OnMyTranProc run.
    ''' </summary>
    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_sConn As String
    Private iMaxProjectCount As Integer
    Private dict As Dictionary(Of String, Object)
    'A9账套号
    Private mZTNO As String
    Private vProjKey() As String


    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The base start routine runs twice: first with Nothing, then again after mFormInfo is set
        ' up for database collection, financial export and SQL Server.
        MyBase.OnP8Start(Nothing)
        Me.mFormInfo.eCollectType = eCollectType.DataBase
        Me.mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        Me.mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(Me.mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' 加载文件
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        ' Any error shows its message, and the function then returns Nothing because no value is
        ' assigned.
        On Error GoTo L0

        If sFile = "" Then Return Nothing
        Return Me.OnLoadDataFile(sFile)

L0:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dtDB As DataTable = Nothing
        ' A missing file returns Nothing, and OnLoadTree then adds no nodes.
        If System.IO.File.Exists(sFile) = False Then
            Return dtDB
        End If
        ' The file path is passed as the database argument, and the connection is stored in
        ' m_sConn and on the shared client.
        m_sConn = DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, sFile, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Dim strSQL As String = "select name from SYS000"
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
        Me.mFormInfo.MyP8Client.CommandText = strSQL
        Dim myTabs As New DataTable
        myTabs = Me.mFormInfo.MyP8Client.GetDataTable()
        Dim iRet1 As New DataTable
        With iRet1
            .TableName = "SQLData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("DispName")
            .Columns.Add("Database")
        End With
        If IsNothing(myTabs) OrElse myTabs.Rows.Count = 0 Then
            MsgBox("无财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return dtDB
        Else
            For i As Integer = 0 To myTabs.Rows.Count - 1
                If CommLib.clsComm.xFormat(myTabs.Rows(i)(0)) <> "" Then
                    Dim drA As DataRow = iRet1.NewRow()
                    ' The number comes from the row index, not from a count of kept rows, so a
                    ' skipped blank name leaves a gap: if rows 0 and 2 have names and row 1 is
                    ' blank, the numbers are "001" and "003".
                    drA("ZtBh") = Format(i + 1, "000")
                    drA("ZtName") = CommLib.clsComm.xFormat(myTabs.Rows(i)(0))
                    drA("DispName") = CommLib.clsComm.xFormat(myTabs.Rows(i)(0))
                    ' Column 3 keeps the file path; OnLoadYear and OnTranProc pass vAcct(3) as the
                    ' database when they build the connection.
                    drA("Database") = sFile
                    iRet1.Rows.Add(drA)
                End If
            Next
            dtDB = iRet1
        End If
        Return dtDB
    End Function
    ''' <summary>
    ''' 加载多帐套
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim dtData As DataTable = Nothing
        '创建目标结构,并添加列
        Dim iRet1 As New DataTable
        Dim iRet2 As New ArrayList
        Dim iAcct As Integer
        Dim iAcctItem As Integer
        Dim iRet As DataTable = Nothing
        Dim drA As DataRow

        Dim sCon As String = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.m_DataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        ' Each row of the first returned table gives a database name in column 0; each name is
        ' queried for its own set list below.
        iRet = DBExpand.xSQL_FindDB(DBExpand.eDataBaseType.eDB_SQLServer, Me.mFormInfo.MyP8Client, "TZ_XT_ZTXX", 0)(0)
        If iRet Is Nothing OrElse iRet.Rows.Count = 0 Then
            MsgBox("无A9财务帐套！", MsgBoxStyle.Information, "")
            Return dtData
        End If
        With iRet1
            .TableName = "AcctData"
            .Columns.Add("AcctNum")
            .Columns.Add("AcctName")
            .Columns.Add("DispName")
            .Columns.Add("DBName")
            .Columns.Add("sConn")
        End With
        For iAcct = 0 To iRet.Rows.Count - 1
            ' The database name is placed in square brackets as a three-part name, so the query
            ' runs through the client's current connection whatever database that connection
            ' points to.
            Dim strSQL As String = "select  ZTID,ZTMC from [" & iRet.Rows(iAcct)(0) & "].dbo.TZ_XT_ZTXX  order by 1"
            Me.mFormInfo.MyP8Client.CommandText = strSQL
            Dim dataList As Object = DBExpand.xSQL_GetRows(Me.mFormInfo.MyP8Client, "")
            ' xSQL_GetRows returns a two-dimensional array indexed (column, row), so dimension 2
            ' runs over the returned sets: column 0 is ZTID and column 1 is ZTMC.
            For iAcctItem = 0 To UBound(dataList, 2)
                drA = iRet1.NewRow()
                drA("AcctNum") = dataList(0, iAcctItem)
                drA("AcctName") = dataList(1, iAcctItem)
                drA("DispName") = dataList(1, iAcctItem)
                ' Column 3 holds the database name and column 1 the set name; fn_TBName and the
                ' connection code read these same positions from vAcct.
                drA("DBName") = iRet.Rows(iAcct)(0)
                drA("sConn") = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.m_DataBaseType, iRet.Rows(iAcct)(0), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
                iRet1.Rows.Add(drA)
            Next
        Next
        If iRet1 Is Nothing Or iRet1.Rows.Count = 0 Then
            MsgBox("无A9财务帐套！", MsgBoxStyle.Information, "")
            Return dtData
        End If
        Return iRet1
L0:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return dtData
    End Function

    ''' <summary>
    ''' Adds the alias after a space when one is given, so ("T", "a") gives "T a".
    ''' </summary>
    Private Function fn_TableName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        On Error Resume Next
        Dim strRet As String = sTable
        If sAliasName <> "" Then strRet = strRet & " " & sAliasName
        Return strRet
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        ' The base is first called with zero years; it is called again at the end with the years
        ' found.
        MyBase.OnLoadYear(0, 0)
        Dim sSQL As String = ""
        ' bolConWithServer decides the address: either the server chosen in cobServer, or the IP,
        ' instance and port boxes. Both forms use the database held in vAcct(3).
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, Me.vAcct(3), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, Me.vAcct(3), Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn

        sSQL = "select distinct KJN "
        sSQL &= " from " & fn_TBName("HJQJ")
        sSQL &= " order by 1"
        Me.mFormInfo.MyP8Client.CommandText = sSQL
        Dim tabData As DataTable
        tabData = Me.mFormInfo.MyP8Client.GetDataTable()
        ' The years come back sorted, so the first row is the earliest and the last row the
        ' latest: years 2019, 2020 and 2021 give a range of 2019 to 2021. With no rows the base
        ' receives the values passed in, which are 0 and 0 from OnLoadTreeItem.
        If Not IsNothing(tabData) AndAlso tabData.Rows.Count <> 0 Then
            iStartYear = tabData.Rows(0)(0)
            iEndYear = tabData.Rows(tabData.Rows.Count - 1)(0)
        Else
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        End If

        MyBase.OnLoadYear(iStartYear, iEndYear)
        Exit Function
L0:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Table names are "tz" plus the set's second column plus "_" plus the table: if vAcct(1) were
    ''' "001", "YE" would become "tz001_YE". vAcct must be set before any query uses this.
    ''' </summary>
    Private Function fn_TBName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        Dim strRet As String = ("tz" & Me.vAcct(1) & "_" & sTable)
        If sAliasName <> "" Then strRet = strRet & " " & sAliasName
        Return strRet
    End Function

    Public Overloads Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        Dim sSQL As String
        Dim rsData As DataTable = Nothing
        Dim i As Integer
        Dim locArr As New ArrayList

        '计算当前年份
        CurYear = mFormInfo.iBegYear
        '取出可用会计期
        sSQL = "select distinct KJY "
        sSQL = sSQL & " from " & Me.fn_TBName("YE")
        sSQL = sSQL & " order by 1"

        Me.mFormInfo.MyP8Client.CommandText = sSQL
        rsData = Me.mFormInfo.MyP8Client.GetDataTable()

        ' The global period range is always reset to 1 through 12, whatever periods the query
        ' returns; the list below only fills the base's period choices.
        iBegPeriod = 1
        iEndPeriod = 12

        ' If the query returns Nothing, reading Rows raises an error and the handler at L0 shows
        ' its message.
        For i = 0 To rsData.Rows.Count - 1
            locArr.Add(rsData.Rows(i).Item(0))
        Next
        MyBase.OnLoadPeriod(locArr)
        Exit Function

L0:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

#Region "加载账套"
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0

        ' The database type is read again on every load, so OnLoadAcctMore and the branch below
        ' follow the type currently chosen on the form.
        Me.m_DataBaseType = Me.mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim iRet As DataTable = Nothing
        Me.m_sFile = sFile

        ' Single-set style always reads the file; otherwise SQL Server lists every set in each
        ' database, and any other type reads the file.
        If Me.mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            iRet = Me.OnLoadAcctFile(sFile)
        Else
            If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                iRet = Me.OnLoadAcctMore()
            Else
                iRet = Me.OnLoadDataFile(sFile)
            End If
        End If
        If iRet Is Nothing Then Exit Sub
        For i As Integer = 0 To iRet.Rows.Count - 1
            ' Column 2 (DispName) is the node text, and the whole row becomes the Tag that is
            ' later read back as vAcct.
            Dim iNode As TreeNode = Me.TVItems.Nodes.Add(iRet.Rows(i)(2))
            iNode.Tag = iRet.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        Me.OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
#End Region

#Region " 加载账套"
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' The order matters: vAcct must be set before OnLoadYear builds the connection and table
        ' names, and OnLoadPeriod queries over the connection OnLoadYear set.
        If e.Tag.GetType Is GetType(DataRow) Then
            Me.vAcct = e.Tag
            Call Me.OnLoadYear(0, 0)
            Call Me.OnLoadPeriod(Nothing)
            sCompanyName = vAcct(1)
        End If
    End Sub
#End Region

#Region "数据转换"
    '获取所有账套及账套选择情况
    Public Overrides Function OnTranProc() As Boolean
        ' If the input check fails, the function ends and returns its default, False.
        If Me.OnCheckInput() = False Then Exit Function
        Me.pAvi = New clsProgress(clsProgress.iProgressBarType.iNoBar, Me)
        Me.mFormInfo.TranPgr = Me.pAvi

        Dim AcctStep As New clsProStep(Me)
        ' The step count from clsProStep sets how many xAddStep calls the progress bar expects
        ' over the whole run.
        Me.pAvi.xSetProgressStep(AcctStep.OnGetSetp(), 0)

        For si As Integer = 0 To Me.TVItems.Nodes.Count - 1
            If Me.TVItems.Nodes(si).Checked = True Then
                ' The Tag is expected to hold the DataRow that OnLoadTree stored.
                Me.vAcct = CType(IIf(IsNothing(Me.TVItems.Nodes(si).Tag), "", Me.TVItems.Nodes(si).Tag), DataRow)
                sCompanyName = vAcct(1)
                ' The set number in column 0 is kept in mZTNO, and column 1 becomes the company
                ' name, before the batch runs.
                mZTNO = vAcct(0)
                If bolConWithServer = True Then
                    ' The connection is rebuilt for each checked set, because each set can live in
                    ' a different database.
                    m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, Me.vAcct(3), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
                Else
                    m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, Me.vAcct(3), Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
                End If
                Me.mFormInfo.MyP8Client.ConnectionString = m_sConn
                Me.OnTranBatch()
            End If
        Next
        ' Runs once, after every checked set has gone through OnTranBatch.
        Me.OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim iRet As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        Me.pAvi.xSetTipText("正在创建主文件...")
        ' The define file records the period count, EndPeriod - BegPeriod + 1; periods 1 to 12
        ' give 12.
        If mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, Me.mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0L, 0L, "", "") = False Then
            Exit Function
        End If
        Me.pAvi.xAddStep()
        ' The steps run in a fixed order, and each runs only if its file type was selected. A step
        ' returning False stops the run before OnExportOK, so OnMyTranProc returns False.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) = True Then
            If Me.CheckExportFile(eExportFileType.iExportPeriod) = True Then
                If Not Me.OnTranPeriod() Then Exit Function
            End If
            ' Reset before the item exports; the same field is then passed to each later
            ' xExport_ToFile call.
            Me.iMaxProjectCount = 0
            ''核算项目分类
            If Me.CheckExportFile(eExportFileType.iExportProjectType) = True Then
                If Not Me.OnTranProjectType() Then Exit Function
            End If
            '核算项目
            If Me.CheckExportFile(eExportFileType.iExportProject) = True Then
                If Not Me.OnTranProject() Then Exit Function
            End If
            '科目表
            If Me.CheckExportFile(eExportFileType.iExportAccount) = True Then
                If Not Me.OnTranAccount() Then Exit Function
            End If
            '科目余额表
            If Me.CheckExportFile(eExportFileType.iExportGLBal) = True Then
                If Not Me.OnTranGLBal() Then Exit Function
            End If
            '凭证录入
            If Me.CheckExportFile(eExportFileType.iExportGLVoucher) = True Then
                If Not Me.OnTranGLVoucher() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        iRet = True
        Return iRet
    End Function

    '检查要导出的文件
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        ' Val turns the enum member into its number, which is then looked up in the list of
        ' selected export file types.
        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    '会计期间
    Private Function OnTranPeriod() As Boolean
        Dim iRet As Boolean
        Dim sSQL As String = ""
        iRet = False
        ' Always exports 12 monthly periods for CurYear, whatever BegPeriod and EndPeriod are.
        If Me.mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, Me.pAvi, Me.mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        ' A stop requested during the export returns False without adding a progress step.
        If Me.pAvi.xStoped() = True Then Exit Function
        Me.pAvi.xAddStep()
        iRet = True
        Return iRet
    End Function

    '核算项目分类
    Private Function OnTranProjectType() As Boolean
        Dim iRet As Boolean = False
        Dim sSQL As String = ""
        ' An empty query string is passed, so the export class receives no SQL from this form for
        ' this type.
        If Me.mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, False, Me.iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If Me.pAvi.xStoped() = True Then Exit Function
        Me.pAvi.xAddStep()
        iRet = True
        Return iRet
    End Function

    '核算项目
    Private Function OnTranProject() As Boolean
        Dim iRet As Boolean = False
        Dim sSQL As String = ""
        If Me.mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, False, Me.iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If Me.pAvi.xStoped() = True Then Exit Function
        Me.pAvi.xAddStep()
        iRet = True
        Return iRet
    End Function

    '科目
    Private Function OnTranAccount() As Boolean
        Dim iRet As Boolean = False
        Dim sSQL As String = ""
        sSQL = "SELECT KMDM"
        sSQL &= ",KMMC"
        ' The third column is the first character of the code, so "1001" gives "1". The fourth is
        ' +1 when JDFX is '0' and -1 otherwise; the fifth is always 0.
        sSQL &= ",LEFT(KMDM,1)"
        sSQL &= ",case when JDFX='0' then 1 else -1 end"
        sSQL &= ",0"
        sSQL &= " FROM " & Me.fn_TBName("YE")
        sSQL &= " WHERE KJN = " & CurYear
        ' Accounts are taken from the balance rows of EndPeriod in CurYear, so an account with no
        ' row in that period is not exported.
        sSQL &= " AND KJY = " & Me.EndPeriod '结束会计期间
        sSQL &= " ORDER BY KMDM"
        If Me.mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, False, Me.iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If Me.pAvi.xStoped() = True Then Exit Function
        Me.pAvi.xAddStep()
        iRet = True
        Return iRet
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim iRet As Boolean = False
        Dim sSQL As String = ""
        ' When OnIsZZGLBal is True nothing is exported and no progress step is added, but the
        ' function still returns True so the run goes on.
        If clsFormExpand.OnIsZZGLBal(Me.mFormInfo) = False Then
            '科目余额表
            sSQL = "SELECT KMDM"
            sSQL &= ",YC_J"
            sSQL &= ",YC_S "
            sSQL &= " FROM " & Me.fn_TBName("YE")
            sSQL &= " WHERE KJN=" & CurYear
            ' Only the rows of BegPeriod are read, giving YC_J and YC_S for each account code.
            sSQL &= " and KJY=" & Me.BegPeriod
            sSQL &= " ORDER BY KMDM"
            If Me.mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, False, Me.iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If Me.pAvi.xStoped() = True Then Exit Function
            Me.pAvi.xAddStep()
        End If
        iRet = True
        Return iRet
    End Function

    '凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim iRet As Boolean = False
        Dim sSQL As String = "SELECT null"
        ' The date is rebuilt from characters 1-4, 6-7 and the last two of PZRQ. A value laid out
        ' like "2021/03/15" becomes "2021-03-15"; the 5th character is dropped.
        sSQL &= ",left(m.PZRQ,4) + '-' + substring(m.PZRQ,6,2) + '-' + right(m.PZRQ,2)"
        sSQL &= ",m.KJY"
        sSQL &= ",m.PZLX"
        sSQL &= ",m.PZH"
        sSQL &= ",m.YSPZZS"
        sSQL &= ",b.KMDM"
        sSQL &= ",b.ZY"
        ' JDBZ '0' puts the amount in the debit column and '1' puts it in the credit column, and
        ' the other column gets 0; the two quantity columns follow the same rule.
        sSQL &= ",case when b.JDBZ='0' then b.JE else 0 end"
        sSQL &= ",case when b.JDBZ='1' then b.JE else 0 end"
        sSQL &= ",case when b.JDBZ='0' then b.SL else 0 end"
        sSQL &= ",case when b.JDBZ='1' then b.SL else 0 end"
        sSQL &= ",m.ZZR"
        ' The alias is passed inside the table argument, so fn_TBName gives "tz…_PZGL_M m" and the
        ' alias still follows the table name.
        sSQL &= " FROM " & Me.fn_TBName("PZGL_M m")
        sSQL &= " INNER JOIN " & Me.fn_TBName("PZGL_D b")
        ' Detail lines are matched to their header by voucher number, period and year, because
        ' voucher numbers alone can repeat across periods.
        sSQL &= " ON  (m.PZH = b.PZH) AND (m.KJY = b.KJY) AND (m.KJN = b.KJN) "
        sSQL &= " WHERE m.KJN=" & CurYear
        ' Both period bounds are included, so 1 to 3 takes periods 1, 2 and 3 of CurYear.
        sSQL &= " AND (m.KJY between " & BegPeriod & " and " & EndPeriod & ") "
        ' Lines come out by date, then by voucher number, then in line order (PZFYXH), so each
        ' voucher's lines stay together.
        sSQL &= " ORDER BY m.PZRQ,m.PZH,b.PZFYXH "
        If Me.mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, sSQL, Me.pAvi, False, Me.iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If Me.pAvi.xStoped() = True Then Exit Function
        Me.pAvi.xAddStep()
        iRet = True
        Return iRet
    End Function
#End Region



End Class
