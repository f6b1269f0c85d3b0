' Reads account sets from a chosen database file, lists them in the tree and exports the checked
' ones as finance data files. OnLoadDataFile builds the connection string and an AcctData table
' from the zt table. OnLoadTree turns each row into a node whose Tag holds that row, and
' OnLoadTreeItem copies the selected row into vAcct, acctCode, acctName and startYear before
' loading years and periods. On transfer, OnTranProc walks the tree and starts one batch per
' checked account node. OnMyTranProc then writes the define file and the selected export files in
' a fixed order, stopping at the first failure or stop request, with every query reading the
' shared account, year and period fields.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.clsFormExpand

Public Class frmKYCWAny
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client carries the connection string
    ''' and is passed to every export call.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_vBegDate() As Date
    ''' <summary>
    ''' Built in OnLoadDataFile and written back to MyP8Client in iniTranPar before each account's
    ''' batch.
    ''' </summary>
    Dim m_sConn As String = ""
    Dim acctCode As String
    Dim acctName As String
    Dim startYear As Integer
    ''' <summary>
    ''' Row of the account set being loaded or exported: column 0 code, 1 name, 2 start year, 3 end
    ''' year, 4 database type. Its code and end year feed the zb/zb_history and voucher queries.
    ''' </summary>
    Dim vAcct As DataRow
    Dim m_DataBaseType As DBExpand.eDataBaseType
    Dim pAvi As clsProgress
    Dim m_dbArr() As ArrayList = Nothing '数据压缩连接
    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    Dim iExportInfo As ArrayList
    Dim iMaxProjectCount As Integer
    Dim i As Integer
    Dim s As String
    Dim sBegPeriod As String
    Dim m_sDriver As String
    Dim sql As String = ""
    Dim iAcctCount As Integer = 0
    Dim UID As String

    ''' <summary>
    ''' Calls the base with Nothing first, then sets mFormInfo for a local *.db file with one
    ''' database type and the finance export kind, and passes it to the base again. m_DataBaseType
    ''' keeps the type for the rows OnLoadDataFile builds.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_AnyWhere}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere
        m_DataBaseType = mFormInfo.eDataBaseType
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.db"
        mFormInfo.DataFileCaption = "科艺数据文件(*.db)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' No search is done; the list returned is empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo OnError
        Dim arr As New ArrayList()
        Return arr
OnError:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Does nothing and returns False, the default Boolean value.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo OnError
        Exit Function
OnError:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Returns one AcctData row per zt row whose code is not empty, in zt code order, with every
    ''' column a string except DBType. Returns Nothing when no file is given or zt has no rows.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As System.Data.DataTable
        Dim tDataTable As System.Data.DataTable = New DataTable
        Dim tblRet As System.Data.DataTable = Nothing
        Dim tAcctData As System.Data.DataTable = Nothing
        Dim cmdText As String
        Dim tRow As System.Data.DataRow
        Dim i As Integer
        ' An empty argument falls back to the pattern held in mFormInfo.DataFile.
        If mFormInfo.DataFile <> "" AndAlso sFile = "" Then sFile = mFormInfo.DataFile
        If sFile = "" Then Exit Function
        '连接数据库  
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", "", "", "", "", "")
        cmdText = "select zth,ztmc,inityear,curyear from zt order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = cmdText
        tDataTable = mFormInfo.MyP8Client.GetDataTable
        tAcctData = New System.Data.DataTable
        tAcctData.TableName = "AcctData"
        tAcctData.Columns.Add("AccCode")
        tAcctData.Columns.Add("AccName")
        tAcctData.Columns.Add("StartYear")
        tAcctData.Columns.Add("EndYear")
        tAcctData.Columns.Add("DBType")
        tAcctData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        If tDataTable.Rows.Count > 0 Then
            For i = 0 To tDataTable.Rows.Count - 1
                ' Rows whose code formats to an empty string are skipped, so the tree gets no node
                ' for them.
                If xFormat(tDataTable.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    tRow = tAcctData.NewRow
                    tRow("AccCode") = xFormat(tDataTable.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                    tRow("AccName") = xFormat(tDataTable.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
                    tRow("StartYear") = xFormat(tDataTable.Rows(i)(2), clsComm.iDataFormat.iString, Nothing, 0)
                    tRow("EndYear") = xFormat(tDataTable.Rows(i)(3), clsComm.iDataFormat.iString, Nothing, 0)
                    tRow("DBType") = m_DataBaseType
                    tAcctData.Rows.Add(tRow)
                End If
            Next
            tblRet = tAcctData
        Else
            ' With no rows, Nothing is returned and OnLoadTree leaves the tree empty.
            MsgBox("无科艺财务软件帐套信息!", MsgBoxStyle.Information, "")
        End If
        Return tblRet
    End Function

    ''' <summary>
    ''' Offers years from the selected row's StartYear to its EndYear. It needs vAcct to have been
    ''' set by OnLoadTreeItem; otherwise the error path shows a message.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo OnError
        Dim iY1 As Integer = xFormat(vAcct(2), clsComm.iDataFormat.iInteger, Nothing, 0)
        Dim iY2 As Integer = xFormat(vAcct(3), clsComm.iDataFormat.iInteger, Nothing, 0)
        ' When StartYear yields 0 the range collapses to EndYear alone, e.g. start 0 and end Y
        ' gives just Y.
        If iY1 = 0 Then
            iY1 = iY2
        End If
        MyBase.OnLoadYear(iY1, iY2)
        Exit Function
OnError:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Offers months 1 to 12 whatever the argument.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim arrP As ArrayList = New ArrayList()
        Dim s As Long, e As Long
        ' CurYear is taken from mFormInfo.iBegYear here; OnMyTranProc replaces it with iCurYear
        ' before any export query reads it.
        CurYear = mFormInfo.iBegYear
        s = 1 : e = 12
        For i As Integer = s To e
            arrP.Add(i)
        Next
        MyBase.OnLoadPeriod(arrP)
    End Function

    ''' <summary>
    ''' vData is passed on as the file name. Each account set becomes one top-level node showing its
    ''' name, with the whole AcctData row in Tag for OnLoadTreeItem and GetNode.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo OnError
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim tAcctData As DataTable = Nothing
        tAcctData = OnLoadDataFile(vData)
        If IsNothing(tAcctData) Then Exit Sub
        Dim i As Integer
        For i = 0 To tAcctData.Rows.Count - 1
            Dim e As TreeNode
            e = TVItems.Nodes.Add(tAcctData.Rows(i)(1))
            e.Tag = tAcctData.Rows(i)
        Next
        TVItems.ExpandAll()
        Call OnSelectFristAcct(TVItems)
        Exit Sub
OnError:
        MsgBox(Err.Description, vbCritical, "")
    End Sub

    ''' <summary>
    ''' Acts only on nodes whose Tag is a DataRow. It stores the row and its fields in the shared
    ''' state, then reloads years and afterwards periods.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = (e.Tag)
            acctCode = vAcct.Item(0).ToString
            acctName = vAcct.Item(1).ToString
            ' An empty or non-numeric StartYear gives 0.
            Integer.TryParse(vAcct.Item(2).ToString, startYear)
            txtCustName.Text = e.Text
            OnLoadYear(0, 0) '选择年加载
            OnLoadPeriod(Nothing) '选择会仅加载
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth first. A checked leaf with a DataRow Tag starts a batch through
    ''' iniTranPar, and any other node is searched through its children, so checked accounts are
    ''' exported in tree order. The parameter is late bound, taking the TreeView at the top and
    ''' TreeNodes below.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim ee As TreeNode
        For Each ee In e.Nodes
            If ee.Checked And ee.Nodes.Count = 0 AndAlso ee.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(ee)
            Else
                GetNode(ee)
            End If
        Next
    End Function

    ''' <summary>
    ''' Loads one checked node into the shared state and runs its batch. With a "|" in the text, the
    ''' company name is the trimmed second part, e.g. "A | B" gives "B"; otherwise it is the whole
    ''' trimmed text.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        vAcct = e.Tag
        acctCode = vAcct.Item(0).ToString
        acctName = vAcct.Item(1).ToString
        Integer.TryParse(vAcct.Item(2).ToString, startYear)
        ' Restores the connection from OnLoadDataFile, so every batch reads the same file.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call OnTranBatch()

    End Function

    ''' <summary>
    ''' Stops if the input check fails. Otherwise one progress bar, sized by clsProStep's step
    ''' count, is shared through mFormInfo.TranPgr and pAvi. Every checked account is batched, and
    ''' OnTranBatchOK runs once after all of them.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim oPS As p8Form.clsProStep = New p8Form.clsProStep(Me)

        pAvi.xSetProgressStep(oPS.OnGetSetp, 0)
        GetNode(TVItems)
        Call OnTranBatchOK()

    End Function

    ''' <summary>
    ''' True when the numeric value of the file type is in the base form's list of export file
    ''' types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Copies year, period range, export path and export kinds from the base form into fields. It
    ''' writes the define file, then each selected file in order: period, project type, project,
    ''' account, GL balance, voucher. Any failure returns False at once and skips OnExportOK; each
    ''' finished part adds one progress step.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim tblRet As Boolean = False
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        tblRet = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        pAvi.xAddStep()
        ' Without the finance export kind, only the define file is written before OnExportOK.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        Call mExportClass.OnExportOK()
        tblRet = True
        Return tblRet
    End Function

    ''' <summary>
    ''' Writes twelve monthly periods for CurYear. A stop requested on the progress bar returns
    ''' False, which ends OnMyTranProc.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""
        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Exports with an empty query and leaves iMaxProjectCount at 0 for the account, fallback
    ''' balance and voucher exports that follow.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        iMaxProjectCount = 0
        OnTranProjectType = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sql As String = ""
        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        OnTranAccount = False
        ' Each account code gets a sign from its first character: 1 or 4 gives 1 and anything else
        ' -1, e.g. 1001 gives 1 and 2201 gives -1.
        sql = sql & "select kmbm"
        sql = sql & " ,kmmc"
        sql = sql & " ,kmlx"
        sql = sql & " ,case when left(kmbm,1)=1 or left(kmbm,1)=4 then 1 else -1 end"
        sql = sql & " ,0 "
        ' The account set's end year is read from DBA.zb; any other year comes from DBA.zb_history
        ' filtered by year. The account-set code is appended unquoted.
        If CurYear = vAcct(3) Then
            sql = sql & " from DBA.zb "
            sql = sql & " where zth =" & vAcct(0)
        Else
            sql = sql & " from DBA.zb_history"
            sql = sql & " where  zth=" & vAcct(0) & " and  year =" & CurYear
        End If
        sql = sql & " Order by 1 "

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' When OnIsZZGLBal holds, it runs one slip-table query per period; otherwise it runs one query
    ''' from DBA.zb or DBA.zb_history.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim Sql As String = ""
        OnTranGLBal = False
        If OnIsZZGLBal(mFormInfo) Then
            For i = Me.BegPeriod To Me.EndPeriod
                ' Each row holds account code, period, opening balance and that period's C and D
                ' sums, with zeros in the other columns.
                Sql = "select a.ACNT_CODE"
                Sql = Sql & "," & i
                Sql = Sql & ",a.qcye"
                Sql = Sql & ",0"
                Sql = Sql & ",b.jffs"
                Sql = Sql & ",b.dffs"
                Sql = Sql & ",0"
                Sql = Sql & ",0"
                Sql = Sql & " from (select a.ACNT_CODE"
                ' The opening balance is the initial BALANCE plus C total minus D total, with that
                ' difference negated unless the account's BALANCE_POS is 'C'.
                Sql = Sql & ",sum(a.BALANCE)+(sum(a.jfje)-sum(a.dfje))*(case when b.BALANCE_POS = 'C' then 1 else -1 end) as qcye"
                Sql = Sql & " from (select ACNT_CODE"
                Sql = Sql & ",BALANCE"
                Sql = Sql & ",0 jfje"
                Sql = Sql & ",0 dfje"
                Sql = Sql & " from DBA.CHECK_ITEM_INITIAL "

                ' A union takes its column names from its first select, so the 0 here fills
                ' BALANCE.
                Sql = Sql & " union all"
                Sql = Sql & " select d.acnt_code"
                Sql = Sql & ",0 as qcye"
                Sql = Sql & ",sum(case when a.dbcr_tag = 'C' then a.amount else 0 end) as jfje"
                Sql = Sql & ",sum(case when a.dbcr_tag = 'D' then a.amount else 0 end) as dfje"
                Sql = Sql & " from slip_main a"
                Sql = Sql & " left join slip_parent b on a.slip_year = b.slip_year"
                Sql = Sql & " and a.slip_period = b.slip_period"
                Sql = Sql & " and a.slip_seq = b.slip_seq"
                Sql = Sql & " left join C_SLIP_TAG c on a.slip_tag = c.slip_tag "
                ' The prefix join adds each slip to every account whose code starts its own, so
                ' parents roll up children, e.g. a slip on 100101 counts for both 1001 and 100101.
                Sql = Sql & " inner join CODE_ACNT d on a.acnt_code like d.ACNT_CODE + '%'"
                ' For period 1 only slips from years before CurYear count. From period 2 on, slips
                ' from earlier years and slips of CurYear with a period below i count.
                If i = 1 Then
                    Sql = Sql & " where a.slip_year < " & CurYear
                Else
                    Sql = Sql & " where (a.slip_year < " & CurYear
                    Sql = Sql & " or (a.slip_year = " & CurYear & " and a.slip_period < " & i & "))"
                End If
                ' Slips before the account set's start year are ignored. The book code's quotes
                ' are doubled so it stays one SQL literal.
                Sql = Sql & " and a.slip_year >= " & Me.startYear
                Sql = Sql & " and a.ACCOUNT_BOOK_CODE = '" & Replace(Me.acctCode, "'", "''") & "'"
                Sql = Sql & " and d.ACNT_LEVEL <> 0"
                Sql = Sql & " group by d.acnt_code) a"
                Sql = Sql & " left join CODE_ACNT b on a.ACNT_CODE = b.ACNT_CODE"
                Sql = Sql & " group by a.ACNT_CODE,b.BALANCE_POS) a"
                ' The left join keeps accounts with no movement in period i; their C and D sums
                ' are then NULL.
                Sql = Sql & " left join (select ACNT_CODE"
                Sql = Sql & " ,SLIP_PERIOD"
                Sql = Sql & " ,sum(case when DBCR_TAG = 'C' then amount else 0 end) as jffs"
                Sql = Sql & " ,sum(case when DBCR_TAG = 'D' then amount else 0 end) as dffs"
                Sql = Sql & " from SLIP_MAIN"
                Sql = Sql & " where slip_year = " & Me.CurYear
                Sql = Sql & " and SLIP_PERIOD = " & i
                Sql = Sql & " and ACCOUNT_BOOK_CODE = '" & Replace(Me.acctCode, "'", "''") & "'"
                Sql = Sql & " group by acnt_code,slip_period) b"
                Sql = Sql & " on a.ACNT_CODE = b.ACNT_CODE"

                Sql = Sql & " order BY 1,2"


                ' The flag is False only for the first period of the loop, e.g. periods 3 to 5
                ' give False, True, True.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Sql, pAvi, (i > Me.BegPeriod), 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
        Else
            Sql = "select kmbm"
            ' From period 1 the balance is ncye, kept when yebz is 1 and negated otherwise, times
            ' the code sign from OnTranAccount. For example, ncye 500, yebz 1 and code 2202 give
            ' -500.
            If BegPeriod = 1 Then
                Sql = Sql & " ,ncye*(case when yebz=1 then 1 else -1 end)*(case when left(kmbm,1)=1 or left(kmbm,1)=4 then 1 else -1 end)"
            Else
                Sql = Sql & " ,(m+" & (Me.BegPeriod - 1) & "+1-m+" & (Me.BegPeriod - 1) & "+2)"
                Sql = Sql & " *(case when left(kmbm,1)=1 or left(kmbm,1)=4 then 1 else -1 end)"
            End If
            Sql = Sql & " ,0 "
            ' Same table choice as OnTranAccount: zb for the end year, zb_history otherwise.
            If CurYear = vAcct(3) Then
                Sql = Sql & " from DBA.zb "
                Sql = Sql & " where zth =" & vAcct(0)
            Else
                Sql = Sql & " from DBA.zb_history"
                Sql = Sql & " where  zth=" & vAcct(0) & " and  year =" & CurYear
            End If
            Sql = Sql & " order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Sql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
        End If
        ' Adds one progress step for the whole balance export, however many periods it wrote.
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Joins each DBA.fl line to its DBA.pz header on zth, nm, ym and pzh for CurYear and the
    ''' period range. Columns this source lacks get blanks, zeros or NULL.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        OnTranGLVoucher = False
        sql = "select ''"
        sql = sql & " ,p.rq"
        sql = sql & " ,f.ym"
        sql = sql & " ,''"
        sql = sql & " ,p.pzh"
        sql = sql & " ,p.fjs"
        sql = sql & " ,f.kmbm"
        sql = sql & " ,f.zy"
        sql = sql & " ,f.jfje"
        sql = sql & " ,f.dfje"
        sql = sql & " ,0"
        sql = sql & " ,0"
        sql = sql & " ,NULL "
        sql = sql & " from DBA.fl f "
        sql = sql & " inner join DBA.pz p on p.zth=f.zth and p.nm=f.nm and p.ym=f.ym and p.pzh=f.pzh "
        sql = sql & " where f.nm=" & CurYear
        sql = sql & " and f.zth=" & vAcct(0)
        sql = sql & " and f.ym between " & BegPeriod & " and " & EndPeriod
        ' Ordered by period, the blank column, pzh and then date, so the lines of one voucher stay
        ' together within a period.
        sql = sql & " order by 3,4,5,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

End Class
