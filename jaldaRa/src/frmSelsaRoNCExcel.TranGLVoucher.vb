' Converts general-ledger voucher worksheets in Excel workbooks into export files, with one export
' call per workbook. For each listed workbook whose start year is blank or equals CurYear, it
' scans the first iReadHeadRow rows for header labels and builds a column map in dictCell. It then
' counts the sheet's rows and queries the data in blocks of iReadRow rows through an ADODB
' connection, filtering by year, period and account-code shape. Accepted records are flattened
' into the rd dictionary and passed to mExportClass.xExport_ToFile2. Numbered continuation
' workbooks beside each file are read the same way with the parent's column map, and pAvi reports
' progress and accepts cancellation.
Imports CommLib
Imports SysProg

Partial Public Class frmSelsaRoNCExcel
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Returns True only after the loop over all listed workbooks finishes. A cancel, a failed
    ''' export or an exception leaves it False. GoTo AFTER_PROC branches out of the Try, so the
    ''' Finally block still runs and closes the ADODB connection.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sInsert As String = ""
        Dim rs As Object = Nothing
        Dim rsExcel As Object = Nothing
        Dim dictCell As Dictionary(Of String, Object) = Nothing
        Dim recCount As Integer = 0
        Dim rowRead As Integer = 0
        OnTranGLVoucher = False
        Dim rd As Object = Nothing
        Dim isOK As Boolean = False
        Dim rst As Object = Nothing
        Try
            Dim row As Integer
            Dim col As Integer
            Dim valueLine As String
            '寻找关键字段
            pAvi.xSetTipText("正在搜索会计凭证...")
            pAvi.xSetProgressValue(0)

            ' dictVchFile holds "TableCount", plus for each index i the path "t_vch" & i, an
            ' optional "_BegYear" and the "_SheetName" prefix used in range queries.
            For iVchFile As Long = 1 To dictVchFile.Item("TableCount")
                '排除没有选择的年份
                If dictVchFile.ContainsKey("t_vch" & iVchFile & "_BegYear") Then
                    ' A file is skipped only when its start year is non-blank and differs from
                    ' CurYear, so a missing or blank year means the file is always processed.
                    If Trim(dictVchFile("t_vch" & iVchFile & "_BegYear")) <> "" AndAlso Trim(dictVchFile("t_vch" & iVchFile & "_BegYear")) <> CurYear Then
                        GoTo NextVchFile
                    End If
                End If
                ' HDR=NO makes the provider name columns F1, F2, ..., which is why column
                ' positions are stored as col + 1 and later queried as [F n]. IMEX=1 reads
                ' mixed-type columns as text.
                m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "" & dictVchFile("t_vch" & iVchFile) & "", "", "", "", "", "", "", "", "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
                sInsert = "select * from [" & dictVchFile("t_vch" & iVchFile & "_SheetName") & "A1:Z" & iReadHeadRow & "]"
                Me.m_P8Client.ConnectionString = m_sConn
                Me.m_P8Client.CommandText = sInsert
                rsExcel = xSQL_GetRows(Me.m_P8Client, "")
                ' The array from xSQL_GetRows is indexed (column, row), so dimension 2 gives the
                ' number of rows returned.
                recCount = UBound(rsExcel, 2) + 1
                dictCell = Nothing
                dictCell = New Dictionary(Of String, Object)
                ' The scan covers whichever is smaller, the rows returned or the rows requested.
                For row = 0 To IIf(recCount < iReadHeadRow, recCount, iReadHeadRow) - 1
                    For col = 0 To UBound(rsExcel, 1)
                        valueLine = Trim(rsExcel(col, row) & "")
                        Select Case valueLine
                            Case "科目编码"
                                dictCell("colAcctNo") = col + 1
                                ' The data start is the sheet row after the account-code header,
                                ' shifted by any rows the range query did not return. For example,
                                ' with iReadHeadRow = 10 and recCount = 10, a header at index 3
                                ' (sheet row 4) gives 3 + 2 + 0 = 5. With recCount = 8, it gives
                                ' 7.
                                dictCell("rowStart") = row + 2 + iReadHeadRow - recCount
                            Case "科目名称"
                                dictCell("colAcctName") = col + 1
                            Case "日期"
                                dictCell("colDate") = col + 1
                            Case "凭证号"
                                dictCell("colVchMameNum") = col + 1
                            Case "摘要"
                                dictCell("colBZ") = col + 1
                            ' This handles a two-row header, where the debit or credit caption
                            ' sits in the row above this label. Reading row - 1 requires that this
                            ' label is not on the first returned row.
                            Case "本币"
                                '假设借贷各一列
                                If Trim(rsExcel(col, row - 1)) = "借方" Then
                                    dictCell("colAmtDebt") = col + 1
                                ElseIf Trim(rsExcel(col, row - 1)) = "贷方" Then
                                    dictCell("colAmtCredit") = col + 1
                                End If
                            Case "数量"
                                '假设借贷各一列
                                If Trim(rsExcel(col, row - 1)) = "借方" Then
                                    dictCell("colQtyDebt") = col + 1
                                ElseIf Trim(rsExcel(col, row - 1)) = "贷方" Then
                                    dictCell("colQtyCredit") = col + 1
                                End If
                            ' Month and day columns are recognised only under a year caption in
                            ' the row above. They are used when no single date column exists.
                            Case "月"
                                If Trim(rsExcel(col, row - 1)) = "年" Then
                                    dictCell("colMonth") = col + 1
                                End If
                            Case "日"
                                If Trim(rsExcel(col, row - 1)) = "年" Then
                                    dictCell("colDay") = col + 1
                                End If
                            ' This covers a single-row header in which the debit and credit
                            ' captions are themselves the amount columns.
                            Case "借方"
                                dictCell("colAmtDebt") = col + 1
                            Case "贷方"
                                dictCell("colAmtCredit") = col + 1
                            Case Else
                        End Select
                    Next
                    System.Windows.Forms.Application.DoEvents()
                Next
                '凭证起始行，终止行
                m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "" & dictVchFile("t_vch" & iVchFile) & "", "", "", "", "", "", "", "", "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
                sInsert = "select count(*) from [" & dictVchFile("t_vch" & iVchFile & "_SheetName") & "]"
                Me.m_P8Client.ConnectionString = m_sConn
                Me.m_P8Client.CommandText = sInsert
                rsExcel = xSQL_GetRows(Me.m_P8Client, "")
                ' The count(*) result is used as the last sheet row to read.
                rowRead = rsExcel(0, 0) '行数
                rs = CreateObject("ADODB.Connection")
                ' A client-side cursor (value 3) is what makes RecordCount and AbsolutePosition
                ' usable on the results below.
                rs.CursorLocation = 3 'CursorLocationEnum.adUseClient
                rs.Open(m_sConn)
                rd = New Dictionary(Of String, Object)
                rd("rowCount") = 0
                ' Each pass reads one block of iReadRow rows starting at row. The step at the end
                ' of the loop, together with Next, advances row by exactly iReadRow.
                For row = dictCell("rowStart") To rowRead
                    ' The order of the select list fixes the rd keys: col1 null, col2 date, col3
                    ' month, col4 and col5 voucher parts, col6 attachment count, col7 account,
                    ' col8 summary, col9 debit, col10 credit, col11 and col12 zero, col13 the
                    ' preparer literal.
                    sInsert = "SELECT null"
                    If dictCell.ContainsKey("colDate") Then
                        sInsert = sInsert & ",[F" & dictCell("colDate") & "]"
                        sInsert = sInsert & ",mid([F" & dictCell("colDate") & "],6,2)"
                    Else
                        ' Without a date column, the date is built as text from CurYear, the month
                        ' cell and the day cell.
                        sInsert = sInsert & ",'" & CurYear & "'+str([F" & dictCell("colMonth") & "])+str([F" & dictCell("colDay") & "]) "
                        sInsert = sInsert & ",[F" & dictCell("colMonth") & "]"
                    End If
                    ' The voucher cell is split at its first '-', so "A-12" yields "A" for col4
                    ' and "12" for col5.
                    sInsert = sInsert & ",mid([F" & dictCell("colVchMameNum") & "],1,instr([F" & dictCell("colVchMameNum") & "],'-')-1)"
                    sInsert = sInsert & ",mid([F" & dictCell("colVchMameNum") & "],instr([F" & dictCell("colVchMameNum") & "],'-')+1,len(rtrim([F" & dictCell("colVchMameNum") & "])))"
                    sInsert = sInsert & ",0" '附单据数
                    sInsert = sInsert & ",[F" & dictCell("colAcctNo") & "]"
                    sInsert = sInsert & ",[F" & dictCell("colBZ") & "]" '摘要
                    ' Blank or null debit and credit cells become 0.
                    sInsert = sInsert & ",iif(rtrim([F" & dictCell("colAmtDebt") & "])='' or [F" & dictCell("colAmtDebt") & "] is null,0,[F" & dictCell("colAmtDebt") & "])" '借方
                    sInsert = sInsert & ",iif(rtrim([F" & dictCell("colAmtCredit") & "])='' or [F" & dictCell("colAmtCredit") & "] is null,0,[F" & dictCell("colAmtCredit") & "])" '贷方
                    sInsert = sInsert & ",0"
                    sInsert = sInsert & ",0"
                    sInsert = sInsert & ",'制单人'"
                    ' When fewer than iReadRow rows remain, the range is left open-ended
                    ' (A{row}:Z). Otherwise it ends iReadRow - 1 rows later; for example, row 5
                    ' with iReadRow 500 reads A5:Z504.
                    If rowRead - row < iReadRow Then
                        sInsert = sInsert & vbCr & "from [" & dictVchFile("t_vch" & iVchFile & "_SheetName") & "A" & row & ":Z]"
                    Else
                        sInsert = sInsert & vbCr & "from [" & dictVchFile("t_vch" & iVchFile & "_SheetName") & "A" & row & ":Z" & IIf(row + iReadRow - 1 > rowRead, rowRead, row + iReadRow - 1) & "]"
                    End If
                    ' Rows are kept only when the date's first four characters equal CurYear and
                    ' characters 6-7, the month, lie between BegPeriod and EndPeriod formatted as
                    ' two digits.
                    If dictCell.ContainsKey("colDate") Then
                        sInsert = sInsert & " Where left([F" & dictCell("colDate") & "],4) = '" & CurYear & "'"
                        sInsert = sInsert & " And mid([F" & dictCell("colDate") & "],6,2) between " & Format(BegPeriod, "00") & " and " & Format(EndPeriod, "00") & " "
                    Else
                        sInsert = sInsert & " Where 1=1"
                        sInsert = sInsert & " And str([F" & dictCell("colMonth") & "])  between " & Format(BegPeriod, "00") & " and " & Format(EndPeriod, "00")
                        sInsert = sInsert & " and isnumeric([F" & dictCell("colMonth") & "]) "       '月份是数值
                    End If
                    ' This keeps only rows whose account code starts with a digit and differs from
                    ' the account-name cell.
                    sInsert = sInsert & vbCr & " and isnumeric(left([F" & dictCell("colAcctNo") & "],1))"       '科目是数值
                    sInsert = sInsert & vbCr & " and rtrim([F" & dictCell("colAcctNo") & "])<>rtrim([F" & dictCell("colAcctName") & "])" '                科目编码格式
                    rsExcel = rs.Execute(sInsert)
                    If rsExcel.recordCount > 0 Then
                        ' AbsolutePosition is 1-based, so iRec walks each record of the block in
                        ' order. rowCount numbers records across all blocks of this workbook.
                        For iRec As Integer = 1 To rsExcel.recordCount
                            rsExcel.AbsolutePosition = iRec
                            rd("rowCount") = rd("rowCount") + 1
                            For iField As Integer = 0 To rsExcel.Fields.Count - 1
                                ' Fields 8 and 9 become col9 and col10, the debit and credit
                                ' amounts. Commas and spaces are removed so the values export as
                                ' plain numbers.
                                If iField = 8 Or iField = 9 Then
                                    rd("row" & rd("rowCount") & "col" & (iField + 1)) = IIf(IsDBNull(rsExcel.Fields.Item(iField).Value), "", Replace(Replace(rsExcel.Fields.Item(iField).Value, ",", ""), " ", ""))
                                Else
                                    rd("row" & rd("rowCount") & "col" & (iField + 1)) = IIf(IsDBNull(rsExcel.Fields.Item(iField).Value), "", rsExcel.Fields.Item(iField).Value)
                                End If
                            Next
                            System.Windows.Forms.Application.DoEvents()
                        Next
                    End If
                    ' Progress is the rows consumed so far divided by the data span. The divisor
                    ' is clamped to 1 when the data start is at or past the last row.
                    pAvi.xSetTipText(Dir(dictVchFile("t_vch" & iVchFile)) & vbCrLf & "正在搜索" & "会计凭证" & "..." & (row - dictCell("rowStart") + rsExcel.recordCount))
                    pAvi.xSetProgressValue(((row - dictCell("rowStart") + rsExcel.recordCount) / If(rowRead > dictCell("rowStart"), rowRead - dictCell("rowStart"), 1)) * 100)

                    ' A cancel exits at once without exporting the rows already collected for this
                    ' workbook.
                    If pAvi.xStoped Then
                        GoTo AFTER_PROC
                    End If
                    row = row + (iReadRow - 1)
                    System.Windows.Forms.Application.DoEvents()
                Next
                If rs.State = ConnectionState.Open Then rs.Close()
                rs = Nothing
                rsExcel = Nothing
                ' An export happens only when at least one record matched. A failed export ends
                ' the whole run with False.
                If rd("rowCount") > 0 Then
                    If Not mExportClass.xExport_ToFile2(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, rd, pAvi, True, iMaxProjectCount, "") Then
                        GoTo AFTER_PROC
                    End If
                End If
                If pAvi.xStoped Then
                    GoTo AFTER_PROC
                End If
                rd = Nothing
                '下个表
                isOK = False
                ' For each n from 1 to iTotalFileCount - 1, continuation workbooks named after the
                ' current file are searched for and read with the same column map.
                For ilbk As Long = 1 To iTotalFileCount - 1
                    isOK = False
                    '1-1,1-2 2-1,2-2 加校验
                    Dim nTMPLen As Integer
                    ' This is the length of the extension to strip from the name: 5 for ".xlsx",
                    ' otherwise 4.
                    If Strings.Right(dictVchFile("t_vch" & iVchFile), 4) = ".xls" Then
                        nTMPLen = 4
                    ElseIf Strings.Right(dictVchFile("t_vch" & iVchFile), 5) = ".xlsx" Then
                        nTMPLen = 5
                    Else
                        nTMPLen = 4
                    End If

                    ' For "v.xls" and n = 2, the candidates are "v_part2.xls" and then "v-2.xls".
                    ' Only the first existing candidate is used.
                    Dim psql As String = Mid(dictVchFile("t_vch" & iVchFile), 1, Len(dictVchFile("t_vch" & iVchFile)) - nTMPLen) & "_part" & ilbk & Strings.Right(dictVchFile("t_vch" & iVchFile), nTMPLen)
                    If System.IO.File.Exists(psql) Then isOK = True
                    If isOK = False Then
                        psql = Mid(dictVchFile("t_vch" & iVchFile), 1, Len(dictVchFile("t_vch" & iVchFile)) - nTMPLen) & "-" & ilbk & Strings.Right(dictVchFile("t_vch" & iVchFile), nTMPLen)
                    End If
                    If isOK = False And System.IO.File.Exists(psql) Then isOK = True
                    '2-1
                    If isOK = False And ilbk > 1 Then
                        If Strings.Right(Mid(dictVchFile("t_vch" & iVchFile), 1, Len(dictVchFile("t_vch" & iVchFile)) - nTMPLen), 2) = "-1" Then
                            psql = Mid(dictVchFile("t_vch" & iVchFile), 1, Len(dictVchFile("t_vch" & iVchFile)) - (nTMPLen + 2)) & "-" & ilbk & Strings.Right(dictVchFile("t_vch" & iVchFile), nTMPLen)
                        End If
                    End If

                    If isOK = False And System.IO.File.Exists(psql) Then isOK = True

                    ' A candidate that is itself one of the listed workbooks is dropped, so the
                    ' outer loop does not read it a second time.
                    For idCheck As Integer = 1 To dictVchFile("TableCount")
                        If psql = dictVchFile("t_vch" & idCheck) Then
                            isOK = False
                        End If
                    Next
                    If isOK = True Then
                        m_sConn = xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "" & psql & "", "", "", "", "", "", "", "", "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
                        Me.m_P8Client.ConnectionString = m_sConn
                        ' Only the first table reported by the workbook is read. Quotes are
                        ' removed from its name so it can be bracketed and suffixed with a range.
                        rst = xSQL_GetTables(Me.m_P8Client, "")
                        Dim tblName As String = Replace(rst.Rows(0)("TABLE_NAME").ToString, "'", "")
                        sInsert = "select count(*) from [" & tblName & "]"
                        Me.m_P8Client.CommandText = sInsert
                        rsExcel = xSQL_GetRows(Me.m_P8Client, "")
                        rowRead = rsExcel(0, 0) '行数
                        rs = CreateObject("ADODB.Connection")
                        rs.CursorLocation = 3 'CursorLocationEnum.adUseClient
                        rs.Open(m_sConn)
                        rd = New Dictionary(Of String, Object)
                        rd("rowCount") = 0
                        ' Continuation files are read from row 1 with no header scan. They rely on
                        ' the parent's column positions and apply the same year, period and
                        ' account filters.
                        For row = 1 To rowRead
                            sInsert = "SELECT null"
                            If dictCell.ContainsKey("colDate") Then
                                sInsert = sInsert & ",[F" & dictCell("colDate") & "]"
                                sInsert = sInsert & ",mid([F" & dictCell("colDate") & "],6,2)"
                            Else
                                sInsert = sInsert & ",'" & CurYear & "'+str([F" & dictCell("colMonth") & "])+str([F" & dictCell("colDay") & "]) "
                                sInsert = sInsert & ",str([F" & dictCell("colMonth") & "])"
                            End If
                            sInsert = sInsert & ",mid([F" & dictCell("colVchMameNum") & "],1,instr([F" & dictCell("colVchMameNum") & "],'-')-1)"
                            sInsert = sInsert & ",mid([F" & dictCell("colVchMameNum") & "],instr([F" & dictCell("colVchMameNum") & "],'-')+1,len(rtrim([F" & dictCell("colVchMameNum") & "])))"
                            sInsert = sInsert & ",0" '附单据数
                            sInsert = sInsert & ",[F" & dictCell("colAcctNo") & "]"
                            sInsert = sInsert & ",[F" & dictCell("colBZ") & "]" '摘要
                            sInsert = sInsert & ",iif(rtrim([F" & dictCell("colAmtDebt") & "])='' or [F" & dictCell("colAmtDebt") & "] is null,0,[F" & dictCell("colAmtDebt") & "])" '借方
                            sInsert = sInsert & ",iif(rtrim([F" & dictCell("colAmtCredit") & "])='' or [F" & dictCell("colAmtCredit") & "] is null,0,[F" & dictCell("colAmtCredit") & "])" '贷方
                            sInsert = sInsert & ",0"
                            sInsert = sInsert & ",0"
                            sInsert = sInsert & ",'制单人'"
                            If rowRead - row < iReadRow Then
                                sInsert = sInsert & vbCr & "from [" & tblName & "A" & row & ":Z]"
                            Else
                                sInsert = sInsert & vbCr & "from [" & tblName & "A" & row & ":Z" & IIf(row + iReadRow - 1 > rowRead, rowRead, row + iReadRow - 1) & "]"
                            End If
                            If dictCell.ContainsKey("colDate") Then
                                sInsert = sInsert & " Where left([F" & dictCell("colDate") & "],4) = '" & CurYear & "'"
                                sInsert = sInsert & " And mid([F" & dictCell("colDate") & "],6,2) between " & Format(BegPeriod, "00") & " and " & Format(EndPeriod, "00") & " "
                            Else
                                sInsert = sInsert & " Where 1=1"
                                sInsert = sInsert & " And str([F" & dictCell("colMonth") & "])  between " & Format(BegPeriod, "00") & " and " & Format(EndPeriod, "00") & " "
                                sInsert = sInsert & " and isnumeric([F" & dictCell("colMonth") & "]) "       '月份是数值
                            End If
                            sInsert = sInsert & " and isnumeric(left([F" & dictCell("colAcctNo") & "],1))" & vbCr      '科目是数值
                            sInsert = sInsert & " and rtrim([F" & dictCell("colAcctNo") & "])<>rtrim([F" & dictCell("colAcctName") & "])" '                科目编码格式
                            rsExcel = rs.Execute(sInsert)
                            If rsExcel.recordCount > 0 Then
                                For iRec As Integer = 1 To rsExcel.recordCount
                                    rsExcel.AbsolutePosition = iRec
                                    rd("rowCount") = rd("rowCount") + 1
                                    For iField As Integer = 0 To rsExcel.Fields.Count - 1
                                        If iField = 8 Or iField = 9 Then
                                            rd("row" & rd("rowCount") & "col" & (iField + 1)) = IIf(IsDBNull(rsExcel.Fields.Item(iField).Value), "", Replace(Replace(rsExcel.Fields.Item(iField).Value, ",", ""), " ", ""))
                                        Else
                                            rd("row" & rd("rowCount") & "col" & (iField + 1)) = IIf(IsDBNull(rsExcel.Fields.Item(iField).Value), "", rsExcel.Fields.Item(iField).Value)
                                        End If
                                    Next
                                Next
                            End If
                            ' Progress here is measured from row 1, so the divisor is rowRead - 1,
                            ' clamped to 1.
                            pAvi.xSetTipText(Dir(psql) & vbCrLf & "正在搜索" & "会计凭证" & "..." & (row - 1 + rsExcel.recordCount))
                            pAvi.xSetProgressValue(((row - 1 + rsExcel.recordCount) / If(rowRead > 1, rowRead - 1, 1)) * 100)
                            If pAvi.xStoped Then
                                GoTo AFTER_PROC
                            End If

                            row = row + (iReadRow - 1)
                            System.Windows.Forms.Application.DoEvents()
                        Next
                        If rs.State = ConnectionState.Open Then rs.Close()
                        rs = Nothing
                        rsExcel = Nothing
                        If rd("rowCount") > 0 Then
                            If Not mExportClass.xExport_ToFile2(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, rd, pAvi, True, iMaxProjectCount, "") Then
                                GoTo AFTER_PROC
                            End If
                        End If
                        If pAvi.xStoped Then
                            GoTo AFTER_PROC
                        End If
                        rd = Nothing
                    End If
                    System.Windows.Forms.Application.DoEvents()
                Next
NextVchFile:
                System.Windows.Forms.Application.DoEvents()
            Next iVchFile
            ' The progress step advances once, after every listed workbook has been handled.
            pAvi.xAddStep()
            OnTranGLVoucher = True
        Catch ex As Exception
            ' Any exception is shown to the user and the function returns False.
            ModPub.MsgBox(ex.ToString, MsgBoxStyle.OkOnly, "")
        Finally
            ' This cleanup also runs after a GoTo out of the Try. It closes a connection left open
            ' mid-block.
            If rs IsNot Nothing AndAlso rs.State = ConnectionState.Open Then rs.Close()
            rs = Nothing
            rst = Nothing
            rsExcel = Nothing
            rd = Nothing
        End Try
AFTER_PROC:
    End Function

End Class
