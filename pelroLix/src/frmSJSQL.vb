' Exports data from SQL Server accounting databases. OnLoadTree connects to the server's master
' database and lists every database that has a cw_pzti table as one tree node. Selecting a node
' builds that database's connection string in m_sConn and loads its year range and periods.
' OnTranProc walks the checked nodes through GetNode, and each one resets the connection before
' MyBase.OnTranBatch runs. OnMyTranProc writes the definition file and then each selected file
' type in a fixed order, and the steps share CurYear, BegPeriod, EndPeriod, sExportPath and the
' progress object pAvi.
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports p8Form
Public Class frmSJSQL
    Inherits p8Form.frmP8Form

#Region "初始化变量"
    Dim mFormInfo As New clsForm
    Dim m_vBegDate() As Date
    Dim m_sConn As String = ""
    Dim mDBName As String = ""
    Dim vAcct As DataRow
    Dim m_DataBaseType As DBExpand.eDataBaseType
    Dim pAvi As CommLib.clsProgress
    Dim m_dbArr() As ArrayList = Nothing
    Dim sBegDate As String
    Dim sEndDate As String
    Dim strDate As String
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Holds the result of xSQL_FindDB. Element 0 is read as a DataTable whose column 0 is a
    ''' database name.
    ''' </summary>
    Dim SvAcct As ArrayList = New ArrayList
    ''' <summary>
    ''' Set to 0 by OnTranProjectType and then passed on by the account, balance and voucher
    ''' exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    ''' <summary>
    ''' Class-level counter used by the period loop in OnTranGLBal; the other methods declare their
    ''' own local i instead.
    ''' </summary>
    Dim i As Integer
#End Region

    ''' <summary>
    ''' The base is called once with Nothing and again after mFormInfo is filled, which limits the
    ''' form to SQL Server sources and the financial export.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

#Region "设置窗体基本信息"
        '设置窗体基本信息
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer(0) {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer(0) {CommLib.clsComm.eExportInfo.iExportInfo_Fin}

        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)

#End Region

    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Always returns False; on an error the handler falls through with the default False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_Handle
        Return False
Err_Handle:
    End Function

    ''' <summary>
    ''' Returns one row per database found, or Nothing when there are none or when an error occurs.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo Err_Handle
        Dim iRowNum As Integer
        Dim dt As DataTable
        Dim sAcctSection As String
        Dim i As Integer
        OnLoadAcctMore = Nothing
        '开始装帐套树
        '建连接字符串
        If bolConWithServer Then
            ' bolConWithServer picks between the server name in the combo box and the IP, instance
            ' and port fields.
            sAcctSection = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sAcctSection = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        '建连接
        mFormInfo.MyP8Client.ConnectionString = sAcctSection
        '根据连接的字符串去查找帐库和帐套
        SvAcct = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "cw_pzti", 0)
        ' The first element is read as a DataTable, and the number of its rows is the number of
        ' databases.
        iRowNum = CType(SvAcct(0), DataTable).Rows.Count

        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        ' DBType is typed as the enum so that the row stores the enum value itself.
        dt.Columns.Item("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")

        If iRowNum > 0 Then

            sAcctSection = ""
            For i = 0 To iRowNum - 1
                Dim tmpRow As DataRow
                tmpRow = dt.NewRow
                ' The number follows the row order, e.g. row index 0 gives "001".
                tmpRow("ZtBh") = Format(i + 1, "000")
                tmpRow("ZtName") = CType(SvAcct(0), DataTable).Rows(i).Item(0)
                tmpRow("Database") = CType(SvAcct(0), DataTable).Rows(i).Item(0)
                tmpRow("ServerName") = cobServer.Text
                tmpRow("DBType") = m_DataBaseType
                ' Produces text such as "001|dbname". iniTranPar splits it on "|" to get the name
                ' back, and OnLoadTree reads this column by index 5, so the column order matters.
                tmpRow("DispName") = Format(i + 1, "000") & "|" & CType(SvAcct(0), DataTable).Rows(i).Item(0)

                dt.Rows.Add(tmpRow)

            Next i '帐套循环
            Return dt
        Else
            MsgBox("无北京石基财务软件帐套信息!", MsgBoxStyle.Critical, "")
            ' Returns Nothing when no ledger database is found; OnLoadTree then leaves the tree
            ' empty.
            Return OnLoadAcctMore
        End If
' Any runtime error shows its message and returns the Nothing assigned at the start.
Err_Handle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return OnLoadAcctMore
    End Function

    ''' <summary>
    ''' Clears the base year range first, then reads the company name and the distinct years from
    ''' the selected database.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_Handle
        Dim strSQL As String = ""
        Dim dtTemp As DataTable
        Dim dtTmp As DataTable = Nothing
        Dim iMinYear As Integer
        Dim iMaxYear As Integer
        strSQL = "select pnr from sys_parm where pdm='cwdwmc'"
        ' 建连接
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' 查找年份
        mFormInfo.MyP8Client.CommandText = strSQL
        dtTmp = mFormInfo.MyP8Client.GetDataTable()

        ' The name replaces the textbox text only when it is non-empty. If no row comes back, the
        ' indexing raises and the handler skips the year load.
        txtCustName.Text = IIf((dtTmp.Rows(0)(0) <> ""), dtTmp.Rows(0)(0), Me.txtCustName.Text)

        ' The first four characters of hsq1 are taken as the year. The list is sorted, so the
        ' first row is the minimum and the last row the maximum, e.g. 2019, 2020, 2021 give the
        ' range 2019 to 2021.
        strSQL = "select distinct left(hsq1,4) from cw_pzto order by 1"
        ' 建连接
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' 查找年份
        mFormInfo.MyP8Client.CommandText = strSQL
        dtTemp = mFormInfo.MyP8Client.GetDataTable()

        If (IsNothing(dtTemp)) OrElse dtTemp.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iMinYear = CInt(dtTemp.Rows(0).Item(0))
            iMaxYear = CInt(dtTemp.Rows(dtTemp.Rows.Count - 1).Item(0))
        End If

        ' When no year rows exist, both values are still 0 when they reach the base.
        MyBase.OnLoadYear(iMinYear, iMaxYear)

        Exit Function
Err_Handle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Lists the periods recorded for the year held in mFormInfo.iBegYear and hands them to the
    ''' base.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        On Error GoTo Err_Handle
        Dim arr As New ArrayList
        Dim strSQL As String
        Dim dtTemp As DataTable
        Dim i As Integer
        Dim dblQcSum As Long
        Dim dblQMSum As Long
        strSQL = ""
        dblQcSum = 0
        dblQMSum = 0
        CurYear = mFormInfo.iBegYear

        ' The last two characters of hsq1 are the period, e.g. "202103" gives "03".
        strSQL = "select distinct right(hsq1,2) "
        strSQL = strSQL + " from cw_pzto "
        strSQL = strSQL + " where left(hsq1,4) = " & CurYear
        strSQL = strSQL + " order by 1"

        ' 建连接
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL
        dtTemp = mFormInfo.MyP8Client.GetDataTable
        If (IsNothing(dtTemp)) OrElse dtTemp.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            '找期间数组
            For i = 0 To dtTemp.Rows.Count - 1
                ' Periods are added as the query returns them, in sorted order, with no
                ' conversion.
                arr.Add(dtTemp.Rows(i).Item(0))
            Next i

        End If

        MyBase.OnLoadPeriod(arr)
        Exit Function
Err_Handle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Rebuilds the tree with one node per database from OnLoadAcctMore and then lets
    ''' OnSelectFristAcct pick the first node.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err_Handle
        '开始装帐套树
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        MyBase.OnLoadTree(Nothing)
        Dim vAcctTab As DataTable = Nothing
        vAcctTab = OnLoadAcctMore()
        If IsNothing(vAcctTab) Then Exit Sub

        Dim j As Integer
        Dim vTmpTreeNode As TreeNode
        For j = 0 To vAcctTab.Rows.Count - 1
            ' Column 5 is DispName; the whole DataRow is kept in Tag for OnLoadTreeItem and
            ' iniTranPar.
            vTmpTreeNode = TVItems.Nodes.Add(vAcctTab.Rows(j).Item(5))
            vTmpTreeNode.Tag = vAcctTab.Rows(j)
        Next j
        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)
        Exit Sub

Err_Handle:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. Column 2 of the row is the database name.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim strAcct As String = ""
        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = DirectCast(e.Tag, DataRow)
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Years load before periods because OnLoadPeriod reads its year from
            ' mFormInfo.iBegYear.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk. A checked node with no children and a DataRow tag is exported through
    ''' iniTranPar, and every other node is searched recursively. e is late bound, so it accepts
    ''' both the TreeView and a TreeNode.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean

        For Each j As TreeNode In e.Nodes
            If j.Checked = True AndAlso j.Nodes.Count = 0 AndAlso j.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(j)
            Else : GetNode(j)
            End If
        Next

    End Function

    ''' <summary>
    ''' Points vAcct, mDBName, sCompanyName and the client connection at one database before
    ''' MyBase.OnTranBatch runs for it.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = DirectCast(e.Tag, DataRow)
        mDBName = vAcct(2)

        If InStr(e.Text, "|") > 0 Then
            ' Keeps the part after "|", e.g. "001|ledgerdb" gives "ledgerdb".
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops without exporting when OnCheckInput fails. Otherwise it sets up a single-bar progress
    ''' whose step count comes from clsProStep, exports each checked database and then calls
    ''' OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function

        '创建一个对象
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        ' Shared through mFormInfo so that the base and the export routines report to the same
        ' progress bar.
        mFormInfo.TranPgr = pAvi
        '创建一个步长
        Dim pPrs As New clsProStep(Me)
        '给对象传入步骤
        pAvi.xSetProgressStep(pPrs.OnGetSetp, 0)
        GetNode(Me.TVItems)
        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Runs the export for the current database, returning False as soon as any step fails or the
    ''' user stops.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        m_dbArr = Nothing

        '财务年度
        CurYear = iCurYear
        '开始期间
        BegPeriod = iBegPeriod
        '结束期间
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Return False
        pAvi.xAddStep()

        ' Each file type runs only if CheckExportFile finds it selected. Project types come before
        ' accounts so that iMaxProjectCount is reset before the later steps use it.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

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

        ' Reached only when every selected step succeeded.
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    Private Function OnTranPeriod() As Boolean

        Dim strSQL As String = ""

        OnTranPeriod = False
        ' Writes 12 monthly periods for CurYear, whatever the selected range.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, Me.mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Passes an empty SQL string to xExport_ToFile and resets iMaxProjectCount to 0.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean

        Dim strSQL As String = ""

        iMaxProjectCount = 0
        OnTranProjectType = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim strSQL As String = ""

        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, Me.mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function

    ''' <summary>
    ''' Exports the chart of accounts from cw_km, one row per account code.
    ''' </summary>
    Private Function OnTranAccount() As Boolean

        Dim strSQL As String = ""

        OnTranAccount = False
        strSQL = "select b.kmdm,"
        strSQL = strSQL + " b.mc,"
        ' The class comes from the first digit of the code, capped at 6, e.g. "1001" gives 1 and
        ' "6602" gives 6.
        strSQL = strSQL + " case when left(b.kmdm,1)>5 then 6 else left(b.kmdm,1) end,"
        ' Debit-side accounts ('j') get 1 and all others -1.
        strSQL = strSQL + " case when b.fx= 'j' then 1 else -1 end,"
        strSQL = strSQL + " 0,"
        ' The parent is the largest shorter code that is a prefix of this one, e.g. "100101" gets
        ' "1001", and a top-level code gets ''.
        strSQL = strSQL + " (SELECT isnull(MAX(kmdm),'') FROM cw_km WHERE b.kmdm LIKE kmdm + '%' and b.kmdm>kmdm),"
        ' The level is the count of prefix codes plus 1, e.g. "1001" with none gives 1 and
        ' "100101" under "1001" gives 2.
        strSQL = strSQL + " (SELECT case when count(*)=0 then 1 else count(*)+1 end  FROM cw_km WHERE b.kmdm LIKE kmdm + '%' and b.kmdm>kmdm),"
        ' The leaf flag is 1 only when no longer code starts with this one.
        strSQL = strSQL + " (SELECT case when count(*)=0 then 1 else 0 end FROM cw_km WHERE kmdm LIKE b.kmdm  + '%' and kmdm>b.kmdm) "
        strSQL = strSQL + " from cw_km b "
        strSQL = strSQL + " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Exports account balances. OnIsZZGLBal chooses between one query per period and a single
    ''' opening-balance query.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim strSQL As String = ""
        OnTranGLBal = False
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            ' Uses the class-level i as the period counter.
            For i = BegPeriod To EndPeriod
                strSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                strSQL += " FROM ( "

                strSQL = strSQL + " select b.kmdm as KMDM," & i & " AS QJ "
                ' The opening balance is the debit minus credit total of every row before this
                ' period, with the sign flipped for non-debit accounts.
                strSQL = strSQL + ",(sum(jfje)-sum(dfje))*(case when b.fx='j' then 1 else -1 end) AS QCYE "
                strSQL = strSQL + ", 0 AS QCSL "
                strSQL = strSQL + ", 0 AS JFLJJE "
                strSQL = strSQL + ", 0 AS DFLJJE "
                strSQL = strSQL + ", 0 AS JFLJSL "
                strSQL = strSQL + ", 0 AS DFLJSL "
                strSQL = strSQL + " from cw_kmye a "
                strSQL = strSQL + " left join cw_km b on a.kmxh=b.kmxh "
                ' Year and period are joined into a number, e.g. CurYear 2021 with period 3 gives
                ' qsny < 202103.
                strSQL = strSQL + " where a.qsny < " & CurYear & Format(i, "00")
                strSQL = strSQL + " and ysfaxh<>1 "
                strSQL = strSQL + " group by b.kmdm,b.fx "
                strSQL = strSQL + " UNION ALL "
                strSQL = strSQL + " select b.kmdm as KMDM," & i & " AS QJ "
                strSQL = strSQL + ", 0 AS QCYE "
                strSQL = strSQL + ", 0 AS QCSL "
                strSQL = strSQL + ", sum(jfje) AS JFLJJE "
                strSQL = strSQL + ", sum(dfje) AS DFLJJE "
                strSQL = strSQL + ", 0 AS JFLJSL "
                strSQL = strSQL + ", 0 AS DFLJSL "
                strSQL = strSQL + " from cw_kmye a "
                strSQL = strSQL + " left join cw_km b on a.kmxh=b.kmxh "
                ' The second half sums only the debit and credit amounts of this period, and the
                ' outer GROUP BY merges both halves into one row per code.
                strSQL = strSQL + " where a.qsny = " & CurYear & Format(i, "00")
                strSQL = strSQL + " and ysfaxh<>1 "
                strSQL = strSQL + " group by b.kmdm,b.fx "
                strSQL = strSQL + " )V "
                strSQL += " GROUP BY V.KMDM"
                strSQL = strSQL + " order by 1,2"

                ' The flag is False for the first period and True for every later one.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, (i > BegPeriod), 1, "") Then Exit Function

                If pAvi.xStoped Then Exit Function
            Next
        Else

            ' Single query: the opening balance before BegPeriod for each account, with a fixed
            ' 0.00 column.
            strSQL = "select b.kmdm,"
            strSQL = strSQL + " (sum(jfje)-sum(dfje))"
            strSQL = strSQL + " *(case when b.fx='j' then 1 else -1 end),"
            strSQL = strSQL + " 0.00 "
            strSQL = strSQL + " from cw_kmye a "
            strSQL = strSQL + " left join cw_km b on a.kmxh=b.kmxh "
            strSQL = strSQL + " where a.qsny < " & CurYear & Format(BegPeriod, "00")
            strSQL = strSQL + " and ysfaxh<>1 "
            strSQL = strSQL + " group by b.kmdm,b.fx "
            strSQL = strSQL + " order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function

            If pAvi.xStoped Then Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines by joining them to their header, account and voucher type within the
    ''' selected year and periods.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = ""
        OnTranGLVoucher = False

        strSQL = ""
        strSQL = "select null,"
        strSQL = strSQL + " b.rq,"
        strSQL = strSQL + " right(b.hsq1,2),"
        strSQL = strSQL + " d.mc,"
        strSQL = strSQL + " b.bh,"
        strSQL = strSQL + " b.fjzs,"
        strSQL = strSQL + " c.kmdm,"
        strSQL = strSQL + " a.zy,"
        strSQL = strSQL + " a.jfje,"
        strSQL = strSQL + " a.dfje,"
        strSQL = strSQL + " 0.00,"
        strSQL = strSQL + " 0.00,"
        strSQL = strSQL + " null "
        strSQL = strSQL + " from cw_pzti a "
        strSQL = strSQL + " left join cw_pzto b on a.toxh = b.toxh "
        strSQL = strSQL + " left join cw_km c on a.kmxh = c.kmxh "
        strSQL = strSQL + " left join cw_pzlx d on b.pzlxxh=d.pzlxxh "
        strSQL = strSQL + " where LEFT(b.hsq1,4) = " & CurYear
        ' The period is the last two characters of hsq1, compared against the numeric range, e.g.
        ' 1 to 3.
        strSQL = strSQL + " and RIGHT(b.hsq1,2) between " & BegPeriod & " and " & EndPeriod
        ' A null ysfaxh counts as 0, so only headers marked 1 are left out.
        strSQL = strSQL + " and isnull(b.ysfaxh,0)<>1 "
        ' Lines are sorted by period, then voucher type name, then voucher number.
        strSQL = strSQL + " order by 3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function
    ''' <summary>
    ''' Tells whether the given file type is in the list of selected export file types.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
