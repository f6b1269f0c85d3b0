' Turns rows held in a keyed collection ("rowCount" plus "row{i}col{j}" entries) into
' tab-separated text lines for one of several export kinds, and sends each non-empty line either
' to an open stream or to a helper export object. Account, general-ledger balance and voucher rows
' each have their own column layout, with project columns built by OnGetProject2 from a start
' column. Vouchers without a number in column 1 are numbered by grouping consecutive rows that
' share period, voucher type and summary. After each row the loop checks for cancellation, and
' every iModeNum rows it moves the progress display. The function returns "" on success, or a
' message on cancellation or a runtime error.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text
Imports SysProg
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode


Partial Public Class clsExportTran


#Region " 导出函数,思路就是把所有数据都先导入到一个ICollection collection中,写数据时只要按顺序遍历collection读出数据即可 "


    ''' <summary>
    ''' dict is read late-bound through its default property, so a missing key or a wrong type only
    ''' fails at run time and lands in errproc. iRecord comes in as the expected row count for the
    ''' progress bar and goes out as the number of rows processed.
    ''' </summary>
    Private Function OnExport2(ByVal ExportFileType As eExportFileType, ByVal dict As Object, _
                                    ByVal iProjectCount As Integer, ByVal objAvi As IProgress, ByVal iModeNum As Integer, ByVal sProjSplitKey As String, ByRef iRecord As Integer) As String
        ' Any runtime error jumps to errproc, so lines written before the failing row stay
        ' written.
        On Error GoTo errproc

        Dim bNeedModNum As Boolean = False
        Dim bModNumFixed As Boolean
        Dim iProgress As Integer
        Dim iRow As Integer, sInfo As String, iBxfw As Integer
        ' The *_Pre values start as Nothing. Because sGyy is never empty, the first grouped
        ' voucher row always differs from them and gets number 1.
        Dim iCount As Integer, iRq_Pre As Object, sGyy_Pre As Object, sZy_Pre As Object
        Dim iProjectStartCol As Integer, iPzzh As Integer, iRq As Integer
        Dim sGyy As String, sZy As Object
        Dim sRow As String

        iRq_Pre = Nothing
        sGyy_Pre = Nothing
        sZy_Pre = Nothing
        OnExport2 = ""

        ' The incoming count is kept as the progress total before iRecord is reused as the running
        ' row counter.
        iCount = iRecord
        iPzzh = 0
        iRecord = 0
        ' With a rowCount of 0 the loop is skipped and only the final progress update runs.
        For iRow = 1 To dict("rowCount")

            sRow = ""

            Select Case ExportFileType
                ' These kinds build no text, so their rows are counted but never written.
                Case eExportFileType.iExportProjectType, eExportFileType.iExportProject

                Case eExportFileType.iExportAccount, eExportFileType.iExportAccount2
                    iBxfw = clsComm.xFormat(dict("row" & iRow & "col" & 3), clsComm.iDataFormat.iInteger, Nothing, 0)
                    ' Anything outside 1..5 becomes 6. For example 0 (also the value of an empty
                    ' cell) or 9 both give 6.
                    If iBxfw > 5 Or iBxfw < 1 Then iBxfw = 6
                    sRow = clsComm.xFormat(dict("row" & iRow & "col" & 1), clsComm.iDataFormat.iString, Nothing, 255)
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & 2), clsComm.iDataFormat.iString, Nothing, 255)
                    Else
                        ' The text is turned into bytes with the configured encoding and those
                        ' bytes are read back as GB2312, then cut to 255 characters.
                        sRow = sRow & vbTab & _
                                clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(dict("row" & iRow & "col" & 2), clsComm.iDataFormat.iString))), clsComm.iDataFormat.iString, Nothing, 255)
                    End If
                    sRow = sRow & vbTab & iBxfw
                    sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & 4), clsComm.iDataFormat.iInteger, 0, 0)
                    If sProjSplitKey = "" Then
                        ' The project count from column 5 is capped at m_iMaxProjects. With a
                        ' value of 12 and a maximum of 8, the field is 8.
                        sRow = sRow & vbTab & IIf(clsComm.xFormat(dict("row" & iRow & "col" & 5), clsComm.iDataFormat.iInteger, 0, 0) > m_iMaxProjects, m_iMaxProjects, clsComm.xFormat(dict("row" & iRow & "col" & 5), clsComm.iDataFormat.iInteger, 0, 0))
                        iProjectStartCol = 5
                        sRow += OnGetProject2(iProjectStartCol, iProjectCount, dict, iRow, "")
                    Else
                        ' With a split key, column 5 holds one value that OnGetProjectCount counts
                        ' by the key. The start column is 4 instead of 5, so the extra Account2
                        ' fields are read from columns 6 to 8 instead of 7 to 9.
                        iProjectStartCol = 4
                        sRow += vbTab & OnGetProjectCount(dict("row" & iRow & "col" & iProjectStartCol + 1), sProjSplitKey)
                        sRow += OnGetProject2(iProjectStartCol, iProjectCount, dict, iRow, sProjSplitKey)
                    End If

                    ' Only the second account layout appends the three extra fields, in the order
                    ' text, integer, bit.
                    If ExportFileType = eExportFileType.iExportAccount2 Then
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 2), clsComm.iDataFormat.iString, Nothing, 255)
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 3), clsComm.iDataFormat.iInteger, 0, 0)
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 4), clsComm.iDataFormat.iBit, 0, 0)
                        iProjectStartCol = iProjectStartCol + 3
                    End If

                Case eExportFileType.iExportGLBal
                    ' The ordinary balance layout reads its two amounts relative to
                    ' iProjectStartCol after the project columns. The other layout has fixed
                    ' columns 1 to 8 and no projects.
                    If Not clsFormExpand.OnIsZZGLBal(m_ClsForm) Then
                        sRow = clsComm.xFormat(dict("row" & iRow & "col" & 1), clsComm.iDataFormat.iString, Nothing, 255)
                        iProjectStartCol = 1
                        sRow += OnGetProject2(iProjectStartCol, iProjectCount, dict, iRow, sProjSplitKey)
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 2), clsComm.iDataFormat.iDouble, 0, 2)
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 3), clsComm.iDataFormat.iDouble, 0, 4)
                    Else
                        sRow = clsComm.xFormat(dict("row" & iRow & "col" & 1), clsComm.iDataFormat.iString, Nothing, 255)
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & 2), clsComm.iDataFormat.iString, Nothing, 255)
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & 3), clsComm.iDataFormat.iDouble, 0, 2)
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & 4), clsComm.iDataFormat.iDouble, 0, 4)
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & 5), clsComm.iDataFormat.iDouble, 0, 2)
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & 6), clsComm.iDataFormat.iDouble, 0, 2)
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & 7), clsComm.iDataFormat.iDouble, 0, 4)
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & 8), clsComm.iDataFormat.iDouble, 0, 4)
                    End If
                Case eExportFileType.iExportGLVoucher
                    ' When column 3 is empty, the period comes from characters 6 and 7 of the
                    ' formatted date in column 2. Val turns non-numeric text there into 0.
                    If IsDBNull(dict("row" & iRow & "col" & 3)) OrElse IsNothing(dict("row" & iRow & "col" & 3)) Then
                        iRq = Val(Mid(clsComm.xFormat(dict("row" & iRow & "col" & 2), clsComm.iDataFormat.iDate, Nothing, 0), 6, 2))
                    Else
                        iRq = clsComm.xFormat(dict("row" & iRow & "col" & 3), clsComm.iDataFormat.iInteger, 0, 0)
                    End If
                    sGyy = clsComm.xFormat(dict("row" & iRow & "col" & 4), clsComm.iDataFormat.iString, Nothing, 0)
                    If sGyy = "" Then sGyy = "记帐"
                    ' An explicit voucher number is used as it is and leaves the *_Pre values
                    ' unchanged. Later unnumbered rows are still compared with the last derived
                    ' group.
                    If clsComm.xFormat(dict("row" & iRow & "col" & 1), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                        iPzzh = clsComm.xFormat(dict("row" & iRow & "col" & 1), clsComm.iDataFormat.iInteger, 0, 0)
                    Else
                        If IsDBNull(dict("row" & iRow & "col" & 5)) OrElse IsNothing(dict("row" & iRow & "col" & 5)) Then
                            sZy = ""
                        Else
                            sZy = dict("row" & iRow & "col" & 5)
                        End If

                        ' A new number starts only when period, type or summary changes from the
                        ' previous grouped row. For example, rows (3, 记帐, A), (3, 记帐, A), (3, 记帐,
                        ' B) get 1, 1, 2. Rows with equal keys that are not adjacent get different
                        ' numbers.
                        If iRq_Pre <> iRq _
                            Or sGyy_Pre <> sGyy Or sZy_Pre <> sZy Then
                            iPzzh += 1
                            iRq_Pre = iRq
                            sGyy_Pre = sGyy
                            sZy_Pre = sZy
                        End If
                    End If

                    ' iPzzh carries over between rows, so a row after an explicit number without a
                    ' key change reuses that number.
                    sRow = iPzzh
                    sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & 2), clsComm.iDataFormat.iDate, Nothing, 0)
                    sRow = sRow & vbTab & iRq
                    sRow = sRow & vbTab & Left(sGyy, 255)
                    sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & 5), clsComm.iDataFormat.iString, Nothing, 255)
                    sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & 6), clsComm.iDataFormat.iInteger, 0, 0)
                    sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & 7), clsComm.iDataFormat.iString, Nothing, 255)
                    iProjectStartCol = 7
                    ' Line and amount fields are read at fixed offsets from iProjectStartCol after
                    ' the project columns are appended.
                    sRow = sRow & OnGetProject2(iProjectStartCol, iProjectCount, dict, iRow, sProjSplitKey)
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 2), clsComm.iDataFormat.iString, Nothing, 255)
                    Else
                        sRow = sRow & vbTab & clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 2), clsComm.iDataFormat.iString))), clsComm.iDataFormat.iString, Nothing, 255)
                    End If
                    sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 3), clsComm.iDataFormat.iDouble, 0, 2)
                    sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 4), clsComm.iDataFormat.iDouble, 0, 2)
                    sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 5), clsComm.iDataFormat.iDouble, 0, 4)
                    sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 6), clsComm.iDataFormat.iDouble, 0, 4)
                    sRow = sRow & vbTab & clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 7), clsComm.iDataFormat.iString, Nothing, 255)
                    ' A voucher line whose four amounts all format to 0 is dropped. It is still
                    ' counted in iRecord.
                    If clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 3), clsComm.iDataFormat.iDouble, 0, 2) = 0 And _
                        clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 4), clsComm.iDataFormat.iDouble, 0, 2) = 0 And _
                        clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 5), clsComm.iDataFormat.iDouble, 0, 4) = 0 And _
                        clsComm.xFormat(dict("row" & iRow & "col" & iProjectStartCol + 6), clsComm.iDataFormat.iDouble, 0, 4) = 0 _
                        Then sRow = ""
            End Select

            ' Empty rows, whether skipped kinds or zero-amount vouchers, reach neither target.
            If sRow <> "" Then
                Select Case m_ExportType
                    Case eExportType.iExportType_File
                        m_ExportStream.WriteLine(sRow)
                    Case eExportType.iExportType_Class
                        ' Each row goes to the helper object with the export kind. Its returned
                        ' text is kept in sInfo.
                        sInfo = m_ExportClass.OnExport6(ExportFileType, sRow)
                End Select
            End If

            ' Every row is counted, whether it was written or not, so progress follows rows read
            ' rather than lines written.
            iRecord += 1
            ' Cancellation is checked once per row and returns at once with a message. No further
            ' rows are written and no final progress update is made.
            If objAvi.Stoped Then Return "用户中断导出!"
            ' Progress updates every iModeNum rows. If the rows exceed the expected count, the
            ' step grows by 1000 and the total is reset to ten steps. For example, with step 100
            ' and expected 500, after 600 rows the step becomes 1100, the total 11000 and the
            ' position 0. From then on the bar shows iProgress instead of iRecord.
            If iRecord Mod iModeNum = 0 Then
                iProgress = iProgress + iModeNum
                If Not bModNumFixed Then
                    If iProgress > iCount Then
                        iModeNum = iModeNum + 1000 '1000记录作为一个单位
                        iCount = iModeNum * 10
                        iProgress = 0
                        bNeedModNum = True
                        objAvi.SetProgressValue(iCount, iProgress)
                    Else
                        If bNeedModNum Then
                            objAvi.SetProgressValue(iCount, iProgress)
                        Else
                            objAvi.SetProgressValue(iCount, iRecord)
                        End If
                    End If
                End If
                ' The tip text shows the running row count at every step, including steps where
                ' the bar value is not changed.
                objAvi.SetTipText(m_ClsForm.sExportCaption & vbCrLf & "正在导出" & m_ExportCaption & "(" & iRecord & ")...")

            End If
        Next iRow
        ' This final update shows the full count even when rowCount is not a multiple of iModeNum.
        objAvi.SetTipText(m_ClsForm.sExportCaption & vbCrLf & "正在导出" & m_ExportCaption & "(" & iRecord & ")...")
        ' Setting the position equal to the total fills the bar, whatever total the rescaling
        ' left.
        objAvi.SetProgressValue(iCount, iCount)
        Exit Function
errproc:
        ' The error text becomes the return value, so callers treat any non-empty result as
        ' failure, the same way as the cancellation message.
        OnExport2 = Err.Description
    End Function

#End Region


End Class
