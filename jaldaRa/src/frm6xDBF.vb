' Exports the ledger of a DBF-based accounting package into the program's transfer files.
' OnLoadTree reads the CS table beside the chosen CS.DBF and turns each row into a tree node whose
' column 3 is the account-set directory and column 2 its name. OnLoadYear looks for four-digit
' year subfolders under that directory, and OnLoadPeriod offers periods 1 to 12. OnTranProc starts
' an AsyncHelper whose worker, WorkProc, puts each checked node's row into vAcct and calls the
' base OnTranBatch. OnMyTranProc, the export itself, connects to vAcct's year folder and writes
' the define file, then the period, project type, project, account, balance and voucher files in
' that order. Shared fields (vAcct, m_sFile, CurYear, BegPeriod, EndPeriod, TranPgr) carry state
' between these calls, and every query names its tables through UF_TableName.
Imports SysProg
Imports CommLib
Imports p8Form


''' <summary>
''' Form that supplies the DBF-specific loading and export steps to the frmP8Form base through its
''' Overrides.
''' </summary>
Public Class frm6xDBF

    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings object given to the base form in OnP8Start. It also carries MyP8Client, whose
    ''' connection string is switched between the CS listing and the year data folder, and the
    ''' shared progress helper.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' 传入的文件夹(或文件)值
    ''' </summary>
    ''' <remarks></remarks>
    Dim m_sFile As String = ""

    ''' <summary>
    ''' 当前所选择的单位帐套信息
    ''' </summary>
    ''' <remarks></remarks>
    Dim vAcct As DataRow

    ''' <summary>
    ''' Created anew in each OnTranProc. Every export step calls AddStep on it and checks Stoped
    ''' after its file, and WorkProc disposes it when the worker ends.
    ''' </summary>
    Dim TranPgr As AsyncHelper
    Dim lPeriodCount As Integer                              '本次导出的期间数
    Dim lDays As Integer                                     '本次导出的天数
    Dim CurYear As Integer                                   '本次导出的当前年度
    Dim BegPeriod As Integer                                 '本次导出的起始期间
    Dim EndPeriod As Integer                                 '本次导出的截至期间
    Dim m_DataBaseType As DBExpand.eDataBaseType             '本次导出的数据库类型


    Dim iExportInfo As ArrayList                             '本次导出的选项
    Dim iMaxProjectCount As Integer                          '最大的辅助项目数
    Dim iItemCount As Integer                                '总共的辅助项目数
    Dim vItem As DataTable                                    '辅助帐套信息

    ''' <summary>
    ''' m_sConn points at the folder that holds CS.DBF and serves the account-set listing.
    ''' m_DataConn points at one set's year folder and serves the data export.
    ''' </summary>
    Dim m_sConn As String
    Dim m_DataConn As String

    ''' <summary>
    ''' Seeds the year, period range, database type and export options from the base form's values.
    ''' OnMyTranProc reloads the same values at the start of every export.
    ''' </summary>
    Sub New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        m_DataBaseType = DBExpand.eDataBaseType.eDB_FoxProv
        iExportInfo = mArrExportInfo

        ' 此调用是设计器所必需的。
        InitializeComponent()
    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called once with Nothing here and again at the end with the filled-in
        ' mFormInfo.
        MyBase.OnP8Start(Nothing)
        '把一、二级科目的导出转入窗体的主要功能加载到窗体上
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        ' Only the financial export option and the DBF database type are registered for this form.
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_FoxProv}
        '"不使用"/"使用"帐套选择文件路径
        mFormInfo.AcctUsePath = False
        '如果使用帐套文件路径，则设置路径选择的文件
        mFormInfo.AcctFile = "CS.DBF"
        '在路径选择中打开对话框时，需要限定用户选择的文件类型和标题说明
        mFormInfo.AcctFileCaption = "用友帐套文件 (CS.DBF)"
        '"不使用"/"使用"帐套数据文件选择文件路径
        mFormInfo.DataUsePath = True
        '如果使用帐套文件路径，则设置路径选择的文件
        mFormInfo.DataFile = ""
        '在路径选择中打开对话框时，需要限定用户选择的文件类型和标题说明
        mFormInfo.DataFileCaption = "请选择用友财务软件数据文件存放路径"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return Nothing
    End Function

    ''' <summary>
    ''' With an empty StartPara, looks for the package's Start-menu shortcut, first under the
    ''' all-users programs folder and then under the current user's. Otherwise StartPara is taken as
    ''' the data folder. The result is preset to False and err_label simply leaves, so no folder or
    ''' any error gives False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_label
        OnAutoSearch = False

        '直接查找开始菜单下的链接，并设置有关信息
        Dim FilePath As String = ""

        If StartPara = "" Then
            Dim CS6Path As String
            CS6Path = clsComm.xGetSpecialPath(0, clsComm.eSpecialFolder.CommonPrograms) & "\用友会计软件系统\用友会计软件.lnk"
            If IO.File.Exists(CS6Path) = False Then
                CS6Path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Programs) & "\用友会计软件系统\用友会计软件.lnk"
                If IO.File.Exists(CS6Path) = False Then
                    CS6Path = ""
                End If
            End If
            ' The shortcut's start-in folder is read and its parent is taken, so a start path of
            ' D:\Soft\Run gives D:\Soft.
            If CS6Path <> "" Then
                '通过获取链接的相对起始路径LinkStratPath,在实现链接功能时不会出现目标“不可以访问”问题FileAccessDenied。
                FilePath = clsFile.GetParentPath(clsComm.xGetShortcutInfo(0, CS6Path, clsComm.eShortcutInfo.LinkStratPath))
            End If
        Else
            FilePath = StartPara
        End If

        If FilePath = "" Then Exit Function

        ' For example, D:\Soft becomes D:\Soft\CS.DBF. The file's existence is not checked here.
        FilePath = FilePath & "\CS.DBF"
        '这里的帐套文件是只要设置给父窗体即可,不要设置mAcct，那样就改变了传入的参数的值了
        mFormInfo.mAcctFile = FilePath

        Return True

err_label:
    End Function

    '每一次导出，“开始导出”的时候首先调用一次
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        ' The caller's list is not passed on. The base gets a one-item list holding the current
        ' m_sFile, which WorkProc sets to the account-set directory of the node being exported.
        Dim MyDBName As New ArrayList
        '建立临时目标数据源
        MyDBName.Add(m_sFile)

        MyBase.OnTranTableProc(MyDBName, v)
    End Sub

    ''' <summary>
    ''' Counts how many of the six financial export files the user has ticked. Without
    ''' iExportInfo_Fin in mArrExportInfo the candidate list stays empty and the result is 0. With
    ''' Fin set and vouchers unticked, the count starts at 6 and drops by one for each type missing
    ''' from mArrExportFileType, giving 5.
    ''' </summary>
    Private Function xGetStepValues() As Integer
        '获得每一步的进度条的具体数值
        '建立目前的可反导出格式
        Dim xArrExportFileType As ArrayList
        xArrExportFileType = New ArrayList
        '获得导出格式均导出,则反映最大导出文件
        If mArrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            xArrExportFileType.Add(Val(clsExportTran.eExportFileType.iExportPeriod))
            xArrExportFileType.Add(Val(clsExportTran.eExportFileType.iExportProjectType))
            xArrExportFileType.Add(Val(clsExportTran.eExportFileType.iExportProject))
            xArrExportFileType.Add(Val(clsExportTran.eExportFileType.iExportAccount))
            xArrExportFileType.Add(Val(clsExportTran.eExportFileType.iExportGLBal))
            xArrExportFileType.Add(Val(clsExportTran.eExportFileType.iExportGLVoucher))
        End If

        Dim lCnt As Integer = xArrExportFileType.Count

        Dim i As Integer
        For i = 0 To xArrExportFileType.Count - 1
            If mclsExportFileType.mArrExportFileType.Contains( _
               Microsoft.VisualBasic.Val(xArrExportFileType(i))) = False Then

                lCnt = lCnt - 1
            End If
        Next


        Return lCnt
    End Function
    ''' <summary>
    ''' 设置进度条的步值,需要设置年度数,期间数,和导出选项数
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList
        '现在改为返回一个期间动态数组,大小为2，第一个为总期间数,第二个为总季度数
        Dim ArrList As New ArrayList
        Dim iPeriodCount, iQuarterCount As Integer
        '初始化
        iPeriodCount = 0 : iQuarterCount = 0
        Dim xBegYear As Integer = mFormInfo.iBegYear
        '求解某个年度的期间数,0期为年初
        Dim xBegPeriod As Integer
        Dim xEndPeriod As Integer
        ' xBegPeriod stays 0, and xEndPeriod has no value before this test, so it is set to 12.
        ' The loop then runs from 0 to 12 and counts 13 periods, period 0 being the opening. The
        ' quarter count is Ceiling(12 / 3) = 4.
        If xEndPeriod <= 0 Then
            xEndPeriod = 12
        End If

        '求解期间数
        For i As Integer = 0 To xEndPeriod - xBegPeriod
            iPeriodCount = iPeriodCount + 1
        Next
        '求解季度数
        iQuarterCount = System.Math.Ceiling((xEndPeriod - xBegPeriod) / 3)
        '将求解得到的期间数和季度数放入动态地址中
        ArrList.Add(iPeriodCount)
        ArrList.Add(iQuarterCount)
        Return ArrList
    End Function

    ''' <summary>
    ''' Estimates the total progress steps: (ticked financial files + 1), times the unit count for
    ''' the current collect format, times the number of checked account-set nodes. Example: Month
    ''' format, years 2006 to 2007, six files ticked, one node checked. Each year adds 13 periods,
    ''' giving 7 × 26 × 1 = 182. Period format uses a factor of 1, and any other format leaves nStep
    ''' as it is.
    ''' </summary>
    Private Function OnGetSetp() As Integer
        '获得年度数
        Dim xYearCount As Integer = 0
        ' Only top-level nodes are counted, and each checked one is one account set.
        For i As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked = True Then
                xYearCount += 1
            End If
        Next

        '通过动态组求解期间数和季度数
        Dim iYearCount, iAllPeriodCount, iAllQuarterCount As Integer
        '初始化
        iYearCount = 0 : iAllPeriodCount = 0 : iAllQuarterCount = 0
        Dim xYear As Integer = iBegYear
        Dim xToYear As Integer = iEndYear

        '将数组保存在另一个数组中
        Dim xArrayValue As ArrayList

        For i As Integer = xYear To xToYear
            iYearCount += 1
            '将年度传入进行取数
            xArrayValue = OnGetPeriodCount(i)
            iAllPeriodCount = iAllPeriodCount + xArrayValue(0)
            iAllQuarterCount = iAllQuarterCount + xArrayValue(1)
        Next

        '获得步数的具体数值
        Dim nStep As Integer = 0
        nStep = xGetStepValues() + 1

        '此处还要考虑步数的设置问题
        If m_CurCollectFormat = clsMenu.eCollectFormat.Month Then     '按月归集,导出期间数
            nStep = nStep * iAllPeriodCount
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Quarter Then '按季度归集,导出季度数
            nStep = nStep * iAllQuarterCount
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Year Then
            '按年度归集,导出年度数
            '注意：对于按年归集而言,必须全导所有表
            If iYearCount <> 0 Then
                nStep = nStep * iYearCount
            End If
        ElseIf m_CurCollectFormat = clsMenu.eCollectFormat.Period Then
            '使用单一数据文件
            nStep = nStep * 1

        End If

        If xYearCount <> 0 Then
            nStep = nStep * xYearCount
        End If
        Return nStep

    End Function

    ''' <summary>
    ''' Runs only when the base input check passes. The transfer controls are disabled here and
    ''' re-enabled only in CompleteProc, so both handlers are attached before RunWorkerAsync starts
    ''' the worker.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If MyBase.OnCheckInput() = True Then

            '新增转入进度的禁止和恢复设置
            MyBase.EnableTranStatus(False)
            '新增进度条
            TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)
            '修改进度条的步进设置
            AddHandler TranPgr.DoWork, AddressOf WorkProc
            AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

            '设置步值
            TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
            ' mFormInfo carries this helper, so any code holding mFormInfo reaches the same
            ' progress window as the export functions below.
            mFormInfo.TranPgr = TranPgr

            TranPgr.RunWorkerAsync()

        End If

    End Function

    ''' <summary>
    ''' Runs on the worker thread. Each checked top-level node is one account set, and its Tag is
    ''' the DataRow built in OnLoadTree. An exception ends the loop for all remaining sets, and its
    ''' message becomes e.Result, which CompleteProc shows instead of calling OnTranBatchOK.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try

            '注意：工作组比较特殊,此处只能按照年度导出(因为从文件中读取)
            For i As Integer = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked = True Then
                    '建立张套的数据文件路径(改变vAcct的路径)

                    '************************************************************
                    '第一层
                    m_sFile = clsComm.xFormat(TVItems.Nodes(i).Tag.Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                    '当用户修改了"帐套路径","数据库名"能自行的改变,但是其它
                    '(单位标识,单位名称,所属数据源,当前会计年度,当前期间信息不能够改变)
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                    ' vAcct is the node's own Tag row, so the formatted path written here is also
                    ' what the tree holds afterwards. OnMyTranProc builds its year folder from
                    ' this column.
                    vAcct.Item(3) = m_sFile
                    '并且一个重要的操作是要把改动后的信息返回到节点中
                    '**************************************************************

                    '传递服务器上的目录选择选项
                    sCompanyName = vAcct.Item(2)

                    '调用基本窗体的"公共业务处理"函数
                    OnTranBatch()


                End If
            Next

        Catch ex As Exception
            e.Result = ex.Message
        Finally
            '释放进度条
            TranPgr.DisposeProgress()
        End Try


    End Sub
    ''' <summary>
    ''' The controls are re-enabled first, so the form is usable again even after an error. A
    ''' non-Nothing result means WorkProc caught an exception, and OnTranBatchOK is then skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        '完成后的后置处理 
        '恢复进度条
        MyBase.EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        MyBase.OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Fills the first tree level from the selected path. Nothing or an empty string leaves the
    ''' tree as the first base call set it. Both branches build a four-column table in the same
    ''' order, so column 2 (name) and column 3 (set directory) mean the same to WorkProc, OnLoadYear
    ''' and OnMyTranProc. Errors are shown in a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo err_label

        MyBase.OnLoadTree(Nothing)
        Dim xErrMsg As String = ""

        If IsNothing(sFile) OrElse sFile = "" Then
            Exit Sub
        End If

        m_sFile = sFile

        ' The connection targets the folder that contains the file, so CS.DBF can be queried as
        ' table CS.
        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, clsFile.GetParentPath(m_sFile), "", "", "", "", "", "", "", "")

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Dim vTable As Object
        '如果使用"帐套信息单"来组织,则需要另外一种方法获得详细信息
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            xErrMsg = "select 帐套号"
            xErrMsg = xErrMsg & ",帐套号+'|'+核算单位"
            xErrMsg = xErrMsg & ",核算单位"
            ' Quotes in the folder are doubled so they cannot end the SQL literal. For example,
            ' folder D:\Soft with set number 001 gives D:\Soft\ZT001 as column 3.
            xErrMsg = xErrMsg & ",'" & Replace(clsFile.GetParentPath(sFile), "'", "''") & "\ZT' + 帐套号"  '帐套路径
            xErrMsg = xErrMsg & " from CS order by 1"
            mFormInfo.MyP8Client.CommandText = xErrMsg

            vTable = mFormInfo.MyP8Client.GetDataTable
            ' With no rows a message is shown and AcctFile is reset, but the empty table is still
            ' passed on to the base.
            If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
                '没有得到帐套信息
                ModPub.MsgBox("财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
                '恢复为原来的默认帐套文件名
                mFormInfo.AcctFile = "CS.DBF"
            End If
        Else
            '如果时间帐套存储,则传入的文件名实际上就是 数据库名
            If Not IO.Directory.Exists(sFile) Then Exit Sub

            ' In this branch sFile is a directory holding a single set. One row is built with the
            ' directory's name as display name and column 2, and with the directory itself as
            ' column 3.
            Dim xTab As New DataTable
            Dim iCol As DataColumn
            iCol = xTab.Columns.Add("cacc_id")
            iCol = xTab.Columns.Add("cacc_name")
            iCol = xTab.Columns.Add("iacc_id")
            iCol = xTab.Columns.Add("cacc_path")

            Dim iRow As DataRow
            iRow = xTab.NewRow

            iRow("cacc_id") = ""
            iRow("cacc_name") = clsComm.xGetFileNameWOExt(sFile)
            iRow("iacc_id") = clsComm.xGetFileNameWOExt(sFile)
            iRow("cacc_path") = sFile

            xTab.Rows.Add(iRow)
            vTable = xTab
        End If

        MyBase.OnLoadTree(vTable)

        '第一层
        OnSelectFristAcct(TVItems)


        Exit Sub
err_label:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation, "")
    End Sub

    ''' <summary>
    ''' Rebuilds a node's children when it is selected. The node's row becomes vAcct, which
    ''' OnLoadYear reads, and then years and periods are loaded in that order.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '选择节点的时候发生,当一个节点被Click一次后，出现的事件知道被第二次Click
        On Error GoTo err_label

        '因为本方法需要设置年度，并且是需要“取消选择”类型，因此不用调用MyBase的LoadTreeItem
        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)

        e.Nodes.Clear()

        '如何获得年度信息，也就是设置了哪些年度信息
        '注意下面是在内部设置的年度信息
        OnLoadYear(0, 0)

        '设置当前的会计期间
        OnLoadPeriod(Nothing)

        '到第三层结束
        MyBase.OnLoadTreeItem(Nothing)

        Exit Sub
err_label:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation, "")
    End Sub

    ''' <summary>
    ''' 由于FoxProPlus"单位"-"年度"-"期间"的文档结构,单位在"年度"这一层,因此需要再给出和进入参数是"单位"时一样多的动作
    ''' </summary>
    ''' <param name="iStartYear"></param>
    ''' <param name="iEndYear"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Reads vAcct column 2 as the company and column 3 as the set directory, so vAcct must be
        ' set first. Any failure, including a vAcct of Nothing, goes to the message box.
        On Error GoTo err_label
        '第二层:用友财务软件的年度目录按年度建立目录,在年度目录下建立期间数据文件,因此不需要设置默认的当前年度
        MyBase.OnLoadYear(0, 0)
        '第二层，主要是要获得目录中的各个年度的目录

        Dim xDir As String, i As Integer
        '单位名称固定

        Dim Company As String = vAcct(2)
        Dim AccPath As String = CStr(vAcct(3))

        '以下循环可以加入一些实践
        Dim xEndYear As Integer = 0
        Dim xBegYear As Integer = 0

        ' Scans for folders named by a four-digit year, from 100 years before the current year to
        ' 100 after. The loop ascends, so the first hit is the earliest year and the last hit the
        ' latest. For example, subfolders 2005 and 2007 give the range 2005 to 2007, which
        ' includes the missing 2006.
        For i = Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.DateAndTime.Now) - 100 To _
                Microsoft.VisualBasic.DateAndTime.Year(Microsoft.VisualBasic.DateAndTime.Now) + 100
            xDir = AccPath & "\" & Microsoft.VisualBasic.Format(i, "0000")
            If System.IO.Directory.Exists(xDir) = True Then
                If xBegYear = 0 Then
                    xBegYear = i
                End If
                xEndYear = i
            End If
        Next

        ' With no year folder the message is shown, and the base still receives 0 and 0.
        If xBegYear <= 0 Then
            '没有得到帐套信息
            ModPub.MsgBox("财务软件当前年度信息丢失!", MsgBoxStyle.Critical, "")
        End If

        '必须传入的日期用于设置当前日期
        MyBase.sCompanyName = Company
        MyBase.OnLoadYear(xBegYear, xEndYear)

        Exit Function
err_label:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation, "")
    End Function

    ''' <summary>
    ''' 重写进行年度设定的虚函数
    ''' </summary>
    ''' <param name="arrPeriod"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo err_label
        '第三层,导出所有节点
        MyBase.OnLoadPeriod(Nothing)

        ' xBegPeriod is never assigned, so it is 0 and the list built below is always 1 to 12.
        Dim xBegPeriod As Integer
        Dim sPeriodList As New ArrayList

        '获得当月的会计期间年度
        Dim xYear As Integer = mFormInfo.iBegYear

        '默认是转入全部期间
        For i As Integer = 1 To 12
            sPeriodList.Add(xBegPeriod + i)
        Next

        MyBase.OnLoadPeriod(sPeriodList)

        Exit Function
err_label:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Exclamation, "")
    End Function


    '**************************
    '以下是具体的实现采集的函数
    '**************************
    ''' <summary>
    ''' 导出所有的0-12期,0是年初,作为单独的期间导出
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranPeriod() As Boolean
        ' Writes the period file through xExportPeriod, passing 12, 0 and CurYear, over the
        ' year-folder connection. It returns False on an export failure or when the user stopped,
        ' which makes OnMyTranProc skip all later files. The progress step is added only on
        ' success.
        Dim xExportFileName As String = ""
        OnTranPeriod = False
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodAcct, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then Exit Function
        '***************************
        '对于"帐套移民(某个期间转出)"而言，不在这儿中断，而是在父窗体的主调程序中中断
        '也就是在对"所有选项结转"的情况下，这儿不用中断,只有在按照"模板/格式移民"的情况下才能够照顾到这儿的中断
        If TranPgr.Stoped = True Then Exit Function
        '***************************
        TranPgr.AddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' 导入所有的工程项目信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectType() As Boolean
        ' Yields one row, type code B named 往来单位, whenever the year's za table has any rows, and
        ' none when it is empty; DISTINCT folds the repeated constants into that one row. The code
        ' B matches the type column OnTranProject writes and the 帐类='B' test in OnTranAccount.
        Dim xExportFileName As String = ""
        OnTranProjectType = False
        xExportFileName = "SELECT distinct 'B'"
        xExportFileName = xExportFileName & ",'往来单位'"
        xExportFileName = xExportFileName & " FROM " & UF_TableName("za")
        xExportFileName = xExportFileName & " ORDER BY 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, xExportFileName, TranPgr, False, 1, "") = False Then Exit Function

        '***************************
        If TranPgr.Stoped = True Then Exit Function
        '***************************

        TranPgr.AddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' 导入所有的辅助帐套信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProject() As Boolean
        '导入工程项目信息
        Dim xExportFileName As String = ""
        ' Each row of the year's MB table becomes one project of type B. Its 往来单位 value serves as
        ' both code and name, with an empty check item, level 1 and fixed flag 1. Without
        ' DISTINCT, repeated MB values give repeated rows.
        OnTranProject = False

        '1、得到所要导出的字段名

        xExportFileName = "SELECT 'B'"
        '2、客户编码
        xExportFileName = xExportFileName & ",往来单位"
        '3、客户名称
        xExportFileName = xExportFileName & ",往来单位"
        '4、检查项目/控制项目(默认控制项目)
        xExportFileName = xExportFileName & ",''"
        '5、级别
        xExportFileName = xExportFileName & ",1"
        '6、是否固定
        xExportFileName = xExportFileName & ",1"
        xExportFileName = xExportFileName & " FROM " & UF_TableName("MB")
        xExportFileName = xExportFileName & " order by 1,2"

        '按照目标数据库的格式写入相应的数据库表中
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, xExportFileName, TranPgr, False, 1, "") = False Then Exit Function

        '***************************
        If TranPgr.Stoped = True Then Exit Function
        '***************************

        TranPgr.AddStep()
        OnTranProject = True

    End Function

    ''' <summary>
    ''' The nested iif maps 中性 to 1 through 5 and any other value to 6, so '损益' gives 5. 类型='来源'
    ''' gives direction -1, and every other value gives 1. An account with 帐类='B' gets flag 1 and
    ''' auxiliary type 'B', and any other account gets 0 and ''.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim xExportFileName As String = ""
        OnTranAccount = False

        '由于Access中是主体结构，直接从ZA表中导出即可
        '1、得到所要导出的字段名
        xExportFileName = "SELECT 科目编码"
        '2、科目名称
        xExportFileName = xExportFileName & ",科目名称"
        '3、科目属性(资产=1,负债=2,权益=3,成本=4,损益=5,表外=6)对应于(资产,负债,所有者权益,成本费用,损益类)
        xExportFileName = xExportFileName & ",iif(中性='资产',1"
        xExportFileName = xExportFileName & ",iif(中性='负债',2"
        xExportFileName = xExportFileName & ",iif(中性='权益',3"
        xExportFileName = xExportFileName & ",iif(中性='成本',4"
        xExportFileName = xExportFileName & ",iif(中性='损益',5"
        xExportFileName = xExportFileName & ",6)))))"
        '5、余额方向(来源=-1,以Access中的类型字段一致,不一致的话即可反)
        xExportFileName = xExportFileName & ",iif(类型='来源',-1,1)"
        '4、核算项目(有=1,无=0),对应辅助帐帐类(B,空)
        xExportFileName = xExportFileName & ",iif(帐类='B',1,0)"
        '6、辅助核算属性(工程=1,人员=2,部门=3,客户=4,供应商=5,仓库=6,其它=7),空对应于空
        xExportFileName = xExportFileName & ",iif(帐类='B','B','')"

        '2、建立导出的表名和目标库中的文件名的对应关系
        xExportFileName = xExportFileName & " FROM " & UF_TableName("za")
        xExportFileName = xExportFileName & " Order By 1 "

        '按照目标数据库的格式写入相应的数据库表中
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, xExportFileName, TranPgr, False, 1, "") = False Then Exit Function

        '***************************
        If TranPgr.Stoped = True Then Exit Function
        '***************************

        TranPgr.AddStep()
        OnTranAccount = True

    End Function

    ''' <summary>
    ''' Writes account balances in one of two layouts, chosen by clsFormExpand.OnIsZZGLBal. The
    ''' first runs one query per period from BegPeriod to EndPeriod, giving each account's opening,
    ''' year-to-date base, and that period's debit and credit from zb (b) and sb (s). The second
    ''' runs one query that gives openings at BegPeriod only, per account and per 往来 under it. Both
    ''' start from za, so accounts without balance rows still appear, with null amounts.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim xExportFileName As String = ""
        OnTranGLBal = False
        '首先判断是从期初开始转入

        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            ' Inside this loop the name iBegPeriod refers to the loop counter, not to the value
            ' OnMyTranProc reads.
            For iBegPeriod As Integer = BegPeriod To EndPeriod
                '期间结转
                '01期初
                xExportFileName = "SELECT  k.科目编码 "
                xExportFileName = xExportFileName & "," & CStr(iBegPeriod)
                '2、起始额=年初+ 1期+2期+...+(itBegPeriod-1)期
                xExportFileName = xExportFileName & ",b.年初 + (0 "

                Dim iLoop As Integer

                ' For period 3 this adds + b.借01 - b.贷01 + b.借02 - b.贷02 inside the parentheses.
                ' For period 1 it adds nothing, and the opening is just b.年初. Because * binds
                ' tighter than +, the -1 factor for 来源 accounts applies only to the summed
                ' movements.
                For iLoop = 1 To iBegPeriod - 1
                    xExportFileName = xExportFileName & " + b.借" & Microsoft.VisualBasic.Format(iLoop, "00") & " - b.贷" & Microsoft.VisualBasic.Format(iLoop, "00")
                Next
                xExportFileName = xExportFileName & ") * iif(k.类型='来源', -1,1)"

                '3、本年累计=起始额+itBegPeriod期+itBegPeriod+1期+...+itEndPeriod期
                xExportFileName = xExportFileName & ",s.年初 + (0 "

                For iLoop = 1 To iBegPeriod - 1
                    xExportFileName = xExportFileName & " + s.借" & Microsoft.VisualBasic.Format(iLoop, "00") & " - s.贷" & Microsoft.VisualBasic.Format(iLoop, "00")
                Next
                xExportFileName = xExportFileName & ") * iif(k.类型='来源', -1,1)"
                '4、借方总额=itBegPeriod期+...+itEndPeriod期
                xExportFileName = xExportFileName & ",b.借" & Microsoft.VisualBasic.Format(iBegPeriod, "00")

                '5、贷方总额=itBegPeriod期+...+itEndPeriod期
                xExportFileName = xExportFileName & ",b.贷" & Microsoft.VisualBasic.Format(iBegPeriod, "00")

                '6、借方累计=itBegPeriod期+...+itEndPeriod期
                xExportFileName = xExportFileName & ",s.借" & Microsoft.VisualBasic.Format(iBegPeriod, "00")

                '7、贷方累计=itBegPeriod期+...+itEndPeriod期
                xExportFileName = xExportFileName & ",s.贷" & Microsoft.VisualBasic.Format(iBegPeriod, "00")


                '下面不用考虑辅助账的问题,把各项都以科目表为主
                xExportFileName = xExportFileName & " FROM (" & UF_TableName("za") & " k"
                xExportFileName = xExportFileName & " left join " & UF_TableName("zb") & " b on b.科目编码=k.科目编码"
                xExportFileName = xExportFileName & ")left join " & UF_TableName("sb") & " s on s.科目编码=k.科目编码"

                xExportFileName = xExportFileName & " ORDER BY 1,2"
                ' Only the first period's query passes False in this flag argument, and later
                ' periods pass True for the same GLBal file type. The stop flag is checked only
                ' after every period has been written.
                If (iBegPeriod = BegPeriod) Then
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, xExportFileName, TranPgr, False, 1, "") = False Then Exit Function
                Else
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, xExportFileName, TranPgr, True, 1, "") = False Then Exit Function
                End If
            Next
            '************************
            If TranPgr.Stoped = True Then Exit Function
            '************************

            TranPgr.AddStep()
        Else

            '02、获得00 - BegPeriod - 1期的信息(这个信息体现在期初信息中)
            xExportFileName = "SELECT  k.科目编码 "
            ' The empty second column marks account-level rows, while the second part of the union
            ' puts the 往来 code there. Both parts return four columns, as UNION ALL requires.
            xExportFileName = xExportFileName & ",'' "
            '2、起始额=年初+ 1期+2期+...+(itBegPeriod-1)期
            xExportFileName = xExportFileName & ",b.年初 + (0 "

            Dim iLoop As Integer

            ' With BegPeriod 1 these loops add nothing, so opening and cumulative are the stored
            ' 年初 values.
            For iLoop = 1 To BegPeriod - 1
                xExportFileName = xExportFileName & " + b.借" & Microsoft.VisualBasic.Format(iLoop, "00") & " - b.贷" & Microsoft.VisualBasic.Format(iLoop, "00")
            Next
            xExportFileName = xExportFileName & ") * iif(k.类型='来源', -1,1)"

            '3、本年累计=起始额+itBegPeriod期+itBegPeriod+1期+...+itEndPeriod期
            xExportFileName = xExportFileName & ",s.年初 + (0 "

            For iLoop = 1 To BegPeriod - 1
                xExportFileName = xExportFileName & " + s.借" & Microsoft.VisualBasic.Format(iLoop, "00") & " - s.贷" & Microsoft.VisualBasic.Format(iLoop, "00")
            Next
            xExportFileName = xExportFileName & ") * iif(k.类型='来源', -1,1)"


            '下面不用考虑辅助账的问题,把各项都以科目表为主
            xExportFileName = xExportFileName & " FROM (" & UF_TableName("za") & " k"
            xExportFileName = xExportFileName & " left join " & UF_TableName("zb") & " b on b.科目编码=k.科目编码"
            xExportFileName = xExportFileName & ")left join " & UF_TableName("sb") & " s on s.科目编码=k.科目编码"

            xExportFileName = xExportFileName & " union all"

            '01、算式="SELECT 科目编码,辅助帐号"
            xExportFileName = xExportFileName & " SELECT  b.科目编码 "
            xExportFileName = xExportFileName & ",b.往来 "
            '2、起始额=年初+ 1期+2期+...+(itBegPeriod-1)期
            xExportFileName = xExportFileName & ",sum(b.年初 + (0 "

            ' This opening is summed over the bb rows of each account and 往来. The inner join drops
            ' bb rows whose account is not in za, and the fourth column is a constant 0.
            For iLoop = 1 To BegPeriod - 1
                xExportFileName = xExportFileName & " + b.借" & Microsoft.VisualBasic.Format(iLoop, "00") & " - b.贷" & Microsoft.VisualBasic.Format(iLoop, "00")
            Next
            xExportFileName = xExportFileName & ") * iif(类型='来源', -1,1))"

            '4、借方总额=itBegPeriod期+...+itEndPeriod期
            xExportFileName = xExportFileName & ",0"

            xExportFileName = xExportFileName & " FROM " & UF_TableName("bb") & " b"
            xExportFileName = xExportFileName & " inner join " & UF_TableName("za") & " k on b.科目编码=k.科目编码"
            xExportFileName = xExportFileName & " group by  b.科目编码,b.往来"
            xExportFileName = xExportFileName & " Order by 1,2"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, xExportFileName, TranPgr, False, 1, "") = False Then Exit Function

            '************************
            If TranPgr.Stoped = True Then Exit Function
            '************************

            TranPgr.AddStep()

        End If
        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        '导入凭证
        Dim xExportFileName As String = ""

        ' Exports the voucher lines of the months BegPeriod to EndPeriod from the year's zh table,
        ' with the voucher type name looked up in zl. The first column is always NULL.
        OnTranGLVoucher = False

        xExportFileName = " SELECT NULL"
        ' The date is text built from the year and the stored month and day. For example, year
        ' 2007 with 月 '03' and 日 '15' gives '2007-03-15'.
        xExportFileName = xExportFileName & ",'" & CStr(CurYear) & "' + '-' +p.月+ '-'+p.日"
        xExportFileName = xExportFileName & ",p.期间"
        xExportFileName = xExportFileName & ",t.类别名"
        '增加凭证号
        xExportFileName = xExportFileName & ",p.凭证号"
        xExportFileName = xExportFileName & ",p.单据"
        xExportFileName = xExportFileName & ",p.科目编码"
        xExportFileName = xExportFileName & ",p.往来"
        xExportFileName = xExportFileName & ",p.摘要"
        ' 方向 picks the column of each amount and quantity pair. When it is false the value goes to
        ' the first column, when true to the second, and the other column gets 0.
        xExportFileName = xExportFileName & ",iif(p.方向,0,p.金额)"
        xExportFileName = xExportFileName & ",iif(p.方向,p.金额,0)"
        xExportFileName = xExportFileName & ",iif(p.方向,0,p.数量)"
        xExportFileName = xExportFileName & ",iif(p.方向,p.数量,0)"
        xExportFileName = xExportFileName & ",p.制单"
        xExportFileName = xExportFileName & ",p.行号"

        ' The alias follows the bracketed name directly, as in [zh07]p.
        xExportFileName = xExportFileName & " FROM " & UF_TableName("zh") & "p"        '20070411原来为zj会失败
        '01取得凭证表的明细信息
        xExportFileName = xExportFileName & " left join " & UF_TableName("zl") & "t on p.类别 = t.类别"

        '12、取凭证表的信息
        xExportFileName = xExportFileName & " WHERE p.月 between '" & Microsoft.VisualBasic.Format(BegPeriod, "00") & "' and '" & Microsoft.VisualBasic.Format(EndPeriod, "00") & "'"

        ' Months are compared as text, which is why both ends are formatted to two digits: periods
        ' 3 to 11 give between '03' and '11'. Sorting is by date, type name, voucher number, and
        ' then column 15, the line number 行号.
        xExportFileName = xExportFileName & " order by 2,4,5,15"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, xExportFileName, TranPgr, False, 1, "") = False Then Exit Function

        '***************************
        If TranPgr.Stoped = True Then Exit Function
        '***************************

        TranPgr.AddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Exports the account set currently held in vAcct. The result is preset to False and set to
    ''' True only at the end, and an error jumps to err_label.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo err_label

        OnMyTranProc = False

        '*************************************
        '"1、本次导出的年度记录在pub_frm中"
        '*************************************

        CurYear = iCurYear  '重新设置，可能有多期。注意一点的是：对于汇总方式，这个是最后登录的帐号的年度
        '所以是每一帐号的不能用
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        '目标数据库文件(肯定是文本文件)
        sExportPath = sTmpExportPath

        m_DataBaseType = DBExpand.eDataBaseType.eDB_FoxProv

        iExportInfo = mArrExportInfo

        ' The count is inclusive, so periods 3 to 5 give 3.
        lPeriodCount = EndPeriod - BegPeriod + 1

        ' The data folder is the set directory plus the four-digit current year, for example
        ' D:\Soft\ZT001\2007, matching the folders OnLoadYear finds. From here on MyP8Client
        ' queries that year's tables.
        m_sFile = clsComm.xFormat(vAcct(3), clsComm.iDataFormat.iString, Nothing, 0) & "\" & Microsoft.VisualBasic.Format(iCurYear, "0000")
        m_DataConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, m_sFile, "", "", "", "", "", "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_DataConn

        ' The define file is written first and counts as one progress step. If it fails, nothing
        ' else is exported and the result stays False.
        TranPgr.SetTipText("正在创建主文件...")
        '由于memo类型无法追加在目标数据库中，因此一定是独立做一个项目行或者独立一列
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If
        TranPgr.AddStep()

        ' The order is fixed and each step runs only if the previous one returned True. A failure
        ' or a stop request in any step skips all later files, and the export is not finished.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then     '获得具体的导出内容是导出一、二级科目
            '各项依次导出,其中一项未完成时不再导出其后各项
            Dim bGoOn As Boolean = True
            '会计期间
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                ' Each CheckExportFile test reads the user's file-type ticks. An unticked type is
                ' skipped and bGoOn stays True for the next one.
                bGoOn = OnTranPeriod()
            End If
            '工程类型 B,00C 转为 clsComm.eProjectType 1/2
            If bGoOn AndAlso CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                bGoOn = OnTranProjectType()
            End If
            '工程代码信息 clsComm.eProject
            If bGoOn AndAlso CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                bGoOn = OnTranProject()
            End If
            If bGoOn AndAlso CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                bGoOn = OnTranAccount()
            End If
            '科目期间余额
            If bGoOn AndAlso CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                bGoOn = OnTranGLBal()
            End If
            '科目凭证 CW
            If bGoOn AndAlso CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                bGoOn = OnTranGLVoucher()
            End If
            If Not bGoOn Then Exit Function


        End If

        '写入相关信息
        mExportClass.OnExportOK()
        Return True

err_label:
        ' The error message is written to the log in the export path, and the function returns
        ' False.
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' True when the given file type is among the user's ticked types in mArrExportFileType. The
    ''' value goes through Val, as in xGetStepValues.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    ''' <summary>
    ''' Builds a year-specific table name in brackets. CurYear 2007 gives 2007 Mod 100 = 7,
    ''' formatted as 07, so 'za' becomes [za07], and 2010 gives [za10]. CurYear must already be set,
    ''' as OnMyTranProc does, before any query is built.
    ''' </summary>
    Private Function UF_TableName(ByVal s As String) As String
        UF_TableName = "[" & s & Microsoft.VisualBasic.Format((CurYear Mod 100), "00").ToString & "]"
    End Function

End Class
