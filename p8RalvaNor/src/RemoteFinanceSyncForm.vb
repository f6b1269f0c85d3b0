' Reads account sets from a remote SQL Server instance, shows them as a tree, and exports the
' selected ones' finance data (periods, project types, projects, accounts, balances and vouchers)
' to files through the inherited export machinery. OnLoadTree builds the list through
' OnLoadAcctMore. Selecting a node builds the connection string m_sConn for that database and
' loads years, periods and the company name. OnTranProc sets up progress and walks the checked
' nodes; each one goes through iniTranPar, which points the shared client at its database and
' starts the base batch. OnMyTranProc then runs the selected export steps in a fixed order. All
' queries share one client object, so each caller sets its ConnectionString before setting
' CommandText.
Imports p8Form
Imports CommLib

Public Class RemoteFinanceSyncForm
    Inherits frmP8Form
#Region "窗口发布的统一要求的程序区域"

#Region "发布必须的全局变量"

    ''' <summary>
    ''' Carries the collect type, export info, database type and the shared MyP8Client used by every
    ''' query in this form.
    ''' </summary>
    Dim mFormInfo As New clsForm

    Dim m_sFile As String = ""
    ''' <summary>
    ''' Holds the DataRow of the last selected or processed account node; column 2 is the database
    ''' name.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer


    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the form-wide values and are refreshed from them
    ''' at the start of OnMyTranProc; OnLoadPeriod overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Private CurYear As Int32 = iCurYear                    '当前年度
    Private BegPeriod As Int32 = iBegPeriod                    '起始期间
    Private EndPeriod As Int32 = iEndPeriod                '终止期间
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer                    '数据库类型
    Private iExportInfo As ArrayList = mArrExportInfo               '导出信息

    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and then passed as the project count to the account, voucher
    ''' and single-period balance exports; if the project-type step is not selected, it keeps its
    ''' previous value.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vItem As DataTable
    Private sItemValue As String            '选报的科目信息

#End Region
    ''' <summary>
    ''' Calls the base once with Nothing and again with the filled mFormInfo. The settings declare a
    ''' multi-year/period account format, finance data as the only export kind and SQL Server as the
    ''' only database type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.AccountFormat_MultiYearPeriod

        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}

        MyBase.OnP8Start(mFormInfo)

    End Sub


    ''' <summary>
    ''' Returns an empty list, so no search results are offered.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim vArr As New ArrayList

        Return vArr
    End Function
    ''' <summary>
    ''' Returns False unconditionally.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo lErr
        Return False
lErr:

    End Function
    ''' <summary>
    ''' Builds the AcctData table from the first result of xSQL_FindDB. Each non-empty name becomes
    ''' one row, with ZtBh fixed to "001" and the same value used as both ZtName and Database.
    ''' DispName (column index 5) is what OnLoadTree shows; a database "Fin01" gives "001|Fin01".
    ''' Returns Nothing after a message when there are no rows or when an error occurs.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo lErr
        OnLoadAcctMore = Nothing
        Dim sConn As String
        With mFormInfo
            ' The account-set list is read through the master database, on the server combo box
            ' or on the IP, instance and port fields, as bolConWithServer says.
            If bolConWithServer = True Then
                sConn = DBExpand.xGetConntionString(ConfigData, .eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                sConn = DBExpand.xGetConntionString(ConfigData, .eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            ' The client is left pointing at master until a node is selected and OnLoadTreeItem
            ' replaces the connection.
            .MyP8Client.ConnectionString = sConn

            SvAcct = DBExpand.xSQL_FindDB(.eDataBaseType, .MyP8Client, "comsys", 0)
            Dim iAcctCount As Integer = SvAcct(0).Rows.Count
            Dim i As Integer
            Dim vZt As DataTable

            vZt = New DataTable
            vZt.TableName = "AcctData"
            vZt.Columns.Add("ZtBh")
            vZt.Columns.Add("ZtName")
            vZt.Columns.Add("Database")
            vZt.Columns.Add("ServerName")
            vZt.Columns.Add("DBType")
            vZt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)

            vZt.Columns.Add("DispName")

            Dim vR As DataRow
            If iAcctCount > 0 Then
                For i = 0 To iAcctCount - 1
                    If SvAcct(0).Rows(i).Item(0) <> "" Then
                        vR = vZt.NewRow()
                        vR.Item("ZtBh") = "001"
                        vR.Item("ZtName") = SvAcct(0).Rows(i).Item(0)
                        vR.Item("Database") = SvAcct(0).Rows(i).Item(0)
                        ' ServerName always comes from the combo box text, even when the
                        ' IP/instance/port fields were used to connect.
                        vR.Item("ServerName") = cobServer.Text
                        ' m_DataBaseType is copied from mFormInfo by OnLoadTree before this method
                        ' is called.
                        vR.Item("DBType") = m_DataBaseType
                        vR.Item("DispName") = "001" & "|" & SvAcct(0).Rows(i).Item(0)
                        vZt.Rows.Add(vR)
                    End If
                Next
                Return vZt
            Else
                MsgBox("无同步远方财务软件帐套信息!", MsgBoxStyle.Critical, "")
                Exit Function
            End If
        End With
        Exit Function
lErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Private SvAcct As New ArrayList

    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String


    ''' <summary>
    ''' Ignores its arguments and derives the year range from voucher terms. FTerm carries the year
    ''' in its first four characters and the period in its last two; for example, "202103" gives
    ''' year 2021. The query sorts ascending, so the first row is the earliest year and the last row
    ''' is the latest. If there are no rows, both years stay 0 when passed to the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iUFStartYear As Integer
        Dim iUFEndYear As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo lErr
        Dim sql As String
        Dim vc As DataTable
        sql = ""
        sql = "select distinct LEFT(FTerm,4) from glvch order by 1"
        With mFormInfo
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sql
            vc = mFormInfo.MyP8Client.GetDataTable()
            If IsNothing(vc) OrElse vc.Rows.Count = 0 Then
                MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Else

                iUFStartYear = CInt(vc.Rows(0).Item(0))
                iUFEndYear = CInt(vc.Rows(vc.Rows.Count - 1).Item(0))
            End If
        End With

        MyBase.OnLoadYear(iUFStartYear, iUFEndYear)
        Exit Function
lErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Takes the minimum and maximum period of CurYear from glvch and fills every period between
    ''' them; min 1 and max 4 give 1, 2, 3, 4 even if period 3 has no vouchers. The aggregate
    ''' returns one row even for a year with no vouchers, but with NULLs, so that row is skipped and
    ''' an empty list reaches the base.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim sql As String
        Dim arrUFPeriod As New ArrayList
        Dim vc As DataTable
        Dim lUFBegPeriod As Integer
        Dim lUFEndPeriod As Integer
        Dim i, j As Integer
        sql = ""
        MyBase.OnLoadPeriod(Nothing)
        ' Uses mFormInfo.iBegYear, so this must run after OnLoadYear has loaded the year range.
        CurYear = mFormInfo.iBegYear

        sql = "select MIN(CONVERT(int,right(FTerm,2))) as Value1,max(CONVERT(int,right(FTerm,2))) as Value2 from glvch where LEFT(FTerm,4)='" & CurYear & "'"
        With mFormInfo
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sql
            vc = mFormInfo.MyP8Client.GetDataTable()
            If IsNothing(vc) OrElse vc.Rows.Count = 0 Then
                MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Else
                For i = 0 To vc.Rows.Count - 1
                    If IsDBNull(vc.Rows(i).Item(0)) OrElse IsDBNull(vc.Rows(i).Item(1)) Then Continue For
                    lUFBegPeriod = CInt(vc.Rows(i).Item(0))
                    lUFEndPeriod = CInt(vc.Rows(i).Item(1))
                    For j = lUFBegPeriod To lUFEndPeriod
                        arrUFPeriod.Add(j)
                    Next
                Next
            End If
        End With
        MyBase.OnLoadPeriod(arrUFPeriod)

    End Function
    ''' <summary>
    ''' Rebuilds the tree as one top-level node per account row, with the row stored in Tag so later
    ''' steps can get the database name. The first account is then selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo lErr
        MyBase.OnLoadTree(Nothing)

        ' Must be set before OnLoadAcctMore, which writes it into each row's DBType.
        m_DataBaseType = mFormInfo.eDataBaseType

        Me.TVItems.Nodes.Clear()
        Dim tmpNode As TreeNode

        Dim i As Integer
        Dim vAcct As DataTable = Nothing

        vAcct = OnLoadAcctMore()
        If IsNothing(vAcct) Then Exit Sub

        For i = 0 To vAcct.Rows.Count - 1
            tmpNode = Me.TVItems.Nodes.Add(vAcct.Rows(i)(5))
            tmpNode.Tag = vAcct.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)

        Exit Sub
lErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Dim mDBName As String = ""
    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. It connects to that row's database and loads years
    ''' before periods, because the period query reads the loaded start year. The customer name
    ''' comes from the comsys COMPNAME setting, or from the node text when that is empty. GJP_Option
    ''' runs its query twice when a name is found.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        Dim sCustId As String = ""
        If e.Tag.GetType() Is GetType(DataRow) Then
            vAcct = e.Tag

            mDBName = vAcct(2)

            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            If GJP_Option("") <> "" Then
                txtCustName.Text = GJP_Option("")
            Else
                txtCustName.Text = e.Text
            End If
        Else
            Exit Sub
        End If
    End Sub


    '控制导入条件

    Private Function GetNode(ByVal e) As Boolean
        ' Recurses through the tree. A checked leaf tagged with a DataRow is handed to iniTranPar;
        ' any other node is searched for checked descendants, so accounts are processed in tree
        ' order.
        Dim vN As TreeNode
        For Each vN In e.Nodes
            If (vN.Checked) AndAlso (vN.Nodes.Count = 0) AndAlso vN.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(vN)
            Else
                GetNode(vN)
            End If
        Next
    End Function

    ''' <summary>
    ''' Sets the company name from the text after "|" ("001|Fin01" gives "Fin01") and points the
    ''' shared client at that account's database before starting the base batch. Because m_sConn,
    ''' mDBName and vAcct are shared fields, each account overwrites the previous one's values.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct(2)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Stops with a False result if input validation fails. Otherwise it creates a two-bar progress
    ''' display, registers it on mFormInfo and sizes its steps from clsProStep before walking the
    ''' checked accounts. OnTranBatchOK runs once after all of them.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean


        If OnCheckInput() = False Then
            Return Nothing
        End If
        With mFormInfo

            pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
            .TranPgr = pAvi

            Dim ClsProgressStep As New clsProStep(Me)
            pAvi.xSetProgressStep(ClsProgressStep.OnGetSetp(), 0)


            GetNode(Me.TVItems)

            MyBase.OnTranBatchOK()
        End With
    End Function
    ''' <summary>
    ''' Refreshes year, periods, export path and export kinds from the form-wide values, then writes
    ''' the main definition file. The selected finance steps run in this order: periods, project
    ''' types, projects, accounts, balances, vouchers. The first failure or user stop returns False
    ''' without calling OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        CurYear = iCurYear      '当前年度
        BegPeriod = iBegPeriod          '起始期间
        EndPeriod = iEndPeriod             '终止期间
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; for example, periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""
        OnTranPeriod = False

        ' Always exports twelve monthly periods for CurYear.
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        OnTranProjectType = False

        iMaxProjectCount = 0

        ' An empty query is passed for project types and for projects.
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""
        OnTranProject = False

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        OnTranAccount = False

        ' Columns are code, description, first code character as the category, direction (1 when
        ' DebCre is 'D', otherwise -1), and 0. For example, debit account "1001" gives category
        ' "1" and direction 1.
        sql = "select FCode,FDesc,left(FCode,1),case when DebCre='D' then 1 else -1 end,0 from glacnt order by 1"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' In the first branch, each period from BegPeriod to EndPeriod gives one row per account. Each
    ''' row has the opening balance, that period's debit total and that period's credit total. The
    ''' opening balance is the gldats amount (rows with FDC '贷' count negative) plus debits minus
    ''' credits from earlier periods of CurYear, multiplied by the account direction. LIKE FCode+'%'
    ''' rolls sub-accounts into their parent. For example, a debit account with 100 in gldats and
    ''' earlier debits of 50 and credits of 20 gets 130.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        OnTranGLBal = False

        Dim i As Integer
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then

            For i = BegPeriod To EndPeriod
                sql = "select A.FCode AS KMDM,"
                sql += CStr(i) + " AS QJ"
                sql += " ,(case when A.DebCre='D' then 1 else -1 end)*" + "isnull((select SUM(isnull(FMR,0)*(case when FDC='贷' then -1 else 1 end)) from gldats where FCode like A.FCode+'%'),0)" + " + "
                sql += " (case when A.DebCre='D' then 1 else -1 end)*"
                sql += " (isnull((select SUM(isnull(FMD,0)) from (select FCode,sum(isnull(FMD,0)) as FMD,sum(isnull(FMC,0)) as FMC from glvch where CONVERT(int,Left(FTerm,4))=" + CStr(CurYear)
                sql += " and CONVERT(int,RIGHT(FTerm,2))< " + CStr(i)
                sql += " group by FCode ) V where FCode like A.FCode+'%'),0) "
                sql += " - "
                sql += " isnull((select SUM(isnull(FMC,0)) from (select FCode,sum(isnull(FMD,0)) as FMD,sum(isnull(FMC,0)) as FMC from glvch where CONVERT(int,Left(FTerm,4))=" + CStr(CurYear)
                sql += " and CONVERT(int,RIGHT(FTerm,2))< " + CStr(i)
                sql += " group by FCode ) V where FCode like A.FCode+'%'),0)) AS QCYE "
                sql += " ,0 AS QCSL "
                sql += " ,isnull((select SUM(isnull(FMD,0)) from (select FCode,sum(isnull(FMD,0)) as FMD,sum(isnull(FMC,0)) as FMC from glvch where CONVERT(int,Left(FTerm,4))=" + CStr(CurYear)
                sql += " and CONVERT(int,RIGHT(FTerm,2))= " + CStr(i)
                sql += " group by FCode ) V where FCode like A.FCode+'%'),0) AS JFLJJE "
                sql += " ,isnull((select SUM(isnull(FMC,0)) from (select FCode,sum(isnull(FMD,0)) as FMD,sum(isnull(FMC,0)) as FMC from glvch where CONVERT(int,Left(FTerm,4))=" + CStr(CurYear)
                sql += " and CONVERT(int,RIGHT(FTerm,2))= " + CStr(i)
                sql += " group by FCode ) V where FCode like A.FCode+'%'),0) AS DFLJJE "
                sql += " ,0 AS JFLJSL ,0 AS DFLJSL"
                sql += " from glacnt A"
                sql += " order by 1,2 "

                ' The boolean argument is False only for the first period of the loop and True for
                ' every later one.
                If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, i > BegPeriod, 1, "") = False Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()

        Else
            ' In the other branch, only one opening balance per account, as of BegPeriod, is
            ' exported with a trailing 0 column, using the same formula as above.
            sql = ""
            sql += "select A.FCode,(case when A.DebCre='D' then 1 else -1 end)*"
            sql += " isnull((select SUM(isnull(FMR,0)*(case when FDC='贷' then -1 else 1 end)) from gldats where FCode like A.FCode+'%'),0)+"

            sql += " (case when A.DebCre='D' then 1 else -1 end)*"
            sql += " (isnull((select SUM(isnull(FMD,0)) from (select FCode,sum(isnull(FMD,0)) as FMD,sum(isnull(FMC,0)) as FMC from glvch where CONVERT(int,Left(FTerm,4))=" + CStr(CurYear)
            sql += " and CONVERT(int,RIGHT(FTerm,2))< " + CStr(BegPeriod)
            sql += " group by FCode ) V where FCode like A.FCode+'%'),0)-"
            sql += " isnull((select SUM(isnull(FMC,0)) from (select FCode,sum(isnull(FMD,0)) as FMD,sum(isnull(FMC,0)) as FMC from glvch where CONVERT(int,Left(FTerm,4))=" + CStr(CurYear)
            sql += " and CONVERT(int,RIGHT(FTerm,2))< " + CStr(BegPeriod)
            sql += vbNewLine + " group by FCode ) V where FCode like A.FCode+'%'),0)) "
            sql += vbNewLine + ",0 from glacnt A"
            sql += vbNewLine + " order by 1"

            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()

        End If

        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports voucher lines of CurYear whose period falls between BegPeriod and EndPeriod
    ''' inclusive. The date is built by joining FTerm and FDay with a dot, and the period is the
    ''' last two characters of FTerm. Each line carries its number, account code, FDig, debit and
    ''' credit (NULL becomes 0), with blanks and zeros in the other columns.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String = ""
        OnTranGLVoucher = False

        sql = "select Null,"
        sql += "convert(datetime,FTerm+'.'+FDay),"
        sql += "convert(int,right(FTerm,2)),"
        sql += "'',"
        sql += "FNo,"
        sql += "'',"
        sql += "FCode,"
        sql += "FDig,"
        sql += "isnull(FMD,0),"
        sql += "isnull(FMC,0),"
        sql += "0,0,0 from glvch "
        sql += "where convert(int,left(FTerm,4))=" + CStr(CurYear)
        sql += " and convert(int,right(FTerm,2)) between " + CStr(BegPeriod)
        sql += " and " + CStr(EndPeriod)
        sql += "order by 2,3,4,5"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Tests whether the enum's numeric value is among the export file types the user selected.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Wraps a field in the database-specific null substitute, defaulting to "0".
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
    ''' <summary>
    ''' Ignores both parameters and returns the comsys COMPNAME value from the current account
    ''' database, or "" when no row exists.
    ''' </summary>
    Private Function GJP_Option(ByVal sKey As String, Optional ByVal bIS_CW_Option As Boolean = True) As String
        GJP_Option = ""
        Dim sql As String = ""
        Dim vc As DataTable
        sql = ""
        sql = "select FValue from comsys where FCode='COMPNAME'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        vc = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vc) OrElse vc.Rows.Count = 0 Then
            Return ""
        Else
            Return clsComm.xFormat(vc.Rows(0).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
        End If


    End Function

#End Region
End Class
