' Exports accounting data from a financial database into the platform's export files through
' mExportClass. The source is either one Access .mdb file or the databases listed from a SQL
' Server. OnLoadTree fills the tree with one node per account set, each tagged with a DataRow
' whose third column names the database; selecting a node rebuilds the connection string and
' reloads the available years and months. OnTranProc walks the checked leaf nodes, and for each
' one iniTranPar points the shared client at that database before calling OnTranBatch.
' OnMyTranProc writes the definition file and then the period, project type, project, account,
' balance and voucher files in that fixed order, leaving with False as soon as one export fails or
' progress reports stopped.
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports CommLib.clsFormExpand

Public Class frmHYAcc
    Inherits p8Form.frmP8Form

    '--------------用户界面和数据库结构需要修改的变量定义开始-----------------------------------------
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' DataRow tag of the account node last selected or processed; column 2 (ZtFile) holds the
    ''' database name, or for Access the full file path.
    ''' </summary>
    Dim vAcct As DataRow
#Region "系统相关公共变量定义"
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' Copied from the global year and period values when the form is created and again at the
    ''' start of OnMyTranProc; the export queries read these fields, not the globals. OnLoadPeriod
    ''' also overwrites CurYear with the form's begin year.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Picks Access syntax (iif) or SQL Server syntax (case when) in the account and voucher
    ''' queries; set to Access in OnP8Start and to the form's chosen type in OnLoadTree.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and then passed to the project, account, voucher and
    ''' single-query balance exports, so its value there depends on whether the project type step
    ''' ran first in the same run.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection string of the current account set; OnLoadYear and OnLoadPeriod re-apply it to the
    ''' shared client before each query because other methods change the client's connection.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' Holds the list returned by xSQL_FindDB; only its first element's rows are read.
    ''' </summary>
    Dim SvAcct As New ArrayList
    '与服务器关联的数据库应用部分***************************************************************************
    Dim mServer, mUID, mPWD As String
    '---------------------------------------------------------------------------------

#End Region

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start is called once with Nothing and again at the end with the filled settings
        ' object.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        ' Only Access and SQL Server are offered as sources; the Access default below is replaced
        ' by the form's choice when the tree loads.
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access, CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "数据文件 (*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list, so this form contributes no search results.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim result As New ArrayList
        Return result
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Return False
L0:
    End Function

    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        OnLoadAcctFile = Nothing
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' 从数据库中加载帐套信息
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        ' A missing file leaves the function with its default result Nothing, which OnLoadTree
        ' treats as nothing to show.
        If Not System.IO.File.Exists(sFile) Then
            Exit Function
        End If
        Dim mAcctData As New DataTable
        mAcctData.TableName = "AcctData"

        mAcctData.Columns.Add("ZtBh")
        mAcctData.Columns.Add("ZtName")
        mAcctData.Columns.Add("ZtFile")

        If System.IO.File.Exists(sFile) Then
            Dim myr As DataRow = mAcctData.NewRow
            ' An Access source is a single account set, so its number is fixed at 1; ZtFile keeps
            ' the full path, which later becomes mDBName in the connection string.
            myr("ZtBh") = 1
            myr("ZtName") = xGetFileNameWOExt(sFile)
            myr("ZtFile") = sFile
            mAcctData.Rows.Add(myr)

        End If
        Return mAcctData
    End Function
    Public Function OnLoadAcctMore() As DataTable
        Try
            Dim myConn As String
            If bolConWithServer Then
                ' The listing query runs against the master database; the server-name form or the
                ' IP, instance and port form of the connection string is chosen by
                ' bolConWithServer.
                myConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                myConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = myConn
            SvAcct = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "ZWZDMX", 0)
            Dim iRowCount As Integer
            ' SvAcct is late bound, so its first element must expose Rows or this line throws and
            ' the catch below shows the error.
            iRowCount = SvAcct(0).Rows.Count

            Dim mAcctData As New DataTable
            mAcctData.TableName = "AcctData"
            mAcctData.Columns.Add("ZtBh")
            mAcctData.Columns.Add("ZtName")
            mAcctData.Columns.Add("ZtFile")

            If iRowCount > 0 Then
                Dim I As Integer
                For I = 0 To iRowCount - 1
                    ' Blank names are skipped; each kept value serves as both the display name and
                    ' the database name, and every row gets number 1.
                    If SvAcct(0).Rows(I)(0) <> "" Then
                        Dim myr As DataRow = mAcctData.NewRow
                        myr("ZtBh") = 1
                        myr("ZtName") = SvAcct(0).Rows(I)(0)
                        myr("ZtFile") = SvAcct(0).Rows(I)(0)
                        mAcctData.Rows.Add(myr)
                    End If
                Next
            Else
                ' With no rows the message is shown and an empty table with the three columns is
                ' still returned.
                MsgBox("无恒远财务软件帐套信息!", MsgBoxStyle.Critical, "")
            End If

            Return mAcctData
        Catch ex As Exception
            ' After an exception the function returns Nothing, which OnLoadTree checks before
            ' building nodes.
            MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        End Try
    End Function

    ''' <summary>
    ''' Clears the year range through the base, then reads the lowest and highest year in ZWZDMX and
    ''' passes them on; the result stays False when an exception is caught.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Call MyBase.OnLoadYear(0, 0)
        Try
            Dim sSQL As String = ""
            sSQL = "Select min(year),max(year) "
            sSQL += " from ZWZDMX "
            sSQL += " order by 1"
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSQL
            Dim mData As DataTable = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(mData) OrElse mData.Rows.Count = 0 Then
                '当年度丢失时，特殊处理

                MsgBox("无恒远财务软件可用年度信息!", MsgBoxStyle.Critical, "")
            Else
                ' The first column is the minimum year and the second the maximum, e.g. data for
                ' 2019 through 2021 gives 2019 and 2021.
                iStartYear = mData.Rows(0)(0)
                iEndYear = mData.Rows(0)(1)
            End If
            Call MyBase.OnLoadYear(iStartYear, iEndYear)
            Return True
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        End Try
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Try
            Call MyBase.OnLoadPeriod(Nothing)
            Dim sSQL As String
            Dim mData As DataTable = Nothing
            Dim arrResult As New ArrayList
            ' Months are listed for the form's begin year, and CurYear keeps that value for later
            ' queries.
            CurYear = mFormInfo.iBegYear
            sSQL = "Select distinct month "
            sSQL += " from ZWZDMX "
            sSQL += " where year=" & CurYear
            sSQL += " order by 1 "
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sSQL
            mData = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(mData) OrElse mData.Rows.Count = 0 Then
                '当年度丢失时，特殊处理

                MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Else
                Dim i As Integer
                For i = 0 To mData.Rows.Count - 1
                    ' Each distinct month number becomes one period entry, in ascending order,
                    ' e.g. months 1, 2 and 5 give a list of three.
                    arrResult.Add(mData.Rows(i)(0))
                Next
            End If
            Call MyBase.OnLoadPeriod(arrResult)
            Return True
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        End Try
    End Function

    '放于树中数据结构中的数据在该函数中进行读取操作

    Public Overrides Sub OnLoadTree(ByVal sFile)
        ' Rebuilds the tree from scratch: Access reads the chosen file and an empty path shows
        ' nothing, while any other type lists databases from the server.
        Try
            m_DataBaseType = mFormInfo.eDataBaseType
            TVItems.Nodes.Clear()
            Dim mAcctData As DataTable = Nothing
            m_sFile = sFile
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                If sFile = "" Then
                    Exit Sub
                End If
                If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
                    mAcctData = Me.OnLoadDataFile(sFile)
                Else
                    mAcctData = Me.OnLoadDataFile(sFile)
                End If
            Else
                mAcctData = Me.OnLoadAcctMore()
            End If

            Dim i As Integer
            If IsNothing(mAcctData) Then Exit Sub
            ' Each row's connection string is built in turn, so after the loop m_sConn and the
            ' client point at the last row's database until a node is selected.
            For i = 0 To mAcctData.Rows.Count - 1
                mDBName = mAcctData.Rows(i)(2)
                If bolConWithServer Then
                    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                ' The node shows ZtName and carries the whole row in Tag, which OnLoadTreeItem and
                ' GetNode rely on.
                Dim mItem As TreeNode = TVItems.Nodes.Add(mAcctData.Rows(i)(1))
                mItem.Tag = mAcctData.Rows(i)
            Next

            Me.TVItems.ExpandAll()
            Call Me.OnSelectFristAcct(Me.TVItems)

        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        End Try
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only nodes tagged with a DataRow load data; a node whose Tag is Nothing would throw
        ' here.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag

            mDBName = vAcct(2)
            ' The company name is the trimmed text after the first bar, e.g. "01 | Alpha Ltd"
            ' gives "Alpha Ltd"; text without a bar is used whole.
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Years must load before periods, since OnLoadPeriod reads the begin year the year
            ' load leaves in mFormInfo.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub
    '此函数用于串行处理方式，将result中的记录往下传递
    Private Function GetNode(ByVal e) As Boolean
        ' The parameter is untyped and late bound, so it accepts the TreeView for the first call
        ' and TreeNodes in the recursion.
        Dim result As Boolean
        For Each tn As TreeNode In e.Nodes
            ' A node is processed only when it is checked, has no children and carries a DataRow;
            ' every other node is searched recursively, so checked leaves at any depth are
            ' reached.
            If tn.Checked AndAlso tn.Nodes.Count() = 0 AndAlso tn.Tag.GetType Is GetType(DataRow) Then
                '该处需要给专用转换程序的参数进行初始化操作
                result = True
                iniTranPar(tn)
            Else
                ' The nested call's result is dropped, so the returned flag covers only e's own
                ' children.
                GetNode(tn)
            End If
        Next
        Return result
    End Function
    '此函数中对转换程序中所有的全局变量赋初始值

    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        ' Repeats the node setup from OnLoadTreeItem but without reloading years and periods, so
        ' each checked account set exports with the year and period range already chosen.
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' The connection and company name must be set before this call, because the export queries
        ' run on the shared client and the name is shared state.
        OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        ' Failed input checks end the run with False before any progress bar is created.
        If Not OnCheckInput() Then Exit Function
        '此处设置工具条中的进度条
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vProStep As New p8Form.clsProStep(Me)
        ' The step total comes from clsProStep before the tree walk, so each export step's
        ' xAddStep advances against that total.
        pAvi.xSetProgressStep(vProStep.OnGetSetp, 0)
        GetNode(TVItems)
        ' OnTranBatchOK runs once after all checked account sets are handled.
        OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolOldStyle As Boolean = False

        ' The export queries read these fields, so they are refreshed from the globals for each
        ' account set.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolOldStyle = False '当前版本使用新导入导出
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3; a failure
        ' here skips every data export and returns False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") Then GoTo lbl_Exit1
        pAvi.xAddStep()

        '以下是需要导出的内容开始

        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then

            ' Each file type is exported only when the user selected it, and the order matters
            ' because OnTranProjectType resets iMaxProjectCount, which the later exports use.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then   '导出期间文件
                If Not OnTranPeriod() Then GoTo lbl_Exit1
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then  '导出项目分类文件
                If Not OnTranProjectType() Then GoTo lbl_Exit1
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then      '导出项目文件
                If Not OnTranProject() Then GoTo lbl_Exit1
            End If


            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then         '导出科目文件
                If Not OnTranAccount() Then GoTo lbl_Exit1
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then           '导出科目金额文件
                If Not OnTranGLBal() Then GoTo lbl_Exit1
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then GoTo lbl_Exit1                    '导出记账凭证
            End If

        End If

        mExportClass.OnExportOK()
        Return True
lbl_Exit1:

    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        ' Writes twelve monthly periods for CurYear; there is no SQL here, the class builds them
        ' itself.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True

    End Function


    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        ' With an empty SQL string the export class supplies the content; the project count
        ' restarts at 0 for this account set.
        iMaxProjectCount = 0
        sSQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True

    End Function
    '项目管理
    Private Function OnTranProject() As Boolean

        Dim sSQL As String = ""
        OnTranProject = False
        sSQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    '--------------------科目-------------------------
    Private Function OnTranAccount() As Boolean
        ' Exports the account chart for CurYear from zwkm as one query.
        Dim sSQL As String = ""
        Dim tmpYear As String = ""
        OnTranAccount = False
        ' Columns are: full code, name, first character of the code as category, balance
        ' direction, a 0 placeholder, parent code, level and a leaf flag.
        sSQL = "select a.bm_all,"
        sSQL += " a.na_one,"
        sSQL += " left(a.bm_all,1),"
        ' The direction is -1 when the RMB opening balances for the account in ZWJEZZ sum below
        ' zero and 1 otherwise, e.g. a sum of -500 gives -1 and 300 gives 1.
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            '借贷方向为1表示借方，-1表示贷方
            sSQL += " iif((select sum(ncye) from ZWJEZZ where a.bm_all=bm_all and a.year=year and jldw_fh='RMB')<0,-1,1),"
            '如果为上下级则其所有下级科目[借贷方]必须一致，其上级科目不需设置，固在导入是将其设置为0
            sSQL += " 0,"
            ' A parent code of '无' is written as an empty string.
            sSQL += " iif(a.bm_fat='无','',a.bm_fat),"
            sSQL += " a.bm_gra,"
            ' The leaf flag is 0 when some account of the year names this code as its parent and 1
            ' when none does; the Access branch compares with CurYear, the same value as a.year
            ' under the WHERE clause.
            sSQL += " iif((select count(1) from zwkm where year=" & CurYear & " and a.bm_all=bm_fat)>0,0,1) "
        Else
            sSQL += " case when (select sum(ncye) from ZWJEZZ where a.bm_all=bm_all and a.year=year and jldw_fh='RMB')<0 then -1 else 1 end ,"
            '如果为上下级则其所有下级科目[借贷方]必须一致，其上级科目不需设置，固在导入是将其设置为0
            sSQL += " 0,"
            sSQL += " case when bm_fat='无' then '' else bm_fat end,"
            sSQL += " a.bm_gra,"
            sSQL += " case when (select count(1) from zwkm where year=a.year and a.bm_all=bm_fat)>0 then 0 else 1 end "
        End If
        sSQL += " from zwkm a "
        sSQL += " where a.year=" & CurYear
        sSQL += " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    '-----------------------科目金额-----------------
    Private Function OnTranGLBal() As Boolean
        ' Exports RMB balances from ZWJEZZ, either one query per period or a single opening
        ' balance query, depending on OnIsZZGLBal.
        Dim sSQL As String = ""
        OnTranGLBal = False
        If OnIsZZGLBal(mFormInfo) Then
            Dim I, J As Integer
            ' One query per period writes code, period, opening balance, 0, the period's debit and
            ' credit, and two zeros.
            For I = BegPeriod To EndPeriod
                sSQL = "select bm_all,"
                sSQL += I & ","
                sSQL += " abs("
                sSQL += " ncye"
                ' The period's opening balance is ncye plus debits less credits of every earlier
                ' month, e.g. period 3 gives ncye+m01j-m01d+m02j-m02d; Format pads to two digits,
                ' so month 7 becomes m07.
                For J = 1 To I - 1
                    sSQL += "+m" & Format(J, "00") & "j-m" & Format(J, "00") & "d"
                Next
                sSQL += " ),"
                sSQL += " 0,"
                sSQL += " m" & Format(I, "00") & "j,"
                sSQL += " m" & Format(I, "00") & "d,"
                sSQL += " 0,"
                sSQL += " 0 "
                sSQL += " from ZWJEZZ a "
                sSQL += " where a.year = " & CurYear
                sSQL += " and jldw_fh='RMB'"
                sSQL += " order by 1"
                ' The flag is False only for the first period, so only that call is told it starts
                ' the file; each later period passes True.
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, I > BegPeriod, 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' In the single-query form only the opening balance at BegPeriod is written, and abs
            ' drops its sign.
            If BegPeriod = 1 Then
                sSQL = "select bm_all,"
                sSQL += " abs(ncye),"
                sSQL += " 0 from ZWJEZZ a "
                sSQL += " where a.year = " & CurYear
                sSQL += " and jldw_fh='RMB'"
                sSQL += " order by 1"
            Else
                sSQL = "select bm_all,"
                sSQL += " abs("
                sSQL += " ncye"
                Dim I As Integer
                ' For BegPeriod 4 the sum adds months 01 to 03, the same running total as the
                ' per-period form.
                For I = 1 To BegPeriod - 1
                    sSQL += "+m" & Format(I, "00") & "j-m" & Format(I, "00") & "d"
                Next
                sSQL += "),"
                sSQL += " 0 from ZWJEZZ a "
                sSQL += " where a.year = " & CurYear
                sSQL += " and jldw_fh='RMB'"
                sSQL += " order by 1"
            End If

            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    '---------------------------------
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        ' Columns are: an empty first field, voucher date, month, voucher type name, voucher
        ' number, b.no_fdj, account code, summary, debit, credit, two zero quantities and the
        ' maker.
        sSQL = "Select '',"
        sSQL += " b.pzdate,"
        sSQL += " a.month,"
        sSQL += " c.name_pz, "
        sSQL += " a.count_pz,"
        sSQL += " b.no_fdj,"
        sSQL += " a.bm_all,"
        sSQL += " a.summ_pz,"
        ' direc_jf of 1 puts the amount in debit and -1 in credit; any other value leaves both at
        ' 0.
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sSQL += " iif(a.direc_jf=1,a.numbers_fs,0),"
            sSQL += " iif(a.direc_jf=-1,a.numbers_fs,0),"
        Else
            sSQL += " case when a.direc_jf= 1 then numbers_fs else 0 end,"
            sSQL += " case when a.direc_jf=-1 then numbers_fs else 0 end,"
        End If
        sSQL += " 0 as jfsl,"
        sSQL += " 0 as dfsl,"
        sSQL += " b.make_pz "
        ' The first join is wrapped in parentheses because Access SQL needs each extra join
        ' nested; header and type name come from left joins, so lines without them still export
        ' with nulls.
        sSQL += " from (ZWZDMX a "
        sSQL += " left join ZWZDMK b "
        sSQL += " on a.year=b.year "
        sSQL += " and a.month=b.month "
        sSQL += " and a.date=b.date "
        sSQL += " and a.type_pz=b.type_pz "
        sSQL += " and a.count_pz=b.count_pz) "
        sSQL += " left join ZWPZLX c on a.type_pz=c.type_pz "
        sSQL += " where a.year=" & CurYear
        ' Lines are limited to the year and the inclusive period range, e.g. 3 to 5 takes months
        ' 3, 4 and 5.
        sSQL += " and a.month between " & BegPeriod & " and " & EndPeriod
        ' Sorted by month, then voucher type name, voucher number and date.
        sSQL += " order by 3,4,5,2"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' True when the user's selected export file types contain this type, compared through the
        ' numeric value Val gives for the enum.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
