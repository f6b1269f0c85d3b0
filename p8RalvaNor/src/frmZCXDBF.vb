' Reads a desktop accounting package's FoxPro data files and exports its financial data through
' the shared p8Form export framework. Account sets come from the UNIT table in the chosen folder
' and are shown as tree nodes whose Tag holds the set's row. Selecting a node loads that set's
' years from the YEAR table and its months from Z_PZMSG. On transfer, each checked leaf node
' points the shared client at that set's per-year folder and starts the base batch. OnMyTranProc
' then writes the selected export files in a fixed order. Steps pass state through fields such as
' DWDM, sConn, m_sConn, vAcct and CurYear, so the tree must be loaded before the year, period and
' transfer steps run.
Imports CommLib.DBExpand
Imports p8Form
Imports System.IO
Imports CommLib
Public Class frmZCXDBF
    Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Row of the account-set table for the selected or processed node. Column 0 is the unit code
    ''' and column 2 is the folder that holds the per-year data subfolders.
    ''' </summary>
    Private vAcct As DataRow            '帐套信息
    Private m_sFile As String
    Private pAvi As clsProgress             '进度条
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private m_sConn As String           '账套连接字符串
    ''' <summary>
    ''' Reset to 0 by the project-type step and passed as the last argument to the account, balance
    ''' and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    Private mDBName As String = ""
    ''' <summary>
    ''' Unit code of the selected node, used to filter the YEAR query.
    ''' </summary>
    Private DWDM As String = ""
    ''' <summary>
    ''' Connection to the folder holding UNIT and YEAR. OnLoadAcctFile builds it and OnLoadYear
    ''' reuses it.
    ''' </summary>
    Private sConn As String = ""
    ''' <summary>
    ''' Copies the shared year, period range and export selection into fields. OnMyTranProc reads
    ''' them again before exporting.
    ''' </summary>
    Sub New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    ''' <summary>
    ''' Sets the form up for local FoxPro files with only the financial export. Account sets come
    ''' from UNIT.DBF and data is chosen as a folder. The base is called once with Nothing and again
    ''' with the filled settings.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_FoxProv}
        '帐套选择
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "UNIT.DBF"
        mFormInfo.AcctFileCaption = "中财信帐套文件 (a_dwdm.DBF)"
        '数据选择
        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = ""
        mFormInfo.DataFileCaption = "请选择中财信财务软件PUBDATA数据文件存放路径"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns an empty list, so search finds no sources.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim sGetInfo As New Hashtable
        Dim arr As New ArrayList

        Return arr

    End Function

    ''' <summary>
    ''' Returns False for any start parameter.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrHandle
        Return False
ErrHandle:
    End Function
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo ErrHandle
        Dim acct As New DataTable
        Dim acctInfo As DataTable
        ' The return value is bound here to a column-less empty table. The Exit Function paths and
        ' the error handler return that table; only the normal path returns the filled one.
        OnLoadAcctFile = acct

        If Not File.Exists(sFile) Then
            If Not Directory.Exists(sFile) Then Exit Function
        Else
            ' A picked file is replaced by its folder, because the FoxPro connection is opened on
            ' a directory.
            sFile = CommLib.clsFile.GetParentPath(sFile)
        End If


        sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, "", "", "", txtUID.Text, txtPWD.Text, "", "", "")

        Dim sSql As String

        sSql = "select DWDM"
        sSql &= ",DWDM+'|'+DWMC"
        sSql &= ",DWMC"
        ' The fourth column builds each set's data folder from the parent of the connection folder
        ' plus USER and the unit code, so code 001 gives ...\USER001.
        sSql &= ",'" & Replace(CommLib.clsFile.GetParentPath(sFile), "'", "''") & "\'+ 'USER' + DWDM"
        sSql &= " from UNIT "
        sSql &= " order by DWDM"


        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        acctInfo = mFormInfo.MyP8Client.GetDataTable

        acct = New DataTable
        acct.TableName = "AcctData"
        acct.Columns.Add("ZtBh")
        acct.Columns.Add("ZtName")
        acct.Columns.Add("Database")
        acct.Columns.Add("ServerName")
        acct.Columns.Add("DBType")
        acct.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        acct.Columns.Add("DispName")
        If Not IsNothing(acctInfo) AndAlso acctInfo.Rows.Count <> 0 Then
        Else
            MsgBox("中财信财务软件帐套信息丢失!", MsgBoxStyle.Information)
            Exit Function
        End If
        Dim i As Integer
        Dim Row As DataRow
        For i = 0 To acctInfo.Rows.Count - 1 Step 1
            ' Rows with an empty unit code are skipped. DispName keeps the code|name text that
            ' iniTranPar later splits.
            If clsComm.xFormat(acctInfo.Rows(i)(0), clsComm.iDataFormat.iString) <> "" Then
                Row = acct.NewRow
                Row("ZtBh") = clsComm.xFormat(acctInfo.Rows(i)(0), clsComm.iDataFormat.iString)
                Row("ZtName") = clsComm.xFormat(acctInfo.Rows(i)(2), clsComm.iDataFormat.iString)
                Row("Database") = clsComm.xFormat(acctInfo.Rows(i)(3), clsComm.iDataFormat.iString)
                Row("ServerName") = cobServer.Text
                Row("DBType") = m_DataBaseType
                Row("DispName") = clsComm.xFormat(acctInfo.Rows(i)(1), clsComm.iDataFormat.iString)
                acct.Rows.Add(Row)
            End If
        Next

        Return acct
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        OnLoadDataFile = OnLoadAcctFile(sFile)
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Clears the base year range before the query, so every failure path ends by passing 0 to
        ' 0.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrHandle
        Dim sSql As String
        '初始化年度初始值
        '年度初始值要进行过滤访问相应帐套的年度
        sSql = " select distinct YEAR "
        sSql &= " from YEAR "
        sSql &= " WHERE DWDM = '" & Replace(DWDM, "'", "''") & "'"
        sSql &= " ORDER BY 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim d As DataTable = mFormInfo.MyP8Client.GetDataTable()
        Dim iBeg, iEnd As Integer
        ' Ascending order makes row 0 the earliest year and the last row the latest, so 2008,
        ' 2009, 2010 gives 2008 to 2010. An empty result, or a first year of 0 or less, leaves
        ' both years at 0.
        If IsNothing(d) OrElse d.Rows.Count = 0 OrElse d.Rows(0)(0) <= 0 Then
            MsgBox("中财信财务软件当前年度信息丢失!", MsgBoxStyle.Critical)
            GoTo Over
        Else
            iBeg = d.Rows(0)(0)
            iEnd = d.Rows(d.Rows.Count - 1)(0)
        End If

Over:
        MyBase.OnLoadYear(iBeg, iEnd)
        Exit Function
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function


    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrHandle
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String
        Dim d As DataTable = Nothing
        Dim arr As New ArrayList

        '初始化期间
        '期间初始值要进行过滤访问相应帐套的期间数
        CurYear = mFormInfo.iBegYear

        ' Each year's data lives in a subfolder named by the year, for example ...\USER001\2010.
        mDBName = Trim(vAcct(2)) & "\" & CurYear
        If bolConWithServer = True Then
            ' bolConWithServer chooses between the stored server settings and the IP, instance and
            ' port boxes.
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If

        ' Months come from the MAXPZRQ dates in Z_PZMSG for CurYear. If none are found, the base
        ' receives an empty list.
        sSql = " select distinct month(MAXPZRQ) "
        sSql &= " from Z_PZMSG "
        sSql &= " where year(MAXPZRQ)='" & CurYear & "'"
        sSql &= " ORDER BY 1 "
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        d = mFormInfo.MyP8Client.GetDataTable()
        If Not IsNothing(d) AndAlso d.Rows.Count <> 0 Then
        Else
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            GoTo Over
        End If


        Dim i As Integer
        For i = 0 To d.Rows.Count - 1
            arr.Add(d.Rows(i)(0))
        Next
Over:
        MyBase.OnLoadPeriod(arr)
        Exit Function
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrHandle
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        '树结构
        Dim acct As DataTable = Nothing

        m_sFile = sFile
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            acct = OnLoadAcctFile(sFile)
        Else
            acct = OnLoadDataFile(sFile)
        End If


        Dim ParentNode As TreeNode
        Dim i As Integer
        For i = 0 To acct.Rows.Count - 1
            ' Node text is DispName (column 5) and Tag holds the whole row, which OnLoadTreeItem
            ' and iniTranPar read back.
            ParentNode = TVItems.Nodes.Add(acct.Rows(i)(5))
            ParentNode.Tag = acct.Rows(i)
        Next
        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)
        Exit Sub
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            ' Order matters here. DWDM must be set before OnLoadYear runs, and CurYear is then
            ' read from the year range that call stored.
            DWDM = vAcct(0)
            OnLoadYear(0, 0)
            CurYear = mFormInfo.iBegYear
            mDBName = Trim(vAcct(2)) & "\" & CurYear
            txtCustName.Text = e.Text
            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub
    ''' <summary>
    ''' Walks the tree depth-first. A checked leaf whose Tag is a DataRow runs a full transfer
    ''' through iniTranPar; for any other node, its children are searched. The result is True only
    ''' when a match is among the direct children of e.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim Node As TreeNode
        For Each Node In e.Nodes
            If Node.Checked AndAlso Node.Nodes.Count = 0 AndAlso Node.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(Node)
            Else
                GetNode(Node)
            End If
        Next
    End Function

    ''' <summary>
    ''' Points the shared client at the node's set for the start year and takes the company name
    ''' from the text after the bar. For example, 001|Name gives Name, and text without a bar is
    ''' used whole. It then runs the base batch. Logins here come from the form's text boxes, not
    ''' the stored account credentials.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        CurYear = mFormInfo.iBegYear
        vAcct = CType(e.Tag, DataRow)
        mDBName = Trim(vAcct(2)) & "\" & CurYear
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, "", "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        ' Stops if the base input check fails. Otherwise it sets up a single progress bar, sizes
        ' its steps, transfers every checked set and finishes the batch.
        If Not MyBase.OnCheckInput Then Exit Function
        '初始化计数大小
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim proStep As New clsProStep(Me)
        '开始提取临时分录数据
        pAvi.xSetProgressStep(proStep.OnGetSetp)

        GetNode(TVItems)

        MyBase.OnTranBatchOK()

    End Function


    Public Overrides Function OnMyTranProc() As Boolean

        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        '导出选择的数据 当前导出为全部导出
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then GoTo Over
        pAvi.xAddStep()
        ' Each step runs only if its file type was chosen. A failing step returns False at once
        ' and OnExportOK is skipped. The project-type step runs before the account, balance and
        ' voucher steps, because it resets iMaxProjectCount.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
Over:
    End Function


    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        '生成期间信息

        sSql = "select month(MAXPZRQ) "
        ' The second column is the first day of the month as text; a MAXPZRQ in March 2010 gives
        ' 2010-03-01.
        sSql &= ",year(MAXPZRQ) & '-' & Format(month(MAXPZRQ), '00') & '-' & '01' "
        sSql &= ",MAXPZRQ"
        sSql &= " from Z_PZMSG "
        sSql &= " where year(MAXPZRQ)='" & CurYear & "'"
        sSql &= " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi, False) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function


    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        ' No project data is read here. An empty project-type file is written and the project
        ' count is reset to 0.
        iMaxProjectCount = 0

        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False

        ' Writes an empty project file.
        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProject, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        '生成科目信息
        '科目代码,科目名称,科目级别,借贷方向,是否核算项目

        sSql = "SELECT KMDM "
        sSql &= " ,KMMC "
        ' The level column is the first character of the code. Direction is -1 when YEFX is '2'
        ' and 1 otherwise, and the last column marks every account as having no project
        ' accounting.
        sSql &= " ,left(KMDM,1) "
        sSql &= " ,iif(YEFX='2',-1,1) "
        sSql &= " ,0 "
        sSql &= " FROM KM"
        sSql &= " Order By 1 "

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False
        Dim i, iYear As Integer
        '功能：期初余额信息生成
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' Per-period mode writes one block per period. The opening balance is NCYE plus each
            ' earlier month's debit minus credit, so period 3 gives NCYE + JFE01 - DFE01 + JFE02 -
            ' DFE02, followed by JFE03 and DFE03. The inner variable iYear counts months.
            For i = BegPeriod To EndPeriod
                sSql = " select  KMDM, "
                sSql &= i
                sSql &= " , NCYE "
                For iYear = 1 To i - 1
                    sSql &= " + JFE" & Format(iYear, "00") & "- DFE" & Format(iYear, "00")
                Next
                sSql &= " , 0 "
                sSql &= " ,JFE" & Format(i, "00")
                sSql &= " ,DFE" & Format(i, "00")
                sSql &= " ,0 ,0 "
                sSql &= " from HZ "
                sSql &= " order by 1 "


                ' The sixth argument is False for the first period and True for each later one.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                        mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod)) Then Exit Function

                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Otherwise only the year-start balance NCYE is exported for each account.
            sSql = ""
            sSql = " select  KMDM "
            sSql &= " , NCYE "
            sSql &= " , 0 "
            sSql &= " from HZ "
            sSql &= " order by 1 "

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) Then Exit Function

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        '期间范围分录导出
        Dim sSql As String = ""
        Dim i As Integer
        OnTranGLVoucher = False

        sSql = ""
        ' Each period's vouchers are in their own table, joined by UNION ALL; periods 2 to 3 read
        ' Z_PZ02 and Z_PZ03. The leading NULL fills the first output column.
        For i = BegPeriod To EndPeriod
            If sSql = "" Then
                sSql = "SELECT NULL"
            Else
                sSql &= " union all SELECT NULL "
            End If
            sSql &= ",PZRQ "
            sSql &= ",month(PZRQ)"
            sSql &= ",PZLX "
            sSql &= ",PZH"
            sSql &= ",FJ"
            sSql &= ",KMDM"
            sSql &= ",ZY"
            sSql &= ",J"
            sSql &= ",D"
            sSql &= ",0"
            sSql &= ",0"
            sSql &= ",ZDY"
            sSql = sSql & " FROM Z_PZ" & Format(i, "00")
        Next i
        ' Sorting by columns 3, 4 and 5 orders rows by month, voucher type and voucher number
        ' across all the joined tables.
        sSql &= " order by 3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
                mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True

    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number so it can be matched against the list of chosen file
        ' types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
