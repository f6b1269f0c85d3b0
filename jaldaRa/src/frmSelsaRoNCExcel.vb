' Reads accounting data exported to Excel workbooks (*.xls;*.xlsx) through the p8Form framework.
' OnP8Start sets the form up for local Excel files. OnLoadTree reads a workbook into a one-row
' account table shown as tree nodes, OnLoadTreeItem applies the chosen node and refills years and
' periods, and OnTranProc runs one batch for each checked node. The workbook layout is read from
' dictBalFile and dictVchFile by OnLoadDataFile, OnLoadYear and OnLoadPeriod. Node rows are read
' by column position, so the AcctData column order is shared by OnLoadTree, OnLoadTreeItem and
' iniTranPar.
Imports System.IO
Imports System.Data
Imports CommLib
Imports SysProg
Imports System.Runtime.CompilerServices
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmSelsaRoNCExcel
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings passed to the base in OnP8Start. They are later read for the file path, database
    ''' type, collect style, server credentials and begin year.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm

    ''' <summary>
    ''' Workbook path last given to OnLoadTree.
    ''' </summary>
    Dim m_sFile As String = ""

    ''' <summary>
    ''' Row of the AcctData table taken from the selected or checked tree node; its values are read
    ''' by position.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer

    Private lDays As Integer
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Overwritten from mFormInfo.eDataBaseType in OnLoadTree and written into the DBType column of
    ''' each account row.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Excel
    Private iExportInfo As ArrayList = mArrExportInfo
    Private iMaxProjectCount As Integer
    Private mDBName As String = ""
    ''' <summary>
    ''' Built first for the Excel workbook in OnLoadDataFile, then rebuilt for the account database
    ''' whenever a node is selected or transferred.
    ''' </summary>
    Private m_sConn As String
    ' 帐套信息
    Private iUse_Year As Integer
    Dim iCur_Year As Integer
    Private iBegPrd As Integer
    Private iEndPrd As Integer
    Private m_Table As String  '当前表
    Private sID As String = ""
    Private m_P8Client As P8Client

    ''格式 list
    Private strAcctFile As String
    Private strVchFile As String
    Private strBalFile As String

    Private dictAcctFile As Dictionary(Of String, Object)
    ''' <summary>
    ''' Read through the keys "TableCount", "t_balN", "t_balN_SheetName", "t_balN_BegYear" and
    ''' "t_balN_BegPeriod", with N counting from 1.
    ''' </summary>
    Private dictBalFile As Dictionary(Of String, Object)
    ''' <summary>
    ''' Read through the keys "TableCount", "t_vch1" and "t_vch1_SheetName".
    ''' </summary>
    Private dictVchFile As Dictionary(Of String, Object)
    ''' <summary>
    ''' Its "xlsVersion" entry goes into the Excel Extended Properties of each workbook connection
    ''' string.
    ''' </summary>
    Private dictSet As Object

    ''所有文件的总数
    Private iTotalFileCount As Long
    ' 错误信息
    Private strErrMsg As String


    Private indexYear As Integer
    Private iReadRow As Integer = 8
    Private iReadHeadRow As Integer = 15

#Region " Windows 窗体设计器生成的代码 "

    Public Sub New()
        MyBase.New()

        'Windows 窗体设计器需要该调用。
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化

    End Sub

    '窗体重写 dispose 以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    'Windows 窗体设计器要求以下过程
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Text = "Form1"

    End Sub

#End Region

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        '窗体初始化时有效位置 p8Form._Load
        MyBase.OnP8Start(Nothing)
        ' Limits the source to local Excel files picked one at a time, the financial export and
        ' the Excel database type, before the base is started again with these settings.
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_Excel}

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.xls;*.xlsx"
        mFormInfo.DataFileCaption = "用友NC_Excel文件 (*.xls;*.xlsx)"
        MyBase.OnP8Start(mFormInfo)

        dictSet = New Dictionary(Of String, Object)
        dictSet("xlsVersion") = "8.0"

    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim htblTreeQuery As New Hashtable
        Dim arrTreeQuery As New ArrayList
        Dim strMK As String = ""
        Dim strSub As String = ""
        Return arrTreeQuery
    End Function

    ''' <summary>
    ''' Accepts the start parameter only when it names an existing file, storing it as the account
    ''' file and in cobServer; any other value, or an error, leaves the result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        'Auto调起时只响应单一账套文件，没有组合账套的情况
        On Error GoTo L0
        Dim blnReturn As Boolean = False
        If StartPara <> "" Then
            If IO.File.Exists(StartPara) = True Then
                mFormInfo.mAcctFile = StartPara
                Me.cobServer.Text = StartPara
                blnReturn = True
            End If
        End If
L0:
        Return blnReturn

    End Function

    ''' <summary>
    ''' Wraps OnLoadDataFile with an error message box; after an error the result is Nothing, so
    ''' OnLoadTree stops.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Dim dtblReturn As New DataTable
        Return OnLoadDataFile(sFile)
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Reads the account-set name from the first balance workbook, or failing that the first
    ''' voucher workbook, and returns it as a one-row AcctData table; returns Nothing when the file
    ''' is missing, a check fails or no name is found.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim drSub As DataRow
        Dim dtblSub As DataTable
        Dim strSQL As String
        Dim strRTn As DataTable = Nothing
        Dim tbname As String
        Dim tblname As Object
        Dim rs As Object
        If IO.File.Exists(sFile) = False Then Exit Function

        If Me.onExcelNumCheck(sFile) = False Then

            CommLib.ModPub.MsgBox(Me.strErrMsg, MsgBoxStyle.Information, "")

            Exit Function
        End If
        ''需加输入数据的合适性检查
        If Me.onExcelDataCheck(sFile) = False Then

            If dictBalFile("TableCount") > 0 Then
                CommLib.ModPub.MsgBox("未找到凭证表或格式不对", MsgBoxStyle.Information, "")
            ElseIf dictVchFile("TableCount") > 0 Then
                CommLib.ModPub.MsgBox("未找到科目余额表或格式不对", MsgBoxStyle.Information, "")

            Else
                CommLib.ModPub.MsgBox("未找到科目余额表和凭证表", MsgBoxStyle.Information, "")

            End If
            Exit Function
        End If

        ' HDR=NO makes the provider name the columns F1, F2 and so on with no header row, and
        ' IMEX=1 reads mixed-type columns as text.
        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "" & dictBalFile("t_bal1") & "", "", "", "", "", "", "", "", "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
        '应该读取弹出框的table1:  dictBalFile("t_bal1")

        m_P8Client = New P8Client(DBExpand.eDataBaseType.eDB_Excel)
        m_P8Client.ConnectionString = m_sConn
        tblname = DBExpand.xSQL_GetTables(m_P8Client, "")

        Dim lTableCount As Integer
        lTableCount = tblname.Rows.Count

        ' Takes the name from the row whose F1 contains the accounting-unit label. The name is the
        ' text after F1's first five characters, or F2 when F1 holds no more than those five; the
        ' expression fills three columns so that index 1 holds the name.
        strSQL = "select '001'"
        strSQL = strSQL & ",iif(mid([F1],6,len([F1])-5)='',[F2],mid([F1],6,len([F1])-5)) "
        strSQL = strSQL & ",iif(mid([F1],6,len([F1])-5)='',[F2],mid([F1],6,len([F1])-5)) "
        strSQL = strSQL & ",iif(mid([F1],6,len([F1])-5)='',[F2],mid([F1],6,len([F1])-5)) "

        strSQL = strSQL & "from [" & dictBalFile("t_bal1_SheetName") & "] "
        strSQL = strSQL & "where [F1] like '%核算单位%'"

        m_P8Client.CommandText = strSQL
        ' Rows come back indexed as (column, row), so rs(1, 0) below is the name from the first
        ' matching row.
        rs = DBExpand.xSQL_GetRows(m_P8Client, "")
        ''帐套名需在第三、四行
        If IsNothing(rs) Then

            ' Fallback to the voucher workbook, where the label ends in a colon. A colon at
            ' position 3 of a 6-character F1 leaves 3 characters, which are used as the name; at
            ' position 3 of 5 only 2 remain, so F2 is used.
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "" & dictVchFile("t_vch1") & "", "", "", "", "", "", "", "", "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
            m_P8Client.ConnectionString = m_sConn

            tblname = DBExpand.xSQL_GetTables(m_P8Client, "")

            ' The first listed table, used only by the last fallback.
            tbname = Trim(tblname.Rows(0)("TABLE_NAME").ToString())
            lTableCount = tblname.Rows.Count

            strSQL = "select '001'"
            strSQL = strSQL & ",iif(len([F1])-instr(1,[F1],':')<=2,[F2],mid([F1],instr(1,[F1],':')+1,len([F1])-instr(1,[F1],':'))) "
            strSQL = strSQL & ",iif(len([F1])-instr(1,[F1],':')<=2,[F2],mid([F1],instr(1,[F1],':')+1,len([F1])-instr(1,[F1],':'))) "
            strSQL = strSQL & ",iif(len([F1])-instr(1,[F1],':')<=2,[F2],mid([F1],instr(1,[F1],':')+1,len([F1])-instr(1,[F1],':'))) "
            strSQL = strSQL & "from [" & dictVchFile("t_vch1_SheetName") & "] "
            strSQL = strSQL & "where [F1] like '%单位:%'"

            m_P8Client.CommandText = strSQL
            rs = DBExpand.xSQL_GetRows(m_P8Client, "")
            If IsNothing(rs) Then
                ' Last fallback gives a fixed company label for any row of the first table.
                strSQL = "select distinct '001','公司','公司','公司'"
                strSQL = strSQL & " from [" & tbname & "]"
                m_P8Client.CommandText = strSQL
                rs = DBExpand.xSQL_GetRows(m_P8Client, "")
                If IsNothing(rs) Then
                    Call ModPub.MsgBox("无可用帐套信息", MsgBoxStyle.Information, "")
                    Exit Function
                End If
            End If

        End If

        ' Columns are read by position: OnLoadTree shows column 5 (DispName), and OnLoadTreeItem
        ' and iniTranPar read 0, 2, 6, 7, 8 and 9. Inserting or moving a column shifts all of
        ' these.
        dtblSub = New DataTable
        dtblSub.TableName = "AcctData"
        dtblSub.Columns.Add("ZtBh") ''帐套编号
        dtblSub.Columns.Add("ZtName") ''帐套名称
        dtblSub.Columns.Add("Database") ''帐套库名
        dtblSub.Columns.Add("ServerName") ''服务器名
        dtblSub.Columns.Add("DBType", GetType(DBExpand.eDataBaseType)) '' 数据库类型
        dtblSub.Columns.Add("DispName") ''显示名称
        dtblSub.Columns.Add("Use_Month")
        dtblSub.Columns.Add("Use_Year")
        dtblSub.Columns.Add("NIAN")
        dtblSub.Columns.Add("YUE")
        drSub = dtblSub.NewRow
        ' ZtBh receives the constant 001 from the first column; the name is copied alike into
        ' ZtName, Database, ServerName and DispName.
        drSub("ZtBh") = rs(0, 0)
        drSub("ZtName") = rs(1, 0)
        drSub("Database") = rs(1, 0)
        drSub("ServerName") = rs(1, 0)
        drSub("DBType") = m_DataBaseType
        drSub("DispName") = rs(1, 0)


        ' Zero here makes the year and period fields copied from this row in OnLoadTreeItem zero
        ' as well.
        drSub("Use_Month") = 0
        drSub("Use_Year") = 0
        drSub("NIAN") = 0
        drSub("YUE") = 0

        dtblSub.Rows.Add(drSub)

        strRTn = dtblSub

        Return strRTn
    End Function

    ''' <summary>
    ''' Resets the base year range, sorts the begin years of all balance tables, and passes the
    ''' first and last to the base so the range spans every table.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        ''加载年份树
        ''读取表信息

        Dim strYear As String = ""
        ' With no balance table the base stays reset and the result is False.
        If dictBalFile("TableCount") <= 0 Then
            CommLib.ModPub.MsgBox("无可用年度信息", MsgBoxStyle.Information, "")
            Exit Function
        End If


        Dim yeartmp As Object
        Dim l As Long
        Dim i As Integer
        ReDim yeartmp(0, CInt(dictBalFile("TableCount") - 1))
        For l = 0 To CLng(dictBalFile("TableCount") - 1)
            yeartmp(0, l) = dictBalFile("t_bal" & (l + 1) & "_BegYear")
            Application.DoEvents()
        Next
        ' Bubble sort: TableCount passes, each swapping adjacent entries that are out of order,
        ' give ascending begin years. Begin years Y+2, Y and Y+1 become Y, Y+1, Y+2, and the base
        ' receives Y and Y+2.
        For i = 1 To dictBalFile("TableCount")
            For l = 0 To CLng(dictBalFile("TableCount") - 1)
                If l >= 1 Then
                    If yeartmp(0, l) < yeartmp(0, l - 1) Then
                        Dim cur As String = yeartmp(0, l - 1)
                        yeartmp(0, l - 1) = yeartmp(0, l)
                        yeartmp(0, l) = cur
                    End If
                End If
                Application.DoEvents()
            Next

        Next
        MyBase.OnLoadYear(yeartmp(0, 0), yeartmp(0, UBound(yeartmp, 2)))

        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function
    ''' <summary>
    ''' Ignores arrPeriod and builds the period list from the begin period of the balance table
    ''' whose begin year matches mFormInfo.iBegYear, through 12.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)

        Dim strPeriod As String = ""
        ''需动态添加期间
        Dim arrPeriodDynamic As New ArrayList
        Dim i As Integer
        CurYear = mFormInfo.iBegYear
        iBegPeriod = 1
        iEndPeriod = 12
        ' Only the first matching table counts; with no match the range stays 1 to 12.
        For i = 1 To dictBalFile("TableCount")
            If Trim(dictBalFile("t_bal" & i & "_BegYear")) = CStr(CurYear) Then

                ' A leading zero is dropped by keeping the last character, so 03 becomes 3 and the
                ' list covers periods 3 to 12, ten entries; a value such as 10 is used as given.
                iBegPeriod = IIf(Strings.Left(dictBalFile("t_bal" & i & "_BegPeriod"), 1) = "0", Strings.Right(dictBalFile("t_bal" & i & "_BegPeriod"), 1), dictBalFile("t_bal" & i & "_BegPeriod"))
                Exit For
            End If
            Application.DoEvents()
        Next

        ''加载期间范围
        For i = 0 To iEndPeriod - iBegPeriod
            arrPeriodDynamic.Add(iBegPeriod + i)
        Next
        MyBase.OnLoadPeriod(arrPeriodDynamic)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Clears the tree and records the file. It then adds one node per returned row, with DispName
    ''' as text and the DataRow as Tag; an empty path or a Nothing result leaves the tree empty.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo L0

        m_DataBaseType = mFormInfo.eDataBaseType
        ''加载账套到树
        Me.TVItems.Nodes.Clear()
        Dim dtblAcct As DataTable = Nothing
        m_sFile = sFile
        mFormInfo.mAcctFile = sFile
        If Trim(sFile) = "" Then Exit Sub
        ' Both styles end in OnLoadDataFile; the account style goes through the wrapper that
        ' reports errors.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            dtblAcct = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            dtblAcct = OnLoadDataFile(sFile)
        End If
        If dtblAcct Is Nothing Then Exit Sub


        Dim nCBTree As Windows.Forms.TreeNode
        Dim i As Integer
        For i = 0 To dtblAcct.Rows.Count - 1
            nCBTree = Me.TVItems.Nodes.Add(dtblAcct.Rows(i).Item(5))
            nCBTree.Tag = dtblAcct.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        Me.OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub
    ''' <summary>
    ''' Copies the node's row into the account fields, points mFormInfo.MyP8Client at the account
    ''' database, then refills years and periods; nodes without a DataRow Tag are ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            sID = vAcct(0)
            mDBName = vAcct(2)
            iUse_Year = vAcct(7)
            iCur_Year = vAcct(8)
            iBegPrd = vAcct(6)
            iEndPrd = vAcct(9)
            Me.txtCustName.Text = e.Text
            ''由于分公司全在一个帐套中，所以直接使用帐套的相关属性信息
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0) ''加载年度
            OnLoadPeriod(Nothing)
        Else
        End If

    End Sub
    ''' <summary>
    ''' Walks the tree depth first: each checked leaf carrying a DataRow runs iniTranPar, and any
    ''' other node is searched in turn. The result is True only when such a leaf sits directly under
    ''' e, since nested results are dropped.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean '挨个读取选中节点信息
        Dim n As System.Windows.Forms.TreeNode
        For Each n In e.Nodes
            If n.Checked = True AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(n) '初始化库连接
            Else
                GetNode(n)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one account for transfer with the same field copying and connection choice as
    ''' OnLoadTreeItem, sets sCompanyName, then runs one base batch; the Boolean result stays False.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean


        vAcct = e.Tag
        sID = vAcct(0)
        mDBName = vAcct(2)
        iUse_Year = vAcct(7)
        iCur_Year = vAcct(8)
        iBegPrd = vAcct(6)
        iEndPrd = vAcct(9)

        ' Text after the first bar is the company name: "001 | Branch A" gives "Branch A", and
        ' "A|B|C" gives only "B".
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        ''由于分公司全在一个帐套中，所以直接使用帐套的相关属性信息
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Runs once per checked account node, so each batch uses the connection and company name
        ' set just above.
        MyBase.OnTranBatch()


    End Function
    ''' <summary>
    ''' Returns False when OnCheckInput fails. Otherwise it sets up a one-bar progress shared
    ''' through mFormInfo.TranPgr, runs a batch for each checked node, then calls OnTranBatchOK;
    ''' returning Nothing gives False.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function


        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        GetNode(TVItems)
        Me.OnTranBatchOK()
        Return Nothing
    End Function

End Class
