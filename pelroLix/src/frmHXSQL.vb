' Lists the account sets found on a SQL Server, lets the user pick years and periods for one of
' them, and exports the checked sets' ledger data through mExportClass. OnLoadTree fills the tree
' from OnLoadAcctFile, OnLoadAcctMore or OnLoadDataFile, and stores each set's DataRow in its node
' Tag. Selecting a node sets vAcct and reloads the years and periods. OnTranProc creates the
' progress object pAvi. Then, for each checked node, it points mFormInfo.MyP8Client at that set's
' database before calling OnTranBatch. OnMyTranProc writes the main file and then runs the
' selected export steps in a fixed order; each step reads through the shared client connection,
' and the first failure ends the chain.
Imports System.Data.SqlClient
Public Class frmHXSQL
    Inherits p8Form.frmP8Form

#Region "系统类"


    ''' <summary>
    ''' Shared form settings. Its MyP8Client carries the single connection that every query in this
    ''' form runs on, so a method that changes its connection string changes it for every later
    ''' step.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm() '本函数的共用类
    ''' <summary>
    ''' 数据文件
    ''' </summary>
    ''' <remarks></remarks>
    Private m_sFile As String
    ''' <summary>
    ''' 当前帐套
    ''' </summary>
    ''' <remarks></remarks>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created only in OnTranProc. OnMyTranProc and every export step call it, so they need
    ''' OnTranProc to have run first.
    ''' </summary>
    Private pAvi As CommLib.clsProgress 'SysProg.IProgress
    ''' <summary>
    ''' 当前年
    ''' </summary>
    ''' <remarks></remarks>
    Private CurYear As Integer = iCurYear
    ''' <summary>
    ''' 起始期间
    ''' </summary>
    ''' <remarks></remarks>
    Private BegPeriod As Integer = iBegPeriod
    ''' <summary>
    ''' 结束期间
    ''' </summary>
    ''' <remarks></remarks>
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' 数据库类型
    ''' </summary>
    ''' <remarks></remarks>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    ''' <summary>
    ''' 要导出的数据信息
    ''' </summary>
    ''' <remarks></remarks>
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' 连接串
    ''' </summary>
    ''' <remarks></remarks>
    Private m_sConn As String
    ''' <summary>
    ''' Wrapped around literals in the built SQL, so the text E becomes 'E' in the query.
    ''' </summary>
    Private Const gcTextChar As String = "'" 'SQL 文本引号

#End Region

    '初始化
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start-up runs once with no settings, then again after mFormInfo has been filled
        ' in below.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.AccountFormat_MultiYearPeriod '帐套文件
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin} '主文件
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_SQLServer} 'Access数据库
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns an empty list, so this form gives no search results.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        '查询函数
        Dim arr As New ArrayList
        Return arr
    End Function
    ''' <summary>
    ''' Always reports that no automatic search took place.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' 加载AFW帐套文件
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        ' An empty path returns Nothing without a message. Any error raised while loading shows
        ' its text and also returns Nothing.
        On Error GoTo LErr
        If sFile = "" Then
            Return Nothing
        End If
        Return OnLoadDataFile(sFile)
LErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing
    End Function

    ''' <summary>
    ''' 加载财务帐套文件
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable

        ' Returns Nothing when the file is missing or no user rows come back. Otherwise it returns
        ' one row per user whose number is not blank, and every row points at the same file.
        OnLoadDataFile = Nothing

        '判断文件的存在性
        Dim mConn As String = ""

        Dim dt As DataTable = Nothing
        Dim Acct As New DataTable

        If IO.File.Exists(sFile) = False Then
            Exit Function
        End If

        '定义连接串
        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        ' The connection string built above uses sFile as the database argument, together with the
        ' server, user and password typed on the form.
        Dim sSql As String = "select UI_NO ,UI_CNAME from pub_t_userInfo"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim dt1 As New DataTable
        dt1 = mFormInfo.MyP8Client.GetDataTable

        Dim row As DataRow
        Acct.TableName = "SQLData"
        Acct.Columns.Add("ZtBh")
        Acct.Columns.Add("ZtName")
        Acct.Columns.Add("DispName")
        Acct.Columns.Add("Database")

        If IsNothing(dt1) OrElse dt1.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无杭新财务帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        '循环打开每一个帐套
        For i As Integer = 0 To dt1.Rows.Count - 1
            If Not CommLib.clsComm.xFormat(dt1.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) = "" Then
                row = Acct.NewRow
                ' The number comes from the source row position, so skipped blank rows leave gaps:
                ' if the second of three rows is blank, the kept rows get 001 and 003.
                row("ZtBh") = Format(i + 1, "000")
                row("ZtName") = CommLib.clsComm.xFormat(dt1.Rows(i).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                row("DispName") = CommLib.clsComm.xFormat(dt1.Rows(i).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                ' Column 3 is what later connection strings use, so every set loaded here connects
                ' to the same file.
                row("Database") = sFile
                Acct.Rows.Add(row)
            End If
        Next 'Next i
        Return Acct
    End Function

    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo LErr
        Dim vTable As DataTable = Nothing
        Dim Acct As New DataTable

        Dim aryList As New ArrayList
        Dim r As DataRow

        Dim Dbs, Num As Integer
        Dim sCaption As String
        Dim sSql As String
        ' This local vAcct hides the field of the same name, so building the list never changes
        ' the selected set.
        Dim vAcct As Object
        Dim dtAcct As DataTable

        OnLoadAcctMore = Nothing

        ' Connects to master and asks xSQL_FindDB for the databases that contain pub_t_userInfo.
        ' Element 0 of the result is the table whose column 0 holds those database names.
        Dim mConn As String = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = mConn
        dtAcct = CommLib.DBExpand.xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "pub_t_userInfo", 0)(0)

        If dtAcct Is Nothing OrElse dtAcct.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无财务帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Acct.TableName = "AcctData"
        Acct.Columns.Add("AcctNum")
        Acct.Columns.Add("AcctName")
        Acct.Columns.Add("DispName")
        Acct.Columns.Add("DBName")
        Acct.Columns.Add("sConn")

        '循环打开每一个帐套
        For Dbs = 0 To dtAcct.Rows.Count - 1

            ' The database name is bracketed so that names with spaces still parse, and the query
            ' reads that database's user list.
            sSql = "select UI_NO ,UI_CNAME from [" & dtAcct.Rows(Dbs).Item(0) & "].dbo.pub_t_userInfo  order by 1"
            mFormInfo.MyP8Client.CommandText = sSql
            vAcct = CommLib.DBExpand.xSQL_GetRows(mFormInfo.MyP8Client, "")

            ' The array is indexed (column, row), so UBound on dimension 2 gives the last row
            ' index.
            For Num = 0 To UBound(vAcct, 2)
                r = Acct.NewRow

                r("AcctNum") = vAcct(0, Num)
                r("AcctName") = Trim(vAcct(1, Num))
                r("DispName") = Trim(vAcct(1, Num))
                r("DBName") = dtAcct.Rows(Dbs).Item(0)
                ' Each row keeps its own connection string aimed at its database. OnLoadYear and
                ' OnTranProc, however, pass DBName from column 3 to the builder.
                r("sConn") = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, dtAcct.Rows(Dbs).Item(0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Acct.Rows.Add(r)
            Next

        Next 'Next Dbs

        If Acct Is Nothing Or Acct.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无杭新财务帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If

        Return Acct
' Any error shows its text and returns vTable, which is still Nothing.
LErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return vTable
    End Function

    ''' <summary>
    ''' 加载年度
    ''' </summary>
    ''' <param name="iStartYear"></param>
    ''' <param name="iEndYear"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iLastYear As Integer
        Dim iFirstYear As Integer
        On Error GoTo LErr
        MyBase.OnLoadYear(0, 0)
        Dim sSql As String = ""

        ' The connection target comes from column 3 of vAcct, so a set must be selected before
        ' this runs.
        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct.Item(3), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        '获取第一年
        sSql = "  SELECT DISTINCT YEAR(EVD_DATE) "
        sSql = sSql & " FROM fnc_t_evidence "
        sSql = sSql & "  WHERE [evd_id]<0 "
        sSql = sSql & "  order by 1"
        ' Years come only from rows with evd_id below zero, the same rows later used for opening
        ' balances. The years are sorted, so with 2019, 2020 and 2021 present the range passed on
        ' is 2019 to 2021.
        mFormInfo.MyP8Client.CommandText = sSql
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' When no such rows exist, the message is shown and both years stay 0, so the base
        ' receives 0 and 0.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iFirstYear = dt.Rows(0).Item(0)
            iLastYear = dt.Rows(dt.Rows.Count - 1).Item(0)
        End If

        MyBase.OnLoadYear(iFirstYear, iLastYear)
        Exit Function
LErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' 加载期间
    ''' </summary>
    ''' <param name="arrPeriod"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo LErr
        MyBase.OnLoadPeriod(Nothing)
        Dim dt As DataTable = Nothing
        Dim i As Integer

        Dim ar As New ArrayList
        '开始年度
        CurYear = mFormInfo.iBegYear

        ' These set the shared iBegPeriod and iEndPeriod, not this form's BegPeriod and EndPeriod
        ' fields; OnMyTranProc later copies the fields from them.
        iBegPeriod = 1
        iEndPeriod = 12
        ' With 1 and 12 the loop runs i from 0 to 11 and adds periods 1 through 12.
        For i = 0 To iEndPeriod - iBegPeriod
            ar.Add(iBegPeriod + i)
        Next 'Next i
        MyBase.OnLoadPeriod(ar)
        Exit Function
LErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' 加载帐套信息
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo LErr

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        '定义帐套数据集
        Dim dt As DataTable = Nothing
        ' ACCT_STYLE loads from the given path. Otherwise, a SQL Server type scans the server for
        ' every database holding the user table, and any other type reads the given file.
        m_sFile = sFile
        '检验文件是否存在
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.ACCT_STYLE Then
            dt = OnLoadAcctFile(sFile)
        Else
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
                dt = OnLoadAcctMore()
            Else
                dt = OnLoadDataFile(sFile)
            End If

        End If
        ' If the loader returns Nothing, the tree is left empty.
        If dt Is Nothing Then
            Exit Sub
        End If

        Dim iNode As TreeNode
        For i As Integer = 0 To dt.Rows.Count - 1
            ' The node text is column 2, the display name. The Tag keeps the whole row, which
            ' OnLoadTreeItem and OnTranProc read back.
            iNode = TVItems.Nodes.Add(dt.Rows(i).Item(2))

            iNode.Tag = dt.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
LErr:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim dr As DataRow '当前帐套
        ' Only a node tagged with a DataRow changes the selection. Years load before periods, and
        ' the company name comes from column 1.
        If e.Tag.GetType Is GetType(DataRow) Then
            dr = CType(e.Tag, DataRow)
            vAcct = dr
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            sCompanyName = vAcct.Item(1)
        End If
    End Sub

    Private dict As Dictionary(Of String, Object)

    ''' <summary>
    ''' Set from column 0 of the set being exported in OnTranProc.
    ''' </summary>
    Dim mZTNO As String

    ''' <summary>
    ''' 转入
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnTranProc() As Boolean
        ' If the input check fails, the function ends returning False and no progress object is
        ' created.
        If OnCheckInput() = False Then Exit Function

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        '进度步长
        Dim mPrgStep As p8Form.clsProStep = New p8Form.clsProStep(Me)
        ' The step count comes from clsProStep for this form. Each export step below advances the
        ' bar by one with xAddStep.
        pAvi.xSetProgressStep(mPrgStep.OnGetSetp(), 0)


        Dim i As Integer
        ' Each checked node is handled in turn. Its row becomes vAcct, and the shared client is
        ' pointed at that row's database before OnTranBatch is called.
        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then

                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", CType(TVItems.Nodes(i).Tag, DataRow))

                sCompanyName = vAcct.Item(1)
                '账套编号
                mZTNO = vAcct.Item(0)
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct.Item(3), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                OnTranBatch()
            End If
        Next 'Next
        ' OnTranBatchOK runs once after all nodes, and the result is True even when no node is
        ' checked.
        OnTranBatchOK()
        Return True
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bResult As Boolean = False
        ' Copies the shared year, periods, export path and export list into this form's fields, so
        ' each run uses their current values.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")

        '创建主文件
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "", 0L, 0L, "", "") Then Exit Function
        pAvi.xAddStep()
        ' The steps run only when the finance export is chosen, in this order: periods, dimension
        ' types, dimensions, accounts, balances, vouchers. Each is skipped unless its file type is
        ' selected, and the first failing step ends the run with False.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function ' 期间档，期初帐表数据根据分无法实现
            End If

            ' OnTranProjectType sets this to 3 too, the number of dimension columns E, D and C
            ' that the account, balance and voucher queries always carry.
            iMaxProjectCount = 3
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function '核算项目类别档
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function '核算项目建立档
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function '会计科目
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function '总帐帐表
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function '转入凭证数据
            End If
        End If

        ' Reached only when no step failed.
        mExportClass.OnExportOK()
        bResult = True

        Return bResult
    End Function

    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum value into a number, which is then looked up in the list of selected
        ' export file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        ' Exports twelve monthly periods for CurYear. A stop requested on the progress object
        ' returns False before the step is counted.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' 转入核算项目类型
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectType() As Boolean
        Dim bResult As Boolean = False
        Dim sSql As String = ""
        '固定'E'
        iMaxProjectCount = 3
        ' Each SELECT DISTINCT of a constant over fnc_t_accounts gives one row when the table has
        ' rows and none when it is empty. The result is therefore the three types E, D and C, or
        ' nothing at all.
        sSql = sSql & " SELECT distinct " & gcTextChar & "E" & gcTextChar
        sSql = sSql & "," & gcTextChar & "个人核算" & gcTextChar
        sSql = sSql & " FROM fnc_t_accounts"
        sSql = sSql & " union all"
        sSql = sSql & " SELECT distinct " & gcTextChar & "D" & gcTextChar
        sSql = sSql & "," & gcTextChar & "部门核算" & gcTextChar
        sSql = sSql & " FROM fnc_t_accounts"
        sSql = sSql & " union all"
        sSql = sSql & " SELECT distinct " & gcTextChar & "C" & gcTextChar
        sSql = sSql & "," & gcTextChar & "往来单位" & gcTextChar
        sSql = sSql & " FROM fnc_t_accounts"
        sSql = sSql & " ORDER BY 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bResult = True
        Return bResult
    End Function
    ''' <summary>
    ''' 核算项目
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private iMaxProjectCount As Integer

    Private Function OnTranProject() As Boolean
        Dim bResult As Boolean = False
        Dim sSql As String = ""

        sSql = ""
        ' Employees are listed as E, departments as D and suppliers as C, each with a code, a
        ' name, an empty column and two 1s.
        sSql = sSql & " SELECT " & gcTextChar & "E" & gcTextChar
        sSql = sSql & ", emp_code"
        sSql = sSql & ",emp_name"
        sSql = sSql & "," & gcTextChar & gcTextChar
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " FROM pnl_t_emp"
        sSql = sSql & " union all"
        sSql = sSql & " SELECT " & gcTextChar & "D" & gcTextChar
        sSql = sSql & ", dept_no"
        sSql = sSql & ",dept_name"
        sSql = sSql & "," & gcTextChar & gcTextChar
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " FROM fnc_t_code_dept"
        sSql = sSql & " union all"
        sSql = sSql & " SELECT " & gcTextChar & "C" & gcTextChar
        sSql = sSql & ",sup_code"
        sSql = sSql & ",sup_name"
        sSql = sSql & "," & gcTextChar & gcTextChar
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " FROM fnc_t_code_supplier"

        ' Each type also gets one placeholder entry named 无: code 00 for E, 0 for D and 000 for C.
        ' These are the codes OnTranGLVoucher uses when a voucher line leaves that dimension
        ' blank. DISTINCT over the source table adds the entry only if that table has rows.
        sSql = sSql & " union all"
        sSql = sSql & " SELECT distinct " & gcTextChar & "E" & gcTextChar
        sSql = sSql & "," & gcTextChar & "00" & gcTextChar
        sSql = sSql & "," & gcTextChar & "无" & gcTextChar
        sSql = sSql & "," & gcTextChar & gcTextChar
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " FROM pnl_t_emp"

        sSql = sSql & " union all"
        sSql = sSql & " SELECT distinct " & gcTextChar & "D" & gcTextChar
        sSql = sSql & "," & gcTextChar & "0" & gcTextChar
        sSql = sSql & "," & gcTextChar & "无" & gcTextChar
        sSql = sSql & "," & gcTextChar & gcTextChar
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " FROM fnc_t_code_dept"

        sSql = sSql & " union all"
        sSql = sSql & " SELECT distinct " & gcTextChar & "C" & gcTextChar
        sSql = sSql & ", '000'"
        sSql = sSql & ", '无'"
        sSql = sSql & ", ''"
        sSql = sSql & ", 1"
        sSql = sSql & ", 1"
        sSql = sSql & " FROM fnc_t_code_supplier"

        ' Sorted by type, then by code.
        sSql = sSql & " order by 1,2"


        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        bResult = True
        Return bResult


    End Function
    Private Function OnTranAccount() As Boolean
        Dim bResult As Boolean = False
        Dim sSql As String = ""

        ' Only codes longer than two characters are kept. Column 3 is the code's first character,
        ' and column 4 is the sign: 1 for codes starting with 1 or 4, otherwise -1. For example,
        ' 1001 gives 1 and 1, and 2202 gives 2 and -1.
        sSql = "SELECT a.[acc_code],a.[acc_name],LEFT(a.[acc_code],1), case when left(a.[acc_code],1)='1' or left(a.[acc_code],1)='4' then 1 else -1 end,"
        sSql = sSql & " 3,"     '余额方向
        ' Every account carries the same three dimension types E, D and C, which matches
        ' iMaxProjectCount of 3.
        sSql = sSql & "'E',"
        sSql = sSql & "'D',"
        sSql = sSql & "'C'"
        sSql = sSql & " FROM [fnc_t_accounts] a"
        sSql = sSql & " WHERE LEN(a.[acc_code])>2 ORDER BY 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bResult = True
        Return bResult
    End Function

    ''' <summary>
    ''' 转换总帐帐表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLBal() As Boolean
        Dim bFlag As Boolean = False
        Dim Period As Integer
        Dim Sql As String = ""
        Dim bWrite As Boolean
        ' When OnIsZZGLBal is true, a balance is exported for each month. Otherwise only opening
        ' balances are exported.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For Period = BegPeriod To EndPeriod
                ' The outer query sums, per account, the union of that month's movements and its
                ' opening balance, and writes the period as two digits, so 3 becomes 03.
                Sql = "select w.科目代码," & Period.ToString("00") & ",sum(w.期初金额),0,sum(w.借方金额),sum(w.贷方金额),0,0 from ("
                Sql = Sql & "SELECT a.acc_code 科目代码,month(b.[evd_date]) as 期间,0 期初金额,"
                ' Amounts of accounts not starting with 1 or 4 are negated. For example, a 2202
                ' line with debit 100 and credit 300 yields -100 and -300.
                Sql = Sql & "SUM( a.evddt_debit)* case when left(a.ACC_CODE,1)='1' or left(a.ACC_CODE,1)='4' then 1 else -1 end 借方金额,"
                Sql = Sql & "SUM(a.evddt_credit) * case when left(a.ACC_CODE,1)='1' or left(a.ACC_CODE,1)='4' then 1 else -1 end 贷方金额 "
                Sql = Sql & " FROM  [fnc_t_evid_detail] a left join [fnc_t_evidence] b"
                Sql = Sql & " ON a.[evd_id]=b.[evd_id] "
                ' Movements count only lines with evd_id above zero, in CurYear and the given
                ' month. Because the year and month filters apply to b, detail lines with no
                ' matching header are dropped too.
                Sql = Sql & " where(a.[evd_id] > 0)"
                Sql = Sql & " and YEAR(b.[evd_date])= " & CurYear
                Sql = Sql & " and month(b.[evd_date])=" & Period.ToString("00") & " group by a.acc_code ,month(b.[evd_date]) "
                Sql = Sql & vbCrLf & " union all" & vbCrLf
                Sql = Sql & "SELECT a.acc_code 科目代码,month(b.[evd_date]) as 期间,"
                ' The opening balance is debit minus credit with the same sign, so a 2202 account
                ' with credit 500 and no debit gives 500.
                Sql = Sql & " (SUM( a.evddt_debit) -SUM(a.evddt_credit))* case when left(a.ACC_CODE,1)='1' or left(a.ACC_CODE,1)='4' then 1 else -1 end as 期初金额,"
                Sql = Sql & "0,"
                Sql = Sql & "0 "
                Sql = Sql & " FROM  [fnc_t_evid_detail] a left join [fnc_t_evidence] b"
                Sql = Sql & " ON a.[evd_id]=b.[evd_id] "
                Sql = Sql & " where 1=1 "
                ' Period 1 takes its opening balance only from rows with evd_id below
                ' zero. A later period takes it from every row of the year dated before it. For
                ' example, Period 3 sums January and February, including those opening rows.
                If Period = 1 Then
                    Sql = Sql & "  and a.[evd_id] < 0"
                Else
                    Sql = Sql & "  and month(b.[evd_date])<" & Period.ToString("00")
                End If
                Sql = Sql & " and YEAR(b.[evd_date])= " & CurYear
                Sql = Sql & "  group by a.acc_code ,month(b.[evd_date])  "
                Sql = Sql & " ) w  group by  w.科目代码 order by w.科目代码"

                ' With BegPeriod 1, only period 1 passes False to xExport_ToFile, and periods 2 to
                ' 12 pass True.
                bWrite = (Period > BegPeriod)
                If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Sql, pAvi, bWrite, iMaxProjectCount, "") Then Exit Function

                If pAvi.xStoped Then Exit Function
                pAvi.xAddStep()
            Next
        Else
            ' Gives one row per account: three empty columns, the signed opening balance summed
            ' from the rows of CurYear with evd_id below zero, and 0.
            Sql = " SELECT a.ACC_CODE,"
            Sql = Sql & " '',"
            Sql = Sql & " '',"
            Sql = Sql & " '',"
            Sql = Sql & "(SUM(a.EVDDT_DEBIT)-SUM(a.EVDDT_CREDIT))* case when left(a.ACC_CODE,1)='1' or left(a.ACC_CODE,1)='4' then 1 else -1 end ,0 "
            Sql = Sql & " FROM [fnc_t_evid_detail] a left join [fnc_t_evidence] b  "
            Sql = Sql & " ON a.[evd_id]=b.[evd_id] "
            Sql = Sql & "  where(a.[evd_id] < 0)"
            Sql = Sql & "  AND YEAR(B.[evd_date])= " & CurYear
            Sql = Sql & "  GROUP BY a.ACC_CODE"
            Sql = Sql & "  ORDER BY 1"
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Sql, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        bFlag = True
        Return bFlag
    End Function

    ''' <summary>
    ''' 转入财务分录
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranGLVoucher() As Boolean
        Dim bResult As Boolean = False
        Dim sSql As String = ""
        '取凭证头
        sSql = "SELECT null,"
        sSql = sSql & " b.[evd_date],"
        sSql = sSql & " month(b.[evd_date]),"
        sSql = sSql & " c.[etp_name],"
        sSql = sSql & " b.[evd_no],"
        sSql = sSql & " 0,"
        sSql = sSql & " a.acc_code,"
        ' Blank or null dimensions are replaced by the placeholder codes 00, 0 and 000 that
        ' OnTranProject exports.
        sSql = sSql & " case when rtrim(isnull(a.emp_no,''))='' then '00' else a.emp_no end,"
        sSql = sSql & " case when rtrim(isnull(a.dpt_no,''))='' then '0' else a.dpt_no end,"
        sSql = sSql & " case when rtrim(isnull(a.acc_code_cst,''))='' then '000' else a.acc_code_cst end,"
        sSql = sSql & " a.evddt_abstract,"
        sSql = sSql & " a.evddt_debit,"
        sSql = sSql & " a.evddt_credit,"
        sSql = sSql & " 0,"
        sSql = sSql & " 0,"
        sSql = sSql & "  ''"
        sSql = sSql & " FROM  [fnc_t_evid_detail] a left join [fnc_t_evidence] b"
        sSql = sSql & " ON a.[evd_id]=b.[evd_id] "
        ' The voucher type name comes from fnc_t_evd_type. The left join keeps lines whose type
        ' has no match, and their name is null.
        sSql = sSql & " left join  fnc_t_evd_type c"
        sSql = sSql & " ON c.etp_code=b.[evd_type]"
        sSql = sSql & " where(a.[evd_id] > 0)"
        sSql = sSql & " and YEAR(b.[evd_date])= " & CurYear
        sSql = sSql & " and month(b.[evd_date]) between " & iBegPeriod & " and " & iEndPeriod
        ' Sorted by month, then type name, then voucher number, then date.
        sSql = sSql & " ORDER BY 3,4,5,2  "
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bResult = True
        Return bResult
    End Function

End Class
