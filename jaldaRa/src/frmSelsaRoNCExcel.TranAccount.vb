' Reads the chart of accounts from the current year's balance workbook and hands it to the export
' class as a flat dictionary. OnTranAccount first picks the workbook whose begin year matches
' CurYear. It then scans the first 15 sheet rows to find the header columns. Next it queries the
' sheet through ADO in 8-row windows, collecting code, name, class, direction and a zero into
' m_DBC. Finally it calls xExport_ToFile2, while pAvi shows progress and can stop the run.
Imports p8Form
Imports SysProg
Imports CommLib
Imports CommLib.DBExpand

Partial Public Class frmSelsaRoNCExcel
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Returns True only when the export call succeeds. A user stop or a failed export leaves it
    ''' False.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim m_DBC As Object = Nothing
        Dim dictCol As New Dictionary(Of String, Object)
        Dim m_Cn As Object
        Dim sSql As String
        Dim m_RS, collects
        Dim i As Integer, j As Integer, k As Integer, strTmp As String, readRows As Long
        Dim lngReadCount As Long
        Dim TableCount As Integer

        m_Cn = Nothing

        i = 0
        OnTranAccount = False

        '进度滚动
        '一次读取的数据量
        lngReadCount = 15

        ' Takes the first table whose begin year equals CurYear. If none matches, indexYear keeps
        ' whatever value it already had.
        TableCount = dictAcctFile("TableCount")
        For i = 1 To TableCount
            If dictAcctFile("t_bal" & i & "_BegYear") = CurYear Then
                indexYear = i
                Exit For
            End If
            Application.DoEvents()
        Next


        ' HDR=NO makes the provider name columns F1, F2 and so on, so the 1-based column positions
        ' found below map directly to [Fn]. IMEX=1 reads mixed columns as text.
        m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType,
                                    "" & dictAcctFile("t_bal" & indexYear), _
                                        "", "", _
                                        "", "", "", "", "", _
                                        "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
        Me.m_P8Client.ConnectionString = Me.m_sConn


        Dim xRS As Object = xSQL_GetTables(Me.m_P8Client, "")
        Dim sTableName As String
        Dim ss As String = ""
        sTableName = Replace(xRS.Rows(0)("TABLE_NAME").ToString, "'", "")
        '2.读取前几行获取列标题和科目列位置
        sSql = "select * from [" & "" & dictAcctFile("t_bal" & indexYear & "_SheetName") & "" & "A" & 1 & ":" & "M" & lngReadCount & "]"
        m_P8Client.CommandText = sSql
        m_RS = xSQL_GetRows(Me.m_P8Client, "")
        ' xSQL_GetRows returns a (column, row) array, so the second dimension counts rows.
        readRows = UBound(m_RS, 2) + 1
        For i = 0 To IIf(readRows < lngReadCount, readRows, lngReadCount) - 1
            For j = 0 To UBound(m_RS, 1)
                strTmp = Trim(m_RS(j, i) & "")
                ' rowStart is the sheet row after the header, shifted for rows missing from the
                ' 15-row window. With all 15 rows returned and the header at index 2, it is 4.
                ' With 12 returned, it is 2+2+15-12 = 7.
                If strTmp = "科目编码" Then dictCol("colAcctNo") = j + 1 : dictCol("rowStart") = i + 2 + lngReadCount - readRows
                If strTmp = "科目名称" Then dictCol("colAcctName") = j + 1
                ' Only the first column titled 方向 is kept.
                If strTmp = "方向" Then If Not dictCol.ContainsKey("colDC") Then dictCol("colDC") = j + 1
                If strTmp = "本币" Then
                    ' A 本币 column counts as the opening balance only when the cell above it reads
                    ' 期初余额.
                    If i > 0 AndAlso Trim(m_RS(j, i - 1)) = "期初余额" Then dictCol("colBegBal") = j + 1
                End If
            Next
            Application.DoEvents()
        Next


        '3.读取数据行,并导入数据库
        Dim lngEnd As Long
        sSql = ""
        '3.1读取成功，准备连接数据库Connection和Recordset
        lngEnd = 8
        m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType,
                                        "" & dictAcctFile("t_bal" & indexYear), _
                                            "", "", _
                                            "", "", "", "", "", _
                                            "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
        ' The count over the whole sheet sets the last row the loop reads.
        sSql = "select count(*) from [" & "" & dictAcctFile("t_bal" & indexYear & "_SheetName") & "]"
        m_P8Client.CommandText = sSql
        m_RS = xSQL_GetRows(Me.m_P8Client, "")
        readRows = m_RS(0, 0)

        m_Cn = CreateObject("ADODB.Connection")
        ' The client-side cursor is what makes RecordCount and AbsolutePosition usable on each
        ' result.
        m_Cn.CursorLocation = 3 'adUseClient
        m_Cn.Open(m_sConn)
        Try
        m_DBC = New Dictionary(Of String, Object)
        m_DBC("rowCount") = 0
        ' Each pass reads one window, and the step inside the loop plus Next moves i by lngEnd,
        ' for example rows 4–11 and then 12–19.
        For i = dictCol("rowStart") To readRows
            sSql = "select [F" & dictCol("colAcctNo") & "]"
            ' When the name contains the code, the code and one separator character are dropped,
            ' so "1001 库存现金" becomes "库存现金".
            sSql &= vbCr & ",iif(instr(1,[F" & dictCol("colAcctName") & "],[F" & dictCol("colAcctNo") & "])>0,mid([F" & dictCol("colAcctName") & "],len([F" & dictCol("colAcctNo") & "])+2,len([F" & dictCol("colAcctName") & "])-len([F" & dictCol("colAcctNo") & "])),[F" & dictCol("colAcctName") & "])"
            sSql &= vbCr & ",left(rtrim([F" & dictCol("colAcctNo") & "]),1)"
            If Not dictCol.ContainsKey("colDC") OrElse Trim(dictCol("colDC")) = "" Then
                ' Without a direction column, codes starting with 1 or 4 get 1 and all others get
                ' -1. Otherwise 借 gives 1, 贷 gives -1, and this rule is the fallback.
                sSql &= vbCr & ",iif(left([F" & dictCol("colAcctNo") & "],1)='1' or left([F" & dictCol("colAcctNo") & "],1)='4' ,1,-1)"
            Else
                sSql &= vbCr & ",iif(rtrim([F" & dictCol("colDC") & "])='借', 1,iif(rtrim([F" & dictCol("colDC") & "])='贷',-1,iif(left([F" & dictCol("colAcctNo") & "],1)='1' or left([F" & dictCol("colAcctNo") & "],1)='4' ,1,-1)))"
            End If
            sSql &= vbCr & ",0"
            ' The window end is clamped to readRows.
            sSql &= vbCr & "from [" & "" & dictAcctFile("t_bal" & indexYear & "_SheetName") & "A" & i & ":" & "M" & IIf(i + lngEnd - 1 > readRows, readRows, i + lngEnd - 1) & "]"
            ' Keeps rows whose code starts with a digit, is not blank and differs from the name,
            ' which drops title and header rows.
            sSql &= vbCr & "where isnumeric(left([F" & dictCol("colAcctNo") & "],1))"
            sSql &= vbCr & "and rtrim([F" & dictCol("colAcctNo") & "])<>''"
            sSql &= vbCr & "and rtrim([F" & dictCol("colAcctNo") & "])<>rtrim([F" & dictCol("colAcctName") & "])"
            m_RS = m_Cn.Execute(sSql)
            If m_RS.recordCount > 0 Then
                For j = 1 To m_RS.recordCount
                    m_RS.AbsolutePosition = j
                    m_DBC("rowCount") = m_DBC("rowCount") + 1
                    For k = 0 To m_RS.Fields.Count - 1
                        If k = 1 Then
                            ' Only the name field is split on "\", keeping the last part, so
                            ' "银行存款\工商银行" becomes "工商银行".
                            collects = Split(IIf(IsDBNull(m_RS.Fields.Item(k).Value), "", m_RS.Fields.Item(k).Value), "\")
                            If UBound(collects, 1) > 0 Then
                                ' Keys take the form rowNcolK, where N runs on across windows and
                                ' K is 1–5, and rowCount holds the total.
                                m_DBC("row" & m_DBC("rowCount") & "col" & (k + 1)) = collects(UBound(collects, 1))
                            Else
                                m_DBC("row" & m_DBC("rowCount") & "col" & (k + 1)) = collects(0)
                            End If
                        Else
                            m_DBC("row" & m_DBC("rowCount") & "col" & (k + 1)) = IIf(IsDBNull(m_RS.Fields.Item(k).Value), "", m_RS.Fields.Item(k).Value)
                        End If
                    Next
                    Application.DoEvents()
                Next
            End If
            pAvi.xSetTipText(Dir(dictAcctFile("t_bal" & indexYear), vbNormal) & vbCrLf & "正在搜索" & "会计科目" & "..." & m_DBC("rowCount"))
            ' For example, with rowStart 4, readRows 104, i = 4 and 8 rows found, the value is
            ' 8/100*100 = 8.
            pAvi.xSetProgressValue((i - dictCol("rowStart") + m_RS.recordCount) / If(readRows > dictCol("rowStart"), readRows - dictCol("rowStart"), 1) * 100)
            ' Jumping out still runs Finally to close the connection, and the function returns
            ' False.
            If pAvi.xStoped = True Then GoTo ExitExport2
            i = i + lngEnd - 1
            Application.DoEvents()
        Next


        Finally
            If m_Cn.State = ConnectionState.Open Then m_Cn.Close()
        End Try

        m_Cn = Nothing
        m_RS = Nothing

        ' When no account rows were found, the export receives Nothing instead of an empty
        ' dictionary.
        If m_DBC("rowCount") = 0 Then
            m_DBC = Nothing
        End If

        '4.执行和数据补充
        If (Not mExportClass.xExport_ToFile2(sExportPath, _
                              clsExportTran.eExportFileType.iExportAccount, _
                              mFormInfo.MyP8Client, _
                              m_DBC, _
                              pAvi, _
                              False, _
                              0, _
                              "")) Then

        Else
            m_RS = Nothing
            m_Cn = Nothing
            m_DBC = Nothing
            ' The progress step advances only after a successful export.
            pAvi.xAddStep()
            m_DBC = Nothing
            OnTranAccount = True
        End If
ExitExport2:
    End Function

End Class
