' Converts an account-set export described by a format.ini file into the program's export files.
' The ini is parsed into a flat dictionary (dictINI). OnLoadDataFile turns that dictionary into a
' one-row account table for the tree. Selecting the node sets vAcct, from which OnLoadYear and
' OnLoadPeriod take the year and the enabled periods of the accounting calendar. A transfer runs
' OnTranBatch for each checked node inside an AsyncHelper DoWork handler. OnMyTranProc copies each
' listed .dat table to a .txt in a temp folder, writes a schema.ini so the text driver can query
' those tables with SQL, exports accounts, opening balances and vouchers, and then deletes the
' temp files.
Imports CommLib
Imports CommLib.DBExpand
Imports System.IO
Imports p8Form.ProgStepManage
Imports SysProg
Imports CommLib.clsComm

Partial Public Class frmStandard98001
    Inherits p8Form.frmP8Form

    Private mFormInfo As p8Form.clsForm = New p8Form.clsForm
    Private m_clsdbset As clsDBset = Nothing
    ''' <summary>
    ''' Path of the loaded ini file, set by OnLoadTree; OnTranTableProc passes it on as the only
    ''' database name, and OnInitData reads table sections from it.
    ''' </summary>
    Private m_sFile As String = ""

    ''' <summary>
    ''' A 3-by-n array filled by OnLoadPeriod: row 0 holds the period number, row 1 the start date
    ''' and row 2 the end date, with one column per enabled period. OnGetData returns it for the
    ''' period export type.
    ''' </summary>
    Private vPeriod
    Private TranPgr As AsyncHelper


    ''' <summary>
    ''' Account-set row taken from the selected tree node. Its indices follow the column order built
    ''' in OnLoadDataFile: 1 is ZtName, 3 is DispName and 4 is ZtYear.
    ''' </summary>
    Private vAcct As DataRow

    '*********迁移后生成文件******************
    '文件存储形式:  一个表一个文本文件(txt),以t分割
    '第一行为字段列表
    '*********************************

    Private dictINI 'ini配置文件
    ''' <summary>
    ''' Run-time settings shared between methods: OnLoadDataFile sets strReadFile and
    ''' strReadFileDir, OnMyTranProc sets strTempDir, and WriteSchemaINI sets TableCount and
    ''' Table1..TableN, which DeleteSchemaINI later reads.
    ''' </summary>
    Private dictSet

    Private mCurYear As Long

    '站点初始化
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base class is started once with Nothing, the form settings are filled in, and then
        ' the base class is started again with the completed mFormInfo.
        MyBase.OnP8Start(Nothing)

        '导入一种数据库类型
        mFormInfo.eCollectType = eCollectType.LocalFile
        '导出一种数据库类型
        mFormInfo.IntArrExportInfo = {eExportInfo.iExportInfo_Fin}
        '设置迁移目标数据库类型
        mFormInfo.IntArrDataBaseType = {eDataBaseType.eDB_TextCVS}
        '采用文件路径
        mFormInfo.DataUsePath = False
        '文件类型
        mFormInfo.DataFile = "format.ini"
        ' The file filter only offers format.ini; the data tables themselves are found through
        ' that ini's 文件名 entries.
        mFormInfo.DataFileCaption = "财务管理软件协会标准98001 (*.ini)"

        ' Both dictionaries start empty. dictINI is replaced by the parsed file in OnLoadDataFile,
        ' while dictSet keeps accumulating keys.
        dictINI = New Dictionary(Of String, Object)()
        dictSet = New Dictionary(Of String, Object)()

        MyBase.OnP8Start(Me.mFormInfo)
    End Sub

    '自动搜索  不重载表时返回FALSE ,否则返回TRUE
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        ' Always reports that no table reload is needed.
        Return False
L0:
    End Function

    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        Dim alName As New ArrayList
        ' The base transfer receives a single-entry list holding the ini path, and the incoming
        ' dbname list is discarded.
        alName.Add(m_sFile)
        MyBase.OnTranTableProc(alName, v)
    End Sub

    Public Overrides Function OnTranProc() As Boolean

        '检查输入
        If OnCheckInput() = False Then
        Else
            ' Controls stay disabled until CompleteProc re-enables them, whether the work succeeds
            ' or fails.
            EnableTranStatus(False)

            TranPgr = New SysProg.AsyncHelper(Me, _
                 SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, _
                 SysProg.SysProgress.AviType.iCopy)
            AddHandler TranPgr.DoWork, AddressOf WorkProc
            AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

            ' The number of progress steps comes from GetStep; OnMyTranProc advances one step with
            ' AddStep after each finished export.
            TranPgr.SetProgressStep(GetStep(Me), 0)

            ' Stored on the form info so that export routines given mFormInfo can report progress
            ' and check whether the user stopped the run.
            mFormInfo.TranPgr = TranPgr

            TranPgr.RunWorkerAsync()

        End If

    End Function

    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim i As Integer
            Try
                ' Only top-level nodes are checked, and OnTranBatch is called once for each ticked
                ' one.
                For i = 0 To TVItems.Nodes.Count - 1
                    If TVItems.Nodes(i).Checked = True Then
                        OnTranBatch()
                    End If
                Next
            Catch ex As Exception
                ' The exception message becomes the work result; CompleteProc treats any
                ' non-Nothing result as a failure.
                e.Result = ex.Message
                Exit Sub
            End Try

        Finally
            ' The progress display is disposed in both the success and the failure case before the
            ' completion handler runs.
            TranPgr.DisposeProgress()
        End Try
    End Sub
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            ' On failure the message is shown and OnTranBatchOK is skipped.
            MsgBox(e.Result.ToString, MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Returns Nothing if the file is missing or is not a recognised ini file; otherwise returns a
    ''' one-row AcctData table built from the first section.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable

        Dim dt As DataTable = Nothing

        If System.IO.File.Exists(sFile) = False Then
            Exit Function
        End If
        ' Replaces dictINI with the parsed file. The parser returns Nothing on a read error, which
        ' the check below catches.
        dictINI = ReadSHCZ2dict(sFile)
        dictSet("strReadFile") = Trim(sFile)
        ' Keeps the text before the last backslash, e.g. "D:\in\format.ini" gives "D:\in".
        ' WriteSchemaINI copies the data files from this folder.
        dictSet("strReadFileDir") = Mid(dictSet("strReadFile"), 1, InStrRev(dictSet("strReadFile"), "\") - 1)
        If dictINI Is Nothing OrElse dictINI.Count = 0 Then
            MsgBox("未找到上海市财政标准txt配置文件", MsgBoxStyle.Information, "系统提示")
            Exit Function
        End If

        ' The first section must be named 账套 or 帐套; both spellings are accepted.
        If Not dictINI.ContainsKey("Section1") OrElse Not (dictINI("Section1") = "账套" Or dictINI("Section1") = "帐套") Then
            MsgBox("未找到上海市财政标准txt配置文件", MsgBoxStyle.Information, "系统提示")
            Exit Function
        End If
        '加载帐套数据
        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")  '帐套编号
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("DispName")
        dt.Columns.Add("ZtYear")

        Dim iSectionIndex As Integer
        Dim iKeyIndex As Integer
        Dim iKeyCount As Integer
        Dim objKeyValue

        Dim dtRow As DataRow

        dtRow = dt.NewRow()
        ' Database holds the ini path, and DispName stays empty.
        dtRow("Database") = sFile
        iSectionIndex = 1
        ' Only Section1 is scanned. A key listed there that does not match one of the three names
        ' below is ignored, so its column stays empty.
        iKeyCount = dictINI("Section" & iSectionIndex & "_KeyCount")
        For iKeyIndex = 1 To iKeyCount

            objKeyValue = dictINI("Section" & iSectionIndex & "_Key" & iKeyIndex)

            '帐套编号
            If objKeyValue = "帐套名称" Then
                ' The value of 帐套名称 fills the ZtBh column, not ZtName.
                dtRow("ZtBh") = dictINI("Section" & iSectionIndex & "_Value" & iKeyIndex)
            ElseIf objKeyValue = "单位名称" Then
                dtRow("ZtName") = dictINI("Section" & iSectionIndex & "_Value" & iKeyIndex)
            ElseIf objKeyValue = "会计年度" Then
                dtRow("ZtYear") = dictINI("Section" & iSectionIndex & "_Value" & iKeyIndex)
            End If
        Next
        dt.Rows.Add(dtRow)

        OnLoadDataFile = dt
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        ' Calling the base with Nothing first, before the empty-path check, means the tree is
        ' reset even when no file is given.
        MyBase.OnLoadTree(Nothing)

        Dim dt As DataTable = Nothing
        Dim s As String = ""

        If IsNothing(sFile) = False AndAlso sFile <> "" Then
        Else
            Exit Sub
        End If

        ' Saved before loading so OnInitData and OnTranTableProc use this same file later.
        m_sFile = sFile

        dt = OnLoadDataFile(sFile)
        MyBase.OnLoadTree(dt)
        OnSelectFristAcct(TVItems)
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        MyBase.OnLoadTreeItem(Nothing)

        ' Nodes whose Tag is not a DataRow leave vAcct and the company name unchanged.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
        Else
            Exit Sub
        End If


        If InStr(e.Text, "|") > 0 Then
            ' Text such as "001|ABC" gives the company name "ABC"; text without "|" is used whole
            ' after trimming.
            Me.sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            Me.sCompanyName = Trim(e.Text)
        End If

        '加载帐套的数据
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)

    End Sub


    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The incoming year arguments are ignored. The range is rebuilt from vAcct after the base
        ' is reset with 0, 0.
        MyBase.OnLoadYear(0, 0)
        Dim iYear As Integer

        Dim s As String
        Dim iBegYear As Integer, iEndYear1 As Integer

        s = vAcct.Item(1).ToString
        If sCompanyName = "" Then
            ' Falls back to ZtName when the node text gave no company name.
            sCompanyName = s
        End If

        iBegYear = vAcct(4)
        ' Begin and end both take ZtYear, so exactly one year is offered.
        iEndYear1 = vAcct(4)
        MyBase.OnLoadYear(iBegYear, iEndYear1)
        Exit Function

    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean

        MyBase.OnLoadPeriod(Nothing)

        mCurYear = CLng(vAcct(4))
        Dim iRow As Long
        Dim iCol As Long
        Dim iSheetCount As Long

        Dim strDB As String = vAcct(3).ToString

        ' 期间数 in section 会计月历 gives the number of 期间N entries to read; zero or a non-numeric value
        ' leaves the period list unloaded.
        iSheetCount = CLng(xFormat(ReadINI(dictINI, "会计月历", "期间数"), iDataFormat.iInteger, Nothing, 0))
        If iSheetCount <= 0 Then
            Exit Function
        End If

        ' Text of 启用会计期 in section 账套; "" when the key is missing.
        Dim qjm As String = ReadINI(dictINI, "账套", "启用会计期")  '905为 2009年05期
        vPeriod = New Object(2, 0) {}

        Dim qj As String
        iCol = 0
        Dim s
        For iRow = 0 To iSheetCount - 1
            ' Each 期间N value is a comma list: number, start date, end date, and a flag in position
            ' 3.
            qj = xFormat(ReadINI(dictINI, "会计月历", "期间" & iRow + 1), iDataFormat.iString, Nothing, 0)

            s = Split(qj, ",")
            ' A period is kept only when its flag is "1" and the 启用会计期 text sorts no later than
            ' its start date text; this comparison is done on text, not on numbers.
            If s(3) = "1" And qjm <= s(1) Then
                ' Preserve may only grow the last dimension, which is why periods are stored as
                ' columns rather than rows.
                ReDim Preserve vPeriod(2, iCol)

                vPeriod(0, iCol) = s(0)
                ' TO_Date normalises both forms, e.g. "20090531" becomes "2009-05-31".
                vPeriod(1, iCol) = TO_Date(s(1))
                vPeriod(2, iCol) = TO_Date(s(2))

                iCol = iCol + 1
            End If
        Next iRow


        Me.iBegPeriod = vPeriod(0, 0)
        ' The first and last kept periods set the range. The list below then holds every number in
        ' between, e.g. kept periods 5 to 12 give 5,6,...,12, which is 8 entries, even if a middle
        ' period was filtered out.
        Me.iEndPeriod = vPeriod(0, UBound(vPeriod, 2))
        Dim arr As New ArrayList
        For iRow = 0 To Me.iEndPeriod - Me.iBegPeriod
            arr.Add(Me.iBegPeriod + iRow)
        Next iRow

        MyBase.OnLoadPeriod(arr)
    End Function

    ''' <summary>
    ''' Looks up a key in the flattened dictionary by section name and key name, both trimmed. It
    ''' returns the trimmed value from the first section with that name that holds the key, and ""
    ''' when none is found.
    ''' </summary>
    Private Function ReadINI(ByVal dict As Object, ByVal strSection As String, ByVal strKey As String) As String
        Dim iSectionIndex As Long
        Dim iKeyIndex As Long
        Dim iKeyCount As Long

        Dim iSectionCount As Long
        ' The lookup needs SectionCount to be present; ReadSHCZ2dict sets it as soon as the first
        ' [section] line is read.
        iSectionCount = dict("SectionCount")

        For iSectionIndex = 1 To iSectionCount
            If dict("Section" & iSectionIndex) = Trim(strSection) Then
                iKeyCount = dict("Section" & iSectionIndex & "_KeyCount")
                For iKeyIndex = 1 To iKeyCount
                    If dict("Section" & iSectionIndex & "_Key" & iKeyIndex) = Trim(strKey) Then
                        Return Trim(dict("Section" & iSectionIndex & "_Value" & iKeyIndex))
                    End If
                Next
            End If
        Next
        Return ""
    End Function


    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L0

        Dim bFlag As Boolean = False
        Dim iYear, iBegP, iEndP As Integer

        Dim sDBPath As String
        Dim ieType As CommLib.DBExpand.eDataBaseType
        Dim arr As ArrayList
        ' Works on copies of the form's chosen year, period range, temp export path and export
        ' list.
        iYear = iCurYear : iBegP = iBegPeriod : iEndP = iEndPeriod
        sDBPath = sTmpExportPath : ieType = eDataBaseType.eDB_Access : arr = mArrExportInfo

        Dim sSQL As String = Nothing

        sDBPath = Trim(sDBPath)

        If Strings.Right(sDBPath, 1) = "\" Then
            ' A trailing backslash is removed first so the folder path never holds a doubled
            ' separator, e.g. "C:\out\" gives "C:\out\temp".
            dictSet("strTempDir") = Mid(sDBPath, 1, Len(sDBPath) - 1)
        Else
            dictSet("strTempDir") = sDBPath
        End If
        dictSet("strTempDir") = dictSet("strTempDir") & "\temp"
        If Dir(dictSet("strTempDir"), FileAttribute.Directory) = "" Then
            MkDir(dictSet("strTempDir"))
        End If
        ' Must run before the connection is opened, because the text driver reads schema.ini to
        ' learn the tab delimiter and the column names used in the SQL below.
        WriteSchemaINI(dictSet("strTempDir"), dictINI)

        Dim iPerCount As Integer
        ' For example, periods 5 to 12 give 8.
        iPerCount = (iEndP - iBegP + 1)

        TranPgr.SetTipText("正在创建主文件...")
        ' Each failed export or user stop returns False at once; progress advances only after a
        ' step completes.
        If mExportClass.xExportDefineFile(m_ClsMenu, sDBPath, ieType, arr, iPerCount, iYear, iBegP, iEndP, "", 0, 0, "", "") = False Then Return bFlag
        TranPgr.AddStep()

        '导出基础数据
        If arr.Contains(eExportInfo.iExportInfo_Fin) Then
            '导出期间
            If mExportClass.xExportPeriod(sDBPath, ePeriodType.iPeriodMonth, 12, 0, iYear, TranPgr, mFormInfo.MyP8Client) = False Then Return bFlag
            If TranPgr.Stoped() = True Then Return bFlag
            TranPgr.AddStep()

            Dim lTotalRows As Integer = 0
            If TranPgr.Stoped() = True Then Return bFlag
            TranPgr.AddStep()

            '设置P8Client的ConnectionString
            mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, _
                                                      "" & _
                                                      dictSet("strTempDir") & _
                                                      "", "", "", "", "", "", "Extended Properties='text;HDR=No;IMEX=1'", "", "")
            '''''=========科目======================
            sSQL = "select 科目代码 "
            sSQL = sSQL & ",科目名称"
            ' Only the first character of the account category is exported; direction D becomes 1
            ' and any other value becomes -1.
            sSQL = sSQL & ",left(科目类别,1)"
            sSQL = sSQL & ",iif(借贷方向='D',1,-1)"
            sSQL = sSQL & ",0"
            sSQL = sSQL & " from account.txt "
            If mExportClass.xExport_ToFile(sDBPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, TranPgr, False, lTotalRows, "") = False Then Return bFlag
            If TranPgr.Stoped() = True Then Return bFlag
            TranPgr.AddStep()

            '=====================================================
            sSQL = "select t1.科目代码 "
            ' schema.ini declares every column as Char, so zero tests compare trimmed text. The
            ' non-zero side is taken and signed by the account direction, e.g. debit "0", credit
            ' 500 and direction C give -500.
            sSQL = sSQL & ",iif(rtrim(本位币期初借方余额)='0',本位币期初贷方余额,本位币期初借方余额)*iif(t2.借贷方向='D',1,-1)"
            sSQL = sSQL & ",iif(rtrim(期初借方数量)='0',期初贷方数量,期初借方数量)"
            sSQL = sSQL & " from bal.txt t1"
            sSQL = sSQL & " left join account.txt t2 on t2.科目代码=t1.科目代码"
            ' Only opening balances of the first exported period whose currency code is '*' are
            ' taken.
            sSQL = sSQL & " where rtrim(会计期间)='" & iBegP & "'"
            sSQL = sSQL & " and rtrim(货币代码)='*'"
            If mExportClass.xExport_ToFile(sDBPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, lTotalRows, "") = False Then Return bFlag
            If TranPgr.Stoped() = True Then Return bFlag
            TranPgr.AddStep()

            '=====================================================
            sSQL = "select null "
            sSQL = sSQL & ",凭证日期"
            sSQL = sSQL & ",期间"
            sSQL = sSQL & ",凭证字"
            sSQL = sSQL & ",凭证号"
            sSQL = sSQL & ",附单据数"
            sSQL = sSQL & ",科目代码"
            sSQL = sSQL & ",摘要"
            sSQL = sSQL & ",借方金额"
            sSQL = sSQL & ",贷方金额"
            ' A line's quantity is reported on the debit side only when its debit amount is not
            ' "0", and on the credit side only when its credit amount is not "0".
            sSQL = sSQL & ",iif(rtrim(借方金额)<>'0',数量,0)"
            sSQL = sSQL & ",iif(rtrim(贷方金额)<>'0',数量,0)"
            sSQL = sSQL & ",制单人"
            sSQL = sSQL & " from voucher.txt "
            ' 期间 is text, so its number is compared, e.g. period 12 lies between 3 and 12.
            sSQL = sSQL & " where val(期间) between " & iBegP & " and " & iEndP
            ' Orders by date, period, voucher type and voucher number, the 2nd to 5th selected
            ' columns.
            sSQL = sSQL & " order by 2,3,4,5"
            If mExportClass.xExport_ToFile(sDBPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, TranPgr, False, lTotalRows, "") = False Then Return bFlag
            If TranPgr.Stoped() = True Then Return bFlag
            TranPgr.AddStep()

        End If

        ' Removes the copied tables, schema.ini and the temp folder once all exports have
        ' finished.
        DeleteSchemaINI()
        Return True

L0:
        ' Any runtime error in the steps above jumps here; the error text is logged under the
        ' export path and the result is False.
        clsFile.xWriteLogs(sDBPath, "导出数据失败:" & Err.Description, True)
        Return bFlag
    End Function

    '转换日期格式
    Private Function TO_Date(ByVal vDate) As String
        TO_Date = ""
        Dim s
        If IsDate(vDate) = True Then
            TO_Date = xFormat(vDate, iDataFormat.iDate, Nothing, 0)
        Else
            s = xFormat(vDate, iDataFormat.iString, Nothing, 0)
            If Len(s) = 8 Then
                TO_Date = Strings.Left(s, 4) & "-" & Mid(s, 5, 2) & "-" & Strings.Right(s, 2)
            End If
        End If
    End Function

    '=======================================
    '生成迁移后数据
    '=======================================

    '生成XMLFILE
    Private Function OnCreateXML(ByVal vData) As String

        On Error GoTo L0
        Dim iCol, iCols, iRow, iRows As Integer
        Dim strXmlFile As String
        Dim ds As New DataSet
        Dim dr As DataRow
        Dim dt As New DataTable("Table")

        strXmlFile = ""
        OnCreateXML = ""
        iCols = UBound(vData, 1) + 1
        ' Rows are written from index 1 to the upper bound, so row 0 of the array is not included.
        iRows = UBound(vData, 2)
        For iCol = 0 To iCols - 1
            dt.Columns.Add(New DataColumn("f" & iCol))
        Next
        For iRow = 1 To iRows
            dr = dt.NewRow
            For iCol = 0 To iCols - 1
                ' Empty cells stay empty; the others are stored as text, and every column is named
                ' f0, f1, and so on.
                If IsNothing(vData(iCol, iRow)) Then
                    dr(iCol) = Nothing
                Else
                    dr(iCol) = xFormat(vData(iCol, iRow), iDataFormat.iString, Nothing, 0)
                End If
            Next
            dt.Rows.Add(dr)
        Next
        ds.Tables.Add(dt)
        strXmlFile = System.IO.Path.GetTempFileName()
        ds.WriteXml(strXmlFile, XmlWriteMode.WriteSchema)
        Return strXmlFile

L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Loads the array for one export type: periods come from vPeriod and every other type from
    ''' OnReadData. The result is True only when an array was produced.
    ''' </summary>
    Private Function OnGetData(ByVal iType As CommLib.clsExportTran.eExportFileType, ByVal vReturn As Object) As Boolean
        Dim bFlag As Boolean = False

        Select Case iType
            Case CommLib.clsExportTran.eExportFileType.iExportPeriod
                vReturn = vPeriod
            Case Else
                vReturn = OnReadData(iType)

        End Select

        bFlag = IsArray(vReturn)

        Return bFlag


    End Function

    ''' <summary>
    ''' Returns a columns-by-rows array built from a tab-separated data file, or Nothing when
    ''' OnInitData finds no layout, file or field list.
    ''' </summary>
    Private Function OnReadData(ByVal iType As CommLib.clsExportTran.eExportFileType) As Object

        Dim iCurRow As Object = Nothing
        Dim iCols As Integer = Nothing
        Dim vData As Object = Nothing
        Dim vCols As Object = Nothing

        Dim iColIndex As Integer
        Dim iRowIndex As Integer

        Dim sFile As String = ""
        Dim sData As String
        Dim vReturn = Nothing

        iCols = OnInitData(iType, sFile, vData, vCols)
        If iCols = 0 Then Return vReturn
        iRowIndex = 0

        ' Encoding.Default reads the file in the system ANSI code page.
        Dim srFile As New StreamReader(sFile, System.Text.Encoding.Default)
        Do While srFile.Peek > -1
            sData = srFile.ReadLine
            If Not Trim(sData) = "" Then
                ' vCols maps each target column to a source index; the tab-split line is the
                ' source.
                iCurRow = Split(sData, vbTab)
                ReDim Preserve vData(iCols - 1, iRowIndex)
                For iColIndex = 0 To iCols - 1
                    '检查数据的修表无对应发生额字段
                    If vCols(iColIndex) >= 0 Then
                        vData(iColIndex, iRowIndex) = iCurRow(vCols(iColIndex))
                    Else
                        vData(iColIndex, iRowIndex) = Nothing
                    End If
                Next
                iRowIndex = iRowIndex + 1
            End If
        Loop
        srFile.Close()

        vReturn = vData
        Return vReturn

    End Function

    ''' <summary>
    ''' Parses an ini-style text file into a flat dictionary and returns Nothing on any error. For
    ''' example, "[账套]" followed by "帐套名称=001" gives Section1="账套", Section1_Key1="帐套名称",
    ''' Section1_Value1="001", Section1_KeyCount=1 and SectionCount=1.
    ''' </summary>
    Private Function ReadSHCZ2dict(ByVal strFilePath As String)
        On Error GoTo L0
        Dim I2dict
        Dim strReadLine As String
        Dim iSectionIndex As Long = 0
        Dim iKeyValueIndex As Long = 0
        Dim arrKeyValue

        Dim myObj, txtFile
        myObj = CreateObject("Scripting.FileSystemObject")
        Dim iChrCount As Long  '上一行的tab数
        ' Opens the file for reading (1) without creating it (False), using the system default
        ' encoding (-2).
        txtFile = myObj.OpenTextFile(strFilePath, 1, False, -2)

        I2dict = New Dictionary(Of String, Object)()
        Do While Not txtFile.AtEndOfStream
            strReadLine = Trim(txtFile.ReadLine)
            If Not strReadLine = "" Then
                strReadLine = Replace(strReadLine, Chr(13), "")
                strReadLine = Replace(strReadLine, Chr(10), "")
                If Strings.Left(strReadLine, 1) = "[" And Strings.Right(strReadLine, 1) = "]" Then
                    iSectionIndex = iSectionIndex + 1
                    iKeyValueIndex = 0
                    ' A new section resets the key counter, so keys are numbered from 1 within
                    ' each section.
                    I2dict("Section" & iSectionIndex) = Mid(Trim(strReadLine), 2, Len(Trim(strReadLine)) - 2)
                    I2dict("SectionCount") = iSectionIndex
                End If
                If strReadLine Like "*=*" Then
                    iKeyValueIndex = iKeyValueIndex + 1
                    ' Only the first two pieces of the split are kept, so a value containing "="
                    ' is cut at that sign. A key line before any section is stored under Section0.
                    arrKeyValue = Split(strReadLine, "=")
                    I2dict("Section" & iSectionIndex & "_Key" & iKeyValueIndex) = Trim(arrKeyValue(0))
                    I2dict("Section" & iSectionIndex & "_Value" & iKeyValueIndex) = Trim(arrKeyValue(1))
                    I2dict("Section" & iSectionIndex & "_KeyCount") = iKeyValueIndex
                End If
            End If
        Loop
        txtFile.Close()
        txtFile = Nothing
        myObj = Nothing
        ReadSHCZ2dict = I2dict
        I2dict = Nothing
        Exit Function
L0:
        txtFile = Nothing
        myObj = Nothing
        ReadSHCZ2dict = Nothing
        I2dict = Nothing
    End Function

    ''' <summary>
    ''' Builds the column layout for one export type. vCols is filled with source column indices and
    ''' sFile with the data file path, and the column count is returned. It returns 0 for an unknown
    ''' type, an unsafe or missing file, no fields, or any error.
    ''' </summary>
    Private Function OnInitData(ByVal iType As CommLib.clsExportTran.eExportFileType, ByRef sFile As String, ByRef vData As Object, ByRef vCols As Object) As Long
        On Error GoTo L0

        Dim iCols, iFieldCount As Long
        Dim iCurCol, iThisCol As Long
        Dim iRow As Long
        Dim sIniFile As String
        Dim sTableCaption As String
        Dim vFieldList, vRow

        OnInitData = 0
        '创建目标表格
        Select Case iType
            Case CommLib.clsExportTran.eExportFileType.iExportAccount
                sTableCaption = "科目"
                iCols = 5
                vFieldList = New Object(iCols - 1) {}
                vFieldList(0) = "科目代码"
                vFieldList(1) = "科目名称"
                vFieldList(2) = "科目类别"
                vFieldList(3) = "借贷方向"
                ' Empty names mark target columns that are computed and have no source field.
                vFieldList(4) = ""

            Case CommLib.clsExportTran.eExportFileType.iExportGLBal
                sTableCaption = "余额"
                iCols = 3
                vFieldList = New Object(iCols - 1) {}
                vFieldList(0) = "科目代码"
                vFieldList(1) = ""
                vFieldList(2) = ""

            Case CommLib.clsExportTran.eExportFileType.iExportGLVoucher
                sTableCaption = "凭证"
                iCols = 13
                vFieldList = New Object(iCols - 1) {}
                vFieldList(0) = ""
                vFieldList(1) = "凭证日期"
                vFieldList(2) = "期间"
                vFieldList(3) = "凭证字"
                vFieldList(4) = "凭证号"
                vFieldList(5) = "附单据数"
                vFieldList(6) = "科目代码"
                vFieldList(7) = "摘要"
                vFieldList(8) = "借方金额"
                vFieldList(9) = "贷方金额"
                vFieldList(10) = ""
                vFieldList(11) = ""
                vFieldList(12) = "制单人"
            Case Else
                Exit Function

        End Select

        ReDim vCols(iCols - 1)
        ReDim vData(iCols - 1, 0)
        '新表格字段对应的旧表字段索引 （-1 为无对应）
        For iCurCol = 0 To iCols - 1
            vCols(iCurCol) = -1
        Next


        sIniFile = m_sFile
        ' The data file name comes from the 文件名 key of the table's section in the ini and is
        ' resolved against the ini's folder.
        sFile = xReadProFile(sIniFile, sTableCaption, "文件名")


        sFile = clsFile.GetParentPath(sIniFile) & sFile
        ' A file name pointing outside the ini's folder, for example through "..", is rejected.
        If IsInsideFolder(clsFile.GetParentPath(sIniFile), sFile) = False Then Exit Function
        If System.IO.File.Exists(sFile) = False Then Exit Function

        '设置包含的字段
        iFieldCount = xReadProFileSection(sIniFile, sTableCaption, vRow, "字段")
        If iFieldCount = 0 Then Exit Function

        Dim j As Long
        For iCurCol = 0 To iFieldCount - 1
            Dim s1 As String = vRow(iCurCol)
            ' The first three characters of each 字段 entry are dropped and the rest is split on a
            ' comma into a field name and a source index, e.g. a remainder "科目代码,2" maps target
            ' column 0 of the account layout to source column 2.
            Dim v As Object = Split(Strings.Right(s1, Len(vRow(iCurCol)) - 3), ",")
            '对比列名,匹配则计算索引列号
            For j = 0 To iCols - 1
                If v(0) = vFieldList(j) Then
                    vCols(j) = xFormat(v(1), iDataFormat.iInteger, Nothing, 0)
                    Exit For
                End If
            Next

        Next

        OnInitData = iCols
        Exit Function

L0:

    End Function


    ''' <summary>
    ''' Copies every table listed in the ini to the temp folder as .txt and writes a schema.ini
    ''' section for it: tab-delimited, no header, and one Char column per 字段 entry, in order. Tables
    ''' are recorded in dictSet for DeleteSchemaINI.
    ''' </summary>
    Private Sub WriteSchemaINI(ByVal strWriteDir As String, ByVal dict As Object)
        Dim iSectionIndex As Long = 0
        Dim iTableCount As Long = 0
        Dim iKeyValueIndex As Long = 0
        Dim iArrayIndex As Long = 0
        Dim arrKeyValue
        Dim arrDataFile As String = ""
        Dim strWriteIniFile As String
        strWriteIniFile = strWriteDir & "\schema.ini"

        Dim iSectionCount As Long
        iSectionCount = dict("SectionCount")

        Dim iKeyCount As Long

        For iSectionIndex = 1 To iSectionCount
            iKeyCount = dict("Section" & iSectionIndex & "_KeyCount")
            For iKeyValueIndex = 1 To iKeyCount
                ' A table's file is used only when 文件名 is the first key of its section; the 字段
                ' lines after it are then written to that file's section.
                If (iKeyValueIndex = 1 And dict("Section" & iSectionIndex & "_Key" & iKeyValueIndex) = "文件名") Then
                    arrDataFile = Trim(dict("Section" & iSectionIndex & "_Value" & iKeyValueIndex))
                    ' Both the source in the ini folder and the renamed target in the temp folder
                    ' must stay inside their folders; otherwise the section is skipped and its
                    ' fields are ignored.
                    If IsInsideFolder(dictSet("strReadFileDir"), dictSet("strReadFileDir") & "\" & arrDataFile) _
                        AndAlso IsInsideFolder(strWriteDir, strWriteDir & "\" & Replace(arrDataFile, ".dat", ".txt")) Then
                        '复制文件 cwe_con.dat-->cwe_con.txt
                        File.Copy(dictSet("strReadFileDir") & "\" & arrDataFile, strWriteDir & "\" & Replace(arrDataFile, ".dat", ".txt"))
                        ' Replace changes every ".dat" in the name, not only the extension.
                        arrDataFile = Replace(arrDataFile, ".dat", ".txt")
                        iTableCount = iTableCount + 1
                        dictSet("TableCount") = iTableCount
                        dictSet("Table" & iTableCount) = arrDataFile
                        'schema.ini写文件名
                        xWriteProFile(strWriteIniFile, arrDataFile, "Format", "TabDelimited")
                        xWriteProFile(strWriteIniFile, arrDataFile, "ColNameHeader", "False")
                        ' MaxScanRows 0 tells the text driver to scan all rows, though every
                        ' column is declared as Char anyway.
                        xWriteProFile(strWriteIniFile, arrDataFile, "MaxScanRows", "0")
                    Else
                        arrDataFile = ""
                    End If

                End If
                ' Keys starting with 字段 other than 字段数 define columns; Col1, Col2, and so on
                ' follow their order within the section.
                If dict("Section" & iSectionIndex & "_Key" & iKeyValueIndex) Like "字段*" And dict("Section" & iSectionIndex & "_Key" & iKeyValueIndex) <> "字段数" And arrDataFile <> "" Then
                    arrKeyValue = Split(dict("Section" & iSectionIndex & "_Value" & iKeyValueIndex), ",")
                    iArrayIndex = iArrayIndex + 1
                    ' Only the field name before the first comma becomes the column name, which is
                    ' what the SQL in OnMyTranProc refers to.
                    xWriteProFile(strWriteIniFile, arrDataFile, "Col" & iArrayIndex, arrKeyValue(0) & " Char Width 255")

                End If
                System.Windows.Forms.Application.DoEvents()
            Next
            ' Column numbering and the current file reset for the next section.
            arrDataFile = ""
            iArrayIndex = 0
            System.Windows.Forms.Application.DoEvents()
        Next
    End Sub

    Private Function IsInsideFolder(ByVal sBaseDir As String, ByVal sPath As String) As Boolean
        Try
            ' The base gets exactly one trailing separator, so "C:\data" does not accept
            ' "C:\database\x". An empty base means the current directory, and any path error
            ' returns False.
            Dim sBase As String = Path.GetFullPath(If(Trim(sBaseDir) = "", ".", sBaseDir)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim sFull As String = Path.GetFullPath(sPath)
            ' GetFullPath has already resolved "..", so "base\..\x" falls outside; the ordinal,
            ' case-insensitive comparison matches Windows path rules.
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Private Sub DeleteSchemaINI()
        ' Every error here is ignored, so a missing file or folder does not stop the cleanup.
        On Error Resume Next
        Dim iTableIndex As Long
        For iTableIndex = 1 To dictSet("TableCount")
            System.IO.File.Delete(dictSet("strTempDir") & "\" & dictSet("Table" & iTableIndex))
            System.Windows.Forms.Application.DoEvents()
        Next
        System.IO.File.Delete(dictSet("strTempDir") & "\schema.ini")
        If Dir(dictSet("strTempDir"), FileAttribute.Directory) <> "" Then
            ' RmDir only removes an empty folder; if other files remain, the error is ignored and
            ' the folder stays.
            RmDir(dictSet("strTempDir"))
        End If
    End Sub

    ''' <summary>
    ''' Parses the file the same way as ReadSHCZ2dict, with the same key layout and the same Nothing
    ''' on error, but calls DoEvents after each line so the window keeps responding during long
    ''' reads.
    ''' </summary>
    Private Function ReadINI2dict(ByVal strFilePath As String)
        On Error GoTo L0
        Dim I2dict
        Dim strReadLine As String
        Dim iSectionIndex As Long = 0
        Dim iKeyValueIndex As Long = 0
        Dim arrKeyValue

        Dim myObj, txtFile
        myObj = CreateObject("Scripting.FileSystemObject")
        Dim iChrCount As Long  '上一行的tab数
        txtFile = myObj.OpenTextFile(strFilePath, 1, False, -2)

        I2dict = New Dictionary(Of String, Object)()
        Do While Not txtFile.AtEndOfStream
            strReadLine = Trim(txtFile.ReadLine)
            If Not strReadLine = "" Then
                strReadLine = Replace(strReadLine, Chr(13), "")
                strReadLine = Replace(strReadLine, Chr(10), "")
                If Strings.Left(strReadLine, 1) = "[" And Strings.Right(strReadLine, 1) = "]" Then
                    iSectionIndex = iSectionIndex + 1
                    iKeyValueIndex = 0
                    I2dict("Section" & iSectionIndex) = Mid(Trim(strReadLine), 2, Len(Trim(strReadLine)) - 2)
                    I2dict("SectionCount") = iSectionIndex
                End If
                If strReadLine Like "*=*" Then
                    iKeyValueIndex = iKeyValueIndex + 1
                    arrKeyValue = Split(strReadLine, "=")
                    I2dict("Section" & iSectionIndex & "_Key" & iKeyValueIndex) = Trim(arrKeyValue(0))
                    I2dict("Section" & iSectionIndex & "_Value" & iKeyValueIndex) = Trim(arrKeyValue(1))
                    I2dict("Section" & iSectionIndex & "_KeyCount") = iKeyValueIndex
                End If
            End If
            System.Windows.Forms.Application.DoEvents()
        Loop
        txtFile.Close()
        txtFile = Nothing
        myObj = Nothing
        ReadINI2dict = I2dict
        I2dict = Nothing
        Exit Function
L0:
        txtFile = Nothing
        myObj = Nothing
        ReadINI2dict = Nothing
        I2dict = Nothing
    End Function


End Class
