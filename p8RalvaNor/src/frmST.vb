' Lists the accounting sets found on a SQL Server and writes the financial data of the checked
' ones to export files. OnP8Start sets up the base form. OnLoadTree then scans the server and
' turns each set into a tree node whose Tag is a DataRow. The focused row is held in mCurAcct: its
' item 0 filters every year, period and export query, and its item 8 supplies the connection.
' OnTranProc runs the base batch once for each checked node, and OnMyTranProc writes the define
' file and then each selected file type in a fixed order, with every step advancing the shared
' progress bar.
Imports System.Windows.Forms
Imports CommLib
Imports SysProg
Imports p8Form

Public Class frmST
    Inherits frmP8Form
    ''' <summary>
    ''' Settings object handed to the base in OnP8Start; its MyP8Client is the one database client
    ''' every query here reuses by resetting ConnectionString and CommandText before each call.
    ''' </summary>
    Private m_frm As New p8Form.clsForm
    Private mDataBaseType As CommLib.DBExpand.eDataBaseType

    ''' <summary>
    ''' Chooses which loader OnLoadTree uses; with AcctMore the whole server is scanned, while any
    ''' other value than Acct or AcctMore leaves no table to load.
    ''' </summary>
    Public mLoadType As eLoadType = eLoadType.AcctMore

    ''' <summary>
    ''' Row of the ACCTDATA table built by OnLoadAcctMore: item 0 is the set code, 1 the set name, 2
    ''' the database name and 8 the connection string.
    ''' </summary>
    Private mCurAcct As DataRow
    '进度条
    Private pBar As CommLib.clsProgress

    Private CurYear As Integer '当前账套年度

    ''' <summary>
    ''' Filled in OnMyTranProc from the base; they bound the per-period balance loop and the voucher
    ''' query.
    ''' </summary>
    Private BegPeriod, EndPeriod As Integer  '当前账套期间

    Private iExportInfo As ArrayList '导出相关选项

#Region "基本信息资料"

    ''' <summary>
    ''' The base is called twice: first with Nothing, then with m_frm once its collect type, allowed
    ''' database types, export option and database type are set; mDataBaseType caches that type for
    ''' the connection strings built later.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        MyBase.OnP8Start(Nothing)

        m_frm.eCollectType = CommLib.clsComm.eCollectType.DataBase

        m_frm.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}

        m_frm.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}

        m_frm.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer

        mDataBaseType = m_frm.eDataBaseType

        MyBase.OnP8Start(m_frm)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo ErrorHand

        Return New ArrayList

        Exit Function
ErrorHand:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrorHand

        Return True
        Exit Function
ErrorHand:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Acts only when the Tag is a DataRow: that row becomes current, the year range is reloaded
    ''' from its database, and its database name (item 2) is shown.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal vTreeNode As System.Windows.Forms.TreeNode)
        If vTreeNode.Tag.GetType Is GetType(DataRow) Then
            Dim dr As DataRow = vTreeNode.Tag
            mCurAcct = dr

            OnLoadYear(0, 0)

            Me.txtCustName.Text = dr.Item(2)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the tree with one node per set row; the loader is chosen by mLoadType.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim dr As DataTable

        If mLoadType = eLoadType.Acct Then
            dr = OnLoadAcct()
        ElseIf mLoadType = eLoadType.AcctMore Then
            dr = OnLoadAcctMore()
        Else
            dr = Nothing
        End If

        TVItems.Nodes.Clear()
        Dim i As Integer
        Dim iNode As TreeNode
        For i = 0 To dr.Rows.Count - 1
            ' Node text is name then database, so set "A" in database "B" shows as "A | [B]".
            iNode = TVItems.Nodes.Add(dr.Rows(i).Item(1) & " | [" & dr.Rows(i).Item(2) & "]")
            iNode.Tag = dr.Rows(i)
        Next

        ' The first node is checked and made current so the year range loads without a click; this
        ' path shows the set name (item 1), not the database name.
        If TVItems.Nodes.Count > 0 Then
            TVItems.Nodes(0).Checked = True
            mCurAcct = dr.Rows(0)

            OnLoadYear(0, 0)

            MyBase.txtCustName.Text = mCurAcct.Item(1)
        End If

        TVItems.ExpandAll()
    End Sub

    Private Function OnLoadAcct() As DataTable
        Return New DataTable

    End Function

    ''' <summary>
    ''' Works in three passes. It lists the databases reachable from master, keeps those whose
    ''' CW_ZW_ZT probe returns 1, and reads every kept database's CW_ZW_ZT rows into the ACCTDATA
    ''' table. Each row carries the server, user, password and connection string, so later queries
    ''' can reconnect from the row alone.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        Dim dt As DataTable

        Dim thisconn As String
        Dim dtal As DataTable = Nothing
        Dim dbname As String

        Dim strSQL As String = ""

        Dim alServer As New ArrayList
        Dim alDataBase As New ArrayList

        ' Only the databases the login can open (an offline one would fail the probes below).
        strSQL = "select name from sysdatabases where has_dbaccess(name) = 1"

        ' The listing runs against master using the server, user and password typed into the base
        ' form.
        thisconn = DBExpand.xGetConntionString(ModPub.ConfigData, mDataBaseType, "master", MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
        m_frm.MyP8Client.ConnectionString = thisconn
        m_frm.MyP8Client.CommandText = strSQL

        dtal = m_frm.MyP8Client.GetDataTable

        For i As Integer = 0 To dtal.Rows.Count - 1
            dbname = dtal.Rows(i).Item(0)
            alServer.Add(dbname)
        Next

        Dim iCnt As Integer
        For i As Integer = 0 To alServer.Count - 1
            thisconn = DBExpand.xGetConntionString(ModPub.ConfigData, mDataBaseType, alServer.Item(i), MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")
            ' The probe names the table by database.dbo.CW_ZW_ZT; quotes in the database name are
            ' doubled, so x'y becomes 'x''y.dbo.CW_ZW_ZT' inside the literal.
            strSQL = "select count(*) from sysobjects where id=object_id('" & Replace(CStr(alServer.Item(i)), "'", "''") & ".dbo.CW_ZW_ZT')"
            m_frm.MyP8Client.ConnectionString = thisconn
            m_frm.MyP8Client.CommandText = strSQL

            ' Reset for each database; a database is kept only when the count is exactly 1.
            iCnt = 0
            iCnt = m_frm.MyP8Client.GetValue
            If iCnt = 1 Then
                alDataBase.Add(alServer.Item(i))
            End If
        Next

        strSQL = "select * from CW_ZW_ZT order by ZT_DM"

        dt = New DataTable
        dt.TableName = "ACCTDATA"

        dt.Columns.Add("ZTBH")
        dt.Columns.Add("ZTNAME")
        dt.Columns.Add("DATABASE")
        dt.Columns.Add("SERVERNAME")
        dt.Columns.Add("DBTYPE")
        ' DBTYPE holds the enum type, while the other columns keep the default string type.
        dt.Columns("DBTYPE").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dt.Columns.Add("UID")
        dt.Columns.Add("PWD")
        dt.Columns.Add("DISPNAME")
        dt.Columns.Add("CONNSTR")

        For i As Integer = 0 To alDataBase.Count - 1
            thisconn = DBExpand.xGetConntionString(ModPub.ConfigData, mDataBaseType, alDataBase.Item(i), MyBase.cobServer.Text, "", "", MyBase.txtUID.Text, MyBase.txtPWD.Text, "", "", "")

            m_frm.MyP8Client.ConnectionString = thisconn
            m_frm.MyP8Client.CommandText = strSQL

            dtal = Nothing
            dtal = m_frm.MyP8Client.GetDataTable

            For j As Integer = 0 To dtal.Rows.Count - 1
                Dim drNew As DataRow = dt.NewRow

                ' Columns 0 and 1 of CW_ZW_ZT are taken by position as code and name; the name
                ' fills both ZTNAME and DISPNAME.
                drNew.Item("ZTBH") = CStr(dtal.Rows(j).Item(0))
                drNew.Item("ZTNAME") = CStr(dtal.Rows(j).Item(1))
                drNew.Item("DATABASE") = alDataBase.Item(i)
                drNew.Item("SERVERNAME") = MyBase.cobServer.Text
                drNew.Item("DBType") = mDataBaseType
                drNew.Item("UID") = MyBase.txtUID.Text
                drNew.Item("PWD") = MyBase.txtPWD.Text
                drNew.Item("DISPNAME") = CStr(dtal.Rows(j).Item(1))
                drNew.Item("CONNSTR") = thisconn

                dt.Rows.Add(drNew)
            Next
        Next

        Return dt
    End Function

    ''' <summary>
    ''' The arguments are ignored. The base is reset with (0, 0), then given the min and max NF in
    ''' CW_ZL_KM for the current set code. The SELECT puts max first, so iIY holds the max and iEY
    ''' the min; if NF spans 2008 to 2010, the base gets (2008, 2010).
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        MyBase.OnLoadYear(0, 0)

        Dim dt As DataTable
        dt = New DataTable
        Dim strSQL As String
        strSQL = "SELECT max(NF),min(NF) FROM CW_ZL_KM WHERE ZTZ_DM='" & Replace(Convert.ToString(mCurAcct.Item(0)), "'", "''") & "'"

        ' The query runs against the current set's own database, taken from row item 8.
        m_frm.MyP8Client.ConnectionString = mCurAcct.Item(8)
        m_frm.MyP8Client.CommandText = strSQL
        dt = m_frm.MyP8Client.GetDataTable

        Dim iIY As Integer = dt.Rows(0).Item(0)
        Dim iEY As Integer = dt.Rows(0).Item(1)

        MyBase.OnLoadYear(iEY, iIY)

    End Function

    ''' <summary>
    ''' arrPeriod is ignored. The base is cleared, then given the QJ values of CW_ZW_QJ for
    ''' m_frm.iBegYear and the current set, in the order the server returns them, since there is no
    ''' ORDER BY.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        MyBase.OnLoadPeriod(Nothing)

        Dim str As String
        str = "select qj from CW_ZW_QJ where nf=" & m_frm.iBegYear & " and zt_dm='" & Replace(Convert.ToString(mCurAcct.Item(0)), "'", "''") & "'"

        Dim al As New ArrayList

        m_frm.MyP8Client.ConnectionString = mCurAcct.Item(8)
        m_frm.MyP8Client.CommandText = str
        Dim dt As DataTable
        dt = m_frm.MyP8Client.GetDataTable

        For i As Integer = 0 To dt.Rows.Count - 1
            al.Add(dt.Rows(i).Item(0))
        Next i

        MyBase.OnLoadPeriod(al)

    End Function
#End Region

#Region "数据导出"
    ''' <summary>
    ''' Exits at once when the base input check fails. Otherwise it creates a single-bar progress,
    ''' shares it with m_frm.TranPgr and sizes its steps from clsProStep. The base batch then runs
    ''' once per checked node, and OnTranBatchOK follows after the last one.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then Exit Function

        pBar = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        m_frm.TranPgr = pBar

        Dim clsStep As New p8Form.clsProStep(Me)
        pBar.xSetProgressStep(clsStep.OnGetSetp, Nothing)

        For i As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                ' Before each batch, mCurAcct, the client connection and sCompanyName must all
                ' point at this node's set, because the export queries read the set code from
                ' mCurAcct.
                mCurAcct = IIf(IsNothing(TVItems.Nodes.Item(i).Tag), "", TVItems.Nodes.Item(i).Tag)
                m_frm.MyP8Client.ConnectionString = mCurAcct.Item(8)

                sCompanyName = mCurAcct.Item(1)

                MyBase.OnTranBatch()
            End If
        Next i

        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Copies year, periods, export path and export options from the base into the fields the
    ''' OnTran methods read, then writes the define file. Its period count is EndPeriod - BegPeriod
    ''' + 1, so periods 3 to 5 give 3. The first failing step returns False and skips OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bl As Boolean = False

        CurYear = Me.iCurYear
        BegPeriod = Me.iBegPeriod
        EndPeriod = Me.iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pBar.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, m_frm.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, _
                                             CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function

        pBar.xAddStep()

        ' File types run only under the financial option, each one only if CheckExportFile finds
        ' it selected; AndAlso skips the method of an unselected type, and the order below is the
        ' write order.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()

        bl = True

        Return bl
    End Function
    ''' <summary>
    ''' Looks up the enum's numeric value in the selected file-type list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Writes period number, start date and end date for the current year and set. It returns False
    ''' when the write fails or the user stops the progress bar; otherwise it adds one step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim bl As Boolean = False

        Dim strSQL As String
        strSQL = "select QJ,QSRQ,JZRQ from CW_ZW_QJ where NF=" & CurYear & "and ZT_DM='" & Replace(Convert.ToString(mCurAcct.Item(0)), "'", "''") & "'"
        '转出会计期间-2010.01.01--2010.01.31;2010年2月EXCEL

        If Not mExportClass.xExport_ToFile(sExportPath, _
                            clsExportTran.eExportFileType.iExportPeriod, _
                            m_frm.MyP8Client, _
                            strSQL, _
                            pBar, _
                            False, 1, "") Then Exit Function

        ' A stop request is checked after the write and returns False, which ends the chain in
        ' OnMyTranProc.
        If pBar.xStoped Then Exit Function
        pBar.xAddStep()

        bl = True
        Return bl
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim bl As Boolean = False

        Dim strSQL As String

        '导出系统信息XM - 集团.EXCEL
        strSQL = "select 'WL','往来核算'"

        ' The query is a single constant row and reads no table.
        If Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportProjectType, _
                                            m_frm.MyP8Client, _
                                            strSQL, _
                                            pBar, _
                                            False, 1, "") Then Exit Function

        If pBar.xStoped Then Exit Function
        pBar.xAddStep()

        bl = True

        Return bl
    End Function
    ''' <summary>
    ''' Writes nothing and adds no progress step, but returns True so the chain continues to
    ''' accounts.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim bl As Boolean = False

        '导出系统信息XM`EXCEL
        bl = True
        Return bl
    End Function
    Private Function OnTranAccount() As Boolean
        Dim bl As Boolean = False

        ' Account export: code, name, type, KMXZ relabelled JDFX and a constant 0, for the year
        ' and set, without code 700, sorted by code.
        Dim strSQL As String

        '科目信息S.EXCEL
        strSQL = "select KMBM,KMMC,KMLX,KMXZ as JDFX,0 " & _
                "from CW_ZL_KM where NF='" & CurYear & "' and ZTZ_DM='" & Replace(Convert.ToString(mCurAcct.Item(0)), "'", "''") & "' and KMBM<>'700' order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportAccount, _
                                            m_frm.MyP8Client, _
                                            strSQL, _
                                            pBar, _
                                            False, 1, "") Then Exit Function

        If pBar.xStoped Then Exit Function
        pBar.xAddStep()

        bl = True

        Return bl
    End Function
    ''' <summary>
    ''' The mode is chosen by clsFormExpand.OnIsZZGLBal. In the first mode, one query gives each
    ''' account the signed total of the year's vouchers with a null PZLX_DM. The total rolls up by
    ''' prefix, so 1001 also gathers 100101. KMXZ sets the sign: debit 500 and credit 200 with KMXZ
    ''' -1 give -300.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim bl As Boolean = False

        Dim strSQL As String = ""
        If Not clsFormExpand.OnIsZZGLBal(m_frm) Then
            strSQL = "select b.KMBM,'',(" & _
            "sum(a.JF*b.KMXZ)-sum(a.DF*b.KMXZ)),sum(a.SL) " & _
            "from CW_ZW_PZ a right join (select * from " & _
            "CW_ZL_KM where KMBM not in ('660','700') and NF='" & CurYear & "' and ZTZ_DM='" & Replace(Convert.ToString(mCurAcct.Item(0)), "'", "''") & "') b on " & _
            "a.KMBM like b.KMBM+'%' where a.PZLX_DM is null and a.NF='" & CurYear & "' group by b.KMBM order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportGLBal, _
                                            m_frm.MyP8Client, _
                                            strSQL, _
                                            pBar, _
                                            False, 1, "") Then Exit Function

            If pBar.xStoped Then Exit Function
            pBar.xAddStep()
        Else
            ' The other mode runs one query per period i. The opening balance is the prefix-rolled
            ' signed total of vouchers before i. Debit and credit are the exact-code totals within
            ' i, and both quantity columns are 0.
            For i As Integer = BegPeriod To EndPeriod

                strSQL = "select a.KMBM,a.QJ,a.QCYE,a.QCSL,isnull(sum(b.JF),0) as JFFS,isnull(sum(b.DF),0) as DFFS,0 as JFSL,0 as DFSL " & _
                "from (select a.KMBM," & i & " as QJ,isnull(b.QCYE,0) as QCYE,isnull(b.QCSL,0) as QCSL from CW_ZL_KM a left join " & _
                "(select a.KMBM,(sum(b.JF*a.KMXZ)-sum(b.DF*a.KMXZ)) as QCYE,0 as QCSL from CW_ZL_KM a left join CW_ZW_PZ b on b.KMBM like a.KMBM+'%' where b.QJ<" & i & " and b.NF=" & _
                CurYear & " and b.KMBM not in ('660','700') and a.NF=" & CurYear & " and a.ZTZ_DM='" & Replace(Convert.ToString(mCurAcct.Item(0)), "'", "''") & "' group by a.KMBM) b on a.KMBM=b.KMBM " & _
                "where a.NF=" & CurYear & " and a.ZTZ_DM='" & Replace(Convert.ToString(mCurAcct.Item(0)), "'", "''") & "' and a.KMBM not in ('660','700')) a left join (select * from CW_ZW_PZ where NF=" & _
                CurYear & " and QJ=" & i & " and KMBM not in ('660','700')) b on a.KMBM=b.KMBM " & _
                "group by a.KMBM,a.QJ,a.QCYE,a.QCSL order by 1"

                ' The fifth argument is False only for the first period, so periods 1 to 3 pass
                ' False, True, True; one progress step is added after the loop, not one per
                ' period.
                If Not mExportClass.xExport_ToFile(sExportPath, _
                                                clsExportTran.eExportFileType.iExportGLBal, _
                                                m_frm.MyP8Client, _
                                                strSQL, _
                                                pBar, _
                                                (i > BegPeriod), 1, "") Then Exit Function

                If pBar.xStoped Then Exit Function
            Next
            pBar.xAddStep()
        End If
        bl = True
        Return bl
    End Function
    ''' <summary>
    ''' Exports voucher lines of the year within BegPeriod to EndPeriod, leaving out period 0 and
    ''' lines with HL = 1. Each line is joined to its account for JDFX, which puts the quantity in
    ''' the debit column when 1 and the credit column when -1, so SL 4 with JDFX -1 gives -4. Lines
    ''' are sorted by period, type and number.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean


        Dim bl As Boolean = False


        Dim strSQL As String
        strSQL = "select null,a.DJRQ,a.QJ,a.PZLX_DM,a.PZXH,a.FJ,a.KMBM,'',a.ZY,a.JF,a.DF,(case when b.JDFX=1 then a.SL*JDFX else 0 end),(case when b.JDFX=-1 then a.SL*b.JDFX else 0 end),'MF' from CW_ZW_PZ a left " & _
                    "join (select KMBM,KMMC,KMLX,KMXZ as JDFX,0 as HSXM from CW_ZL_KM where NF='" & CurYear & "' and ZTZ_DM='" & Replace(Convert.ToString(mCurAcct.Item(0)), "'", "''") & "') b on a.KMBM=b.KMBM " & _
                    "where a.QJ<>0 and a.NF='" & CurYear & "' and a.QJ>=" & BegPeriod & " and a.QJ<=" & EndPeriod & " and a.HL<>1" & _
                    " order by 3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, _
                                            clsExportTran.eExportFileType.iExportGLVoucher, _
                                            m_frm.MyP8Client, _
                                            strSQL, _
                                            pBar, _
                                            False, 1, "") Then Exit Function

        If pBar.xStoped Then Exit Function
        pBar.xAddStep()

        bl = True

        Return bl


    End Function

#End Region


End Class
