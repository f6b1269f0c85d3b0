' Reads accounting sets from SQL Server databases, lists them in a tree, and exports the checked
' sets' periods, project types, projects, accounts, balances and vouchers to files through
' mExportClass. OnLoadTree fills the tree from one database or from a scan of the server, and
' stores each source row in its node's Tag. OnLoadTreeItem copies that row into vAcct and must
' call OnLoadYear before OnLoadPeriod, because the period query reuses the connection and year
' that OnLoadYear sets up. OnTranProc rebuilds the connection for each checked node before calling
' OnTranBatch. OnMyTranProc runs the export steps in a fixed order and ends at the first step that
' returns False.
Imports System.IO
Imports CommLib
Imports CommLib.clsComm
Imports SysProg.clsCommon
Imports CommLib.clsExportTran

Public Class frmLCTYSQL
    ''' <summary>
    ''' Every query in this form goes through mFormInfo.MyP8Client, so its ConnectionString and
    ''' CommandText must be set before each GetDataTable call.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm   '私有变量声明
    Dim m_sFile As String
    ''' <summary>
    ''' Row taken from a tree node's Tag. Both loader tables put the number at index 0, the name at
    ''' index 1, the display text at index 2 and the database at index 3.
    ''' </summary>
    Dim vAcct As DataRow

    ''' <summary>
    ''' Created in OnTranProc; the export steps call xStoped and xAddStep on it, so they need
    ''' OnTranProc to have run first.
    ''' </summary>
    Dim pAvi As clsProgress
    ''' <summary>
    ''' Starts from the shared values at construction; OnLoadPeriod overwrites CurYear, and
    ''' OnMyTranProc reloads all three before exporting.
    ''' </summary>
    Dim CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    ''' <summary>
    ''' Replaced with mArrExportInfo at the start of OnMyTranProc, which then tests it for the
    ''' financial export flag.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo
    Dim m_sConn As String   '连接字符串
    ''' <summary>
    ''' Set back to 0 in OnMyTranProc before the project type and project exports, and passed to
    ''' every xExport_ToFile call.
    ''' </summary>
    Dim iMaxProjectCount As Integer   '当前帐套内部部门、职员、客户、供应商、存货种类、存货档案、地区档案的最大数目
    Dim dict As Generic.Dictionary(Of String, Object)

    ''' <summary>
    ''' Filled from vAcct(0) for each checked node in OnTranProc.
    ''' </summary>
    Dim mZTNO As String    '立成总帐的帐套号
    ''' <summary>
    ''' Read from the current database in OnMyTranProc and passed to xExportDefineFile. If the read
    ''' fails, the value from an earlier set stays in place.
    ''' </summary>
    Dim strSeperator As String  '科目分割符

    Public Sub New()
        '此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

    End Sub

    '公用过程OnP8Start
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called first with Nothing, then again with mFormInfo once the collection
        ' type, export info and database type are filled in below.
        MyBase.OnP8Start(Nothing)

        ' Collection is by database, the only export info offered is the financial one, and the
        ' only database type offered is SQL Server.
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' No search results are offered; an empty list is returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList()
    End Function

    ''' <summary>
    ''' Returns the default False without doing anything.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    '重写过程OnLoadAcctFile   外部要求加载文件信息
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        ' Any runtime error shows its message, and the function then returns Nothing because no
        ' value was assigned.
        On Error GoTo ErrHand
        '如果文件名为空，则返回
        If sFile = "" Then Return Nothing
        '装载该文件中所有账套信息
        Return OnLoadDataFile(sFile)

ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' sFile is checked as a path and then passed as the database argument of the connection
    ''' string. The function returns Nothing if the file is missing or the table has no rows.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim mLoginDb As String

        If Not File.Exists(sFile) Then Exit Function
        '连接本年数据库
        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        ' Only the first column (zcmc) is used below; it becomes both ZtName and DispName.
        Dim mSql As String = "select zcmc,qyrq,zxtmc,zcm,zcrq from P_ZXTQY_ZT"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = mSql
        Dim sZt As New DataTable
        sZt = mFormInfo.MyP8Client.GetDataTable()

        Dim dtZX As New DataTable
        dtZX.TableName = "SQLData"
        dtZX.Columns.Add("ZtBh")
        dtZX.Columns.Add("ZtName")
        dtZX.Columns.Add("DispName")
        dtZX.Columns.Add("Database")
        ' The columns are added before this check, but on an empty result the table is dropped and
        ' Nothing is returned.
        If IsNothing(sZt) OrElse sZt.Rows.Count = 0 Then
            MsgBox("无新兴财务帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim rw As DataRow
        For i As Integer = 0 To sZt.Rows.Count - 1
            If clsComm.xFormat(sZt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                rw = dtZX.NewRow
                ' Numbering follows the source row index, not the count of rows kept. If row 2 of
                ' three has a blank first column, the kept rows are numbered 001 and 003.
                rw("ZtBh") = Format(i + 1, "000")
                rw("ZtName") = clsComm.xFormat(sZt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                rw("DispName") = clsComm.xFormat(sZt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                rw("Database") = sFile
                dtZX.Rows.Add(rw)
            End If
        Next
        Return dtZX
    End Function
    '重写过程OnLoadAcctMore   外部要求加载多帐套信息
    Private Function OnLoadAcctMore() As DataTable
        ' Errors jump to the message below and leave the return value as Nothing.
        On Error GoTo ErrHand
        Dim mLoginConn As String
        Dim i As Integer, j As Integer

        Dim arrData As Array
        Dim dt As DataTable = Nothing
        Dim dtAcct As New DataTable
        Dim arrAcctInfo As New ArrayList
        ' Sets the return value to Nothing, so every early Exit Function and the error path return
        ' Nothing.
        OnLoadAcctMore = dt

        '连接master
        mLoginConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = mLoginConn
        '查找所有立成帐套
        dt = CommLib.DBExpand.xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "10系统设置A", 0)(0)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MsgBox("无立成通用财务帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If

        dtAcct.TableName = "AcctData"
        dtAcct.Columns.Add("AcctNum")
        dtAcct.Columns.Add("AcctName")
        dtAcct.Columns.Add("DispName")
        dtAcct.Columns.Add("DBName")
        dtAcct.Columns.Add("sConn")

        Dim idx As Object
        Dim rw As DataRow
        For i = 0 To dt.Rows.Count - 1
            ' Any "]" in the database name is doubled so that the name stays inside its bracketed
            ' identifier. Each database is asked for its '单位名称' setting.
            Dim mSql As String = "select 系统设置内容 from [" & dt.Rows(i)(0).ToString().Replace("]", "]]") & "].dbo.[10系统设置]  where 系统设置名称='单位名称' order by 1"
            mFormInfo.MyP8Client.CommandText = mSql
            ' idx is a two-dimensional array indexed (column, row), so UBound(idx, 2) is the last
            ' row index and idx(0, j) is the setting value of row j.
            idx = CommLib.DBExpand.xSQL_GetRows(mFormInfo.MyP8Client, "")
            For j = 0 To UBound(idx, 2)
                rw = dtAcct.NewRow
                ' Numbering starts again at 1 for each database. Two databases with one row each
                ' both get AcctNum 1, which OnTranProc later copies into mZTNO.
                rw("AcctNum") = j + 1
                rw("AcctName") = idx(0, j)
                rw("DispName") = idx(0, j)
                rw("DBName") = dt.Rows(i)(0)
                ' Each row keeps its own connection string built for its database.
                rw("sConn") = CommLib.DBExpand.xGetConntionString(ConfigData, m_DataBaseType, dt.Rows(i)(0), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")

                dtAcct.Rows.Add(rw)
            Next j
        Next i
        If dtAcct Is Nothing Or dtAcct.Rows.Count = 0 Then
            MsgBox("无财务帐套！", MsgBoxStyle.Information, "")
            Exit Function
        Else
            Return dtAcct
        End If

ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    '调用公用过程OnLoadYear   年度有变化时
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Both arguments are ignored. Years are read from the set in vAcct(3), so vAcct must be
        ' set first; otherwise the error is caught and shown below.
        On Error GoTo ErrHand
        Dim iBegYear As Integer, iLastYear As Integer
        MyBase.OnLoadYear(0, 0)

        Dim Msql As String = ""
        '连接本年数据库
        m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        '查询前一年信息
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Takes the 4-character year prefix of 工作年月, sorted in ascending order. The first row
        ' becomes iLastYear and the last row becomes iBegYear.
        Msql = "SELECT distinct left([工作年月],4)     "
        Msql += "  FROM [11工作状态] "
        Msql += " order by 1"
        mFormInfo.MyP8Client.CommandText = Msql
        Dim FindTable As DataTable = mFormInfo.MyP8Client.GetDataTable()
        ' On an empty table both years stay 0, and the base still receives (0, 0).
        If IsNothing(FindTable) OrElse FindTable.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iLastYear = CInt(FindTable.Rows(0)(0))        '前一年
            iBegYear = CInt(FindTable.Rows(FindTable.Rows.Count - 1)(0))       '本年
        End If
        MyBase.OnLoadYear(iLastYear, iBegYear)


        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    '调用公用过程OnLoadPeriod   年度有变化时
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        ' Reuses the connection left open by OnLoadYear, so it must run after OnLoadYear.
        On Error GoTo ErrHand
        MyBase.OnLoadPeriod(Nothing)
        Dim i As Integer
        Dim mSql As String
        Dim tblPeriod As DataTable = Nothing
        Dim NewarrPeriod As New ArrayList

        CurYear = mFormInfo.iBegYear

        ' 工作年月 is read as a four-digit year followed by a two-character month. For example, a
        ' value ending in "-03" gives period "03" here, and that is the same form that
        ' OnTranAccount builds from CurYear and a two-digit period.
        mSql = "select distinct right(工作年月,2)"
        mSql += " from [11工作状态]"
        mSql += " where left(工作年月,4)=" & CurYear
        mSql += " order by 1"

        mFormInfo.MyP8Client.CommandText = mSql
        tblPeriod = mFormInfo.MyP8Client.GetDataTable()
        ' The global range is reset to 1–12 whatever months the query finds.
        iBegPeriod = 1
        iEndPeriod = 12

        ' If the query returns Nothing, this loop raises an error and the handler below catches
        ' it.
        For i = 0 To tblPeriod.Rows.Count - 1
            NewarrPeriod.Add(tblPeriod.Rows(i)(0))
        Next
        MyBase.OnLoadPeriod(NewarrPeriod)

        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    '重写过程OnLoadTree   加载文件树形结构
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        ' Picks the loader by collection style: eAcct reads one database. Otherwise, SQL Server
        ' scans the server from master, and any other database type reads the given file.
        On Error GoTo ErrHand

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim dt As DataTable = Nothing
        m_sFile = sFile

        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            dt = OnLoadAcctFile(sFile)
        Else
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
                dt = OnLoadAcctMore()
            Else
                dt = OnLoadDataFile(sFile)
            End If
        End If
        If dt Is Nothing Then Return

        Dim ndx As TreeNode
        For i As Integer = 0 To dt.Rows.Count - 1
            ' The node text is column 2 and the Tag is the whole row; OnLoadYear and OnTranProc
            ' depend on the row's index layout.
            ndx = TVItems.Nodes.Add(dt.Rows(i)(2))
            ndx.Tag = dt.Rows(i)

        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)

        Exit Sub
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    '重写过程OnLoadTreeItem   双击目录时加载帐套，年度，期间
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only nodes whose Tag is a DataRow load years and periods.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            '调用模板的帐套名称
            sCompanyName = vAcct(1)
        End If
    End Sub

    '重写公共过程OnTranProc  转换处理事件
    Public Overrides Function OnTranProc() As Boolean
        ' Returns False without exporting when input checks fail.
        If Not OnCheckInput() Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mProcess As New p8Form.clsProStep(Me)

        ' The bar is sized to the step count that clsProStep reports for this form.
        pAvi.xSetProgressStep(mProcess.OnGetSetp, 0)

        ' Only top-level nodes are examined; checked nodes are processed one after another against
        ' a shared client.
        For i As Integer = 0 To Me.TVItems.Nodes.Count - 1   'Item.IsRoot 集团帐套时
            If TVItems.Nodes(i).Checked Then
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)   'Nothing时，出错
                sCompanyName = vAcct(1)
                mZTNO = vAcct(0)
                ' m_sConn is rebuilt from the database of each checked node, as OnLoadYear does.
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()

    End Function
    ''' <summary>
    ''' Exports the set whose connection OnTranProc last assigned, using the year, period range and
    ''' selection held in the shared values.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim mSql As String
        Dim bc As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath      '临时文件目录
        iExportInfo = mArrExportInfo      '选择的导入信息

        mSql = "select 系统设置内容 from [10系统设置A] where 系统设置名称='科目分割号'"
        mFormInfo.MyP8Client.CommandText = mSql
        Dim ta1 As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(ta1) OrElse ta1.Rows.Count = 0 Then
            MsgBox("获取科目分割符失败!", MsgBoxStyle.Critical, "")
        Else
            strSeperator = ta1.Rows(0)(0)
        End If
        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1, so the 1–12 range that OnLoadPeriod sets
        ' gives 12. Returning Nothing here yields False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, strSeperator, 0L, 0L, "", "") Then Return Nothing


        pAvi.xAddStep()


        ' The steps run in a fixed order. Each runs only if its file type is selected, and a step
        ' that fails or is stopped ends the run with False before OnExportOK is reached.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            iMaxProjectCount = 0   '最大项目数目
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function '职员类型
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function '职员
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '会计科目
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function '科目函数余额
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function '凭证信息
        End If

        mExportClass.OnExportOK()
        bc = True

        Return bc
    End Function
    ''' <summary>
    ''' 检测是否可导出文件
    ''' </summary>
    ''' <param name="i"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        ' True when the numeric value of the file type is present in mArrExportFileType.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' 会计期间
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranPeriod() As Boolean
        Dim mSql As String = "", bc As Boolean = False
        ' Exports 12 monthly periods for CurYear. As in every step below, a failed export or a
        ' stop by the user returns False; otherwise the bar advances one step.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, Me.CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bc = True
        Return bc
    End Function
    '实现导出项目职员类型
    Private Function OnTranProjectType() As Boolean
        Dim mSql As String = "", bc As Boolean = False
        ' An empty query is passed here and in OnTranProject, unlike the account, balance and
        ' voucher steps, which build their own.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, mSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bc = True
        Return bc
    End Function
    '实现导出项目职员信息
    Private Function OnTranProject() As Boolean
        Dim mSql As String = "", bc As Boolean = False
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, mSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bc = True
        Return bc
    End Function
    '实现导出会计科目设置
    Private Function OnTranAccount() As Boolean
        Dim mSql As String = "", bc As Boolean = False

        ' Returns code, name, the first character of the code, a direction of -1 for '贷' and 1
        ' otherwise, and a constant 0.
        mSql = "SELECT 科目代码"
        mSql += ",科目名称"
        mSql += ",left(科目代码,1)"
        mSql += ",case when 科目性质='贷' then -1 else 1 end "
        mSql += ",0"
        mSql += " FROM [02明细科目]"
        ' Accounts come from the end period only. With EndPeriod = 3 the filter ends in "-03".
        mSql += " where 工作年月='" & CurYear & "-" & EndPeriod.ToString("00") & "'"
        mSql += " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, mSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bc = True
        Return bc
    End Function
    '实现导出科目函数余额
    Private Function OnTranGLBal() As Boolean
        Dim mSql As String = "", bc As Boolean = False

        ' When OnIsZZGLBal is true, every month of the year is exported with its opening balances
        ' and debit and credit movements, sorted by code and month. Otherwise only the opening
        ' balances of the BegPeriod month are exported.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            mSql = "select 科目代码,right(工作年月,2),本币期初余额,数量期初余额,本币借方发生,本币贷方发生,数量借方发生,数量贷方发生 "
            mSql += " from [02明细科目]"
            mSql += " where left(工作年月,4)='" & CurYear & "'"
            mSql += " Order By 1,2 "
        Else
            mSql = "SELECT 科目代码"
            mSql += ",本币期初余额"
            mSql += ",数量期初余额"
            mSql += " FROM [02明细科目]"
            mSql += " where 工作年月='" & CurYear & "-" & BegPeriod.ToString("00") & "'"
            mSql += " Order By 1 "
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bc = True
        Return bc
    End Function
    '实现导出凭证信息
    Private Function OnTranGLVoucher() As Boolean
        Dim mSql As String = "", bc As Boolean = False

        ' Unused output columns are filled with null, '' or 0, so the export still receives the
        ' column positions it expects.
        mSql = "SELECT null"
        mSql += ",凭证录入日期"
        mSql += ",right(工作年月,2)"
        mSql += ",''"
        mSql += ",凭证连续编号"
        mSql += ",0"
        mSql += ",科目代码"
        mSql += ",摘要"
        mSql += ",借方金额"
        mSql += ",贷方金额"
        mSql += ",借方数量"
        mSql += ",贷方数量"
        mSql += ",''"
        mSql += " FROM [04会计凭证A]"
        ' The range is compared as text. Zero padding keeps text order equal to month order: "-02"
        ' to "-11" includes "-09", which an unpadded "-9" would sort after.
        mSql += " where 工作年月 between '" & CurYear & "-" & BegPeriod.ToString("00") & "' and '" & CurYear & "-" & EndPeriod.ToString("00") & "'"
        ' Sorting by voucher number, then date, then entry order keeps each voucher's lines
        ' together and in sequence.
        mSql += " order by 凭证连续编号,凭证录入日期,分录顺序号"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, mSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bc = True
        Return bc
    End Function


End Class
