' Reads an Access .mdb accounting file and writes its periods, project types, accounts, opening
' balances and vouchers through the shared export class. Choosing a file builds a one-row table
' that describes it, and that row becomes a tree node. Selecting the node stores the row in vAcct
' and loads the year range and twelve periods. On transfer, each checked node's row supplies the
' connection string to MyP8Client before the base batch runs. OnMyTranProc then refreshes year and
' periods from the globals, writes the definition file and runs the selected export steps in a
' fixed order, stopping as soon as one returns False or the progress is stopped.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand

Public Class frmBSCWAcc

    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String
    ''' <summary>
    ''' Row of the table built by OnLoadDataFile, read by index: 1 is ZtName, 2 is DispName and 4 is
    ''' ConnStr. It holds the selected node's row, or the row of the node being transferred.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    ''' <summary>
    ''' These are copied from the globals when the form is created and again at the start of
    ''' OnMyTranProc. The SQL built by the export steps therefore uses the values current when the
    ''' transfer starts.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As eDataBaseType = eDataBaseType.eDB_Access
    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_sConn As String

    ''' <summary>
    ''' The base is first called with Nothing and then with the filled form info. Both file pickers
    ''' accept only .mdb files, and the form collects from a local file using financial export and
    ''' the Access database type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        '初始化
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_Access}

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "*.mdb"
        mFormInfo.AcctFileCaption = "铂思数据文件 (*.mdb)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "铂思数据文件 (*.mdb)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Dim arr As ArrayList = New ArrayList

        Return arr
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

        Return False
    End Function

    ''' <summary>
    ''' Account mode and data mode read the file the same way. Any error is shown in a message box,
    ''' and the result is then Nothing.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0

        Return OnLoadDataFile(sFile)
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Builds a one-row table for an existing file. The file name without its extension fills the
    ''' three name columns, so a file named abc.mdb gives abc, while Database keeps the full path.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim tblData As DataTable = Nothing

        ' A missing file yields Nothing, and OnLoadTree then leaves the tree empty.
        If Not System.IO.File.Exists(sFile) Then Return Nothing

        Dim tblAcct As New DataTable
        Dim row As DataRow
        Dim sUserName, sPwd As String

        tblAcct.TableName = "AcctData"
        tblAcct.Columns.Add("ZtBh")
        tblAcct.Columns.Add("ZtName")
        tblAcct.Columns.Add("DispName")
        tblAcct.Columns.Add("Database")
        tblAcct.Columns.Add("ConnStr")

        If System.IO.File.Exists(sFile) Then
            row = tblAcct.NewRow

            row.Item("ZtBh") = xGetFileNameWOExt(sFile)
            row.Item("ZtName") = xGetFileNameWOExt(sFile)
            row.Item("DispName") = xGetFileNameWOExt(sFile)
            row("Database") = sFile

            sUserName = Nothing
            sPwd = Nothing

            ' Blank user name or password boxes are passed as Nothing, not as empty strings.
            If txtUID.Text <> "" Then
                sUserName = txtUID.Text
            End If
            If txtPWD.Text <> "" Then
                sPwd = txtPWD.Text
            End If

            row.Item("ConnStr") = xGetConntionString(ConfigData, _
                                                     mFormInfo.eDataBaseType, _
                                                     sFile, _
                                                     "", "", sUserName, sPwd, _
                                                     "", "", "", "")
            tblAcct.Rows.Add(row)
        End If
        tblData = tblAcct

        Return tblData
    End Function

    ''' <summary>
    ''' Queries the latest and earliest years in which a period starts and passes them to the base
    ''' as the year range, earliest first. The base is called with 0, 0 before the query runs.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        MyBase.OnLoadYear(0, 0)
        Dim maxYear As Integer
        Dim begyear As Integer
        Dim sCmd As String
        Dim tbla As DataTable = Nothing

        sCmd = "select max(year(periodstartdate)),min(year(periodstartdate)) from perioddate order by 1"

        ' Uses the ConnStr column of the selected row, so vAcct must be set before this runs, as
        ' OnLoadTreeItem does.
        mFormInfo.MyP8Client.ConnectionString = vAcct(4)
        mFormInfo.MyP8Client.CommandText = sCmd
        tbla = mFormInfo.MyP8Client.GetDataTable

        maxYear = tbla.Rows(0).Item(0)
        begyear = tbla.Rows(0).Item(1)

        MyBase.OnLoadYear(begyear, maxYear)
        Return Nothing

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Always offers months 1 to 12, whatever the file's period table holds.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0

        MyBase.OnLoadPeriod(Nothing)

        Dim arrTmp As ArrayList = New ArrayList

        For i As Integer = 1 To 12
            arrTmp.Add(i)
        Next

        MyBase.OnLoadPeriod(arrTmp)
        Return Nothing

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Clears the tree and adds one node per table row. Each node is captioned with DispName and
    ''' tagged with the row itself, which OnLoadTreeItem and OnTranProc later read back.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim tbla As DataTable = Nothing
        Dim vNode As TreeNode

        m_sFile = sFile
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            tbla = OnLoadAcctFile(sFile)
        Else
            tbla = OnLoadDataFile(sFile)
        End If

        If IsNothing(tbla) Then Exit Sub
        For i As Integer = 0 To tbla.Rows.Count - 1
            vNode = TVItems.Nodes.Add(tbla.Rows(i).Item(2))
            vNode.Tag = tbla.Rows(i)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)

        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Only nodes tagged with a DataRow are handled. The row becomes vAcct before the year query,
    ''' because that query needs the row's connection string.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

            txtCustName.Text = vAcct(2)

        End If
    End Sub

    ''' <summary>
    ''' Count passed to every export call except the per-period balance calls. It is reset to 0
    ''' before the project-type step.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Public Overrides Function OnTranProc() As Boolean
        ' When the base input check fails, the function returns the default False without
        ' transferring anything.
        If Not MyBase.OnCheckInput Then Exit Function

        'init
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim cls As New p8Form.clsProStep(Me)

        'set max value
        pAvi.xSetProgressStep(cls.OnGetSetp, 0)

        'start
        For i As Integer = 0 To TVItems.Nodes.Count - 1
            ' Only checked nodes are transferred. Each one points the shared client at its own
            ' file before the base batch runs.
            If TVItems.Nodes.Item(i).Checked Then

                vAcct = IIf(IsNothing(TVItems.Nodes.Item(i).Tag), "", TVItems.Nodes.Item(i).Tag)
                ' ZtName, the file name without its extension, becomes the company name.
                sCompanyName = vAcct(1)

                mFormInfo.MyP8Client.ConnectionString = vAcct(4)

                MyBase.OnTranBatch()
            End If
        Next

        ' Called once, after every checked node has been processed.
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Rereads year, periods, export path and export info from the globals. The definition file is
    ''' written for EndPeriod - BegPeriod + 1 periods, so periods 3 to 5 give 3. The steps then run
    ''' in order: periods, project types, projects, accounts, balances, vouchers. A step runs only
    ''' if its file type is selected, and a False result skips the remaining steps and OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")
        If Not (mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo _
                         , EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") _
                             ) Then Exit Function
        pAvi.xAddStep()

        'LOOP Exp-Import XML FILE
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            'Export Period
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function

            '创建项目类型
            iMaxProjectCount = 0
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function

            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function

            '创建会计科目
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function

            '创建科目初期
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function

            '创建凭证
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If

        'loop End

        mExportClass.OnExportOK()
        Return True
    End Function

    ''' <summary>
    ''' True when the given file type is in the list of selected export file types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    '创建期
    Private Function OnTranPeriod() As Boolean
        Dim sSelCmd As String = ""
        OnTranPeriod = False

        If Not (mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) _
             ) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    '创建项目类型
    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False
        Dim sSelCmd As String = ""

        ' Passes an empty query and iMaxProjectCount, which was reset to 0 just before this step.
        If Not (mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType _
                     , mFormInfo.MyP8Client, sSelCmd, pAvi, False, iMaxProjectCount, "") _
         ) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    '创建项目

    Private Function OnTranProject() As Boolean
        ' Returns True without exporting anything, so the project step never stops the chain.
        OnTranProject = False

        Return True
    End Function

    '创建科目
    Private Function OnTranAccount() As Boolean
        OnTranAccount = False

        ' Columns are the code, the description, the first character of the code as the category,
        ' then the constants 1 and 0. For example, code 1002 gives category 1.
        Dim sSelCmd As String = "SELECT ACCOUNTCODE,F_ACCOUNTDESCRIPTION," _
            & "LEFT(ACCOUNTCODE,1),1,0 FROM ACCOUNT"

        If Not (mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount _
                     , mFormInfo.MyP8Client, sSelCmd, pAvi, False, iMaxProjectCount, "") _
                         ) Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        Return True
    End Function

    '创建初期金额
    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False

        Dim sSelCmd As String = ""

        ' OnIsZZGLBal picks the branch. Without it, one opening balance is written per account;
        ' with it, one row is written per account per period.
        If Not (OnIsZZGLBal(mFormInfo)) Then
            ' The opening balance is the debit total minus the credit total over all history
            ' before BegPeriod of CurYear, e.g. debits 500 and credits 200 give 300.
            sSelCmd = "SELECT A.ACCOUNT,SUM(A.DEBITNATURALAMOUNT)-SUM(A.CREDITNATURALAMOUNT),0" _
                & " FROM DOCUMENTDETAILHISTORY A WHERE YEAR(A.DOCUMENTDATE)<" & xFormat(CurYear, iDataFormat.iInteger) _
                & " OR YEAR(A.DOCUMENTDATE)=" & xFormat(CurYear, iDataFormat.iInteger) & " AND MONTH(A.DOCUMENTDATE)<" & BegPeriod _
                & " GROUP BY A.ACCOUNT ORDER BY 1"

            If Not (mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal _
                         , mFormInfo.MyP8Client, sSelCmd, pAvi, False, iMaxProjectCount, "") _
                             ) Then Exit Function

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else

            ' With BegPeriod 3 and EndPeriod 5, three queries run for i = 3, 4 and 5. The argument
            ' i > BegPeriod is False only for the first query, and the count argument is fixed at
            ' 1.
            For i As Integer = BegPeriod To EndPeriod
                ' Period i opens with every entry dated before its month; its debit and credit are
                ' the entries of its month.
                sSelCmd = "SELECT A.ACCOUNT," & i & ",SUM(IIF(YEAR(A.DOCUMENTDATE)<" & xFormat(CurYear, iDataFormat.iInteger) & " OR MONTH(A.DOCUMENTDATE)<" & i & ",A.DEBITNATURALAMOUNT,0))" & _
                                    "-SUM(IIF(YEAR(A.DOCUMENTDATE)<" & xFormat(CurYear, iDataFormat.iInteger) & " OR MONTH(A.DOCUMENTDATE)<" & i & ",A.CREDITNATURALAMOUNT,0)),0," & _
                                    "SUM(IIF(MONTH(A.DOCUMENTDATE)=" & i & " AND YEAR(A.DOCUMENTDATE)=" & xFormat(CurYear, iDataFormat.iInteger) & ",A.DEBITHOMEAMOUNT,0))," & _
                                    "SUM(IIF(MONTH(A.DOCUMENTDATE)=" & i & " AND YEAR(A.DOCUMENTDATE)=" & xFormat(CurYear, iDataFormat.iInteger) & ",A.CREDITHOMEAMOUNT,0)),0,0" & _
                                    " FROM DOCUMENTDETAILHISTORY A WHERE YEAR(A.DOCUMENTDATE)<" & xFormat(CurYear, iDataFormat.iInteger)
                ' AND binds before OR, so rows come from earlier years or from this year up to
                ' month i. The opening sums use natural amounts of rows before month i, while the
                ' movements use home amounts of month i only.
                sSelCmd &= " OR YEAR(A.DOCUMENTDATE)=" & xFormat(CurYear, iDataFormat.iInteger) & " AND MONTH(A.DOCUMENTDATE)<=" & i
                sSelCmd &= " GROUP BY A.ACCOUNT ORDER BY 1"

                If Not (mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal _
                             , mFormInfo.MyP8Client, sSelCmd, pAvi, i > BegPeriod, 1, "") _
                                 ) Then Exit Function

                If pAvi.xStoped Then Exit Function
            Next
            ' One progress step covers the whole loop, while the stop check runs after each
            ' period.
            pAvi.xAddStep()

        End If

        Return True
    End Function

    '创建凭证
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        Dim sSelCmd As String = ""

        ' Selects every detail line of CurYear from BegPeriod through EndPeriod. Lines are ordered
        ' by month, document type and number, so the lines of one document stay together. The
        ' first column is null, and the amounts are home amounts.
        sSelCmd = "Select null as bzh,documentdate,month(documentdate),documenttype,documentnumber," & _
                    "0,account,f_detaildescription," & _
                    "debithomeamount,credithomeamount,0,0,mod_user" & _
                    " from documentdetailhistory where year(documentdate)=" & xFormat(CurYear, iDataFormat.iInteger) & _
                    " and month(documentdate) between " & xFormat(BegPeriod, iDataFormat.iInteger) & _
                     " and " & xFormat(EndPeriod, iDataFormat.iInteger) & " order by 3,4,5"

        If Not (mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher _
                     , mFormInfo.MyP8Client, sSelCmd, pAvi, False, iMaxProjectCount, "") _
                         ) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
End Class
