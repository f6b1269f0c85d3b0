' Lists the accounting sets on a SQL Server instance, lets the user check some of them, and
' exports each checked set's financial data through the shared export class: periods, auxiliary
' categories, auxiliary items, accounts, ledger balances and vouchers. OnLoadTree builds the set
' list, and each row carries its own connection string in column 2. OnLoadTreeItem and OnLoadYear
' use that connection to fill the year range. OnTranProc starts WorkProc through TranPgr, and
' WorkProc points the shared client at each checked set in turn and calls OnTranBatch.
' OnMyTranProc then runs the export steps in a fixed order. The order matters because
' OnTranProjectType sets AccountdirectionIsInt and iMaxProjectCount, and every later step reads
' them to choose its query layout.
Option Strict Off
Option Explicit On
#Region "引用命名空间"
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports p8Form
Imports p8Form.clsBaseDoc
Imports p8Form.ProgStepManage
Imports SysProg
Imports SysProg.SysProgress
#End Region

Public Class frmCJT3SQL
    Inherits p8Form.frmP8Form

    '类库中的
#Region "类库中的"

    ''' <summary>
    ''' Settings object handed to the base in OnP8Start; its MyP8Client is the single database
    ''' client behind every query in this form, and its ConnectionString is repointed before each
    ''' group of queries.
    ''' </summary>
    Private mFormInfo As New clsForm
#End Region

    '类库的公共变量:
#Region " 类库的公共变量  "
    ''' <summary>
    ''' Copied from mFormInfo in OnP8Start; used when building every connection string and when
    ''' writing the export define file.
    ''' </summary>
    Private m_DataBaseType As eDataBaseType          '数据库类型
    Public m_LoadType As eLoadType = eLoadType.Acct            '加载类型
#End Region

    '子窗体中内部使用的变量:
#Region "子窗体中内部使用的变量"
    ''' <summary>
    ''' Row of the account set being worked on; column 2 holds its connection string, which
    ''' OnLoadYear and WorkProc read, so it must be set before either runs.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created anew on each OnTranProc; it is handed to every export call for progress, and its
    ''' Stoped flag is tested after each export to abandon the run.
    ''' </summary>
    Private TranPgr As AsyncHelper   '后台运行显示对象
    ''' <summary>
    ''' Set from the base values in OnMyTranProc; OnLoadPeriod also sets it from mFormInfo.iBegYear.
    ''' Every year filter in the export queries uses it.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Number of auxiliary item columns the export expects: 6 in the normal layout and 1 in the
    ''' integer-direction layout. OnTranProjectType sets it, and the account, balance and voucher
    ''' exports read it.
    ''' </summary>
    Private iMaxProjectCount As Integer = 0
    ''' <summary>
    ''' True when GL_Journal holds a numeric direction. Every later query then switches to the
    ''' alternate form that compares direction with 652 and keeps only customer items. It is reset
    ''' only in OnTranProjectType, so if that step is not selected, the value from the previous set
    ''' or run stays.
    ''' </summary>
    Private AccountdirectionIsInt As Boolean = False
#End Region
#Region "系统Form事件"
    '系统Form事件:
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        'Begin 2005-07-26 添加信息
        MyBase.OnP8Start(Nothing)
        ' The base is started once with Nothing, then mFormInfo is filled with one SQL Server
        ' database type and the financial export info and passed again, so the base receives the
        ' completed settings.
        mFormInfo.eCollectType = eCollectType.DataBase '采集类型
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer} '数据库数组
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin} '信息数组
        mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer '数据库类型
        'End
        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub
#End Region
#Region "系统Form函数"
    ''' <summary>
    ''' Returns Nothing, so no search result or report is produced.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo err

        '可以定义返回结果，并生成输出报表

        Return Nothing
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Returns False, so no automatic run is defined for this form.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err

        '可以定义自动运行的实现

        Return False
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' When a node is chosen, its row becomes vAcct, and the company name is the text after "|"
    ''' (for example "DB01|Alpha" gives "Alpha") or the whole text when there is no bar. The year
    ''' range and the 12 periods are then reloaded for that set. Any error stops the rest and shows
    ''' an information message.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo err
        MyBase.OnLoadTreeItem(Nothing)
        '保存标记单据信息
        Me.vAcct = e.Tag
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        '日期
        OnLoadYear(0, 0)
        '期间
        OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
err:
        MsgBox(Err.Description, MsgBoxStyle.Information, "")
    End Sub
    ''' <summary>
    ''' The source depends on m_eLoadType: Acct reads the set list from the system database,
    ''' AcctMore searches the server's databases, and any other type gives no table. The tree is
    ''' cleared first, so an empty or failed lookup leaves it empty.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim Table As DataTable

        If m_eLoadType = eLoadType.Acct Then
            '取出所有帐套信息
            Table = OnLoadAcct()

        ElseIf m_eLoadType = eLoadType.AcctMore Then
            '取出所有帐套信息
            Table = OnLoadAcctMore()
        Else
            Table = Nothing
        End If

        Me.TVItems.Nodes.Clear()
        If Table Is Nothing Then
            Exit Sub
        ElseIf Table.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim TempNode As TreeNode
        For i As Integer = 0 To Table.Rows.Count - 1
            TempNode = New TreeNode
            '帐套名称
            TempNode.Text = Table.Rows(i).Item(1)
            TempNode.Tag = Table.Rows(i)
            Me.TVItems.Nodes.Add(TempNode)
        Next

        ' The first set is checked and made current, and only its year range is loaded here;
        ' periods are not reloaded on this path.
        If Me.TVItems.Nodes.Count > 0 Then
            Me.TVItems.Nodes.Item(0).Checked = True
            vAcct = Table.Rows(0)

            OnLoadYear(0, 0)
            '显示第一个客户
            Me.txtCustName.Text = CStr(vAcct(1))
        End If

        Me.TVItems.ExpandAll()
    End Sub
    ''' <summary>
    ''' Connects to the UFTSystem database with the server and credentials typed on the form and
    ''' reads EAP_Account. For each set it builds a row of number, name and a connection string
    ''' whose database is that set's DsName. On any error it shows the message and returns Nothing,
    ''' which OnLoadTree treats as no sets.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo err
        Dim strConn As String = xGetConntionString(ConfigData, Me.m_DataBaseType, _
          "UFTSystem", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Dim sSQL As String = "select cAcc_Num,cAcc_Name,DsName from EAP_Account"

        Dim Table As New DataTable

        '重置连接
        mFormInfo.MyP8Client.ConnectionString = strConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim TmpTable As DataTable = mFormInfo.MyP8Client.GetDataTable           '执行sql，返回结果

        Table.TableName = "AcctData"

        Table.Columns.Add("AcctNum")
        Table.Columns.Add("AcctName")
        Table.Columns.Add("sConn")

        Dim trow As DataRow
        For i As Integer = 0 To TmpTable.Rows.Count - 1
            trow = Table.NewRow()
            ' CStr on a null field raises, which jumps to err, so one null number, name or DsName
            ' loses the whole list.
            trow.Item("AcctNum") = CStr(TmpTable.Rows(i).Item(0))
            trow.Item("AcctName") = CStr(TmpTable.Rows(i).Item(1))
            trow.Item("sConn") = xGetConntionString(ConfigData, Me.m_DataBaseType, _
                   CStr(TmpTable.Rows(i).Item(2)), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Table.Rows.Add(trow)
        Next i
        '返回Table
        OnLoadAcct = Table
        Exit Function
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Connects to master and asks xSQL_FindDB for databases holding AA_Account; column 0 of the
    ''' first returned table is a database name. For each database it reads an account name from
    ''' that database's operation log and builds the same three-column table as OnLoadAcct, with the
    ''' database name as both number and connection target.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo err

        Dim TempTable As DataTable = Nothing
        Dim Tabletmp As New DataTable
        Dim Accountlist As New ArrayList
        Dim TmpStr As String
        Dim obj As Object

        ' The return value starts as Nothing, so each early Exit Function returns Nothing.
        OnLoadAcctMore = TempTable
        Dim strConn As String

        strConn = xGetConntionString(ConfigData, Me.m_DataBaseType, _
        "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        mFormInfo.MyP8Client.ConnectionString = strConn

        '查找指定系统的所有账套
        TempTable = xSQL_FindDB(eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "AA_Account")(0)

        ' No matching database shows a message and returns Nothing.
        If TempTable Is Nothing OrElse TempTable.Rows.Count = 0 Then
            MsgBox("无用友畅捷通帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If

        Tabletmp.TableName = "AcctData"

        Tabletmp.Columns.Add("AcctNum")
        Tabletmp.Columns.Add("AcctName")
        Tabletmp.Columns.Add("sConn")
        For i As Integer = 0 To TempTable.Rows.Count - 1
            TmpStr = "  select distinct AccountID,AccountName "
            TmpStr &= " from Eap_OperationLog"
            ' Only rows written at the latest log time are read; distinct drops repeated pairs,
            ' and only the first row's name is used below.
            TmpStr &= " where time in (select max(time) from Eap_OperationLog)"
            mFormInfo.MyP8Client.CommandText = TmpStr
            mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, Me.m_DataBaseType, _
            CStr(TempTable.Rows(i).Item(0)), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            obj = xSQL_GetRows(mFormInfo.MyP8Client)

            Dim newar As DataRow
            newar = Tabletmp.NewRow()
            newar.Item("AcctNum") = TempTable.Rows(i).Item(0)
            If Not obj Is Nothing Then
                ' With a log result, the name from obj(1, 0) is appended after a bar, giving text
                ' such as "DB01|name", which OnLoadTreeItem and WorkProc split on "|". Without
                ' one, the database name stands alone.
                newar.Item("AcctName") = TempTable.Rows(i).Item(0) & "|" & Trim(obj(1, 0))
            Else
                newar.Item("AcctName") = TempTable.Rows(i).Item(0)
            End If
            newar.Item("sConn") = xGetConntionString(ConfigData, Me.m_DataBaseType, _
            CStr(TempTable.Rows(i).Item(0)), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Tabletmp.Rows.Add(newar)
        Next i

        If Tabletmp Is Nothing Or Tabletmp.Rows.Count = 0 Then
            MsgBox("无用友畅捷通帐套！", MsgBoxStyle.Information, "")
            Exit Function
        End If
        '返回Table
        OnLoadAcctMore = Tabletmp
        Exit Function
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Both arguments are ignored. The base is first reset with (0, 0), then the min and max
    ''' accountingyear in AA_Account of the current set are passed as begin and current year. vAcct
    ''' must already be set, and there is no error handler, so a failed query propagates to the
    ''' caller.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        MyBase.OnLoadYear(0, 0)
        Dim iBeginYear As Integer
        Dim iCurrentYear As Integer
        Dim TmpStr As String = ""
        Dim tempTable As New DataTable

        If m_eLoadType = eLoadType.Acct Then
            TmpStr = "select max(accountingyear),min(accountingyear) from AA_Account"
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            TmpStr = "select max(accountingyear),min(accountingyear) from AA_Account"
        End If
        mFormInfo.MyP8Client.ConnectionString = CStr(Me.vAcct(2))
        mFormInfo.MyP8Client.CommandText = TmpStr
        tempTable = mFormInfo.MyP8Client.GetDataTable                     '执行sql，返回结果

        ' An aggregate without GROUP BY always returns one row, so Rows(0) exists even when
        ' AA_Account is empty; the values are then nulls handed to xFormat.
        iCurrentYear = CInt(xFormat(tempTable.Rows(0).Item(0), iDataFormat.iInteger))
        iBeginYear = CInt(xFormat(tempTable.Rows(0).Item(1), iDataFormat.iInteger))
        MyBase.OnLoadYear(iBeginYear, iCurrentYear)
    End Function
    ''' <summary>
    ''' The argument is ignored. Periods 1 to 12 are always offered, and CurYear takes
    ''' mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim arrPeriods As New ArrayList
        Me.CurYear = mFormInfo.iBegYear
        For i As Integer = 1 To 12
            arrPeriods.Add(i)
        Next
        MyBase.OnLoadPeriod(arrPeriods)
    End Function
    ''' <summary>
    ''' Stops before touching any control if OnCheckInput fails. Otherwise it locks the controls,
    ''' builds the progress helper, wires the work and completion handlers, sets the step list and
    ''' starts the work; control returns before the export finishes.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If OnCheckInput() = False Then Exit Function


        '控件不可用:
        EnableTranStatus(False)

        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)
        ' Both handlers are attached before RunWorkerAsync; without them the run would do nothing
        ' and the controls would never be unlocked.
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

        '设置功能进程中显示的内容,按Step的增加依次进度增长
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me))

        ' Sharing the helper through mFormInfo lets code that only holds mFormInfo report to the
        ' same progress window.
        mFormInfo.TranPgr = TranPgr

        '执行
        TranPgr.RunWorkerAsync()

    End Function

    ''' <summary>
    ''' Runs through TranPgr.DoWork. For each checked node it makes the node's row current, points
    ''' the client at that set, sets the company name by the same bar rule as OnLoadTreeItem, and
    ''' runs OnTranBatch. An exception ends all remaining sets, and its message goes into e.Result.
    ''' Finally disposes the progress window on every path, including Exit Sub.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            '开始执行
            Dim i As Integer

            For i = 0 To Me.TVItems.Nodes.Count - 1

                If Me.TVItems.Nodes.Item(i).Checked = True Then
                    ' A node with no Tag yields an empty string, and CType of a string to DataRow
                    ' raises, which ends the whole run through the Catch.
                    Me.vAcct = CType(IIf(IsNothing(Me.TVItems.Nodes.Item(i).Tag), "", Me.TVItems.Nodes.Item(i).Tag), DataRow)
                    mFormInfo.MyP8Client.ConnectionString = CStr(Me.vAcct(2))

                    If InStr(Me.TVItems.Nodes.Item(i).Text, "|") > 0 Then
                        sCompanyName = Trim(Split(Me.TVItems.Nodes.Item(i).Text, "|")(1))
                    Else
                        sCompanyName = Trim(Me.TVItems.Nodes.Item(i).Text)
                    End If

                    OnTranBatch()

                End If
            Next i
            Exit Sub
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try

    End Sub
    ''' <summary>
    ''' Unlocks the controls first. A non-Nothing Result carries WorkProc's error text, which is
    ''' shown, and OnTranBatchOK is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        '控件可用:
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Copies the base's year, period range, path and info list into fields, then writes the define
    ''' file with EndPeriod - BegPeriod + 1 periods (periods 3 to 5 give 3). It then runs the
    ''' selected exports in a fixed order. It returns True only after OnExportOK; when the define
    ''' file fails, nothing is exported and it returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        Dim iResult As Boolean = False
        '初始化
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        '创建主文件
        TranPgr.SetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, Me.m_DataBaseType, iExportInfo, _
         EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then
            Exit Function
        End If
        '递增一进度
        TranPgr.AddStep()

        ' When the financial info is not in the list, no export step runs, but OnExportOK still
        ' runs and True is returned.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            ' Runs once. The first step that returns False skips the remaining exports and
            ' OnExportOK, and the function returns False.
            Do
                If CheckExportFile(eExportFileType.iExportPeriod) Then
                    If OnTranPeriod() = False Then Exit Function
                End If

                If CheckExportFile(eExportFileType.iExportProjectType) Then
                    If OnTranProjectType() = False Then Exit Function
                End If

                If CheckExportFile(eExportFileType.iExportProject) Then
                    If OnTranProject() = False Then Exit Function
                End If

                If CheckExportFile(eExportFileType.iExportAccount) Then
                    If OnTranAccount() = False Then Exit Function
                End If

                If CheckExportFile(eExportFileType.iExportGLBal) Then
                    If OnTranGLBal() = False Then Exit Function
                End If
                If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                    If OnTranGLVoucher() = False Then Exit Function
                End If
            Loop While False
        End If

        mExportClass.OnExportOK()
        iResult = True
        Return iResult
    End Function

    ''' <summary>
    ''' True when the numeric value of the file type is among the types in mArrExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Exports monthly periods, 12 per year, for CurYear. Every export step here follows the same
    ''' pattern: a failed export or a pressed stop returns False; otherwise the progress advances
    ''' one step and True is returned.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim iResult As Boolean = False

        If mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        iResult = True

        Return iResult
    End Function

    ''' <summary>
    ''' Resets the flag and sets the column count to 6, then probes the journal and picks the
    ''' category query for that layout. The steps after this one depend on both values.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim iResult As Boolean = False
        Dim strSql As String

        AccountdirectionIsInt = False
        iMaxProjectCount = 6

        strSql = "select top 1 direction from GL_Journal where isnumeric(direction)=1"
        mFormInfo.MyP8Client.CommandText = strSql
        ' Any non-Nothing value from GetValue, that is one journal row with a numeric direction,
        ' switches to the integer layout.
        If Not mFormInfo.MyP8Client.GetValue Is Nothing Then AccountdirectionIsInt = True

        ' Each union branch emits one code-name pair only when its table has at least one row, so
        ' an empty AA_Project gives no 'X' category. Both 'C' and 'S' come from AA_Partner.
        strSql = "select distinct 'D','部门' from AA_Department union all select distinct 'P','个人' from AA_Person union all select distinct 'C','客户' from AA_Partner union all select distinct 'S','供应商' from AA_Partner union all select distinct 'I','存货' from AA_Inventory union all select distinct 'X','项目' from AA_Project"

        If AccountdirectionIsInt Then
            iMaxProjectCount = 1
            ' In the integer layout there is only the 'C' category, present when AA_PartnerClass
            ' has a row, and one item column.
            strSql = "select distinct 'C','往来核算' from AA_PartnerClass order by 1"
        End If

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSql, TranPgr) = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        iResult = True

        Return iResult
    End Function

    ''' <summary>
    ''' Each row has the category letter, code, name, parent code, depth and end-node flag.
    ''' Departments carry their hierarchy through the self-join on idparent, so a top-level
    ''' department gets parent ''. The other categories are flat with depth 1 and end node 1.
    ''' Customers and suppliers are split from AA_Partner by fixed partnerType values, and rows are
    ''' ordered by category letter.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim iResult As Boolean = False
        Dim strSql As String = "select 'D',a.code,a.name,isnull(b.code,'') as parentCode,a.depth,a.isEndNode from AA_Department a left join AA_Department b on a.idparent=b.id union all select 'P',code,name,'',1,1 from AA_Person union all select 'C',code,name,'',1,1 from AA_Partner where partnerType='0C90A0C3-960D-493A-869D-72D97189E4FC' or partnerType='45A62402-6AAF-42DE-9A27-7BA96B9B9D2C' union all select 'S',code,name,'',1,1 from AA_Partner where partnerType='8E849744-D6F6-4A46-9428-7B438DF6BE54' union all select 'I',a.code,a.name,'',1,1 from AA_Inventory a union all select 'X',code,name,'',1,1 from AA_Project order by 1"

        If AccountdirectionIsInt Then
            ' In the integer layout every partner is exported as a customer, ordered by letter and
            ' then code.
            strSql = "select 'C',code,name,'',1,1 from AA_Partner  "
            strSql &= " order by 1,2"
        End If

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSql, TranPgr) = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        iResult = True

        Return iResult
    End Function

    Private Function OnTranAccount() As Boolean
        Dim iResult As Boolean = False
        ' One row per account of CurYear. kmxz is the first character of the code, and jdfx is 1
        ' when dcdirection equals a fixed value, otherwise -1. hsxms counts the six auxiliary
        ' flags set (0 to 6), and xmdm1 to xmdm6 carry the category letter of each set flag, in
        ' the same order as the categories. For example, an account with the department and
        ' customer flags gets hsxms 2, xmdm1 'D', xmdm3 'C' and nulls elsewhere.
        Dim strSql As String = "select code as kmdm,name as kmmc,LEFT(code,1) as kmxz,(case when dcdirection='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then 1 else -1 end) as jdfx,(case when isauxaccdepartment=1 then 1 else 0 end)+(case when isauxaccperson=1 then 1 else 0 end)+(case when isauxacccustomer=1 then 1 else 0 end)+(case when isauxaccsupplier=1 then 1 else 0 end)+(case when isauxaccinventory=1 then 1 else 0 end)+(case when isauxaccproject=1 then 1 else 0 end) as hsxms,(case when isauxaccdepartment=1 then 'D' else null end) as xmdm1,(case when isauxaccperson=1 then 'P' else null end) as xmdm2,(case when isauxacccustomer=1 then 'C' else null end) as xmdm3,(case when isauxaccsupplier=1 then 'S' else null end) as xmdm4,(case when isauxaccinventory=1 then 'I' else null end) as xmdm5,(case when isauxaccproject=1 then 'X' else null end) as xmdm6 from AA_Account"

        strSql &= " where accountingyear = " & CurYear
        strSql &= " order by 1"

        If AccountdirectionIsInt Then
            ' The integer layout compares dcdirection with 652 and fills only xmdm1, with 'C' for
            ' customer accounts, though hsxms still counts all six flags.
            strSql = "select code as kmdm,name as kmmc,LEFT(code,1) as kmxz,(case when dcdirection=652 then 1 else -1 end) as jdfx,(case when isauxaccdepartment=1 then 1 else 0 end)+(case when isauxaccperson=1 then 1 else 0 end)+(case when isauxacccustomer=1 then 1 else 0 end)+(case when isauxaccsupplier=1 then 1 else 0 end)+(case when isauxaccinventory=1 then 1 else 0 end)+(case when isauxaccproject=1 then 1 else 0 end) as hsxms,(case when isauxacccustomer=1 then 'C' else null end) as xmdm1 from AA_Account"
            strSql &= " where accountingyear = " & CurYear
            strSql &= " order by 1"
        End If
        ' iMaxProjectCount (6 or 1) tells the export how many item columns each row carries.
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSql, TranPgr, False, iMaxProjectCount) = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        iResult = True

        Return iResult
    End Function


    ''' <summary>
    ''' OnIsZZGLBal selects the mode. False gives a single export of opening balances for BegPeriod.
    ''' True gives, for each period from BegPeriod to EndPeriod, opening balance, debit and credit
    ''' per account.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim iResult As Boolean = False
        Dim strSql As String

        If OnIsZZGLBal(mFormInfo) = False Then

            ' Rows have nine columns: KMDM, XMDM1 to XMDM6, NCYE and NCSL, the last always 0. The
            ' first block gives account-level balances. Per account and journal direction, it
            ' takes the debit-begin sum when the direction equals a fixed value and the
            ' credit-begin sum otherwise.
            strSql = "select b.code as KMDM"
            strSql &= " ,'' as XMDM1"
            strSql &= " ,'' as XMDM2"
            strSql &= " ,'' as XMDM3"
            strSql &= " ,'' as XMDM4"
            strSql &= " ,'' as XMDM5"
            strSql &= " ,'' as XMDM6"
            strSql &= " ,isnull(sum(a.NCYE),0) as NCYE"
            strSql &= " ,0 as NCSL "
            strSql &= " from ( "
            strSql &= " select a.科目代码 as KMDM"
            strSql &= " ,a.科目名称 as KMMC"
            strSql &= " ,case when a.direction='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then isnull(sum(a.借方余额),0) else isnull(SUM(a.贷方余额),0) end as NCYE,0 as NCSL"
            strSql &= " ,a.direction from (select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,a.direction "
            strSql &= " from GL_Journal a "
            strSql &= " right join AA_Account b on a.idaccount=b.id "
            strSql &= " where a.currentperiod=" & BegPeriod
            strSql &= " and a.Year=" & CurYear
            strSql &= " ) a group by a.科目代码,a.科目名称,a.direction) a "
            ' The prefix join adds each account's amount into every account of CurYear whose code starts its
            ' code. Amounts on 100201 and 100202 both add into 1002. Accounts with no journal rows
            ' get 0.
            strSql &= " right join AA_Account b on a.KMDM like b.code+'%' and b.accountingyear=" & CurYear & " group by b.code "
            strSql &= " union all "
            ' Each auxiliary block gives, per account and item, the absolute value of begin debit
            ' minus begin credit, so the sign is lost: Dr 0 and Cr 300 give 300. The blocks for
            ' department, person, customer, supplier, inventory and project each fill their own
            ' XMDM slot.
            strSql &= " select b.code as KMDM, c.code as XMDM1, '' as XMDM2,'' as XMDM3,'' as XMDM4,'' as XMDM5,'' as XMDM6,abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
            strSql &= " left join AA_Account b on a.idaccount=b.id "
            strSql &= " left join AA_Department c on a.idauxAccDepartment=c.id "
            strSql &= " where a.idauxAccDepartment is not null "
            strSql &= " and a.currentperiod=" & BegPeriod
            strSql &= " and a.Year=" & CurYear
            strSql &= " group by b.code,c.code "
            strSql &= " union all "
            strSql &= " select b.code,'' as XMDM1,c.code as XMDM2,'' as XMDM3,'' as XMDM4,'' as XMDM5,'' as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a left join AA_Account b on a.idaccount=b.id left join AA_Person c on a.idauxAccPerson=c.id "
            strSql &= " where a.idauxAccPerson is not null "
            strSql &= " and a.currentperiod=" & BegPeriod
            strSql &= " and a.Year=" & CurYear
            strSql &= " group by b.code,c.code "
            strSql &= " union all "
            ' Only partners of the customer partnerType are joined, so a journal row whose
            ' customer id points at another partner still appears, with code ''. The supplier
            ' block below works the same way with the supplier type.
            strSql &= " select distinct b.code,'' as XMDM1,'' as XMDM2,isnull(c.code,'') as XMDM3,'' as XMDM4,'' as XMDM5,'' as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
            strSql &= " left join AA_Account b on a.idaccount=b.id "
            strSql &= " left join (select * from AA_Partner where partnerType='0C90A0C3-960D-493A-869D-72D97189E4FC') c on a.idauxAccCustomer=c.id "
            strSql &= " where a.idauxAccCustomer is not null "
            strSql &= " and a.currentperiod=" & BegPeriod
            strSql &= " and a.Year=" & CurYear
            strSql &= " group by b.code,c.code "
            strSql &= " union all "
            strSql &= " select distinct b.code,'' as XMDM1,'' as XMDM2,'' as XMDM3,isnull(c.code,'') as XMDM4,'' as XMDM5,'' as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
            strSql &= " left join AA_Account b on a.idaccount=b.id "
            strSql &= " left join (select * from AA_Partner where partnerType='8E849744-D6F6-4A46-9428-7B438DF6BE54') c on a.idauxAccSupplier=c.id "
            strSql &= " where a.idauxAccSupplier is not null "
            strSql &= " and a.Year=" & CurYear
            strSql &= " and a.currentperiod=" & BegPeriod
            strSql &= " group by b.code,c.code "
            strSql &= " union all "
            strSql &= " select b.code,'' as XMDM1,'' as XMDM2,'' as XMDM3,'' as XMDM4,c.code as XMDM5,'' as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
            strSql &= " left join AA_Account b on a.idaccount=b.id "
            strSql &= " left join AA_Inventory c on a.idauxAccInventory=c.id "
            strSql &= " where a.idauxAccInventory is not null "
            strSql &= " and a.Year=" & CurYear
            strSql &= " and a.currentperiod=" & BegPeriod
            strSql &= " group by b.code,c.code "
            strSql &= " union all "
            strSql &= " select b.code,'' as XMDM1,'' as XMDM2,'' as XMDM3,'' as XMDM4,'' as XMDM5,c.code as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
            strSql &= " left join AA_Account b on a.idaccount=b.id "
            strSql &= " left join AA_Project c on a.idauxAccProject=c.id "
            strSql &= " where a.idauxAccProject is not null "
            strSql &= " and a.Year=" & CurYear
            strSql &= " and a.currentperiod=" & BegPeriod
            strSql &= " group by b.code,c.code "
            strSql &= " order by 1"

            ' The integer layout replaces the query above with four columns: KMDM, XMDM1, NCYE and
            ' NCSL. Account balances compare direction with 652.
            If AccountdirectionIsInt Then
                strSql = "select b.code as KMDM"
                strSql &= " ,'' as XMDM1"
                strSql &= " ,isnull(sum(a.NCYE),0) as NCYE"
                strSql &= " ,0 as NCSL "
                strSql &= " from ( "
                strSql &= " select a.科目代码 as KMDM"
                strSql &= " ,a.科目名称 as KMMC"
                strSql &= " ,case when a.direction=652 then isnull(sum(a.借方余额),0) else isnull(SUM(a.贷方余额),0) end as NCYE,0 as NCSL"
                strSql &= " ,a.direction "
                strSql &= " from (select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称"
                strSql &= " ,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,a.direction "
                strSql &= " from GL_Journal a "
                strSql &= " right join AA_Account b on a.idaccount=b.id "
                strSql &= " where a.currentperiod=" & BegPeriod
                strSql &= " and a.Year=" & CurYear
                strSql &= " ) a group by a.科目代码,a.科目名称,a.direction) a "
                strSql &= " right join AA_Account b on a.KMDM like b.code+'%' and b.accountingyear=" & CurYear

                ' vbCr only breaks the query text; SQL Server treats it as whitespace.
                strSql &= " group by b.code " & vbCr
                strSql &= vbCr & " union all " & vbCr
                strSql &= " select distinct b.code"
                strSql &= " ,isnull(c.code,'') as XMDM1"
                ' The customer balance is signed rather than absolute. Each amount is multiplied
                ' by 1 when the row's direction is 652 and by -1 otherwise, so Dr 500 and Cr 200
                ' give 300 or -300.
                strSql &= " ,sum(isnull(a.periodBeginAmountDr,0)*(case when a.direction=652 then 1 else -1 end))-sum(ISNULL(a.periodBeginAmountCr,0)*(case when a.direction=652 then 1 else -1 end))"
                strSql &= " ,0 "
                strSql &= " from GL_Journal a "
                strSql &= " left join AA_Account b on a.idaccount=b.id "
                strSql &= " left join AA_Partner c on a.idauxAccCustomer=c.id "
                strSql &= " where a.idauxAccCustomer is not null "
                strSql &= " and a.currentperiod=" & BegPeriod
                strSql &= " and a.Year=" & CurYear
                strSql &= " group by b.code,c.code"
                strSql &= " order by 1,2"

            End If

            ' In this mode the whole balance goes out in one call, with False as the fifth
            ' argument, followed by one progress step.
            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSql, TranPgr, False, iMaxProjectCount) = False Then Exit Function
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            iResult = True
        Else
            ' Each pass builds and exports one period. Rows have eight columns: code, period,
            ' opening balance, 0, debit, credit, 0, 0.
            For iPeriod As Integer = BegPeriod To EndPeriod
                If iPeriod = 1 Then
                    ' Period 1 takes its opening balance and its debits and credits from the same
                    ' period-1 journal rows of CurYear.
                    strSql = "select b.code as KMDM, 1 as period,isnull(sum(a.NCYE),0),0, isnull(sum(a.jfe),0), isnull(sum(a.dfe),0),0,0 " & _
                    "from (select a.科目代码 as KMDM,a.科目名称 as KMMC, case when a.direction='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then sum(a.借方余额) else SUM(a.贷方余额) end as NCYE,sum(a.jfe) as jfe,sum(a.dfe) as dfe,0 as NCSL,a.direction from " & _
                    "(select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,isnull(a.amountDr,0) as jfe, isnull(a.amountCr,0) as dfe, a.direction from GL_Journal a " & _
                    "right join AA_Account b on a.idaccount=b.id where a.currentperiod=1 and a.Year=" & CurYear & ") a group by a.科目代码,a.科目名称,a.direction) a right join AA_Account b on a.KMDM like b.code+'%' and b.accountingyear=" & CurYear & " group by b.code"

                Else
                    ' For periods after 1, the opening balance is the year-begin balance
                    ' (isPeriodBegin=1 rows) plus debits minus credits of all earlier periods, of CurYear.
                    ' Debit and credit come from iPeriod alone. Begin 1000, earlier Dr 500 and Cr
                    ' 200 give 1300.
                    strSql = "select t_ncye.kmdm," + xFormat(iPeriod, iDataFormat.iString) + ",(isnull(SUM(t_ncye.ncye),0)+isnull(SUM(b.jfe),0)-"
                    strSql &= "ISNULL(sum(b.dfe),0)) as qcye,0,ISNULL(sum(c.jfe),0) as jfe,"
                    strSql &= "ISNULL(SUM(c.dfe),0) as dfe,0,0 from (select b.code as kmdm,isnull(sum(a.NCYE),0) as ncye from "
                    strSql &= "(select a.科目代码 as KMDM,a.科目名称 as KMMC, case when a.direction='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then sum(a.借方余额) else SUM(a.贷方余额) end as NCYE,0 as NCSL,a.direction from "
                    strSql &= "(select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,a.direction from GL_Journal a right join AA_Account b on a.idaccount=b.id where a.isPeriodBegin=1 and a.Year=" & CurYear & ") a "
                    strSql &= "group by a.科目代码,a.科目名称,a.direction) a right join AA_Account b on a.KMDM like b.code+'%' and b.accountingyear=" & CurYear & " group by b.code) t_ncye left join (select b.code as KMDM, isnull(sum(a.NCYE),0) as ncye,isnull(sum(a.jfe),0) as jfe, isnull(sum(a.dfe),0) as dfe from "
                    strSql &= "(select a.科目代码 as KMDM,a.科目名称 as KMMC, case when a.direction='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then sum(a.借方余额) else SUM(a.贷方余额) end as NCYE,sum(a.jfe) as jfe,sum(a.dfe) as dfe,0 as NCSL,a.direction from "
                    strSql += "(select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,isnull(a.amountDr,0) as jfe, isnull(a.amountCr,0) as dfe, a.direction from GL_Journal a right join AA_Account b on a.idaccount=b.id where a.currentperiod<" + _
                     xFormat(iPeriod, iDataFormat.iString) + " and a.Year=" & CurYear & ") a group by a.科目代码,a.科目名称,a.direction) a "
                    strSql &= "right join AA_Account b on a.KMDM like b.code+'%' and b.accountingyear=" & CurYear & " group by b.code) b on t_ncye.kmdm=b.KMDM left join (select b.code as KMDM, isnull(sum(a.jfe),0) as jfe, isnull(sum(a.dfe),0) as dfe from (select a.科目代码 as KMDM,a.科目名称 as KMMC, case when a.direction='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then sum(a.借方余额) else SUM(a.贷方余额) end as NCYE,sum(a.jfe) as jfe,sum(a.dfe) as dfe,0 as NCSL,a.direction from "
                    strSql += "(select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,isnull(a.amountDr,0) as jfe, isnull(a.amountCr,0) as dfe, a.direction from GL_Journal a right join AA_Account b on a.idaccount=b.id where a.currentperiod=" + _
                    xFormat(iPeriod, iDataFormat.iString) + " and a.Year=" & CurYear & ") a group by a.科目代码,a.科目名称,a.direction) a "
                    strSql &= "right join AA_Account b on a.KMDM like b.code+'%' and b.accountingyear=" & CurYear & " group by b.code) c"
                    strSql &= " on b.KMDM=c.KMDM"
                    strSql &= " group by t_ncye.kmdm"
                End If


                ' The integer layout replaces whichever query the branch above built. The opening
                ' balance is the sum of (debit + begin debit) - (credit + begin credit) over rows
                ' of earlier periods, plus this period's begin debit minus begin credit,
                ' multiplied by 1 or -1 according to the account's dcdirection against 652. Debit,
                ' credit and quantities come from iPeriod alone. Example for period 3, with
                ' dcdirection 652: a period-1 row with begin Dr 1000, Dr 500 and Cr 200, a
                ' period-2 row with Dr 100, and a period-3 row with begin amounts 0 give (1000 +
                ' 500 - 200) + 100 + 0 = 1400.
                If AccountdirectionIsInt Then
                    strSql = " select b.code," & iPeriod & ",sum(isnull(fbegin,0)),sum(isnull(fbeginQty,0)),sum(isnull(fdebit,0)),sum(isnull(fcredit,0)),sum(isnull(fdebitQty,0)),sum(isnull(fcreditQty,0))"
                    strSql &= " from"
                    strSql &= " ("
                    strSql &= " select facctno,sum(fbegin) as fbegin,sum(fbeginQty) as fbeginQty,sum(fdebit) as fdebit,sum(fcredit) as fcredit,sum(fdebitQty) as fdebitQty,sum(fcreditQty) as fcreditQty"
                    strSql &= " from"
                    strSql &= " (" & vbCr
                    strSql &= " select b.code as fAcctNo"
                    strSql &= " ,a.currentperiod as fPeriod"
                    strSql &= " ,((isnull(amountDr,0)+isnull(a.periodBeginAmountDr,0))-(isnull(amountCr,0)+isnull(a.periodBeginAmountCr,0)))*(case when b.dcdirection=652 then 1 else -1 end) as fBegin"
                    strSql &= " ,((isnull(quantityDr,0)+isnull(a.periodBeginQuantityDr,0))-(isnull(quantityCr,0)+isnull(a.periodBeginQuantityCr,0)))*(case when b.dcdirection=652 then 1 else -1 end) as fBeginQty"
                    strSql &= " ,0 as fDebit"
                    strSql &= " ,0 as fCredit"
                    strSql &= " ,0 as fDebitQty"
                    strSql &= " ,0 as fCreditQty"
                    strSql &= " from GL_Journal a"
                    strSql &= " right join AA_Account b on a.idaccount=b.id"
                    strSql &= " where a.year = " & CurYear
                    strSql &= " and a.currentperiod<" & iPeriod
                    strSql &= " " & vbCr
                    strSql &= " union all" & vbCr
                    strSql &= " select b.code as fAcctNo"
                    strSql &= " ,a.currentperiod as fPeriod"
                    strSql &= " ,(isnull(a.periodBeginAmountDr,0)-isnull(a.periodBeginAmountCr,0))*(case when b.dcdirection=652 then 1 else -1 end) as fBegin"
                    strSql &= " ,(isnull(a.periodBeginQuantityDr,0)-isnull(a.periodBeginQuantityCr,0))*(case when b.dcdirection=652 then 1 else -1 end) as fBeginQty"
                    strSql &= " ,isnull(amountDr,0) as fDebit"
                    strSql &= " ,isnull(amountCr,0) as fCredit"
                    strSql &= " ,isnull(quantityDr,0) as fDebitQty"
                    strSql &= " ,isnull(quantityCr,0) as fCreditQty"
                    strSql &= " from GL_Journal a"
                    strSql &= " left join AA_Account b on a.idaccount=b.id"
                    strSql &= " where a.year = " & CurYear
                    strSql &= " and a.currentperiod=" & iPeriod & " " & vbCr
                    strSql &= " ) b"
                    strSql &= " group by facctno"
                    strSql &= " ) a"
                    ' rtrim on both sides keeps trailing spaces in codes from breaking the prefix
                    ' roll-up into parent accounts.
                    strSql &= " RIGHT JOIN AA_Account b ON rtrim(a.facctno) LIKE rtrim(b.code) + '%'"
                    strSql &= " where b.accountingyear = " & CurYear
                    strSql &= " group by b.code"
                    strSql &= " order by 1,2"

                End If

                ' The fifth argument is False only for the first period and True for each later
                ' one, so the first period's call is told apart from the rest.
                If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSql, TranPgr, (iPeriod > BegPeriod)) = False Then Exit Function
                ' Stop is checked after every period, but the progress advances only once after
                ' the loop, so the whole balance export counts as one step.
                If TranPgr.Stoped Then Exit Function
            Next
            TranPgr.AddStep()
            iResult = True
        End If
        Return iResult
    End Function

    ''' <summary>
    ''' Builds one row per voucher entry in periods BegPeriod to EndPeriod of CurYear. The row holds
    ''' a leading null, date, period, type 1, voucher code, attachment count (0 when null), account
    ''' code, six item codes filled only where the account's flag is set, summary, amounts,
    ''' quantities and the fixed maker 'ADMIN'. Rows are ordered by period, type and code. Item
    ''' codes come through GL_Journal rows joined on the entry id.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim iResult As Boolean = False
        Dim strSql As String

        strSql = "select null,a.voucherdate as ZDRQ,a.accountingperiod as QJ,1 as PZLX,a.code,isnull(a.attachedvouchernum,0) as FJ,c.code as KMDM,(case when c.isauxaccdepartment=1 then e.code else '' end) as XMDM1,(case when c.isauxaccperson=1 then f.code else '' end) as XMDM2,(case when c.isauxacccustomer=1 then g.code else '' end) as XMDM3,(case when c.isauxaccsupplier=1 then h.code else '' end) as XMDM4,(case when c.isauxaccinventory=1 then i.code else '' end) as XMDM5,(case when c.isauxaccproject=1 then j.Code else '' end) as XMDM6,b.summary as ZY,isnull(b.amountdr,0) as JF,ISNULL(b.amountcr,0) as DF,ISNULL(b.quantitydr,0) as JFSL,ISNULL(b.quantitycr,0) as DFSL,'ADMIN' as ZDR from GL_Doc a left join GL_Entry b on a.id=b.idDocDTO left join AA_Account c on b.idaccount=c.id left join GL_Journal d on b.id=d.entryid left join AA_Department e on d.idauxAccDepartment=e.id left join AA_Person f on d.idauxAccPerson=f.id left join AA_Partner g on d.idauxAccCustomer=g.id left join AA_Partner h on d.idauxAccSupplier=h.id left join AA_Inventory i on d.idauxAccInventory=i.id left join AA_Project j on d.idauxAccProject=j.id where a.accountingperiod between " & BegPeriod & " and " & EndPeriod & "  and a.accountingyear=" & CurYear & "order by 3,4,5"

        If AccountdirectionIsInt Then

            ' The integer layout keeps only the customer item column. It also ties the journal row
            ' to the voucher's period, year, date and number, and orders by date after period,
            ' type and code.
            strSql = "select null,a.voucherdate as ZDRQ,a.accountingperiod as QJ,1 as PZLX,a.code,isnull(a.attachedvouchernum,0) as FJ,c.code as KMDM"
            strSql &= ",(case when c.isauxacccustomer=1 then g.code else '' end) as XMDM3"
            strSql &= ",b.summary as ZY,isnull(b.amountdr,0) as JF,ISNULL(b.amountcr,0) as DF,ISNULL(b.quantitydr,0) as JFSL,ISNULL(b.quantitycr,0) as DFSL,'ADMIN' as ZDR from GL_Doc a "
            strSql &= "left join GL_Entry b on a.id=b.idDocDTO "
            strSql &= "left join AA_Account c on b.idaccount=c.id "
            strSql &= "left join GL_Journal d on b.id=d.entryid and d.currentperiod=a.accountingperiod " & " and " & _
                " d.year=a.accountingyear and d.madedate=a.voucherdate and d.docno=a.code "
            strSql &= "left join AA_Partner g on d.idauxAccCustomer=g.id "
            strSql &= "where a.accountingperiod between " & BegPeriod & " and " & EndPeriod & " "
            strSql &= " and a.accountingyear=" & CurYear
            strSql &= "order by 3,4,5,2"

        End If

        ' The fifth argument is left at its default, and the item column count from
        ' OnTranProjectType is passed on.
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSql, TranPgr, , iMaxProjectCount) = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        iResult = True

        Return iResult
    End Function
#End Region

End Class
