' Exports financial voucher data from SQL Server databases that contain a FIN_Voucher table.
' OnLoadTree lists those databases, with one child node per organisation that has vouchers, and
' OnLoadTreeItem loads the year and period choices for the selected organisation. OnTranProc walks
' the checked organisation nodes. For each one, iniTranPar fills the shared fields (vAcct,
' sDBName, mAcct, m_sConn, sCompanyName) before handing the batch to the base form. OnMyTranProc
' writes the definition file and then each requested file type in a fixed order, reading those
' fields and stopping at the first step that fails.
Imports p8Form
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.clsExportTran
Imports CommLib.clsFile
Imports CommLib.clsFormExpand
Public Class VoucherExportForm
    Inherits frmP8Form

#Region "私有变量"
    '窗体信息
    Private mFormInfo As New clsForm
    '当前账帐套
    Dim vAcct As DataRow
    '当前导出年度，期间信息
    Dim m_sFile As String
    '进度条对象
    Dim pAvi As clsProgress
    '参数：年，期间
    Dim CurYear As Integer = iCurYear
    ''' <summary>
    ''' CurYear, BegPeriod, EndPeriod and iExportInfo take module-level values when the form is
    ''' created. OnMyTranProc reloads them at the start of every export, and OnLoadPeriod overwrites
    ''' CurYear with the chosen start year.
    ''' </summary>
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim iExportInfo As ArrayList = mArrExportInfo
    '数据库连接类型
    Private m_DataBaseType As eDataBaseType
    '连接字符串
    Dim m_sConn As String
    ''' <summary>
    ''' Set only to 0 here, in OnTranProjectType. It is passed as the count argument to the account,
    ''' yearly balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private sDBName As String
    Private mAcct As String
    Private colParent As String
    Private strCATEGORY As String
    Private dictData
#End Region

    '窗体事件

    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The base is started once with Nothing and again with mFormInfo after the settings below
        ' are filled in. That limits the form to financial export info and the SQL Server database
        ' type.
        MyBase.OnP8Start(Nothing)
        '设置窗体属性
        With mFormInfo
            .eCollectType = eCollectType.DataBase
            .IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
            .IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        End With
        '
        m_DataBaseType = eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' 查询
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo ErrPro

        Exit Function
ErrPro:

    End Function


    ''' <summary>
    ''' 重载AutoSearch,必须返回False
    ''' </summary>
    ''' <param name="StartPara"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' 重载模板生成文件
    ''' </summary>
    ''' <param name="dbname"></param>
    ''' <param name="v"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        ' The database list passed in is discarded, and the base receives a one-item list holding
        ' m_sFile instead.
        Dim tN As New ArrayList
        tN.Add(m_sFile)
        MyBase.OnTranTableProc(tN, v)
    End Sub

    ''' <summary>
    ''' 开始导出
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnTranProc() As Boolean
        ' Nothing runs unless the base input check passes. The progress bar and its step count
        ' must exist before GetNode, because every export step reports to pAvi.
        If Not MyBase.OnCheckInput Then Exit Function
        '实例化进度条对象
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        '设置进度条步长
        Dim p8Step As New clsProStep(Me)        '此行可以设定步长
        pAvi.xSetProgressStep(p8Step.OnGetSetp(), 0)
        ' Each checked organisation leaf starts one batch through iniTranPar, in tree order.
        Call GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function
    ''' <summary>
    ''' A node counts as an organisation when it is checked, has no children and its Tag is a
    ''' DataRow. Every other node is searched recursively; an unchecked leaf recurses into zero
    ''' children and does nothing. The True result reflects only the current level and is not passed
    ''' up by the recursive calls.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        For Each c As TreeNode In e.Nodes
            If c.Checked AndAlso c.Nodes.Count = 0 AndAlso c.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(c)
            Else
                GetNode(c)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' vAcct is the organisation row from OnLoadAcct, whose column 0 is OrgCode. The parent
        ' node's Tag is the database name string set in OnLoadTree.
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        sDBName = e.Parent.Tag
        mAcct = vAcct.Item(0)

        ' The connection comes either from the server combo box or from the IP, instance and port
        ' fields; both paths use the same user and password.
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        '名称
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' Every field assigned above must be set before this call, because the batch run reads
        ' them rather than the tree node.
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' 加载树
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        ' Any error abandons loading silently, keeping whatever nodes were already added.
        On Error GoTo ErrPro
        TVItems.Nodes.Clear()
        '根节点
        Dim NodeI As TreeNode
        Dim NodeC As TreeNode
        Dim i As Integer
        Dim j As Integer
        Dim AllDtData As DataTable
        Dim arrDB As ArrayList
        ' The first item of the list is a table whose column 0 holds database names.
        arrDB = OnLoadDB()
        If arrDB.Count = 0 Then Exit Sub
        Dim DtData As DataTable = arrDB(0)
        If DtData.Rows.Count = 0 Then Exit Sub
        '循环数据库
        For i = 0 To DtData.Rows.Count - 1
            NodeI = TVItems.Nodes.Add(DtData.Rows(i)(0))
            ' The database name is stored as a string Tag, which iniTranPar and OnLoadTreeItem
            ' read back through Parent.Tag.
            NodeI.Tag = DtData.Rows(i)(0)    '第一记录号
            sDBName = DtData.Rows(i)(0)
            ' m_sConn has to point at this database before OnLoadAcct, which connects with it.
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            '加载帐套
            AllDtData = OnLoadAcct()
            ' A database with no organisations stays as a childless root node.
            If IsNothing(AllDtData) OrElse AllDtData.Rows.Count = 0 Then Continue For
            ' "AcctData" is the marker OnLoadTreeItem checks to recognise organisation nodes.
            AllDtData.TableName = "AcctData"
            For j = 0 To AllDtData.Rows.Count - 1
                ' Column 1 is the "OrgCode|OrgName" text, and the whole row is kept as the Tag for
                ' later use.
                NodeC = NodeI.Nodes.Add(AllDtData.Rows(j)(1))
                NodeC.Tag = AllDtData.Rows(j)
            Next
            NodeI.Expand()
        Next
        iCompanyLevel = 1
        Call OnSelectFristAcct(TVItems)
        Exit Sub
ErrPro:
    End Sub
    ''' <summary>
    ''' Only organisation nodes (DataRow tags from the "AcctData" table) load years and periods. Any
    ''' error, including a node with no Tag, is reported in a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo ErrPro
        MyBase.OnLoadTreeItem(Nothing)
        If e.Tag.GetType Is GetType(DataRow) Then
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
                e.Nodes.Clear()
                sDBName = e.Parent.Tag
                mAcct = vAcct.Item(0)
                If InStr(e.Text, "|") > 0 Then
                    sCompanyName = Trim(Split(e.Text, "|")(1))
                Else
                    sCompanyName = Trim(e.Text)
                End If
                ' The connection must be set before OnLoadYear and OnLoadPeriod, which query
                ' FIN_Voucher through the shared client.
                If bolConWithServer Then
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                OnLoadYear(0, 0)
                ' OnLoadPeriod reads the start year from mFormInfo.iBegYear, so it comes after the
                ' year range is loaded.
                OnLoadPeriod(Nothing)
            End If
        End If
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
ErrPro:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Connects to master and asks xSQL_FindDB for databases matched by the FIN_Voucher table name.
    ''' After an error, the function returns the empty list it was first set to, so OnLoadTree exits
    ''' on Count = 0.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo ErrPro
        Dim AllArrData As New ArrayList
        OnLoadDB = AllArrData
        If bolConWithServer Then
            mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        ' The client is left pointing at master. OnLoadAcct therefore resets the connection string
        ' before it queries.
        AllArrData = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "FIN_Voucher", 0)
        If AllArrData.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return AllArrData
ErrPro:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrPro
        Dim StrSql As String = ""
        Dim AcctData As DataTable = Nothing
        OnLoadAcct = AcctData
        ' Returns Nothing when no database is selected, when the query fails or when it yields no
        ' rows. Otherwise it returns OrgCode, "OrgCode|OrgName" and OrgName for each organisation
        ' that has at least one voucher, ordered by code.
        If sDBName = "" Then Exit Function
        '
        StrSql = "select a.OrgCode " & _
                 " ,a.OrgCode + '|' + a.OrgName" & _
                 " ,a.OrgName " & _
                 " from AS_Orgs a " & _
                 " inner join (select distinct OrgCode from FIN_Voucher) b " & _
                 " on a.OrgCode=b.OrgCode " & _
                 " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = StrSql
        AcctData = mFormInfo.MyP8Client.GetDataTable
        If Not IsNothing(AcctData) AndAlso AcctData.Rows.Count <> 0 Then
            OnLoadAcct = AcctData
        End If
        Exit Function
ErrPro:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' The arguments are ignored. The base list is cleared first and then filled with the lowest
    ''' and highest CurrYear for the organisation.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        ' An aggregate without GROUP BY always returns one row, so the message below appears only
        ' when the query itself returns no table or no rows.
        Dim strSql As String = "select distinct min(CurrYear),max(CurrYear) "
        strSql &= " from FIN_Voucher "
        ' Single quotes are doubled so an organisation code containing an apostrophe stays one SQL
        ' literal. The same rule is used in every query below.
        strSql &= " where OrgCode = '" & Replace(vAcct(0).ToString, "'", "''") & "' "
        strSql &= " order by 1"
        mFormInfo.MyP8Client.CommandText = strSql
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim ds As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(ds) OrElse ds.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            iStartYear = xFormat(ds.Rows(0)(0), clsComm.iDataFormat.iInteger, Nothing, 0)
            iEndYear = xFormat(ds.Rows(0)(1), clsComm.iDataFormat.iInteger, Nothing, 0)
            MyBase.OnLoadYear(iStartYear, iEndYear)
        End If
    End Function

    ''' <summary>
    ''' Clears the base period list, then lists the distinct CurrMonth values for the organisation
    ''' in CurYear, in ascending order. It reuses the connection left by OnLoadYear.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim strSql As String
        Dim ds As Object
        Dim j As Integer
        Dim arr As New ArrayList
        CurYear = mFormInfo.iBegYear
        '固定期间
        strSql = "select distinct CurrMonth "
        strSql &= " from FIN_Voucher "
        strSql &= " where OrgCode = '" & Replace(vAcct(0).ToString, "'", "''") & "'"
        strSql &= " and CurrYear = " & CurYear
        strSql &= " order by 1"
        mFormInfo.MyP8Client.CommandText = strSql
        ds = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(ds) OrElse ds.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For j = 0 To ds.Rows.Count - 1
                arr.Add(ds.Rows(j)(0))
            Next
            MyBase.OnLoadPeriod(arr)
        End If
    End Function
#Region "导出"
    ''' <summary>
    ''' 导出期间信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        sSQL = ""
        ' Writes twelve monthly periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        ' A stop by the user ends the step before its progress step is counted, and a failed
        ' step ends OnMyTranProc before the steps after it.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    ''' <summary>
    ''' 导出项目类别
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        sSQL = ""
        ' The empty SQL string lets the export class produce the project-type file with its own
        ' content.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' 导出项目信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        sSQL = ""
        ' Uses an empty query, the same as the project-type step.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    '科目编码
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False
        ' Maps FIN_Codes to export columns. The category is the first character of the code, and
        ' CodeDirection 0 becomes -1 while any other value becomes 1. A father code of '0' becomes
        ' an empty parent, and HASNEXT '0' marks a leaf with '1'. For example, code 1001 with
        ' FATHERCODE '0' and HASNEXT '0' gives category "1", parent "" and leaf flag "1".
        sSQL = "SELECT " &
                " Code" &
                " ,CodeName" &
                " ,LEFT(Code,1)" &
                " ,CASE WHEN CodeDirection = 0 THEN -1 ELSE 1 END" &
                " ,0 " &
                " ,CASE WHEN FATHERCODE = '0' THEN '' ELSE FATHERCODE END" &
                " ,CODEGRADE" &
                " ,CASE WHEN HASNEXT = '0' THEN '1' ELSE '0' END " &
                " FROM FIN_Codes "
        ' Includes codes for this organisation as well as codes shared by all organisations (NULL
        ' OrgCode).
        sSQL &= " WHERE (OrgCode = '" & Replace(vAcct(0).ToString, "'", "''") & "' OR OrgCode IS NULL) "
        sSQL &= " ORDER BY 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    '期初余额
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        '普通年初数
        If OnIsZZGLBal(mFormInfo) Then
            '按期间累加数
            sSQL = "SELECT a.Code" &
                    " ,a.CURRMONTH " &
                    " ,a.BeginSum * (CASE WHEN a.BeginDirection = 0 THEN -1 ELSE 1 END) * (CASE WHEN b.CodeDirection = 0 THEN -1 ELSE 1 END)" &
                    " ,0  " &
                    " ,a.DebitSum  " &
                    " ,a.LendSum  " &
                    " ,0  " &
                    " ,0  " &
                    " FROM dbo.FIN_VoucherSum a " &
                    " left join FIN_Codes b on a.Code = b.Code " &
                    " and (b.OrgCode = '" & Replace(vAcct(0).ToString, "'", "''") & "' OR b.OrgCode IS NULL) "
            sSQL &= " WHERE CURRYEAR = " & CurYear
            sSQL &= " AND CURRMONTH >= " & BegPeriod
            sSQL &= " AND CURRMONTH <= " & EndPeriod
            sSQL &= " AND A.OrgCode = '" & Replace(vAcct(0).ToString, "'", "''") & "' "
            sSQL &= " ORDER BY 2,1"
            '导出
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()
        Else '以年来导出
            ' Only the opening balance of the BegPeriod month is exported, one row per code.
            sSQL = "SELECT a.Code" &
                    " ,a.BeginSum * " &
                    " (CASE WHEN a.BeginDirection = 0 THEN -1 ELSE 1 END) " &
                    " * (CASE WHEN b.CodeDirection = 0 THEN -1 ELSE 1 END)" &
                    " ,0  " &
                    " FROM dbo.FIN_VoucherSum a " &
                    " left join FIN_Codes b on a.Code = b.Code " &
                    " and (b.OrgCode = '" & Replace(vAcct(0).ToString, "'", "''") & "' OR b.OrgCode IS NULL) "
            sSQL &= " WHERE CURRYEAR = " & CurYear
            sSQL &= " AND CURRMONTH = " & BegPeriod
            sSQL &= " AND A.OrgCode = '" & Replace(vAcct(0).ToString, "'", "''") & "' "
            sSQL &= " ORDER BY 1"
            '导出
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function
    '本期凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        ' The first column is a constant null. The left join keeps vouchers that have no detail
        ' lines, with null detail columns. Sorting by date, month, sign and number keeps the lines
        ' of one voucher together.
        sSQL = "select null" & _
                     " ,a.VoucherDate" & _
                     " ,a.CurrMonth" & _
                     " ,a.VoucherSign" & _
                     " ,a.VoucherNo" & _
                     " ,a.DocNum" & _
                     " ,b.Code" & _
                     " ,b.Digest" & _
                     " ,b.DebitSum" & _
                     " ,b.LendSum" & _
                     " ,b.DebitQty" & _
                     " ,b.LendQty" & _
                     " ,a.VoucherPsn " & _
                     " from FIN_Voucher a " & _
                     " left join FIN_VoucherDetail b on a.SysID=b.SysID "
        sSQL &= " where a.CurrYear = " & CurYear
        ' BETWEEN includes both ends, so periods 3 to 5 take months 3, 4 and 5.
        sSQL &= " and a.CurrMonth Between " & BegPeriod & " and " & EndPeriod
        sSQL &= " and a.OrgCode= '" & Replace(vAcct(0).ToString, "'", "''") & "'"
        sSQL &= " order by 2,3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function


    ''' <summary>
    ''' 执行自定义生成文件
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnMyTranProc() As Boolean
        ' Any runtime error is written to the export log, and the function then returns False.
        On Error GoTo ErrPro
        OnMyTranProc = False
        ' Globals are read again because the selection can change between exports, after the form
        ' was created.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") Then Exit Function
        pAvi.xAddStep()
        ' Steps run only when financial info is requested, in this fixed order, and each runs only
        ' if its file type was chosen. The first step that fails or is stopped ends the export
        ' without calling OnExportOK.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                '期间
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProjectType) Then
                '项目类别
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProject) Then
                '项目信息
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportAccount) Then
                '科目编码
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                '期初余额
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                '本期凭证
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        ' Reached only after every selected step has succeeded.
        mExportClass.OnExportOK()
        Return True
ErrPro:
        xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        ' True when the given file type is in the selected export file list, with the enum
        ' compared through its numeric value.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
#End Region
#Region "私有函数"
    '表名称
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = RTrim(sTableName)
        fn_TBName = sTableName & mAcct
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function
#End Region

End Class
