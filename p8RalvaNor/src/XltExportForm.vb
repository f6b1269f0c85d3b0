''' <summary>
''' Exports accounting data kept as yearly and monthly .dbf tables in one folder into export files,
''' using a shared export class. OnP8Start sets the base form up for a local folder. OnLoadTree
''' turns that folder into a single tree node whose Tag is a DataRow, and selecting the node builds
''' the connection string, then loads years and periods. OnTranProc creates the progress object
''' pAvi, then GetNode finds the checked nodes and iniTranPar reconnects each one before calling the
''' base batch transfer. OnMyTranProc writes the definition file and then each selected export type
''' in a fixed order, relying on vAcct, m_sConn, CurYear, BegPeriod, EndPeriod and pAvi having been
''' set by those earlier steps.
''' </summary>
Public Class XltExportForm
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""

    ''' <summary>
    ''' Row of the selected account table: index 1 is the node text and index 2 is the folder path
    ''' that becomes mDBName and the directory scanned for year files.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc and also handed to mFormInfo.TranPgr; every export step below reads
    ''' its stop flag and advances its step count.
    ''' </summary>
    Private pAvi As CommLib.clsProgress
    Dim lPeriodCount, lDays As Integer

    Private CurYear As Integer = iCurYear              '当前年度
    Private BegPeriod As Integer = iBegPeriod          '本次导出开始月份
    ''' <summary>
    ''' Reset to 12 by OnLoadPeriod for display, then reloaded from iEndPeriod when OnMyTranProc
    ''' starts.
    ''' </summary>
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_FoxProv
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' OnTranProjectType resets this to 0, and the project, account, balance and voucher exports
    ''' then pass it on to xExport_ToFile.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private mDBName As String = ""
    ''' <summary>
    ''' Built from either the server fields in mFormInfo or the text boxes, and copied into
    ''' MyP8Client before any load or export.
    ''' </summary>
    Private m_sConn As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started once with Nothing and then again at the end, only after the source
        ' type, export info, database type and file filter have been filled in.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_FoxProv}
        '小灵通帐套文件为文件目录
        mFormInfo.DataUsePath = True
        ' Only .dbf files are offered, but because DataUsePath is set the value that reaches
        ' OnLoadTree is the folder itself.
        mFormInfo.DataFile = "*.dbf"
        mFormInfo.DataFileCaption = "小灵通数据文件 (*.dbf)"
        MyBase.OnP8Start(mFormInfo)    '加载初使化信息
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        ' The list is empty, so a search finds no accounts and the folder must be chosen by hand.
        Return New ArrayList
    End Function


    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean     '自动查找帐套文件
        On Error GoTo Err

Err:
    End Function

    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo Err
        ' Returning Nothing means the eAcct branch of OnLoadTree adds no nodes.
        Return Nothing
Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim iTable As DataTable = Nothing
        Dim iRow As DataRow, i As Integer
        ' A missing folder returns Nothing, so the tree stays empty.
        If IO.Directory.Exists(sFile) = False Then
            Exit Function
        End If

        ' The table has exactly one row for the folder: ZtBh 1, ZtName the name from
        ' xGetFileNameWOExt, ZtFile the full path that later becomes vAcct(2).
        iTable = New DataTable
        iTable.TableName = "AcctData"
        iTable.Columns.Add("ZtBh")
        iTable.Columns.Add("ZtName")
        iTable.Columns.Add("ZtFile")
        If IO.Directory.Exists(sFile) Then
            iRow = iTable.NewRow
            iRow("ZtBh") = 1
            iRow("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            iRow("ZtFile") = sFile
            iTable.Rows.Add(iRow)
        End If

        Return iTable
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean     '加载xls年度
        ' Clears the base year range first, so a failure below leaves it at 0 to 0.
        MyBase.OnLoadYear(0, 0)

        On Error GoTo Err
        Dim dt, dr As DataRow
        Dim iAcct As DataTable
        Dim mYearTable As New DataTable
        Dim iFilename As String, mPath As String
        Dim mCount, iYear, iBegYear, iLastYear, j As Integer
        Dim arr As String()
        Dim sTmp As String

        mYearTable.TableName = "YearData"
        mYearTable.Columns.Add("Year")
        ' vAcct must already be set by OnLoadTreeItem, or this read fails and the error handler
        ' shows the message.
        mPath = vAcct(2)
        ' Matches any four characters followed by aakm, e.g. 2020aakm.dbf; Dir() on the next call
        ' returns the following match and "" when none remain.
        iFilename = Dir(mPath & "\????aakm.dbf")
        mCount = 0
        Do While iFilename <> ""
            With iFilename
                If IO.File.Exists(String.Concat(mPath, "\", iFilename)) Then
                    dr = mYearTable.NewRow
                    ' The first four characters are read as a year: 2020aakm.dbf gives
                    ' "2020-01-01" and so 2020. A prefix that is not a year makes CDate fail and
                    ' jumps to Err.
                    dr("Year") = Year(CDate(String.Concat(Mid(iFilename, 1, 4), "-01-01")))
                    mYearTable.Rows.Add(dr)
                End If

                iFilename = Dir()
                mCount = mCount + 1
            End With
        Loop
        If IsNothing(mYearTable) = True OrElse mYearTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        ' The first and last rows follow the order in which Dir returned the files, because the
        ' rows are never sorted.
        iBegYear = mYearTable.Rows(0)(0)
        iLastYear = mYearTable.Rows(mYearTable.Rows.Count - 1)(0)

        MyBase.OnLoadYear(iBegYear, iLastYear)
        Return True
Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean    '加载会计期间
        Dim iArr As ArrayList
        Dim iBegYear, iEndYear, i As Integer

        On Error GoTo Err
        MyBase.OnLoadPeriod(Nothing)

        iArr = New ArrayList
        ' Periods 1 to 12 are always offered whatever arrPeriod holds, and the class fields are
        ' overwritten to match.
        iBegYear = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12

        For i = BegPeriod To EndPeriod
            iArr.Add(i)
        Next

        MyBase.OnLoadPeriod(iArr)
        Return True
Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)       '加载树
        On Error GoTo Err
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        Dim iTable As DataTable = Nothing
        ' Kept so a later reload can use the same folder; each table row becomes one top-level
        ' node whose Tag is the row.
        m_sFile = sFile
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            iTable = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            iTable = OnLoadDataFile(sFile)
        End If
        If iTable Is Nothing = False Then
            Dim TVNode As TreeNode
            For i As Integer = 0 To iTable.Rows.Count - 1
                TVNode = TVItems.Nodes.Add(iTable.Rows(i)(1))
                TVNode.Tag = iTable.Rows(i)
            Next
            TVItems.ExpandAll()
            ' Selecting the first node lets the base raise OnLoadTreeItem, which loads years and
            ' periods for it.
            OnSelectFristAcct(TVItems)
        End If

        Exit Sub
Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)    '加载树节点
        ' Only nodes tagged with a DataRow are accounts; any other Tag is ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            '加载帐套
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            If bolConWithServer = True Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Years must load before periods, because both need vAcct and the connection string
            ' set just above.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub
    ''' <summary>
    ''' Walks the tree recursively: a checked leaf tagged with a DataRow is exported through
    ''' iniTranPar, and every other node is searched for children. The parameter is Object so that
    ''' both the TreeView and its TreeNodes can be passed.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim iNode As TreeNode

        For Each iNode In e.Nodes
            If iNode.Checked = True AndAlso iNode.Nodes.Count = 0 AndAlso iNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                '加载帐套
                iniTranPar(iNode)
            Else
                GetNode(iNode)
            End If
        Next
    End Function

    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            ' Keeps only the text after the first "|", e.g. "01 | Shop" gives "Shop"; text without
            ' "|" is used whole.
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Each checked account runs its own batch with its own connection, so several folders can
        ' be exported in one pass.
        MyBase.OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean        '处理导入导出
        If OnCheckInput() = False Then Exit Function

        Dim myType As SysProg.IProgress
        ' The double bar progress is given its total step count from clsProStep before the tree
        ' walk starts.
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iDoubleBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim iStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(iStep.OnGetSetp, 0)

        ' 开始导入
        GetNode(Me.TVItems)
        ' Called once, after all checked nodes have been processed.
        MyBase.OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bol As Boolean = False

        ' 导出定义文件
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bol = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0L, 0L, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' 开始导出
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
        Return True
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim iSql As String = "", i As Integer

        OnTranPeriod = False
        iSql = ""

        ' An empty query is passed here; a stop requested during the export makes this return
        ' False and ends the run.
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, iSql, pAvi, False, 1L, "") = False Then Exit Function
        '判断是否已停止导出
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim iSql As String = "", i As Integer

        OnTranProjectType = False
        iMaxProjectCount = 0
        iSql = ""

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, iSql, pAvi, False, 1L, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function


    Private Function OnTranProject() As Boolean
        Dim iSql As String = "", i As Integer

        OnTranProject = False
        iSql = ""

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, iSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim iSql As String = ""

        OnTranAccount = False
        ' Reads the yearly table, e.g. "2020aakm". Only rows with a non-empty jz are taken. jd 'J'
        ' maps to 1 and any other value to -1, and no account carries projects.
        iSql = "select jfkm,kmmc,left(jfkm,1),iif(jd='J',1,-1),0 from " & CurYear & "aakm where jz<>'' order by 1"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, iSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim iSql As String = ""
        Dim i As Integer

        OnTranGLBal = False


        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                iSql = " "

                ' The boolean argument is False for the first period and True for every later one,
                ' with a blank query each time; the step counter advances once after the loop, not
                ' once per period.
                If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, iSql, pAvi, i > BegPeriod, 1L, "") = False Then Exit Function
                If pAvi.xStoped = True Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Otherwise balances come from the yearly table alone, taking ycye and ycsl for every
            ' account with no filter.
            iSql = "select jfkm,ycye,ycsl from " & CurYear & "aakm order by 1"
            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, iSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim iSql As String = ""
        Dim i As Integer

        OnTranGLVoucher = False

        For i = BegPeriod To EndPeriod
            If iSql <> "" Then
                iSql = iSql & " union all"
            End If
            ' One monthly table per period, with the period number written as a literal column.
            ' For CurYear 2020 and periods 1 to 2 this reads from 202001aapz union all 202002aapz.
            iSql = iSql + " select '',rq," & i & ",'',bh,fj,jfkm,zy,jfje,dfje,jfsl,dfsl,'' from " & CurYear & i.ToString("00") & "aapz "
        Next
        ' Rows are sorted by period, the empty fourth column, bh, and then rq.
        iSql = iSql & " order by 3,4,5,2"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, iSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    '判断是否包含导出文件类型
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' The enum's numeric value is looked up in the shared list of chosen export file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
