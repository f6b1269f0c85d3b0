''' <summary>
''' Reads one .acf data file, offers it as a single entry in the tree, and exports its financial
''' data to files through mExportClass. OnP8Start configures the base form. OnLoadTree builds the
''' tree from the file, and OnLoadTreeItem points MyP8Client at the selected file's path, then loads
''' the year range from ABal and months 1 to 12. OnTranProc creates the shared progress object pAvi
''' and runs the base batch for each checked node. OnMyTranProc writes the define file and then each
''' selected export in a fixed order, stopping at the first failure; every OnTran* helper uses pAvi
''' and the refreshed year and period fields.
''' </summary>
Public Class frmSYAcc
    Public Sub New()
        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub
    ''' <summary>
    ''' Holds the settings handed to the base form in OnP8Start and supplies MyP8Client, the
    ''' connection that every query in this class runs through.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String
    Private vAcct As DataRow
    ''' <summary>
    ''' Created only in OnTranProc; OnMyTranProc and every OnTran* helper dereference it, so
    ''' OnTranProc must run before any export step.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    ''' <summary>
    ''' These three start from the shared values at construction and are read again at the top of
    ''' OnMyTranProc, so each export uses the values current at that moment.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As commLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_sConn As String
    ''' <summary>
    ''' Reset to 0 in OnMyTranProc before the project exports, then passed to xExport_ToFile by the
    ''' account export, the single-pass balance export and the voucher export.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called twice: first with Nothing, then at the end with the filled-in
        ' mFormInfo.
        MyBase.OnP8Start(Nothing)
        '这里进行参数赋值，将父窗体的变量赋值给子窗体
        mFormInfo.eCollectType = commLib.clsComm.eCollectType.LocalFile
        ' Only the financial export type is offered, which matches the single iExportInfo_Fin
        ' branch in OnMyTranProc.
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.acf"
        mFormInfo.DataFileCaption = "商易数据文件(*.acf)"
        MyBase.OnP8Start(mFormInfo) '需要调用底层的方法，基本设置
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Return Nothing
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        ' On any error the handler shows the message, and the function returns Nothing because
        ' that path sets no value, so OnLoadTree stops with an empty tree.
        On Error GoTo L0
        Return OnLoadDataFile(sFile)
L0:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        '打开帐务文件，并将其构造成树型目录
        Dim dtTable As DataTable = Nothing
        Dim R As DataRow

        ' A missing file returns Nothing, and OnLoadTree leaves the tree empty.
        If IO.File.Exists(sFile) = False Then Return Nothing

        '初始化单位列表
        dtTable = New DataTable
        ' OnLoadTree shows column 1 (AcctName) as the node text, and OnLoadTreeItem reads column 2
        ' (DataBase) as the path to connect to.
        dtTable.TableName = "AcctData"
        dtTable.Columns.Add("AcctNum")
        dtTable.Columns.Add("AcctName")
        dtTable.Columns.Add("DataBase")

        ' This test always passes because a missing file already returned above, so the table
        ' always holds exactly one row for the file.
        If IO.File.Exists(sFile) Then
            R = dtTable.NewRow
            R("AcctNum") = commLib.clsComm.xGetFileNameWOExt(sFile)
            R("AcctName") = commLib.clsComm.xGetFileNameWOExt(sFile)
            R("DataBase") = sFile

            '商易使用时，并不使用以下的密码
            Dim sUID As String = Nothing, sPWD As String = Nothing
            If Me.txtUID.Text <> "" Then sUID = Me.txtUID.Text
            If Me.txtPWD.Text <> "" Then sPWD = Me.txtPWD.Text
            dtTable.Rows.Add(R)
        End If

        Return dtTable
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        '装载年度
        On Error GoTo L0
        ' The base is first called with 0, 0 and then with the real range; on failure only the
        ' first call has happened.
        MyBase.OnLoadYear(0, 0)


        Dim iMaxYear As Integer
        Dim iMinYear As Integer
        Dim sSql As String
        Dim sUID As String = Nothing, sPWD As String = Nothing
        Dim dt As DataTable = Nothing
        If Me.txtUID.Text <> "" Then sUID = Me.txtUID.Text
        If Me.txtPWD.Text <> "" Then sPWD = Me.txtPWD.Text

        '查询年度表，获取最大和最小值
        sSql = "SELECT MAX(SPeriodYear),MIN(SPeriodYear) FROM ABal ORDER BY 1"
        mFormInfo.MyP8Client.CommandText = sSql
        dt = mFormInfo.MyP8Client.GetDataTable

        iMaxYear = CInt(dt.Rows(0).Item(0))
        iMinYear = CInt(dt.Rows(0).Item(1))

        Call MyBase.OnLoadYear(iMinYear, iMaxYear)
        Exit Function
L0:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        '装载期间
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        Dim i As Integer
        Dim arr As New ArrayList
        ' The periods are always months 1 to 12, whatever the file holds, which matches the 12
        ' monthly periods that OnTranPeriod exports.
        For i = 1 To 12
            arr.Add(i)
        Next
        Call MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        Call CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        '装载账套
        On Error GoTo L0
        Dim vGLTable As DataTable = Nothing
        Dim dt1 As DataTable = Nothing
        Dim j As Integer

        m_DataBaseType = mFormInfo.eDataBaseType

        Me.TVItems.Nodes.Clear()

        vGLTable = Nothing
        m_sFile = sFile

        ' Both branches read the file through OnLoadDataFile; the eAcct branch adds an error
        ' message box around it.
        If mFormInfo.eCollectStyle = commLib.clsComm.eCollectStyle.eAcct Then
            vGLTable = OnLoadAcctFile(sFile)
        Else
            vGLTable = OnLoadDataFile(sFile)
        End If
        If vGLTable Is Nothing Then Exit Sub

        Dim TV As TreeNode
        For j = 0 To vGLTable.Rows.Count - 1
            ' The node text is the AcctName column, and the whole DataRow goes into Tag so that
            ' OnLoadTreeItem and OnTranProc can read the path and name back.
            TV = TVItems.Nodes.Add(vGLTable.Rows(j).Item(1))
            TV.Tag = vGLTable.Rows(j)
        Next
        TVItems.ExpandAll()
        Call OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        Call commLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '加载帐套，设置连接参数
        Dim sDataBase As String  'DataBase路径
        Dim sUID As String = Nothing, sPWD As String = Nothing
        Dim i As Integer = 1


        '设置帐套发生变化必做的属性
        If e.Tag.GetType Is GetType(DataRow) = False Then Exit Sub
        vAcct = e.Tag
        sDataBase = vAcct(2)

        ' Builds the connection from the row's DataBase path; the UID and PWD text is passed
        ' exactly as typed, empty strings included.
        mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, _
                    sDataBase, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "", "")

        ' Must follow the connection string assignment, because OnLoadYear queries ABal through
        ' MyP8Client.
        Call Me.OnLoadYear(0, 0)
        Call Me.OnLoadPeriod(Nothing)
        Me.txtCustName.Text = vAcct(2)
    End Sub

    Public Overrides Function OnTranProc() As Boolean
        '检查输入参数
        If Me.OnCheckInput = False Then Exit Function

        pAvi = New CommLib.clsProgress(commLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim mStep As New p8Form.clsProStep(Me)     '获取总步数
        ' The total step count is set before any export calls xAddStep.
        Call pAvi.xSetProgressStep(mStep.OnGetSetp, 0)    '设置总步数

        '开始转换数据
        Dim sUID As String = Nothing, sPWD As String = Nothing
        If Me.txtUID.Text <> "" Then sUID = Me.txtUID.Text
        If Me.txtPWD.Text <> "" Then sPWD = Me.txtPWD.Text

        Dim i As Integer
        ' For each checked node, its row becomes vAcct, column 1 becomes sCompanyName, and the
        ' base batch runs; unchecked nodes are skipped.
        For i = 0 To Me.TVItems.Nodes.Count - 1
            If Me.TVItems.Nodes(i).Checked = True Then
                vAcct = IIf(IsNothing(Me.TVItems.Nodes(i).Tag), "", Me.TVItems.Nodes(i).Tag)
                sCompanyName = vAcct(1)
                MyBase.OnTranBatch()
            End If
        Next
        ' Runs once, after all checked nodes have been processed.
        Call MyBase.OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bRes As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        Call pAvi.xSetTipText("正在创建主文件...")
        ' The define file is written first; its period count is EndPeriod - BegPeriod + 1, so
        ' periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
                       iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If
        Call pAvi.xAddStep()

        ' Each export runs only when its file type is in the selected list. The order is period,
        ' project type, project, account, balance, voucher, and the first export that returns
        ' False ends the method with False.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            iMaxProjectCount = 0
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function '项目
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '科目
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        ' Reached only when the define file and every selected export have succeeded.
        mExportClass.OnExportOK()
        bRes = True

        Return bRes
    End Function

    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Membership in the shared mArrExportFileType list decides whether a given export file is
        ' produced.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        Dim bRes As Boolean = False

        '转换期间表
        If mExportClass.xExportPeriod(sExportPath, _
                    CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        ' When the progress object reports stopped, the method returns False without adding a
        ' step, so OnMyTranProc exits.
        If pAvi.xStoped = True Then GoTo L1
        Call pAvi.xAddStep()
        bRes = True
L1:
        Return bRes
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim bRes As Boolean = False

        ' Project types and projects are written through xExportZeroFile with no query against the
        ' data file.
        If mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, pAvi) = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then GoTo L1
        Call pAvi.xAddStep()
        bRes = True
L1:
        Return bRes
    End Function

    Private Function OnTranProject() As Boolean
        Dim bRes As Boolean = False

        If mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, pAvi) = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then GoTo L1
        Call pAvi.xAddStep()
        bRes = True
L1:
        Return bRes
    End Function

    Private Function OnTranAccount() As Boolean
        Dim bRes As Boolean = False
        Dim sSql As String = Nothing

        '转换科目表
        sSql = "SELECT SAcctID,"
        sSql += "SAcctName,"
        sSql += "LEFT(SAcctID,1),"
        sSql += "IIF(SDC='D',1,-1),"
        sSql += "0,"
        ' The parent is NULL when SParentID has length 1, which treats that account as top level.
        sSql += "IIF(LEN(SParentID)=1,"
        sSql += "NULL,SParentID),"
        ' The level comes from the parent's length: 1→1, 4→2, 6→3, 8→4, 10→5, 12→6. For example,
        ' parent "1001" gives level 2, and any other length makes SWITCH return NULL.
        sSql += "SWITCH(LEN(SParentID)=1,1,LEN(SParentID)=4,2,LEN(SParentID)=6,3,LEN(SParentID)=8,4,LEN(SParentID)=10,5,LEN(SParentID)=12,6),"
        sSql += "SDetail "
        sSql += "FROM AAcct ORDER BY 1"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, _
            mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then GoTo L1
        Call pAvi.xAddStep()
        bRes = True
L1:
        Return bRes
    End Function

    Private Function OnTranGLBal() As Boolean
        '转换总帐科目余额表
        Dim bRes As Boolean = False
        Dim sSql As String = Nothing

        ' When OnIsZZGLBal is False, only the month-1 RMB opening balances for CurYear are
        ' exported, in one pass; otherwise one query runs per period, from BegPeriod to EndPeriod.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) = False Then
            sSql = "SELECT a.SAcctID,"
            ' The balance is signed by the account direction, so an SBegBal of 500 on an account
            ' with SDC 'C' is exported as -500.
            sSql += "a.SBegBal*(IIF(b.SDC='D',1,-1)),"
            sSql += "0 "
            sSql += "FROM ABal a "
            sSql += "LEFT JOIN AAcct b ON a.SAcctID=b.SAcctID "
            sSql = sSql & "WHERE SPeriodYear=" & commLib.clsComm.xFormat(CurYear, commLib.clsComm.iDataFormat.iInteger, Nothing, 0) & " AND SPeriodMonth=1 AND SCyID='RMB' "
            sSql += "ORDER BY 1"
            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped = True Then GoTo L1
            Call pAvi.xAddStep()
        Else
            Dim i As Integer
            ' The Boolean argument (i > BegPeriod) is False only for the first period; for periods
            ' 3 to 5 it is False, True, True. This path passes 1 where the others pass
            ' iMaxProjectCount.
            For i = BegPeriod To EndPeriod
                sSql = "SELECT a.SAcctID,"
                sSql += "a.SBegBal*(IIF(b.SDC='D',1,-1)),"
                sSql += "0,"
                sSql += "SDebit,"
                sSql += "SCredit,"
                sSql += "0,"
                sSql += "0 "
                sSql += "FROM ABal a "
                sSql += "LEFT JOIN AAcct b ON a.SAcctID=b.SAcctID "
                sSql = sSql & "WHERE SCyID='RMB' AND SPeriodYear=" & commLib.clsComm.xFormat(CurYear, commLib.clsComm.iDataFormat.iInteger, Nothing, 0) & _
                    " AND SPeriodMonth=" & commLib.clsComm.xFormat(i, commLib.clsComm.iDataFormat.iInteger, Nothing, 0) & " ORDER BY 1"

                If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                    mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), 1, "") = False Then
                    Exit Function
                End If
                If pAvi.xStoped = True Then GoTo L1
            Next
            ' Adds a single step after all periods, so the balance export counts as one step in
            ' either mode.
            Call pAvi.xAddStep()
        End If

        bRes = True
L1:
        Return bRes
    End Function

    Private Function OnTranGLVoucher() As Boolean
        '转换凭证表
        Dim sSql As String = Nothing
        Dim bRes As Boolean = False

        ' Every voucher row gets the constant type 'JZ' and a NULL first column, and the filter
        ' keeps the CurYear rows in months BegPeriod to EndPeriod.
        sSql = "SELECT NULL,"
        sSql += "SDate,"
        sSql += "SPeriodMonth,"
        sSql += "'JZ',"
        sSql += "SNum,"
        sSql += "0,"
        sSql += "SAcctID,"
        sSql += "SExp,"
        sSql += "SDebit,"
        sSql += "SCredit,"
        sSql += "0,"
        sSql += "0,"
        sSql += "'' "
        sSql += "FROM AVch "
        ' The rows are ordered by month, then the constant type, then voucher number, so within
        ' the selected year and months the lines of each voucher stay together.
        sSql = sSql & "WHERE SPeriodYear=" & commLib.clsComm.xFormat(CurYear, commLib.clsComm.iDataFormat.iInteger, Nothing, 0) & " AND SPeriodMonth BETWEEN " & _
            commLib.clsComm.xFormat(BegPeriod, commLib.clsComm.iDataFormat.iInteger, Nothing, 0) & " AND " & _
            commLib.clsComm.xFormat(EndPeriod, commLib.clsComm.iDataFormat.iInteger, Nothing, 0) & " ORDER BY 3,4,5"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, _
            mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then GoTo L1
        Call pAvi.xAddStep()
        bRes = True
L1:
        Return bRes
    End Function

End Class
