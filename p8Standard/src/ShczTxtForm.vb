' Converts a text-based accounting export into the host's export files. A descriptor file in INI
' layout names tab-delimited data files and their columns. OnLoadTree parses the descriptor
' through OnLoadDataFile and ReadSHCZ2dict into dictINI and shows a one-row account table.
' Selecting its node sets vAcct, the single year and periods 1 to 12. OnTranProc starts a
' background worker that calls OnTranBatch, and OnMyTranProc then copies the data files into a
' temp folder with a schema.ini, queries them as text tables and exports accounts, balances and
' vouchers. dictSet carries the descriptor folder, temp folder and copied table names from loading
' through export to DeleteSchemaINI, so a descriptor must be loaded before a run.
Imports p8Form
Imports CommLib
Imports CommLib.clsComm
Imports System.IO

Public Class ShczTxtForm
    Inherits frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. OnTranProc also stores the progress helper
    ''' here, and OnMyTranProc uses it for the database type and the client connection.
    ''' </summary>
    Dim mFormInfo As New clsForm
    Dim m_clsdbset As clsDBset
    ''' <summary>
    ''' Descriptor path chosen in OnLoadTree. OnTranTableProc passes it as the only table, and
    ''' OnInitData reads sections from it again.
    ''' </summary>
    Dim m_sFile As String = ""
    Dim vPeriod
    ''' <summary>
    ''' Progress helper created fresh by each OnTranProc call and disposed by WorkProc when the
    ''' worker ends.
    ''' </summary>
    Private TranPgr As SysProg.AsyncHelper
    ''' <summary>
    ''' Row of the selected tree node, read by index. In the table built by OnLoadDataFile, index 1
    ''' is ZtName and index 4 is ZtYear.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' dictINI is the flattened descriptor, with keys "SectionCount", "SectionN",
    ''' "SectionN_KeyCount", "SectionN_KeyM" and "SectionN_ValueM", all counted from 1. dictSet
    ''' holds run state: strReadFile, strReadFileDir, strTempDir, TableCount and TableN.
    ''' </summary>
    Dim dictINI, dictSet
    Dim mCurYear As Long

    ''' <summary>
    ''' The base is called twice: first with Nothing, then again once mFormInfo describes a local
    ''' text file source with only the financial export enabled.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_TextCVS}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "shcz.txt"
        mFormInfo.DataFileCaption = "上海市财政标准txt(*.txt)"
        dictINI = New Dictionary(Of String, Object)
        dictSet = New Dictionary(Of String, Object)
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Always returns False, so no automatic search takes place.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Return False
L0:
    End Function

    ''' <summary>
    ''' Ignores the incoming list and hands the base a list holding only the descriptor path.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim arrTable As New ArrayList
        arrTable.Add(m_sFile)
        MyBase.OnTranTableProc(arrTable, v)
    End Sub

    ''' <summary>
    ''' Validates input and disables the form's controls, then starts the background worker and
    ''' returns at once. WorkProc does the conversion and CompleteProc re-enables the form.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        ''使能现实
        EnableTranStatus(False)
        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function

    ''' <summary>
    ''' Runs on the worker thread and calls OnTranBatch once per checked top-level node. An
    ''' exception's message is stored in e.Result, which CompleteProc reads as failure. The Finally
    ''' block disposes the progress window on success and on error alike.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            For i = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked Then
                    Me.OnTranBatch()
                End If
            Next
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub
    ''' <summary>
    ''' A non-null Result can only be an error message from WorkProc. It is shown and OnTranBatchOK
    ''' is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(e.Result.ToString, MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Me.OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the file is missing, parses to nothing, or its first section is not
    ''' named 账套 or 帐套 (both spellings are accepted). Otherwise it builds a one-row table with
    ''' Database set to the descriptor path.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        OnLoadDataFile = Nothing
        If Not System.IO.File.Exists(sFile) Then
            Exit Function
        End If
        dictINI = ReadSHCZ2dict(sFile)
        dictSet("strReadFile") = Trim(sFile)
        ' Keeps everything before the last backslash, for example "C:\d\shcz.txt" becomes "C:\d".
        ' WriteSchemaINI later copies data files from this folder.
        dictSet("strReadFileDir") = Mid(dictSet("strReadFile"), 1, InStrRev(dictSet("strReadFile"), "\") - 1)
        If dictINI Is Nothing OrElse dictINI.Count = 0 Then
            CommLib.ModPub.MsgBox("未找到上海市财政标准txt配置文件", MsgBoxStyle.Information, "系统提示")
            Exit Function
        End If
        If Not dictINI.ContainsKey("Section1") OrElse Not (dictINI("Section1") = "账套" Or dictINI("Section1") = "帐套") Then
            CommLib.ModPub.MsgBox("未找到上海市财政标准txt配置文件", MsgBoxStyle.Information, "系统提示")
            Exit Function
        End If
        Dim dt As New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("DispName")
        dt.Columns.Add("ZtYear")
        Dim dr As DataRow = dt.NewRow()
        dr("Database") = sFile
        Dim i, j As Integer
        i = 1
        ' Only section 1 is scanned. Unlisted keys are ignored, and a key that is absent leaves
        ' its column DBNull. For example, 帐套名称=001 fills ZtBh, and 单位名称 fills both ZtName and
        ' DispName.
        For j = 1 To dictINI("Section" & i & "_KeyCount")
            Select Case dictINI("Section" & i & "_Key" & j)
                Case "帐套名称"
                    dr("ZtBh") = dictINI("Section" & i & "_Value" & j)
                Case "单位名称"
                    dr("ZtName") = dictINI("Section" & i & "_Value" & j)
                    dr("DispName") = dictINI("Section" & i & "_Value" & j)
                Case "会计年度"
                    dr("ZtYear") = dictINI("Section" & i & "_Value" & j)
            End Select
        Next
        dt.Rows.Add(dr)
        OnLoadDataFile = dt
    End Function
    ''' <summary>
    ''' Parses an INI-style file into the flattened dictionary described for dictINI. OpenTextFile's
    ''' arguments open the file read-only, without creating it, in the system default encoding. Any
    ''' runtime error jumps to L0 and the result is Nothing.
    ''' </summary>
    Private Function ReadSHCZ2dict(ByVal strFilePath As String)
        On Error GoTo L0
        Dim KeySecCnt As Long = 0
        Dim KeyValCnt As Long = 0
        Dim objFS, objDictReadINI, objReadLine, reDicItem, strBakLine
        objFS = CreateObject("Scripting.FileSystemObject")
        objDictReadINI = objFS.OpenTextFile(strFilePath, 1, False, -2)
        objReadLine = New Dictionary(Of String, Object)
        While Not objDictReadINI.AtEndOfStream
            strBakLine = Trim(objDictReadINI.ReadLine)
            ' Blank lines are skipped entirely and do not advance either counter.
            If strBakLine = "" Then GoTo NextLine
            strBakLine = Replace(strBakLine, Chr(13), "")
            strBakLine = Replace(strBakLine, Chr(10), "")
            ' A header starts a new section number and resets the key counter. A header line that
            ' also contains "=" is additionally stored as a key of the new section.
            If Strings.Left(strBakLine, 1) = "[" And Strings.Right(strBakLine, 1) = "]" Then
                KeySecCnt = KeySecCnt + 1
                KeyValCnt = 0
                objReadLine("Section" & KeySecCnt) = Mid(Trim(strBakLine), 2, Len(Trim(strBakLine)) - 2)
                objReadLine("SectionCount") = KeySecCnt
            End If
            ' A pair seen before any header is stored under section 0, which SectionCount-based
            ' loops never visit. Split keeps only the first two parts, so "a=b=c" stores the value
            ' "b".
            If (strBakLine Like "*=*") Then
                KeyValCnt = KeyValCnt + 1
                reDicItem = Split(strBakLine, "=")
                objReadLine("Section" & KeySecCnt & "_Key" & KeyValCnt) = Trim(reDicItem(0))
                objReadLine("Section" & KeySecCnt & "_Value" & KeyValCnt) = Trim(reDicItem(1))
                ' Rewritten on every pair, so it ends as the number of pairs in the current
                ' section.
                objReadLine("Section" & KeySecCnt & "_KeyCount") = KeyValCnt
            End If
NextLine:

        End While
        objDictReadINI.Close()
        objDictReadINI = Nothing
        objFS = Nothing
        ReadSHCZ2dict = objReadLine
        objReadLine = Nothing
        Exit Function
L0:
        objDictReadINI = Nothing
        objFS = Nothing
        ReadSHCZ2dict = Nothing
        objReadLine = Nothing
    End Function

    ''' <summary>
    ''' Clears the tree first and stops on an empty path. When OnLoadDataFile returns Nothing, the
    ''' table handed to the base is Nothing.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        MyBase.OnLoadTree(Nothing)
        Dim dt As DataTable = Nothing
        Dim Msg As String = ""
        If IsNothing(sFile) OrElse sFile = "" Then Exit Sub
        m_sFile = sFile
        dt = Me.OnLoadDataFile(CStr(sFile))
        MyBase.OnLoadTree(dt)
        ''找到帐套
        Me.OnSelectFristAcct(Me.TVItems)
    End Sub


    ''' <summary>
    ''' Reacts only to nodes tagged with a DataRow. The company name is the text after "|", so "001
    ''' | Name" gives "Name"; otherwise the whole trimmed text is used.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode) ''当树项被选中时

        MyBase.OnLoadTreeItem(Nothing)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If
            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The arguments are ignored. Start and end are both the account's ZtYear, so exactly one year
    ''' is offered. The company name falls back to column 1 when still empty.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim vName As String = vAcct.Item(1).ToString
        If sCompanyName = "" Then sCompanyName = vName
        Dim i1, i2 As Integer
        i1 = vAcct.Item(4)
        i2 = vAcct.Item(4)
        MyBase.OnLoadYear(i1, i2)
    End Function

    ''' <summary>
    ''' Periods are fixed at 1 to 12. The loop runs i from 0 to 11 and adds 1+i.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        Dim i As Integer
        MyBase.OnLoadPeriod(Nothing)
        mCurYear = vAcct.Item(4)
        iBegPeriod = 1
        iEndPeriod = 12
        Dim p As New ArrayList
        For i = 0 To iEndPeriod - iBegPeriod
            p.Add(iBegPeriod + i)
        Next
        MyBase.OnLoadPeriod(p)
    End Function

    ''' <summary>
    ''' Linear search of the flattened dictionary that returns the value of the first matching key
    ''' in the first matching section. Both names are compared after trimming, and "" means not
    ''' found.
    ''' </summary>
    Private Function ReadINI(ByVal dict As Object, ByVal strSection As String, ByVal strKey As String) As String
        Dim l As Long
        Dim j As Long
        For l = 1 To dict("SectionCount")
            If dict("Section" & l) = Trim(strSection) Then
                For j = 1 To dict("Section" & l & "_KeyCount")
                    If dict("Section" & l & "_Key" & j) = Trim(strKey) Then
                        Return Trim(dict("Section" & l & "_Value" & j))
                    End If
                Next
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Export pipeline. It prepares the temp text tables, writes the define file and periods, then
    ''' runs three queries through the text driver. A failing export or a user stop at any step
    ''' returns False. A runtime error is logged into the export folder.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L0
        Dim bCancel As Boolean = False
        Dim iYear As Integer = Me.iCurYear
        Dim iBegP As Integer = iBegPeriod
        Dim iEndP As Integer = iEndPeriod
        Dim strExport As String = Me.sTmpExportPath
        Dim iType As CommLib.DBExpand.eDataBaseType = mFormInfo.eDataBaseType
        Dim arrExportInfo As ArrayList = Me.mArrExportInfo
        Dim sSqlCmd As String
        Dim vCurValue = Nothing
        strExport = Trim(strExport)
        ' The trailing backslash is dropped before appending "\temp", so "D:\out\" and "D:\out"
        ' both yield "D:\out\temp".
        If Strings.Right(strExport, 1) = "\" Then
            dictSet("strTempDir") = Mid(strExport, 1, Len(strExport) - 1)
        Else
            dictSet("strTempDir") = strExport
        End If
        dictSet("strTempDir") = dictSet("strTempDir") & "\temp"
        If Dir(dictSet("strTempDir"), FileAttribute.Directory) = "" Then
            MkDir(dictSet("strTempDir"))
        End If

        ' Copies the data files here and writes schema.ini. Its Col entries give the column names
        ' that the queries below use, such as 科目代码.
        WriteSchemaINI(dictSet("strTempDir"), dictINI)
        Dim iTotal = iEndPeriod - iBegPeriod + 1
        TranPgr.SetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, strExport, iType, arrExportInfo, iTotal, iCurYear, iBegPeriod, iEndPeriod, String.Empty, 0, 0, "", "") Then
            Exit Function
        End If
        TranPgr.AddStep()
        If (arrExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin)) Then
            If Not mExportClass.xExportPeriod(strExport, clsComm.ePeriodType.iPeriodMonth, 12, 0, iCurYear, TranPgr, Me.mFormInfo.MyP8Client()) Then
                Exit Function
            End If
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()

            Dim nTotal As Integer = 0
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            ' Points the connection at the temp folder. HDR=No keeps the driver from taking the
            ' first data line as headers, since schema.ini supplies the names.
            mFormInfo.MyP8Client.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "" & dictSet("strTempDir") & "", "", "", "", "", "Extended Properties='text;HDR=No;IMEX=1'", "", "")
            sSqlCmd = "select 科目代码 "
            sSqlCmd += ",科目名称"
            ' The account category is the first character of the code, for example "1001" gives
            ' "1".
            sSqlCmd += ",left([科目代码],1)"
            sSqlCmd += ",借贷方向"
            sSqlCmd += ",0"
            sSqlCmd += " from account.txt "
            sSqlCmd += " where rtrim(科目代码)<>''"
            If Not mExportClass.xExport_ToFile(strExport, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client(), sSqlCmd, TranPgr, bCancel, nTotal, "") Then
                Exit Function
            End If
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()

            sSqlCmd = "select 科目代码 "
            sSqlCmd += ",cdbl(年初金额)"
            sSqlCmd += ",0"
            sSqlCmd += " from balance.txt "
            sSqlCmd += " where rtrim(科目代码)<>''"
            If Not mExportClass.xExport_ToFile(strExport, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client(), sSqlCmd, TranPgr, bCancel, nTotal, "") Then
                Exit Function
            End If
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()

            sSqlCmd = "select null "
            sSqlCmd += ",凭证日期"
            sSqlCmd += ",month(凭证日期)"
            sSqlCmd += ",凭证类型"
            sSqlCmd += ",凭证编号"
            sSqlCmd += ",附件"
            sSqlCmd += ",科目代码"
            sSqlCmd += ",摘要"
            sSqlCmd += ",cdbl(借方金额)"
            sSqlCmd += ",cdbl(贷方金额)"
            sSqlCmd += ",0"
            sSqlCmd += ",0"
            sSqlCmd += ",'制单人'"
            sSqlCmd += " from voucher.txt "
            ' Only vouchers whose date month falls in the chosen periods are read. They are
            ' ordered by date, month, type and number through select-list positions 2 to 5.
            sSqlCmd += " where month(凭证日期) between " & iBegPeriod & " and " & iEndPeriod & ""
            sSqlCmd += " order by 2,3,4,5"
            If Not mExportClass.xExport_ToFile(strExport, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client(), sSqlCmd, TranPgr, bCancel, nTotal, "") Then
                Exit Function
            End If
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        End If
        ' Reached only when every step succeeded.
        Me.DeleteSchemaINI()
        Return True
L0:
        CommLib.clsFile.xWriteLogs(strExport, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' A recognised date is formatted as a date. Otherwise an eight-character string is split as
    ''' 4-2-2, so "12345678" gives "1234-56-78". Anything else gives "".
    ''' </summary>
    Private Function TO_Date(ByVal vDate) As String
        Dim v
        TO_Date = ""
        If IsDate(vDate) Then
            TO_Date = xFormat(vDate, iDataFormat.iDate, Nothing, 0)
        Else
            v = xFormat(vDate, iDataFormat.iString, Nothing, 0)
            If Len(v) = 8 Then
                TO_Date = Strings.Left(v, 4) & "-" & Mid(v, 5, 2) & "-" & Strings.Right(v, 2)
            End If
        End If
    End Function
    '创建中间XML文件
    Private Function OnCreateXML(ByVal vData) As String
        ' Expects a 2-D array laid out as (column, row), as OnReadData builds it. For example,
        ' vData(2,4) yields columns f0 to f2 and five rows. It writes the table with its schema to
        ' a new temp file and returns that path; after an error it shows the message and returns
        ' no path.
        On Error GoTo L0
        Dim ds As New DataSet
        Dim i, iCols, iRows As Integer
        Dim strXMLFile As String = ""
        Dim strTemp As String = ""
        Dim dt As New DataTable("Table")
        Dim dr As DataRow
        iCols = UBound(vData) + 1
        iRows = UBound(vData, 2)
        For i = 0 To iCols - 1
            dt.Columns.Add(New DataColumn("f" & i))
        Next
        For j = 0 To iRows
            dr = dt.NewRow
            For i = 0 To iCols - 1
                If IsNothing(vData(i, j)) Then
                    dr(i) = Nothing
                Else
                    dr(i) = xFormat(vData(i, j), iDataFormat.iString, Nothing, 0)
                End If
            Next i
            dt.Rows.Add(dr)
        Next j
        ds.Tables.Add(dt)
        strXMLFile = System.IO.Path.GetTempFileName()
        ds.WriteXml(strXMLFile, XmlWriteMode.WriteSchema)
        Return strXMLFile
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    ''' <summary>
    ''' Period data comes from vPeriod and all other types from OnReadData. The result is True only
    ''' when that value is an array.
    ''' </summary>
    Private Function OnGetData(ByVal iType As CommLib.clsExportTran.eExportFileType, ByVal vReturn As Object) As Boolean
        OnGetData = False
        Select Case iType
            Case CommLib.clsExportTran.eExportFileType.iExportPeriod
                vReturn = vPeriod
            Case Else
                vReturn = OnReadData(iType)
        End Select
        OnGetData = IsArray(vReturn)
    End Function
    ''' <summary>
    ''' OnInitData supplies the column count, the data file path and vCols, which maps each output
    ''' column to a tab-split index or -1 for none. For example, with vCols {0,2,-1} the line
    ''' "a&lt;tab&gt;b&lt;tab&gt;c" yields the row {"a","c",Nothing}. ReDim Preserve is allowed
    ''' because only the last (row) dimension grows.
    ''' </summary>
    Private Function OnReadData(ByVal iType As CommLib.clsExportTran.eExportFileType) As Object
        Dim c As Integer
        Dim i, j As Integer
        Dim sFile As String = ""
        Dim vData = Nothing
        Dim vCols = Nothing
        Dim strLine As String
        Dim vResult
        Dim sText As StreamReader
        OnReadData = Nothing
        c = OnInitData(iType, sFile, vData, vCols)
        If c = 0 Then Exit Function
        j = 0
        ' Reads in the system default encoding and skips blank lines, so j counts only rows
        ' actually stored.
        sText = New StreamReader(sFile, System.Text.Encoding.Default)
        While sText.Peek > -1
            strLine = sText.ReadLine()
            If Not Trim(strLine) = "" Then
                vResult = Split(strLine, vbTab)
                ReDim Preserve vData(c - 1, j)
                For i = 0 To c - 1
                    If vCols(i) >= 0 Then
                        vData(i, j) = vResult(vCols(i))
                    Else
                        vData(i, j) = Nothing
                    End If
                Next i
                j = j + 1
            End If
        End While
        sText.Close()
        OnReadData = vData
    End Function
    ''' <summary>
    ''' Chooses the descriptor section and the expected column names for the export type; an empty
    ''' name marks a column with no source. It returns the column count, or 0 for an unknown type, a
    ''' missing data file, a section without 字段 entries, or any error.
    ''' </summary>
    Private Function OnInitData(ByVal iType As CommLib.clsExportTran.eExportFileType, ByRef sFile As String, ByRef vData As Object, ByRef vCols As Object) As Long
        On Error GoTo L0
        Dim i As Long
        Dim j As Long
        Dim iCols As Long
        Dim strSec As String
        Dim strFile As String
        Dim v
        Dim vTemp = Nothing
        Dim vItem
        OnInitData = 0
        Select Case iType
            Case CommLib.clsExportTran.eExportFileType.iExportAccount
                strSec = "科目"
                iCols = 5
                ReDim v(iCols - 1)
                v(0) = "科目代码"
                v(1) = "科目名称"
                v(2) = "科目类别"
                v(3) = "借贷方向"
                v(4) = ""
            Case CommLib.clsExportTran.eExportFileType.iExportGLBal
                strSec = "余额"
                iCols = 3
                ReDim v(iCols - 1)
                v(0) = "科目代码"
                v(1) = ""
                v(2) = ""
            Case CommLib.clsExportTran.eExportFileType.iExportGLVoucher
                strSec = "凭证"
                iCols = 13
                ReDim v(iCols - 1)
                v(0) = ""
                v(1) = "凭证日期"
                v(2) = "期间"
                v(3) = "凭证字"
                v(4) = "凭证号"
                v(5) = "附单据数"
                v(6) = "科目代码"
                v(7) = "摘要"
                v(8) = "借方金额"
                v(9) = "贷方金额"
                v(10) = ""
                v(11) = ""
                v(12) = "制单人"
            Case Else
                Exit Function
        End Select
        ReDim vCols(iCols - 1)
        ReDim vData(iCols - 1, 0)
        For i = 0 To iCols - 1
            vCols(i) = -1
        Next
        strFile = m_sFile
        sFile = CommLib.DBExpand.xReadProFile(strFile, strSec, "文件名")
        ' The data file name read from the section is joined to the descriptor's parent folder.
        sFile = CommLib.clsFile.GetParentPath(strFile) & sFile
        If Not File.Exists(sFile) Then Exit Function
        i = CommLib.DBExpand.xReadProFileSection(strFile, strSec, vTemp, "字段")
        If i = 0 Then Exit Function
        For j = 0 To i - 1
            Dim sFiled As String = vTemp(j)
            ' Drops the first three characters of each entry and splits the rest on commas. The
            ' first part is matched against the expected names, and the second, read as an
            ' integer, becomes that column's tab-split index.
            vItem = Split(Strings.Right(sFiled, Len(vTemp(j)) - 3), ",")
            For c = 0 To iCols - 1
                If vItem(0) = v(c) Then
                    vCols(c) = xFormat(vItem(1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
                    Exit For
                End If
            Next c
        Next
        OnInitData = iCols
        Exit Function
L0:
        Exit Function
    End Function
    ''' <summary>
    ''' Only a section whose first key is 文件名 produces a table. The file is copied into the write
    ''' folder with .dat renamed to .txt, for example voucher.dat becomes voucher.txt. A
    ''' [voucher.txt] section is written as tab-delimited, without a header row and with MaxScanRows
    ''' 0.
    ''' </summary>
    Private Sub WriteSchemaINI(ByVal strWriteDir As String, ByVal dict As Object)
        Dim intINI_Index As Long = 0
        Dim intKey_Index As Long = 0
        Dim strFile As String = ""
        Dim strWriteFile As String = strWriteDir & "\schema.ini"
        Dim l As Long ''第几个section
        Dim j As Long ''第几个key
        Dim a
        For l = 1 To dict("SectionCount")
            For j = 1 To dict("Section" & l & "_KeyCount")
                If j = 1 And dict("Section" & l & "_Key" & j) = "文件名" Then
                    strFile = Trim(dict("Section" & l & "_Value" & j))
                    ' Both the source and the renamed target must resolve inside their folders.
                    ' Otherwise the name is cleared, so neither the copy nor the section's field
                    ' columns are written.
                    If Not strFile = "" AndAlso Not (IsInsideFolder(dictSet("strReadFileDir"), dictSet("strReadFileDir") & "\" & strFile) AndAlso IsInsideFolder(strWriteDir, strWriteDir & "\" & Replace(strFile, ".dat", ".txt"))) Then
                        strFile = ""
                    End If
                    If Not strFile = "" Then
                        IO.File.Copy(dictSet("strReadFileDir") & "\" & strFile, strWriteDir & "\" & Replace(strFile, ".dat", ".txt"))
                        strFile = Replace(strFile, ".dat", ".txt")
                        intINI_Index = intINI_Index + 1
                        dictSet("TableCount") = intINI_Index
                        ' Registers the copied file so DeleteSchemaINI can remove it later.
                        dictSet("Table" & intINI_Index) = strFile
                        CommLib.DBExpand.xWriteProFile(strWriteFile, strFile, "Format", "TabDelimited")
                        CommLib.DBExpand.xWriteProFile(strWriteFile, strFile, "ColNameHeader", "False")
                        CommLib.DBExpand.xWriteProFile(strWriteFile, strFile, "MaxScanRows", "0")
                    End If
                End If
                ' Every key starting with 字段, except the count key 字段数, becomes the next ColN. Its
                ' name is the text before the first comma and its type is a 255-wide Char.
                If dict("Section" & l & "_Key" & j) Like "字段*" And (dict("Section" & l & "_Key" & j) <> "字段数") And strFile <> "" Then
                    a = Split(dict("Section" & l & "_Value" & j), ",")
                    intKey_Index = intKey_Index + 1
                    CommLib.DBExpand.xWriteProFile(strWriteFile, strFile, "Col" & intKey_Index, a(0) & " Char Width 255")
                End If
                System.Windows.Forms.Application.DoEvents()
            Next
            ' Resets per section so each table's column numbering restarts at Col1.
            strFile = ""
            intKey_Index = 0
            System.Windows.Forms.Application.DoEvents()
        Next
    End Sub
    ''' <summary>
    ''' Both paths are normalised first. A separator is appended to the base, so "C:\a" does not
    ''' count as containing "C:\ab\x". The comparison ignores case.
    ''' </summary>
    Private Function IsInsideFolder(ByVal sBase As String, ByVal sPath As String) As Boolean
        Dim sRoot As String = Path.GetFullPath(sBase).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(sPath).StartsWith(sRoot, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Errors are ignored so each delete is attempted. Removes the copied tables, then schema.ini,
    ''' then the temp folder.
    ''' </summary>
    Private Sub DeleteSchemaINI()
        On Error Resume Next
        Dim i
        For i = 1 To dictSet("TableCount")
            System.IO.File.Delete(dictSet("strTempDir") & "\" & dictSet("Table" & i))
            System.Windows.Forms.Application.DoEvents()
        Next
        System.IO.File.Delete(dictSet("strTempDir") & "\schema.ini")
        If Dir(dictSet("strTempDir"), FileAttribute.Directory) <> "" Then
            RmDir(dictSet("strTempDir"))
        End If
    End Sub
    ''' <summary>
    ''' Same parsing and result layout as ReadSHCZ2dict, except that it pumps window messages after
    ''' every line, including skipped blank lines.
    ''' </summary>
    Private Function ReadINI2dict(ByVal strFilePath As String)
        On Error GoTo L0
        Dim KeySecCnt As Long = 0
        Dim KeyValCnt As Long = 0
        Dim objFS, objDictReadINI, objReadLine, reDicItem, strBakLine
        objFS = CreateObject("Scripting.FileSystemObject")
        objDictReadINI = objFS.OpenTextFile(strFilePath, 1, False, -2)
        objReadLine = New Dictionary(Of String, Object)
        While Not objDictReadINI.AtEndOfStream
            strBakLine = Trim(objDictReadINI.ReadLine)
            If strBakLine = "" Then GoTo NextLine
            strBakLine = Replace(strBakLine, Chr(13), "")
            strBakLine = Replace(strBakLine, Chr(10), "")
            If Strings.Left(strBakLine, 1) = "[" And Strings.Right(strBakLine, 1) = "]" Then
                KeySecCnt = KeySecCnt + 1
                KeyValCnt = 0
                objReadLine("Section" & KeySecCnt) = Mid(Trim(strBakLine), 2, Len(Trim(strBakLine)) - 2)
                objReadLine("SectionCount") = KeySecCnt
            End If
            If (strBakLine Like "*=*") Then
                KeyValCnt = KeyValCnt + 1
                reDicItem = Split(strBakLine, "=")
                objReadLine("Section" & KeySecCnt & "_Key" & KeyValCnt) = Trim(reDicItem(0))
                objReadLine("Section" & KeySecCnt & "_Value" & KeyValCnt) = Trim(reDicItem(1))
                objReadLine("Section" & KeySecCnt & "_KeyCount") = KeyValCnt
            End If
NextLine:
            System.Windows.Forms.Application.DoEvents()
        End While
        objDictReadINI.Close()
        objDictReadINI = Nothing
        objFS = Nothing
        ReadINI2dict = objReadLine
        objReadLine = Nothing
        Exit Function
L0:
        objDictReadINI = Nothing
        objFS = Nothing
        ReadINI2dict = Nothing
        objReadLine = Nothing
    End Function
End Class
