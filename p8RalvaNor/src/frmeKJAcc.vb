' Reads a local Access accounting data file (*.ekj) and exports its financial data through the
' shared export class. OnLoadTree turns the chosen file into one tree node whose Tag is a DataRow
' holding the file path. Selecting that node builds the connection string and reloads years and
' periods. OnTranProc walks the tree and, for each checked leaf carrying a DataRow, sets the
' connection and starts a batch. OnMyTranProc writes the define file and then each selected file
' type in a fixed order, and each step queries the Access tables and advances the shared progress
' object pAvi, which OnTranProc creates first.
Imports CommLib
Imports p8Form ''''引用设定窗口

Public Class frmeKJAcc


    Inherits frmP8Form


    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        '初始化

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile '证件类型:3:代收缴通知书
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access} '支持的数据源
        mFormInfo.DataUsePath = False '是否使用文件路径
        mFormInfo.DataFile = "*.ekj"
        mFormInfo.DataFileCaption = "数据文件(*.ekj)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' No search is offered: an empty list is always returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim arrList As New ArrayList

        Return arrList
    End Function

    ''' <summary>
    ''' Always reports failure (False).
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo MyErr

        Return False '执行失败
MyErr:
    End Function
    '登录帐套acc文件
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo err_Renamed
        Dim tmpTable As DataTable = Nothing

err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Builds a one-row table describing the data file. ZtBh is always 1 and ZtFile is the full
    ''' path. ZtName is the file name without extension, plus '|' and the wrap name from
    ''' TBL_AccountWrapInfo when that read is non-empty. Example: abc.ekj with wrap name X gives
    ''' ZtName 'abc|X'. Returns Nothing when the file is missing.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim tmpTable As DataTable = Nothing, tmpRow As DataRow

        If Not IO.File.Exists(sFile) Then Return Nothing

        tmpTable = New DataTable
        tmpTable.TableName = "AcctData"
        tmpTable.Columns.Add("ZtBh")
        tmpTable.Columns.Add("ZtName")
        tmpTable.Columns.Add("ZtFile")


        If IO.File.Exists(sFile) Then
            Dim sSQL As String = ""
            Dim sConn As String = ""
            Dim sValues As String = ""
            sSQL = "Select AWI_AccountWrapName from TBL_AccountWrapInfo"
            ' The connection is built from the file path using the form's data source type.
            sConn = CommLib.DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, sFile)
            ' xGetSQLValues yields one formatted value, or an empty string when the query fails or
            ' finds nothing; in that case no '|' suffix is added below.
            sValues = xGetSQLValues(sSQL, sConn)
            tmpRow = tmpTable.NewRow
            tmpRow("ZtBh") = 1
            tmpRow("ZtName") = clsComm.xGetFileNameWOExt(sFile) & IIf(sValues = "", "", "|" & sValues)
            tmpRow("ZtFile") = sFile
            tmpTable.Rows.Add(tmpRow)
        End If

        Return tmpTable
    End Function

    '期间
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo err_Renamed
        '得到帐期

        Dim sSQL As String = "", BegYear As Integer, EndYear As Integer
        sSQL = "Select min(year(VCH_EnterDate))," '年度
        sSQL &= " max(year(VCH_EnterDate)) " '截至年度
        sSQL &= " from TBL_BillMaster "
        sSQL &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim tmpTable As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tmpTable) OrElse tmpTable.Rows.Count = 0 Then
            MsgBox("无可用年度信息!", MsgBoxStyle.Critical)
        Else
            ' Column 0 is the minimum year and column 1 the maximum; vouchers entered in years Y
            ' and Y+1 give BegYear Y and EndYear Y+1.
            BegYear = tmpTable.Rows(0)(0)
            EndYear = tmpTable.Rows(0)(1)
        End If

        MyBase.OnLoadYear(BegYear, EndYear) '加入树节点
        Exit Function
err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Ignores arrPeriod and always offers months 1 to 12 of the first loaded year
    ''' (mFormInfo.iBegYear), which also becomes CurYear.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean

        On Error GoTo err_Renamed
        MyBase.OnLoadPeriod(Nothing)

        Dim tmpTable As DataTable = Nothing


        Dim AllList As New ArrayList

        CurYear = mFormInfo.iBegYear

        iBegPeriod = 1
        iEndPeriod = 12

        '加入可用的帐期
        For i As Integer = iBegPeriod To iEndPeriod
            AllList.Add(i)
        Next i

        MyBase.OnLoadPeriod(AllList) '加入树节点


        Exit Function
err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '加入具体打印的节点
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)

        On Error GoTo err_Renamed
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim tmpTable As DataTable = Nothing

        m_sFile = sFile
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            If sFile = "" Then
                Exit Sub
            End If
            tmpTable = OnLoadDataFile(sFile)
        End If

        Dim tmpNode As TreeNode
        For i As Integer = 0 To tmpTable.Rows.Count - 1
            mDBName = tmpTable.Rows(i).Item(2)
            ' m_sConn ends up built from the last row's path; with one row per file that is the
            ' loaded file.
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, mDBName)
            tmpNode = TVItems.Nodes.Add(tmpTable.Rows(i).Item(1))
            tmpNode.Tag = tmpTable.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)

        Exit Sub
err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    '选择点击的节点
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim mflag As Boolean = e.Tag.GetType Is GetType(System.Data.DataRow)
        '双击节点时，装入下级帐簿
        If mflag Then
            vAcct = e.Tag
            mDBName = vAcct(2)

            ' Node text 'abc|X' gives company name 'X'; text 'abc' gives 'abc'.
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            ' bolConWithServer chooses the stored server settings over the IP, instance and port
            ' text boxes.
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mServer, , , mUID, mPWD)
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mUID, mPWD)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    '取当前选中要打印的帐套
    Private Function GetNode(ByVal e) As Boolean
        Dim s As TreeNode
        For Each s In e.Nodes
            Dim b = s.Checked AndAlso s.Nodes.Count = 0 AndAlso s.Tag.GetType Is GetType(System.Data.DataRow)
            If b Then
                GetNode = True
                iniTranPar(s)
            Else
                GetNode(s)
            End If
        Next
    End Function

    ''' <summary>
    ''' Points the shared state (vAcct, mDBName, sCompanyName, m_sConn and the client's connection)
    ''' at the node's file before OnTranBatch runs. The order matters because the export steps query
    ''' through that client connection.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag '当前节点
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mServer, , , mUID, mPWD)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mUID, mPWD)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn '赋于连接字符串

        Me.OnTranBatch()
    End Function

    '执行对内存表操作(非异步过程)
    Public Overrides Function OnTranProc() As Boolean

        If Not Me.OnCheckInput Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = CType(pAvi, SysProg.IProgress)
        Dim tmpStep As New p8Form.clsProStep(Me)

        pAvi.xSetProgressStep(tmpStep.OnGetSetp, 0)

        GetNode(TVItems)

        Me.OnTranBatchOK()
    End Function
    '执行操作(在非异步过程下)
    Public Overrides Function OnMyTranProc() As Boolean
        Dim mflag As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath '调当前帐套临时输出路径
        iExportInfo = mArrExportInfo
        mflag = False

        pAvi.xSetTipText("正在创建主文件...")

        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function

        pAvi.xAddStep()

        ' The order is periods, project types, projects, accounts, balances, then vouchers. A
        ' step that returns False ends the export here, before OnExportOK.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            '帐期文件
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            '项目类型
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If

            '项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            '科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If


            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If

            '导出凭证
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        mflag = True
        Return mflag
    End Function

    ''' <summary>
    ''' Always writes twelve monthly periods for CurYear, whatever range is selected. A stop request
    ''' seen after the export returns False without adding a step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Hands the export class an empty SQL string. iMaxProjectCount is reset to 0 here and later
    ''' passed on to the project, account, voucher and single-period balance exports.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""

        OnTranProjectType = False
        iMaxProjectCount = 0
        sSQL = ""


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, Me.pAvi) Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""

        OnTranProject = False
        sSQL = ""

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, Me.pAvi, , iMaxProjectCount) Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranProject = True
    End Function

    ''' <summary>
    ''' Exports account code, name and type, a direction of 1 when ACC_JD is 1 and -1 for any other
    ''' value, and a constant 0, sorted by code.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim tmpStr As String = ""
        OnTranAccount = False
        ' 会计科目
        sSQL = "select ACC_Code"
        sSQL &= " ,ACC_Name"
        sSQL &= " ,ACC_Type"
        sSQL &= " ,iif(ACC_JD=1,1,-1)"
        sSQL &= " ,0 "
        sSQL &= " from TBL_Account"

        sSQL &= " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, Me.pAvi, , iMaxProjectCount) Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranAccount = True
    End Function

    ''' <summary>
    ''' OnIsZZGLBal picks between two layouts. The first exports, for each period from BegPeriod to
    ''' EndPeriod, the opening balance, that period's debit and credit amounts, and zero columns,
    ''' ordered by period then account. The second exports only the opening balance of BegPeriod,
    ''' ordered by account.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean

        Dim sSQL As String = ""

        Dim iAccType As Integer = 0

        OnTranGLBal = False

        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            sSQL = "select a.RST_AccID,"
            sSQL &= " a.RST_Range,"
            ' The opening balance is debit minus credit signed by the account direction: debit 500
            ' and credit 200 give 300 when ACC_JD is 1 and -300 otherwise.
            sSQL &= " (a.RST_DebitAmountQC-a.RST_CreditAmountQC)*iif(ACC_JD=1,1,-1),"
            sSQL &= " 0,"
            sSQL &= " a.RST_DebitAmountBQ,"
            sSQL &= " a.RST_CreditAmountBQ,"
            sSQL &= " 0,"
            sSQL &= " 0 "
            sSQL &= " from TBL_Rest a "
            sSQL &= " left join TBL_Account b on b.ACC_Code=a.RST_AccID"
            ' The period bounds are integers concatenated straight into the SQL text.
            sSQL &= " where a.RST_Range between " & BegPeriod & " and " & EndPeriod
            sSQL &= " order by 2,1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, Me.pAvi, False) Then
                Exit Function
            End If

            If pAvi.xStoped Then
                Exit Function
            End If
        Else
            sSQL = "select a.RST_AccID,"
            sSQL &= " (a.RST_DebitAmountQC-a.RST_CreditAmountQC)*iif(ACC_JD=1,1,-1)"
            sSQL &= " ,0 "
            sSQL &= " from TBL_Rest a "
            sSQL &= " left join TBL_Account b on b.ACC_Code=a.RST_AccID"
            sSQL &= " where a.RST_Range= " & BegPeriod
            sSQL &= " order by 1 "
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, Me.pAvi, , iMaxProjectCount) Then
                Exit Function
            End If

            If pAvi.xStoped Then
                Exit Function
            End If
        End If
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines by joining each detail row to its master and its bill type. The first
    ''' column is always NULL and the month of the entry date serves as the period. Rows are sorted
    ''' by entry date, month, bill type and voucher number.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean

        Dim sSQL As String = ""
        OnTranGLVoucher = False
        sSQL = "Select NULL"
        sSQL &= " ,b.VCH_EnterDate"
        sSQL &= " ,month(b.VCH_EnterDate)"
        sSQL &= " ,c.BillType"
        sSQL &= " ,b.VCH_No"
        sSQL &= " ,b.VCH_Attachment"
        sSQL &= " ,a.DTL_AccountCode"
        sSQL &= " ,a.DTL_Explanation"
        sSQL &= " ,a.DTL_DebitAmount"
        sSQL &= " ,a.DTL_CreditAmount"
        sSQL &= " ,a.DTL_QuantityDebit"
        sSQL &= " ,a.DTL_QuantityCredit"
        sSQL &= " ,b.VCH_Enter "
        sSQL &= " from "
        ' Access SQL needs the first LEFT JOIN in parentheses before a second one can be chained.
        sSQL &= " (TBL_BillDetail a "
        sSQL &= " left join TBL_BillMaster b on a.DTL_MasterID=b.VCH_MasterID) "
        sSQL &= " left join TBL_BillType c on b.VCH_BillType=c.BillTypeCode "


        ' Only vouchers entered in CurYear with a month inside the range pass; BegPeriod 3 and
        ' EndPeriod 5 keep months 3, 4 and 5.
        sSQL &= " where Year(b.VCH_EnterDate)=" & CurYear
        sSQL &= " and month(b.VCH_EnterDate) between " & BegPeriod & " and " & EndPeriod
        sSQL &= " order by 2,3,4,5 "

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, Me.pAvi, , iMaxProjectCount) Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If

        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' True when the numeric value of the file type is among the file types chosen for export.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Runs a scalar query on its own client built for m_DataBaseType and returns the value
    ''' formatted as a string. A non-empty result returns at once. An empty result falls through to
    ''' the error label, so empty values and errors alike return the empty mSSS.
    ''' </summary>
    Private Function xGetSQLValues(ByVal sSQL As String, ByVal sConn As String) As String
        On Error GoTo err_Renamed
        Dim mss As New CommLib.P8Client(m_DataBaseType)

        Dim mSSS As String = ""

        mss.ConnectionString = sConn
        mss.CommandText = sSQL

        xGetSQLValues = CommLib.clsComm.xFormat(mss.GetValue, CommLib.clsComm.iDataFormat.iString)

        If xGetSQLValues <> "" Then Exit Function

err_Renamed:
        xGetSQLValues = mSSS '系统错误
    End Function

    Private mFormInfo As New clsForm
    Dim m_sFile As String = ""
    Dim vAcct As System.Data.DataRow
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' These start from iCurYear, iBegPeriod and iEndPeriod, and OnMyTranProc copies the current
    ''' values again before each export.
    ''' </summary>
    Dim CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
    '导出信息
    Dim iExportInfo As ArrayList = mArrExportInfo, iMaxProjectCount As Integer
    Private mDBName As String = ""
    ''' <summary>
    ''' m_sConn is the connection string shared by tree loading, year loading and export set-up;
    ''' mServer, mUID and mPWD feed the connection strings built in OnLoadTreeItem and iniTranPar.
    ''' </summary>
    Dim m_sConn As String, SvAcct As New ArrayList, mServer As String, mUID As String, mPWD As String
End Class
