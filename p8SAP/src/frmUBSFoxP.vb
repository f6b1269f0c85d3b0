' Collects general-ledger data from FoxPro DBF tables and writes it out through the shared export
' class. OnLoadTree fills the tree with one node per account set, read either from the company
' table or from a chosen data folder, and tags each node with a DataRow whose column 2 is the
' database path and column 7 the display name. Selecting a node builds m_sConn and reloads years
' and periods from glpost. Starting a transfer walks the checked leaves, points MyP8Client at each
' one and calls the base batch step. OnMyTranProc writes the define file and runs the period,
' project, account, balance and voucher exports in that order, stopping at the first failure.
Imports CommLib
Partial Public Class frmUBSFoxP

    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Form settings shared with the base form. Its MyP8Client is the single query client used
    ''' here, and the export methods rely on iniTranPar having set its connection before they run.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""

    ''' <summary>
    ''' DataRow of the account set last selected or transferred; column 2 holds its database path.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc. The export steps read xStoped from it to stop early and call xAddStep
    ''' once per finished export.
    ''' </summary>
    Dim pAvi As clsProgress

    ''' <summary>
    ''' Connection string for the current account set, built in OnLoadTreeItem or iniTranPar from
    ''' mDBName and the server fields; OnLoadYear and OnLoadPeriod query with it.
    ''' </summary>
    Dim m_sConn As String

    Dim BegDate As String
    Dim EndDate As String

    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' Seeded from the shared year and period values when the form is built, and read again at the
    ''' start of OnMyTranProc so the export uses the values current at transfer time.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod


    ''' <summary>
    ''' Defaults to FoxPro. OnLoadTree replaces it with the type in mFormInfo before rows are built,
    ''' and each row's DBType column takes this value.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_FoxProv
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed as the last argument of the account,
    ''' opening-balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim iItemCount As Integer
    Dim vItem As DataTable
    Dim sItemValue As String
    Dim mDBName As String = ""
    ''' <summary>
    ''' The base start runs first with Nothing, then again once mFormInfo holds these settings:
    ''' local-file collection, financial export only, FoxPro as the sole database type, COMPANY.DBF
    ''' as a path-less account file, and a folder of DBF files as the data source.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_FoxProv}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "COMPANY.DBF"
        mFormInfo.AcctFileCaption = "帐套文件(COMPANY.DBF)"
        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = "*.DBF"
        mFormInfo.DataFileCaption = "请选择优软数据文件(DATA文件夹)存放路径"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Always returns False, because the error handler only jumps to the end of the function.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_Renamed
        Exit Function
err_Renamed:
    End Function
    ''' <summary>
    ''' Reads the company table in the folder that holds the file named in cobServer and turns each
    ''' named company into one AcctData row; sFile is not read.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo Err_Renamed
        Dim vReturn As New DataTable
        Dim vTmp As DataTable
        Dim vSeleOrgCode As String = ""
        Dim sConnect As String
        Dim sSQL As String

        vTmp = New DataTable
        ' GetParentPath strips the file name, so the connection is opened on the folder that holds
        ' COMPANY.DBF.
        sConnect = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, clsFile.GetParentPath(Trim(cobServer.Text())), "", "", "", txtUID.Text, txtPWD.Text, "", "", "")
        sSQL = "select coname "
        sSQL = sSQL & ",dirname "
        sSQL = sSQL & " from company"
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = sConnect
        mFormInfo.MyP8Client.CommandText = sSQL
        vTmp = mFormInfo.MyP8Client.GetDataTable

        ' Column order matters. OnLoadTree reads index 7 (DispName) for the node text, and
        ' OnLoadTreeItem and iniTranPar read index 2 (DBName) as the database path.
        vReturn = New DataTable
        vReturn.TableName = "AcctData"
        vReturn.Columns.Add("ZtBh")
        vReturn.Columns.Add("ZtName")
        vReturn.Columns.Add("DBName")
        vReturn.Columns.Add("ServerName")
        vReturn.Columns.Add("DBType")
        vReturn.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vReturn.Columns.Add("UID")
        vReturn.Columns.Add("PWD")
        vReturn.Columns.Add("DispName")


        ' If the query returns Nothing or no rows, a message is shown and the table comes back
        ' with its schema but no rows, so the tree stays empty.
        If (IsNothing(vTmp)) OrElse (vTmp.Rows.Count = 0) Then
            MsgBox("无优软财务软件帐套信息!", vbInformation)
            Return vReturn
        End If

        For i As Integer = 0 To vTmp.Rows.Count - 1
            ' Companies with a blank name get no row.
            If clsComm.xFormat(vTmp.Rows(i)(0)) = "" Then Continue For

            Dim vTmp1 As DataRow = vReturn.NewRow
            ' Every row gets ZtBh "1". The company name serves as both name and display text, and
            ' dirname becomes DBName.
            vTmp1("ZtBh") = "1"
            vTmp1("ZtName") = clsComm.xFormat(vTmp.Rows(i)(0))
            vTmp1("DBName") = clsComm.xFormat(vTmp.Rows(i)(1))
            vTmp1("ServerName") = cobServer.Text
            vTmp1("DBType") = m_DataBaseType
            vTmp1("UID") = txtUID.Text
            vTmp1("PWD") = txtPWD.Text
            vTmp1("DispName") = clsComm.xFormat(vTmp.Rows(i)(0))

            vReturn.Rows.Add(vTmp1)
        Next
        Return vReturn
' Any error shows its message and returns vReturn as far as it was filled: with no columns if the
' query failed, or with the rows added so far.
Err_Renamed:
        MsgBox(Err.Description, vbCritical)
        Return vReturn
    End Function

    ''' <summary>
    ''' Builds the same AcctData schema for one chosen folder. An existing directory gives one row
    ''' whose DBName is the folder path itself; any other input gives an empty table.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        OnLoadDataFile = Nothing
        Dim vReturn As DataTable = Nothing

        vReturn = New DataTable
        vReturn.TableName = "AcctData"
        vReturn.Columns.Add("ZtBh")
        vReturn.Columns.Add("ZtName")
        vReturn.Columns.Add("DBName")
        vReturn.Columns.Add("ServerName")
        vReturn.Columns.Add("DBType")
        vReturn.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vReturn.Columns.Add("UID")
        vReturn.Columns.Add("PWD")
        vReturn.Columns.Add("DispName")


        If System.IO.Directory.Exists(sFile) Then
            Dim vTmp As DataRow = vReturn.NewRow
            vTmp("ZtBh") = "1"
            ' Name and display text both come from clsComm.xGetFileNameWOExt applied to the folder
            ' path.
            vTmp("ZtName") = clsComm.xGetFileNameWOExt((sFile))
            vTmp("DBName") = sFile
            vTmp("ServerName") = cobServer.Text
            vTmp("DBType") = m_DataBaseType
            vTmp("UID") = txtUID.Text
            vTmp("PWD") = txtPWD.Text
            vTmp("DispName") = clsComm.xGetFileNameWOExt((sFile))

            vReturn.Rows.Add(vTmp)
        End If

        OnLoadDataFile = vReturn
    End Function

#Region "年度期间"
    ''' <summary>
    ''' The arguments are ignored and the range comes from the postings. Example: distinct years
    ''' 2021, 2022 and 2023 give bitem 2021 and eitem 2023, the first and last entries of the
    ''' ascending list.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        Dim bitem As Integer
        Dim eitem As Integer
        ' Nothing arrives as 0 for both Integer parameters.
        MyBase.OnLoadYear(Nothing, Nothing)
        On Error GoTo Err_Renamed

        Dim sSQL As String
        Dim vTmp As DataTable
        ' Rows with fperiod 13 or above are left out of the year scan.
        sSQL = "select distinct year(date) from glpost where fperiod < 13 order by 1 "

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTmp = mFormInfo.MyP8Client.GetDataTable
        ' With no years found, bitem and eitem stay 0, and the base still receives 0, 0.
        If IsNothing(vTmp) = True OrElse vTmp.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", vbCritical)
        Else
            bitem = vTmp.Rows(0)(0)
            eitem = vTmp.Rows(vTmp.Rows.Count - 1)(0)
        End If

        MyBase.OnLoadYear(bitem, eitem)
        Exit Function
Err_Renamed:
        MsgBox(Err.Description, vbCritical)
    End Function

    ''' <summary>
    ''' Ignores arrPeriod and passes the base every distinct fperiod found in glpost. CurYear takes
    ''' the start year from mFormInfo.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        On Error GoTo Err_Renamed

        MyBase.OnLoadPeriod(Nothing)

        Dim sSQL As String = ""
        Dim vTmp As New DataTable
        Dim arr As New ArrayList
        CurYear = mFormInfo.iBegYear
        ' The query has no year filter and no ORDER BY. The list therefore holds each distinct
        ' period across all years, including 13 and above, in the order the driver returns them.
        sSQL = "select distinct fperiod from glpost"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTmp = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vTmp) = True OrElse vTmp.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", vbCritical)
        Else
            For chi As Integer = 0 To vTmp.Rows.Count - 1
                arr.Add(vTmp.Rows(chi)(0))
            Next
        End If

        MyBase.OnLoadPeriod(arr)
        Exit Function
Err_Renamed:
        MsgBox(Err.Description, vbCritical)
    End Function
#End Region
#Region "数据转换"
    ''' <summary>
    ''' Walks the tree depth first. A checked node with no children and a DataRow tag is transferred
    ''' through iniTranPar; any other node is searched through its children. Transfers therefore run
    ''' one after another in tree order. Only matches among e's direct children set the result to
    ''' True.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each qitem As TreeNode In e.Nodes
            If qitem.Checked AndAlso (qitem.Nodes.Count = 0) AndAlso (qitem.Tag.GetType Is GetType(DataRow)) Then
                GetNode = True
                iniTranPar(qitem)
            Else
                GetNode(qitem)
            End If
        Next
    End Function

    ''' <summary>
    ''' Prepares one account set and runs the base batch step on it. The text between the first "|"
    ''' and any second one becomes sCompanyName, so "01 | Head office" gives "Head office"; text
    ''' with no "|" is trimmed whole.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' bolConWithServer chooses between the server name in cobServer and the separate IP,
        ' instance and port boxes.
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Stops when the base input check fails. Otherwise it creates a single-bar progress tracker
    ''' sized from the clsProStep step count, transfers every checked account set via GetNode, and
    ''' finishes with OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim bc As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(bc.OnGetSetp(), 0)
        GetNode(TVItems)

        MyBase.OnTranBatchOK()

    End Function
    ''' <summary>
    ''' The collect style chooses between the company list and the folder in vData. Both yield the
    ''' AcctData layout, and the node's Tag keeps the whole DataRow for later selection and
    ''' transfer.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err_Renamed
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim vTmp As DataTable = Nothing
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vTmp = OnLoadAcctFile(mFormInfo.AcctFile)
        Else
            vTmp = OnLoadDataFile(vData)
        End If
        Dim itreenode As TreeNode
        For i As Integer = 0 To vTmp.Rows.Count - 1
            itreenode = TVItems.Nodes.Add(vTmp.Rows(i).Item(7))
            itreenode.Tag = vTmp.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
Err_Renamed:
        MsgBox(Err.Description, vbCritical)
    End Sub

    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. The row's DBName becomes mDBName, the node text
    ''' fills txtCustName, m_sConn is rebuilt, and then years and periods are reloaded from that
    ''' account set.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If

    End Sub
    ''' <summary>
    ''' Each financial export runs only if its file type is selected. Any export that fails or is
    ''' stopped ends the method with False, and the exports after it are not run.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim blnOK As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo


        blnOK = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; for example, periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then

            Dim bOK As Boolean

            bOK = CheckExportFile(clsExportTran.eExportFileType.iExportPeriod)
            If bOK = True AndAlso Not OnTranPeriod() Then Exit Function

            bOK = CheckExportFile(clsExportTran.eExportFileType.iExportProjectType)
            If bOK = True AndAlso Not OnTranProjectType() Then Exit Function

            bOK = CheckExportFile(clsExportTran.eExportFileType.iExportProject)
            If bOK = True AndAlso Not OnTranProject() Then Exit Function

            bOK = CheckExportFile(clsExportTran.eExportFileType.iExportAccount)
            If bOK = True AndAlso Not OnTranAccount() Then Exit Function

            bOK = CheckExportFile(clsExportTran.eExportFileType.iExportGLBal)
            If bOK = True AndAlso Not OnTranGLBal() Then Exit Function

            bOK = CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher)
            If bOK = True AndAlso Not OnTranGLVoucher() Then Exit Function


        End If
        ' Reached only when every selected step has succeeded.
        mExportClass.OnExportOK()

        blnOK = True

        Return blnOK
    End Function
#Region "单独函数过程"

    ''' <summary>
    ''' Writes one line per period with its first and last posting date, taken from all of glpost
    ''' grouped by fperiod.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim mOK As Boolean
        Dim sSQL As String = ""
        mOK = False
        sSQL = ""
        sSQL = " select fperiod,min(date),max(date) from glpost  group by fperiod order by 1 "

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSQL, pAvi, False) = False Then
            Exit Function
        End If

        ' A stop requested through the tracker returns False, which makes OnMyTranProc end the
        ' transfer.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        mOK = True

        Return mOK
    End Function

    ''' <summary>
    ''' Resets iMaxProjectCount to 0 and runs the project-type export with an empty query string.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim mOK As Boolean
        Dim sSQL As String = ""
        mOK = False

        iMaxProjectCount = 0
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        mOK = True

        Return mOK
    End Function
    Private Function OnTranProject() As Boolean
        Dim mOK As Boolean
        Dim sSQL As String = ""
        mOK = False

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        mOK = True

        Return mOK
    End Function
    ''' <summary>
    ''' Each account line holds the code, the description, the first character of the code, and "-1"
    ''' when lastybal is negative or " 1" otherwise, followed by the fixed values 0, '', 1, 1. Both
    ''' direction literals are two characters long; lastybal -80 gives "-1" and 0 gives " 1".
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim mOK As Boolean
        Dim sSQL As String = ""
        mOK = False

        sSQL = "SELECT accno"
        sSQL = sSQL & ",desp"
        sSQL = sSQL & ",left(accno,1)"
        sSQL = sSQL & ",iif(lastybal<0,'-1',' 1')"
        sSQL = sSQL & ",0,'',1,1"
        sSQL = sSQL & " from gldata "
        sSQL = sSQL & " Order By accno"


        ' Written in the iExportAccount2 layout, although OnMyTranProc selects this step by
        ' iExportAccount.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        mOK = True

        Return mOK
    End Function


    ''' <summary>
    ''' clsFormExpand.OnIsZZGLBal chooses the layout: either one balance query per period from
    ''' BegPeriod to EndPeriod, or a single list of opening balances.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim mOK As Boolean = False
        Dim i As Integer
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' The whole period loop counts as one progress step, added after the last period.
            For i = BegPeriod To EndPeriod
                ' Column 3 is the balance at the start of period i, on the side of the account's
                ' direction (the sign of lastybal): the year opening balance plus earlier debits
                ' minus earlier credits, turned for a credit account. Example: lastybal -500 gives
                ' 500; prior debits 200 and credits 50 give 350. Columns 5 and 6 are the debits and
                ' credits of period i itself.
                sSQL = " SELECT V.KMDM , MAX(V.QJ) "
                sSQL = sSQL & ", (SUM(V.QCYE)+ SUM(V.JFLJJE1)-SUM(V.DFLJJE1)) * iif(SUM(V.QCYE)<0,-1,1) "
                ' Quantities are the constant 0 in every branch, so columns 4, 7 and 8 are always
                ' 0.
                sSQL = sSQL & ", SUM(V.QCSL)+ SUM(V.JFLJSL1)-SUM(V.DFLJSL1) "
                sSQL = sSQL & ", SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSQL = sSQL & " FROM ( "
                sSQL = sSQL & " SELECT accno as KMDM, "
                ' MAX(V.QJ) in the outer query is simply i, because every branch emits i as QJ.
                sSQL = sSQL & i & " AS QJ"
                ' The signed opening balance; the outer query turns the sum to the account's side.
                sSQL = sSQL & ",lastybal AS QCYE "
                sSQL = sSQL & ",0 AS QCSL "
                sSQL = sSQL & ",0 AS JFLJJE1,0 AS DFLJJE1 ,0 AS JFLJSL1,0 AS DFLJSL1"
                sSQL = sSQL & ",0 AS JFLJJE,0 AS DFLJJE ,0 AS JFLJSL,0 AS DFLJSL"
                sSQL = sSQL & " from gldata "
                sSQL = sSQL & " union all "
                sSQL = sSQL & " select accno as KMDM, "
                sSQL = sSQL & i & " AS QJ"
                sSQL = sSQL & ",0 AS QCYE"
                sSQL = sSQL & ",0 AS QCSL"
                sSQL = sSQL & ",SUM(debitamt) AS JFLJJE1"
                sSQL = sSQL & ",SUM(creditamt) AS DFLJJE1"
                sSQL = sSQL & ",0 AS JFLJSL1,0 AS DFLJSL1 "
                sSQL = sSQL & ",0 AS JFLJJE,0 AS DFLJJE ,0 AS JFLJSL,0 AS DFLJSL"
                sSQL = sSQL & " from glpost "
                ' fperiod < i sums every earlier posting, so for period 1 the balance is the
                ' opening balance alone.
                sSQL = sSQL & " where fperiod <" & i
                sSQL = sSQL & " group by KMDM "
                sSQL = sSQL & " union all "
                sSQL = sSQL & "select accno as KMDM, "
                sSQL = sSQL & i & " AS QJ"
                sSQL = sSQL & ",0 AS QCYE"
                sSQL = sSQL & ",0 AS QCSL"
                sSQL = sSQL & ",0 AS JFLJJE1,0 AS DFLJJE1 ,0 AS JFLJSL1,0 AS DFLJSL1"
                sSQL = sSQL & ",SUM(debitamt) AS JFLJJE"
                sSQL = sSQL & ",SUM(creditamt) AS DFLJJE"
                sSQL = sSQL & ",0 AS JFLJSL,0 AS DFLJSL "
                sSQL = sSQL & " from glpost "
                ' An account with no posting in period i still gets a row from the gldata branch,
                ' with zero movement. An account found only in glpost gets an opening balance of 0
                ' and keeps the plus sign.
                sSQL = sSQL & " where fperiod=" & i
                sSQL = sSQL & " group by KMDM "
                sSQL = sSQL & " ) V "
                sSQL = sSQL & " GROUP BY V.KMDM"
                sSQL = sSQL & " order by 1,2"


                ' The sixth argument is False only for BegPeriod and True for every later period.
                ' The last argument here is 1 rather than iMaxProjectCount.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1) = False Then
                    Return False
                End If

                If pAvi.xStoped Then Return False

            Next
            pAvi.xAddStep()
        Else
            ' Each account gets abs(lastybal) and a 0; for example, lastybal -500 gives 500. The
            ' direction comes separately from OnTranAccount's sign column.
            sSQL = "SELECT accno"
            sSQL = sSQL & ",abs(lastybal)"
            sSQL = sSQL & ",0"
            sSQL = sSQL & " from gldata "
            sSQL = sSQL & " Order By accno"


            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then
                Exit Function
            End If

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

        End If
        mOK = True

        Return mOK
    End Function
    ''' <summary>
    ''' Exports every glpost line as a voucher entry in this column order: an empty column, date,
    ''' period, batch number, sequence, 0, account, description, debit, credit, 0, 0 and user id.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        Dim mOK As Boolean = False


        sSQL = "SELECT '' "

        sSQL = sSQL & ",date"
        sSQL = sSQL & ",fperiod"
        sSQL = sSQL & ",batchno"
        sSQL = sSQL & ",vouc_seq"

        sSQL = sSQL & ",0"
        sSQL = sSQL & ",accno"

        sSQL = sSQL & ",desp"
        sSQL = sSQL & ",debitamt"
        sSQL = sSQL & ",creditamt"
        sSQL = sSQL & ",0"

        sSQL = sSQL & ",0"
        sSQL = sSQL & ",userid"
        sSQL = sSQL & " from glpost "
        ' Ordering by period, batch and sequence keeps the lines of one voucher together and in
        ' order.
        sSQL = sSQL & vbNewLine & " order by 3,4,5"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        mOK = True

        Return mOK
    End Function
#End Region


    ''' <summary>
    ''' True when the file type, converted by Val, is among the types chosen in mclsExportFileType.
    ''' OnMyTranProc skips any step for which this returns False.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

#End Region

End Class
