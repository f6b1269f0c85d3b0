' Reads an accounting ledger export made of tab-delimited text files, described by an index file
' (GSSM.TXT), and turns it into the program's export files. OnLoadTree parses the index into
' dictINI, writes a schema.ini beside the data files so they can be queried as tables, lists the
' ledgers in DZZB.txt and then deletes the schema again. Selecting a ledger node stores its row in
' vAcct, and the company, the single year and months 1 to 12 are taken from that row. OnTranProc
' runs WorkProc on a background helper, and OnMyTranProc rewrites schema.ini and exports accounts,
' opening balances and vouchers. These steps share dictSet and dictINI, so a file must be loaded
' in the tree before any conversion.
Imports System
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.OleDb
Imports SysProg.SysProgress
Imports SysProg
Imports p8Form
Imports p8Form.ProgStepManage
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.clsFile
Imports CommLib.ModPub
Imports CommLib.DBExpand

Public Class frmGSSMtxt
    Inherits frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; they also carry the query client and, once a
    ''' conversion starts, the progress helper.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_clsdbset As clsDBset
    ''' <summary>
    ''' Set by OnLoadTree, passed to the base by OnTranTableProc, and read by OnInitData as the
    ''' profile for file and field lookups.
    ''' </summary>
    Private m_sFile As String = ""  '账簿文件
    Private vPeriod
    Private TranPgr As AsyncHelper
    ''' <summary>
    ''' Ledger row taken from the selected node; column 2 is 会计核算单位 and column 3 is 年度, following
    ''' the column order of the DZZB.txt query.
    ''' </summary>
    Private vAcct As DataRow
    Private m_sConn As String
    ''' <summary>
    ''' Flat dictionary built by ReadGSSM2dict with keys SectionN, SectionCount, SectionN_ValueK and
    ''' SectionN_KeyCount.
    ''' </summary>
    Private dictINI
    ''' <summary>
    ''' Shared state: strReadFile and strReadFileDir are set on load, and TableCount and TableN are
    ''' filled by WriteSchemaINI.
    ''' </summary>
    Private dictSet
    Private mCurYear As Long

    ''' <summary>
    ''' Calls the base once with Nothing, sets a local text-file source with financial export only,
    ''' then calls the base again with the filled settings; the dictionaries are created here so
    ''' later methods can index them.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_TextCVS}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "GSSM.TXT"
        mFormInfo.DataFileCaption = "国家标准GB/T 19581-2004(*.txt)"
        dictINI = New Dictionary(Of String, Object)
        dictSet = New Dictionary(Of String, Object)
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns False on every path; the error handler also falls through to the default False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo hErr
        Return False
hErr:
    End Function

    ''' <summary>
    ''' Ignores the list it is given and passes the base only the last loaded ledger file.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim arrFile As New ArrayList
        arrFile.Add(m_sFile)
        MyBase.OnTranTableProc(arrFile, v)
    End Sub

    '开始执行
    Public Overrides Function OnTranProc() As Boolean
        ' Exits before the controls are disabled, so a failed input check leaves nothing to
        ' re-enable.
        If Not MyBase.OnCheckInput Then Exit Function
        MyBase.EnableTranStatus(False)
        TranPgr = New SysProg.AsyncHelper(Me, FormStyle.iLeft_Right Or FormStyle.iShowTime Or FormStyle.iShowProg Or FormStyle.iShowStop Or FormStyle.iShowStep, AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The step total comes from GetStep; OnMyTranProc advances it with AddStep after each
        ' export.
        TranPgr.SetProgressStep(GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function

    ''' <summary>
    ''' Runs on the worker thread and makes one OnTranBatch call per checked top-level node. An
    ''' exception message is stored in e.Result for CompleteProc to show, and Finally disposes the
    ''' progress display on both success and failure.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            For i As Integer = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked = False Then Continue For
                MyBase.OnTranBatch()
            Next
        Catch ex As Exception
            e.Result = ex.Message
            Exit Sub
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Re-enables the controls first so they come back on both outcomes; a non-empty Result means
    ''' failure and skips OnTranBatchOK.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        MyBase.EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(e.Result.ToString, MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()

    End Sub

    ''' <summary>
    ''' Returns Nothing when the file is missing, when the index has no first section named 电子账簿, or
    ''' when DZZB.txt yields no rows; otherwise it returns a table of ledger number, name,
    ''' accounting unit and year.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        If Not System.IO.File.Exists(sFile) Then Exit Function
        Dim strSql As String
        Dim vData
        dictINI = Me.ReadGSSM2dict(sFile)
        dictSet("strReadFile") = Trim(sFile)
        dictSet("strReadFileDir") = Mid(dictSet("strReadFile"), 1, InStrRev(dictSet("strReadFile"), "\") - 1)
        If IsNothing(dictINI) OrElse dictINI.Count = 0 Then MsgBox("未找到国家标准GB/T 19581-2004txt配置文件", MsgBoxStyle.Information, "系统提示") : Exit Function
        If Not dictINI.ContainsKey("Section1") OrElse dictINI("Section1") <> "电子账簿" Then MsgBox("未找到国家标准GB/T 19581-2004txt配置文件", MsgBoxStyle.Information, "系统提示") : Exit Function
        '将ini内容写入数据库***************************************
        WriteSchemaINI(dictSet("strReadFileDir"), dictINI)
        ' The connection targets the folder, so the FROM clause names DZZB.txt as a table inside
        ' it, described by the schema.ini just written.
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, dictSet("strReadFileDir"))
        strSql = "select 电子账簿编号 "
        strSql = strSql & " ,电子账簿名称"
        strSql = strSql & " ,会计核算单位"
        strSql = strSql & " ,年度"
        strSql = strSql & " from DZZB.txt"
        ' Sorts by the first selected column, the ledger number.
        strSql = strSql & " order by 1"
        '查找数据****************************************************
        mFormInfo.MyP8Client.CommandText = strSql
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        vData = mFormInfo.MyP8Client.GetDataTable
        '执行查询****************************************************
        DeleteSchemaINI()
        If Not (Not IsNothing(vData) AndAlso Not vData.Rows.Count = 0) Then Exit Function
        OnLoadDataFile = vData
    End Function

    ''' <summary>
    ''' Section names go in bracketed lines; any other non-blank line is stored whole as the next
    ''' value of the current section. For example, [电子账簿] followed by DZZB.txt and one field line
    ''' gives Section1, Section1_Value1, Section1_Value2, Section1_KeyCount=2 and SectionCount=1.
    ''' Lines before the first bracket are stored under Section0. Any error returns Nothing.
    ''' </summary>
    Private Function ReadGSSM2dict(ByVal strFilePath As String)

        On Error GoTo err_ctrl
        Dim intSection As Long = 0 '---分区数
        Dim intKey As Long = 0 '分区关键字数
        Dim fs
        Dim fo
        Dim strText As String 'txt文档中的每行内容
        Dim dic

        fs = CreateObject("Scripting.FileSystemObject")
        ' Opens the file read-only, without creating it, using the system default format.
        fo = fs.OpenTextFile(strFilePath, 1, False, -2)
        dic = New Dictionary(Of String, Object)
        '一个节一个节地进行读取
        While Not fo.AtEndOfStream
            strText = Trim(fo.ReadLine)
            If Not strText = "" Then
                ' Removes any stray CR or LF left inside the line so that the bracket test sees
                ' the real first and last characters.
                strText = Replace(strText, Chr(13), "")
                strText = Replace(strText, Chr(10), "")
                If Microsoft.VisualBasic.Left(strText, 1) = "[" And Microsoft.VisualBasic.Right(strText, 1) = "]" Then
                    intSection = intSection + 1 '标记出共读取了多少节内容
                    intKey = 0
                    dic("Section" & intSection) = Mid(Trim(strText), 2, Len(Trim(strText)) - 2) '将节名放入字典item("Section")

                    ' Updated at every section, so it always equals the number of the last section
                    ' read.
                    dic("SectionCount") = intSection
                Else
                    intKey = intKey + 1
                    dic("Section" & intSection & "_Value" & intKey) = Trim(strText)  '将value放入字典
                    dic("Section" & intSection & "_KeyCount") = intKey
                End If
            End If
        End While
        fo.Close()
        fo = Nothing
        fs = Nothing
        ReadGSSM2dict = dic
        dic = Nothing
        Exit Function
err_ctrl:
        fo = Nothing
        fs = Nothing
        ReadGSSM2dict = Nothing
        dic = Nothing
    End Function

    '加载树
    Public Overrides Sub OnLoadTree(ByVal sFile)
        ' Clears the base tree, then remembers the file, fills the tree with the ledger table
        ' (which may be Nothing) and calls OnSelectFristAcct.
        MyBase.OnLoadTree(Nothing)
        Dim vReadData
        Dim sMsg As String = ""

        If IsNothing(sFile) OrElse sFile = "" Then Exit Sub

        '保存上一次加载的文件名
        m_sFile = sFile

        vReadData = OnLoadDataFile(sFile)
        MyBase.OnLoadTree(vReadData)

        OnSelectFristAcct(TVItems)

    End Sub

    ''' <summary>
    ''' Only nodes tagged with a DataRow are ledgers. The company name is the text between the first
    ''' and second | in the label, or the whole label if there is none. The year and period lists
    ''' are then rebuilt from that row.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        MyBase.OnLoadTreeItem(Nothing)

        If e.Tag.GetType() Is GetType(System.Data.DataRow) Then
            '非文件夹
            vAcct = e.Tag
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If

    End Sub

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        Dim iYear As Integer
        Dim sCompany As String

        MyBase.OnLoadYear(0, 0)

        ' Start and end year are both the ledger's year column, so only one year is offered; this
        ' also replaces the company name set from the node label.
        sCompany = vAcct(2).ToString
        MyBase.sCompanyName = sCompany

        iStartYear = vAcct(3)
        iEndYear = vAcct(3)
        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function

    ''' <summary>
    ''' Ignores its argument and offers months 1 to 12; the loop runs i from 0 to 11 and adds
    ''' iBegPeriod + i.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        MyBase.OnLoadPeriod(Nothing)
        mCurYear = vAcct(3)
        iBegPeriod = 1
        iEndPeriod = 12

        Dim i As Integer
        Dim arrMonth As New ArrayList

        For i = 0 To iEndPeriod - iBegPeriod
            arrMonth.Add(iBegPeriod + i)
        Next

        MyBase.OnLoadPeriod(arrMonth)
    End Function

    ''' <summary>
    ''' Finds the section whose name matches the trimmed argument, then the matching key, and
    ''' returns the trimmed value, or an empty string if either is missing. It expects the
    ''' SectionN_KeyM layout written by ReadINI2dict.
    ''' </summary>
    Private Function ReadINI(ByVal dict As Object, ByVal strSection As String, ByVal strKey As String) As String
        Dim i As Long
        Dim m As Long
        For i = 1 To dict("SectionCount")
            If dict("Section" & i) = Trim(strSection) Then
                For m = 1 To dict("Section" & i & "_KeyCount")
                    If dict("Section" & i & "_Key" & m) = Trim(strKey) Then
                        Return Trim(dict("Section" & i & "_Value" & m))
                    End If
                Next
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns True only when every step finishes; a failed export or a stop request exits with
    ''' False, and a runtime error is written to the export folder's log.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo hErr
        Dim iYear As Integer
        Dim iBegPeriod As Integer
        Dim iEndPeriod As Integer
        Dim arrPeriod As ArrayList
        Dim iPeriodCount As Integer
        Dim eType As eDataBaseType
        Dim strFolder As String
        Dim strSql As String

        OnMyTranProc = False
        iYear = iCurYear
        iBegPeriod = Me.iBegPeriod
        iEndPeriod = Me.iEndPeriod
        strFolder = sTmpExportPath
        ' The target type is fixed to Access, whatever the source type is.
        eType = eDataBaseType.eDB_Access
        arrPeriod = mArrExportInfo

        '将ini内容写入数据库***************************************
        Me.WriteSchemaINI(dictSet("strReadFileDir"), dictINI)
        ' Periods 1 to 12 give a count of 12.
        iPeriodCount = iEndPeriod - iBegPeriod + 1

        '创建主文件
        TranPgr.SetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, strFolder, eType, arrPeriod, iPeriodCount, _
            iYear, iBegPeriod, iEndPeriod, _
            "", 0, 0, _
            "", "") Then Exit Function
        TranPgr.AddStep()
        '创建表
        If arrPeriod.Contains(eExportInfo.iExportInfo_Fin) Then
            If Not mExportClass.xExportPeriod(strFolder, _
                    ePeriodType.iPeriodAcct, 12, 0, _
                    iYear, TranPgr, mFormInfo.MyP8Client) Then Exit Function
            If TranPgr.Stoped = True Then Exit Function
            TranPgr.AddStep()
            ' Zero is passed as the period to every file export below.
            Dim iTmpPeriod As Integer
            iTmpPeriod = 0
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            ' Reconnects to the source folder with text properties: no header row, and mixed
            ' column types read as text.
            mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & dictSet("strReadFileDir") & "", "", "", "", "", "", "Extended Properties='text;HDR=No;IMEX=1'", "", "")
            strSql = "select 科目编号 "
            strSql = strSql & ",科目名称"
            ' The category is the first character of the account code, and the direction is 1 for
            ' 借 and -1 otherwise; the constant 0 fills the fifth field, matching the five account
            ' fields in OnInitData.
            strSql = strSql & ",left([科目编号],1)"
            strSql = strSql & ",iif(余额方向='借',1,-1)"
            strSql = strSql & ",0"
            strSql = strSql & " from kjkm.txt "
            strSql = strSql & " where rtrim(科目编号)<>''"
            If Not mExportClass.xExport_ToFile(strFolder, _
                                  eExportFileType.iExportAccount, mFormInfo.MyP8Client, _
                                   strSql, TranPgr, False, iTmpPeriod, "") Then Exit Function
            If TranPgr.Stoped = True Then Exit Function
            '余额
            TranPgr.AddStep()

            strSql = "select 科目编号 "
            strSql = strSql & ",期初余额"
            strSql = strSql & ",0"
            strSql = strSql & " from kmye.txt "
            strSql = strSql & " where rtrim(科目编号)<>''"
            ' Only the first exported month is used, so iBegPeriod 3 filters 会计月度 = '03'; rows
            ' without an auxiliary group give the plain account-level opening balance.
            strSql = strSql & " and rtrim(会计月度)='" & Format(iBegPeriod, "00") & "'"
            strSql = strSql & " and (辅助核算组 is null or rtrim(辅助核算组 )='')"
            If Not mExportClass.xExport_ToFile(strFolder, _
                                   eExportFileType.iExportGLBal, mFormInfo.MyP8Client, _
                                    strSql, TranPgr, False, iTmpPeriod, "") Then Exit Function
            If TranPgr.Stoped = True Then Exit Function
            TranPgr.AddStep()
            '凭证

            strSql = "select null "
            strSql = strSql & ",凭证日期"
            ' The period is read from the date text: one character at position 5 if the trimmed
            ' value has 7 or fewer characters, otherwise characters 5 and 6. An empty voucher type
            ' becomes 记.
            strSql = strSql & ",iif(len(rtrim(凭证日期))<=7,mid(rtrim(凭证日期),5,1),mid(rtrim(凭证日期),5,2))"
            strSql = strSql & ",iif(rtrim(凭证种类)='','记',凭证种类)"
            strSql = strSql & ",凭证编号"
            strSql = strSql & ",附件数"
            strSql = strSql & ",科目编号"
            strSql = strSql & ",摘要"
            strSql = strSql & ",借方金额"
            strSql = strSql & ",贷方金额"
            strSql = strSql & ",0"
            strSql = strSql & ",0"
            strSql = strSql & ",'制单人'"
            strSql = strSql & " from jzpz.txt "
            ' Characters 5 and 6 are compared as two-digit text, so the periods are formatted with
            ' "00": months 1 to 12 give between '01' and '12'.
            strSql = strSql & " where mid(rtrim(凭证日期),5,2) between '" & Format(iBegPeriod, "00") & "' and '" & Format(iEndPeriod, "00") & "'"
            ' Orders by date, period, voucher type and voucher number.
            strSql = strSql & " order by 2,3,4,5"
            If Not mExportClass.xExport_ToFile(strFolder, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSql, TranPgr, False, iTmpPeriod, "") Then Exit Function
            If TranPgr.Stoped = True Then Exit Function
            TranPgr.AddStep()
        End If
        DeleteSchemaINI()
        OnMyTranProc = True

        Exit Function

hErr:
        xWriteLogs(strFolder, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' Genuine dates go through xFormat. Other values are formatted first, and an eight-character
    ''' result is split into 4, 2 and 2 characters joined by hyphens; anything else returns an empty
    ''' string.
    ''' </summary>
    Private Function TO_Date(ByVal vDate) As String
        Dim vData
        TO_Date = ""
        If IsDate(vDate) Then
            TO_Date = CommLib.clsComm.xFormat(vDate, CommLib.clsComm.iDataFormat.iDate)
        Else
            vData = CommLib.clsComm.xFormat(vDate, , , 0)
            If Len(vData) = 8 Then
                TO_Date = Microsoft.VisualBasic.Left(vData, 4) & "-" & Mid(vData, 5, 2) & "-" & Microsoft.VisualBasic.Right(vData, 2)
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a table with columns f0 to fN from a two-dimensional array indexed (column, row),
    ''' skipping row 0, and writes it with its schema to a new temp file whose path is returned. For
    ''' example, bounds (4, 10) give 5 columns and rows 1 to 10. On error it shows a message and
    ''' returns an empty string.
    ''' </summary>
    Private Function OnCreateXML(ByVal vData) As String
        On Error GoTo hErr
        Dim iCols As Integer
        Dim iRows As Integer
        Dim iCol As Integer
        Dim iRow As Integer
        Dim ds As DataSet = New DataSet
        Dim dtNew As DataTable = New DataTable("Table")
        Dim drCurrent As DataRow
        Dim sFile As String

        OnCreateXML = ""
        sFile = ""

        iCols = UBound(vData, 1) + 1
        iRows = UBound(vData, 2)

        For iCol = 0 To iCols - 1
            dtNew.Columns.Add(New DataColumn("f" & iCol))
        Next

        '循环添加数据
        For iRow = 1 To iRows
            drCurrent = dtNew.NewRow
            For iCol = 0 To iCols - 1
                If IsNothing(vData(iCol, iRow)) Then
                    drCurrent(iCol) = Nothing
                Else
                    drCurrent(iCol) = CommLib.clsComm.xFormat(vData(iCol, iRow))
                End If
            Next
            dtNew.Rows.Add(drCurrent)
        Next
        ds.Tables.Add(dtNew)
        sFile = System.IO.Path.GetTempFileName
        ds.WriteXml(sFile, XmlWriteMode.WriteSchema)
        OnCreateXML = sFile
        Exit Function

hErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Period requests use vPeriod and other types read the data file; the result counts as success
    ''' only when it is an array.
    ''' </summary>
    Private Function OnGetData(ByVal iType As eExportFileType, ByVal vReturn As Object) As Boolean
        OnGetData = False
        Select Case iType
            Case eExportFileType.iExportPeriod
                vReturn = vPeriod
            Case Else
                vReturn = OnReadData(iType)
        End Select
        OnGetData = IsArray(vReturn)
    End Function

    '读取数据文件
    Private Function OnReadData(ByVal iType As eExportFileType)
        Dim i As Integer
        Dim iFieldsCount As Integer
        Dim sFile As String
        Dim objTextStream As System.IO.StreamReader
        Dim vItem
        Dim strLineCur As String
        Dim iLineCur As Integer
        Dim vData
        Dim vCols
        OnReadData = Nothing
        vData = Nothing
        sFile = ""
        vCols = Nothing
        iFieldsCount = OnInitData(iType, sFile, vData, vCols)
        If iFieldsCount = 0 Then Exit Function
        iLineCur = 0
        objTextStream = New System.IO.StreamReader(sFile, System.Text.Encoding.Default)
        Try
        While objTextStream.Peek > -1
            strLineCur = objTextStream.ReadLine
            If Not Trim(strLineCur) = "" Then
                vItem = Split(strLineCur, vbTab)
                ' ReDim Preserve can only grow the last dimension, so lines are the second index
                ' and fields the first.
                ReDim Preserve vData(iFieldsCount - 1, iLineCur)
                For i = 0 To iFieldsCount - 1
                    If vCols(i) >= 0 Then
                        vData(i, iLineCur) = vItem(vCols(i))
                    Else
                        vData(i, iLineCur) = vbNullString
                    End If
                Next
                iLineCur = iLineCur + 1
            End If
        End While
        Finally
            objTextStream.Close()
        End Try
        OnReadData = vData
    End Function

    ''' <summary>
    ''' Picks the target field names and profile section for the export type and sets every vCols
    ''' entry to -1. It then resolves the data file from the section's 文件名 entry, relative to the
    ''' folder of m_sFile, and maps each 字段 entry to a source column. Returns the field count, or 0
    ''' for an unknown type, a missing file, no field entries or an error.
    ''' </summary>
    Private Function OnInitData(ByVal iType As eExportFileType, _
            ByRef sFile As String, _
            ByRef vData As Object, ByRef vCols As Object) As Long

        On Error GoTo hErr
        Dim sAsc As String
        Dim iFieldsCount As Long
        Dim iptr As Long
        Dim iCount As Long
        Dim vKY
        Dim i As Long
        Dim vFields
        Dim varTemp
        OnInitData = 0

        '初始化
        Dim keyValue As String
        Select Case iType
            Case eExportFileType.iExportAccount '科目
                keyValue = "科目"
                iFieldsCount = 5
                ReDim vFields(iFieldsCount - 1)
                vFields(0) = "科目代码"
                vFields(1) = "科目名称"
                vFields(2) = "科目类别"
                vFields(3) = "借贷方向"
                vFields(4) = ""
            Case eExportFileType.iExportGLBal '期初余额
                keyValue = "余额"
                iFieldsCount = 3
                ReDim vFields(iFieldsCount - 1)
                vFields(0) = "科目代码"
                vFields(1) = ""
                vFields(2) = ""
            Case eExportFileType.iExportGLVoucher '凭证
                keyValue = "凭证"
                iFieldsCount = 13
                ReDim vFields(iFieldsCount - 1)
                vFields(0) = ""
                vFields(1) = "凭证日期"
                vFields(2) = "期间"
                vFields(3) = "凭证字"
                vFields(4) = "凭证号"
                vFields(5) = "附单据数"
                vFields(6) = "科目代码"
                vFields(7) = "摘要"
                vFields(8) = "借方金额"
                vFields(9) = "贷方金额"
                vFields(10) = ""
                vFields(11) = ""
                vFields(12) = "制单人"
            Case Else
                Exit Function
        End Select

        '定位字段组
        ReDim vCols(iFieldsCount - 1)

        ReDim vData(iFieldsCount - 1, 0)

        For iptr = 0 To iFieldsCount - 1
            vCols(iptr) = -1
        Next

        sAsc = m_sFile
        sFile = xReadProFile(sAsc, keyValue, "文件名")
        sFile = GetParentPath(sAsc) & sFile
        If Not System.IO.File.Exists(sFile) Then Exit Function

        iCount = xReadProFileSection(sAsc, keyValue, vKY, "字段")
        If iCount = 0 Then Exit Function
        For iptr = 0 To iCount - 1
            ' Each entry loses its first three characters and is split on commas into a field name
            ' and a column index; a remainder of 科目代码,0 maps that field to source column 0, and
            ' the first matching target wins.
            varTemp = Split(Microsoft.VisualBasic.Right(vKY(iptr), Len(vKY(iptr)) - 3), ",")
            For i = 0 To iFieldsCount - 1
                If varTemp(0) = vFields(i) Then
                    vCols(i) = xFormat(varTemp(1), iDataFormat.iInteger)
                    Exit For
                End If
            Next
        Next

        OnInitData = iFieldsCount
        Exit Function
hErr:
    End Function

    ''' <summary>
    ''' In each index section, a first value ending in .txt names a table: it is recorded in dictSet
    ''' as TableN and given tab-delimited, no-header, unicode settings. Every other value adds a
    ''' ColK entry, named by its text before the first comma, as a 255-wide text column of that
    ''' table. The table name and the column counter reset for each section.
    ''' </summary>
    Private Sub WriteSchemaINI(ByVal strWriteDir As String, ByVal dict As Object)
        '写schema.ini文件
        Dim i As Long
        Dim m As Long
        Dim tcount As Long = 0
        Dim kcount As Long = 0
        Dim strLineText As String = ""
        Dim strFileName As String

        strFileName = strWriteDir & "\schema.ini"
        For i = 1 To dict("SectionCount")
            For m = 1 To dict("Section" & i & "_KeyCount")
                If m = 1 And dict("Section" & i & "_Value" & m) Like "*.txt" Then
                    strLineText = Trim(dict("Section" & i & "_Value" & m))
                    strLineText = Replace(strLineText, ".dat", ".txt")
                    tcount = tcount + 1
                    dictSet("TableCount") = tcount
                    dictSet("Table" & tcount) = strLineText
                    xWriteProFile(strFileName, strLineText, "Format", "TabDelimited")
                    xWriteProFile(strFileName, strLineText, "ColNameHeader", "False")
                    xWriteProFile(strFileName, strLineText, "MaxScanRows", "0")
                    xWriteProFile(strFileName, strLineText, "Characterset", "unicode")
                Else
                    Dim vItem
                    vItem = Split(dict("Section" & i & "_Value" & m), ",")
                    kcount = kcount + 1
                    xWriteProFile(strFileName, strLineText, "Col" & kcount, vItem(0) & " Char Width 255")
                End If

            Next
            strLineText = ""
            kcount = 0
        Next

    End Sub

    ''' <summary>
    ''' Errors are ignored, so a schema.ini that is already gone causes no failure.
    ''' </summary>
    Private Sub DeleteSchemaINI()
        On Error Resume Next
        System.IO.File.Delete(dictSet("strReadFileDir") & "\schema.ini")

    End Sub

    ''' <summary>
    ''' Parses INI-style text: bracketed lines start sections, and lines containing = store the
    ''' trimmed text before the first = as the key and the text between the first and a second = as
    ''' the value. A bracketed line that contains = is stored both ways. DoEvents runs on each line,
    ''' and an error returns Nothing.
    ''' </summary>
    Private Function ReadINI2dict(ByVal strFilePath As String)

        On Error GoTo err_ctrl
        Dim intSection As Long = 0 '---分区数
        Dim intKey As Long = 0 '分区关键字数
        Dim fs
        Dim fo
        Dim strText As String 'txt文档中的每行内容
        Dim dic
        Dim vItem

        fs = CreateObject("Scripting.FileSystemObject")
        fo = fs.OpenTextFile(strFilePath, 1, False, -2)
        dic = New Dictionary(Of String, Object)
        '一个节一个节地进行读取
        While Not fo.AtEndOfStream
            strText = Trim(fo.ReadLine)
            If Not strText = "" Then
                strText = Replace(strText, Chr(13), "")
                strText = Replace(strText, Chr(10), "")
                If Microsoft.VisualBasic.Left(strText, 1) = "[" And Microsoft.VisualBasic.Right(strText, 1) = "]" Then
                    intSection = intSection + 1 '标记出共读取了多少节内容
                    intKey = 0
                    dic("Section" & intSection) = Mid(Trim(strText), 2, Len(Trim(strText)) - 2) '将节名放入字典item("Section")

                    dic("SectionCount") = intSection
                End If
                If strText Like "*=*" Then
                    intKey = intKey + 1
                    vItem = Split(strText, "=")
                    dic("Section" & intSection & "_Key" & intKey) = Trim(vItem(0))  '将key放入字典
                    dic("Section" & intSection & "_Value" & intKey) = Trim(vItem(1))  '将value放入字典
                    dic("Section" & intSection & "_KeyCount") = intKey
                End If
            End If
            System.Windows.Forms.Application.DoEvents()
        End While
        fo.Close()
        fo = Nothing
        fs = Nothing
        ReadINI2dict = dic
        dic = Nothing
        Exit Function
err_ctrl:
        fo = Nothing
        fs = Nothing
        ReadINI2dict = Nothing
        dic = Nothing
    End Function

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub
End Class
