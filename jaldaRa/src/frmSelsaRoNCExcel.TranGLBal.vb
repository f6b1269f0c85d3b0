' Converts general-ledger opening balances into an export file, either by exporting period by
' period through the export class or by reading an Excel balance workbook. On the Excel path,
' OnTranGLBal picks the workbook whose begin year matches CurYear and scans its header rows for
' the account and balance columns. It then reads the sheet in blocks of iReadRow rows into a flat
' dictionary keyed row{n}col{c}, which is handed to xExport_ToFile2. pAvi shows progress and
' supplies a stop flag that is checked after each step, and the function returns True only when it
' reaches the end.
Imports System.Data.OleDb
Imports SysProg.clsLog
Imports CommLib
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports SysProg
Imports CommLib.clsLoadFile

Partial Public Class frmSelsaRoNCExcel
    Inherits p8Form.frmP8Form
    
    '定义选择的Sheet

    '读取数据


    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        Dim cn As Object = Nothing
        Dim dictindex As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        Dim balfile As Object
        Dim i As Integer
        Dim recSetR As Object
        ' Every early exit below leaves the result False, so a failed export and a user stop both
        ' report failure.
        OnTranGLBal = False
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                ' The append flag is False only for the first period, so later periods add to the
                ' same file rather than replace it.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                                           mFormInfo.MyP8Client, sql, pAvi, i > BegPeriod, 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next i
        Else
            For i = 1 To CInt(dictBalFile("TableCount"))
                ' The first workbook entry whose begin year equals CurYear is the one read.
                If dictBalFile("t_bal" & i & "_BegYear") = CurYear Then
                    indexYear = i
                    Exit For
                End If
                System.Windows.Forms.Application.DoEvents()
            Next

            ' HDR=NO makes the provider name columns F1, F2, ... by position, and IMEX=1 reads
            ' mixed columns as text, which is why every column below is referenced as [F&n].
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & dictBalFile("t_bal" & indexYear) & "", "", "", "", "", "", "", "", "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
            m_P8Client.ConnectionString = m_sConn

            Dim dtTables As Object = xSQL_GetTables(m_P8Client, "")
            Dim strTableName As String = Replace(dtTables.Rows(0)("TABLE_NAME").ToString(), "'", "")
            sql = "select * from [" & dictBalFile("t_bal" & indexYear & "_SheetName") & "A" & 1 & ":M" & iReadHeadRow & "]"

            m_P8Client.CommandText = sql
            Dim vData As Object = xSQL_GetRows(m_P8Client, "")

            Dim rowCount As Integer = UBound(vData, 2) + 1

            ' Only rows actually returned, up to iReadHeadRow, are scanned for titles, and column
            ' indexes are stored 1-based to match the F names.
            For r As Integer = 0 To IIf(rowCount < iReadHeadRow, rowCount, iReadHeadRow) - 1
                For c = 0 To UBound(vData, 1)
                    Dim strtitle As String = Trim(vData(c, r) & "")
                    If strtitle = "科目编码" Then
                        dictindex.Item("colAcctNo") = c + 1
                        ' Data starts on the row after the account-code title, shifted by how many
                        ' fewer rows came back than asked for; e.g. with iReadHeadRow 5 and the
                        ' title at r=2, 5 returned rows give rowStart 4, while 4 rows give 5.
                        dictindex.Item("rowStart") = r + 2 + iReadHeadRow - rowCount
                    ElseIf strtitle = "科目名称" Then
                        dictindex.Item("colAcctName") = c + 1
                    ElseIf strtitle = "期初余额" Then
                        dictindex.Item("colBegBal") = c + 1
                    ElseIf strtitle = "本币" Then
                        ' A local-currency column under a 期初余额 heading replaces the plain balance
                        ' column.
                        If r > 0 AndAlso Trim(vData(c, r - 1)) = "期初余额" Then
                            dictindex.Item("colBegBal") = c + 1
                        End If
                    ElseIf strtitle = "借方期初" Then
                        dictindex.Item("colBegDebit") = c + 1
                    ElseIf strtitle = "贷方期初" Then
                        dictindex.Item("colBegCredit") = c + 1
                    End If
                Next
                System.Windows.Forms.Application.DoEvents()
            Next

            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "" & dictBalFile("t_bal" & indexYear) & "", "", "", "", "", "", "", "", "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
            sql = "select count(*) from [" & dictBalFile("t_bal" & indexYear & "_SheetName") & "]"
            m_P8Client.CommandText = sql
            vData = xSQL_GetRows(m_P8Client, "")
            Dim rowall As Integer = vData(0, 0)

            ' A client-side cursor (3) lets recordCount and AbsolutePosition work on each result
            ' set.
            cn = CreateObject("ADODB.Connection")
            cn.CursorLocation = 3
            cn.Open(m_sConn)

            balfile = New Dictionary(Of String, Object)

            balfile("rowCount") = 0
            For i = dictindex("rowStart") To rowall
                sql = "select [F" & dictindex("colAcctNo") & "]" & Chr(13)
                ' Without a single balance column, the balance is debit minus credit with blank or
                ' null cells counted as 0; the third field is always 0.
                If Not dictindex.ContainsKey("colBegBal") Then
                    sql = sql & ",iif(rtrim([F" & dictindex("colBegDebit") & "])='' or [F" & dictindex("colBegDebit") & "] is null,0,[F" & dictindex("colBegDebit") & "])" _
                                   & "-iif(rtrim([F" & dictindex("colBegCredit") & "])='' or [F" & dictindex("colBegCredit") & "] is null,0,[F" & dictindex("colBegCredit") & "])"
                Else
                    sql = sql & ",iif(isnull([F" & dictindex("colBegBal") & "]),0,[F" & dictindex("colBegBal") & "])"
                End If
                sql = sql & Chr(13) & ",0"
                ' Each query covers one block of iReadRow rows, clipped at the last sheet row.
                sql = sql & Chr(13) & "from [" & dictBalFile("t_bal" & indexYear & "_SheetName") & "A" & i & ":M" & IIf(i + iReadRow - 1 > rowall, rowall, i + iReadRow - 1) & "]"
                ' Rows are kept only when the code starts with a digit, the name is not blank and
                ' the code differs from the name.
                sql = sql & Chr(13) & "where isnumeric(left([F" & dictindex("colAcctNo") & "],1))"
                sql = sql & Chr(13) & "and rtrim([F" & dictindex("colAcctName") & "])<>''"
                sql = sql & Chr(13) & "and rtrim([F" & dictindex("colAcctNo") & "])<>rtrim([F" & dictindex("colAcctName") & "])"
                recSetR = cn.Execute(sql)
                If recSetR.recordCount > 0 Then
                    For j As Integer = 1 To recSetR.recordCount
                        recSetR.AbsolutePosition = j
                        balfile("rowCount") = balfile("rowCount") + 1
                        For c As Integer = 0 To recSetR.Fields.Count - 1
                            If c = 1 Then
                                ' Commas are stripped from the balance field, and null fields
                                ' become empty strings.
                                balfile("row" & balfile("rowCount") & "col" & c + 1) = IIf(IsDBNull(recSetR.Fields.Item(c).Value), "", Replace(recSetR.Fields.Item(c).Value, ",", ""))
                            Else
                                balfile("row" & balfile("rowCount") & "col" & c + 1) = IIf(IsDBNull(recSetR.Fields.Item(c).Value), "", recSetR.Fields.Item(c).Value)
                            End If
                        Next
                        System.Windows.Forms.Application.DoEvents()
                    Next
                End If
                pAvi.xSetTipText(Dir(dictBalFile("t_bal" & indexYear)) & vbCrLf & "正在搜索" & "科目余额" & "..." & ((i - dictindex("rowStart")) + recSetR.recordCount))
                ' Percent is rows passed plus records found over the data rows; e.g. rowStart 4,
                ' rowall 104 and 50 records in the first block give 50. The divisor falls back to
                ' 1 when rowall does not exceed rowStart.
                pAvi.xSetProgressValue(CInt((((i - dictindex("rowStart")) + recSetR.recordCount) / If(rowall > dictindex("rowStart"), rowall - dictindex("rowStart"), 1)) * 100))
                If pAvi.xStoped Then
                    If cn.State = ConnectionState.Open Then cn.Close()
                    cn = Nothing
                    recSetR = Nothing
                    Exit Function
                End If
                ' Together with Next's own increment, this moves i forward by iReadRow, to the
                ' first row of the next block.
                i = i + iReadRow - 1
                System.Windows.Forms.Application.DoEvents()
            Next i

            If cn.State = ConnectionState.Open Then cn.Close()
            cn = Nothing
            recSetR = Nothing

            ' The export is skipped when no row passed the filters, yet the function still returns
            ' True.
            If balfile("rowCount") > 0 Then
                If Not mExportClass.xExport_ToFile2(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                                           mFormInfo.MyP8Client, balfile, pAvi, False, iMaxProjectCount, "") Then Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

            recSetR = Nothing
            balfile = Nothing

        End If
        OnTranGLBal = True
    End Function
    
End Class
