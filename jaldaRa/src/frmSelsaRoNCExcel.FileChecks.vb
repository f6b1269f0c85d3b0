Partial Public Class frmSelsaRoNCExcel
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Compares the enum's numeric value against the values held in
    ''' mclsExportFileType.mArrExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    ''' <summary>
    ''' Returns True only when strAcctFile is set and at least one balance table and one journal
    ''' were found. The early exits after a message, and runtime errors, leave the default False.
    ''' </summary>
    Private Function onExcelDataCheck(strFile As String) As Boolean
        On Error GoTo ErrHandle
        strAcctFile = ""
        strBalFile = ""
        dictVchFile = Nothing
        Dim Row As Long
        Dim Col As Long
        Dim iColCount As Integer
        Dim ifileName As String
        Dim TableName As String
        ' The path keeps its trailing backslash, so "C:\x\a.xls" gives "C:\x\". Every matching
        ' workbook in that folder is scanned, not only strFile.
        Dim strPath As String = Mid(strFile, 1, InStrRev(strFile, "\"))
        ifileName = Dir(strPath + "*.xls")

        Dim isAcct As Boolean
        dictAcctFile = New Dictionary(Of String, Object)
        dictBalFile = New Dictionary(Of String, Object)
        dictVchFile = New Dictionary(Of String, Object)
        ' "TableCount" is the running count, and entries are keyed t_bal1, t_bal2 and so on, or
        ' t_vch1 and so on, with suffixed keys for the sheet name and periods.
        dictAcctFile("TableCount") = 0
        dictBalFile("TableCount") = 0
        dictVchFile("TableCount") = 0
        Do While ifileName <> ""
            ' With HDR=NO the header rows come back as data, which the marker search below depends
            ' on.
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "" + strPath + ifileName + "", "", "", "", "", "", "", "", "Extended Properties='Excel " & dictSet("xlsVersion") & ";HDR=NO;IMEX=1'")
            m_P8Client = New CommLib.P8Client(CommLib.DBExpand.eDataBaseType.eDB_Excel)
            m_P8Client.ConnectionString = m_sConn
            Dim vlTables As Object = CommLib.DBExpand.xSQL_GetTables(m_P8Client, "")
            Dim SheetCount As Long = vlTables.Rows.Count
            isAcct = False
            ' Only the first sheet returned by the table list is examined, because the loop exits
            ' once i > 0.
            For i As Long = 0 To SheetCount - 1
                If i > 0 Then
                    Exit For
                End If
                TableName = Trim(vlTables.Rows(0)("TABLE_NAME").ToString)
                ' A first sheet name containing "#" or "." aborts the whole scan, and the function
                ' returns False.
                If InStr(1, TableName, "#") Or InStr(1, TableName, ".") Then
                    CommLib.ModPub.MsgBox("Excel数据不是标准格式文件", MsgBoxStyle.OkOnly, "")
                    Exit Function
                End If
                TableName = Replace(TableName, "'", "")
                ' Quotes are stripped from the sheet name so that the A1:M15 range can be appended
                ' to it. Only that block of cells is read.
                m_P8Client.CommandText = "select  * from [" + TableName + "A1:M15]"
                Dim AllData As Object = CommLib.DBExpand.xSQL_GetRows(m_P8Client, "")
                ' AllData is indexed [col, row], so dimension 2 gives the last row index despite
                ' the name. Stopping at iColCount - 5 keeps Row + 1 in range.
                iColCount = UBound(AllData, 2)
                For Row = 0 To iColCount - 5
                    For Col = 0 To UBound(AllData, 1)     '' AllData[col, row]
                        If (Trim(AllData(Col, Row) & "") = "科目表") And (InStr(Trim(AllData(Col, Row + 1) & ""), "期间") > 0) Then
                            strAcctFile = (strPath & ifileName)
                            isAcct = True
                        End If
                        ' The year and periods are cut around the first "-". For example, in
                        ' "期间：2020.01-2020.12" the dash is at position 11, which gives year
                        ' Mid(4,4) "2020", start Mid(9,2) "01" and end Mid(17,2) "12".
                        If (Trim(AllData(Col, Row) & "") Like "*余额表*") And (Mid(Trim(AllData(Col, Row + 1) & ""), 1, 2) = "期间") Then
                            dictBalFile("TableCount") = dictBalFile("TableCount") + 1
                            dictBalFile("t_bal" & dictBalFile("TableCount")) = strPath + ifileName
                            dictBalFile("t_bal" & dictBalFile("TableCount") & "_SheetName") = TableName
                            dictBalFile("t_bal" & dictBalFile("TableCount") & "_BegYear") = Mid(Trim(AllData(Col, Row + 1)), InStr(Trim(AllData(Col, Row + 1)), "-") - 7, 4)
                            dictBalFile("t_bal" & dictBalFile("TableCount") & "_BegPeriod") = Mid(Trim(AllData(Col, Row + 1)), InStr(Trim(AllData(Col, Row + 1)), "-") - 2, 2)
                            dictBalFile("t_bal" & dictBalFile("TableCount") & "_EndPeriod") = Mid(Trim(AllData(Col, Row + 1)), InStr(Trim(AllData(Col, Row + 1)), "-") + 6, 2)
                            isAcct = True

                            ' The first balance workbook becomes strBalFile. If no
                            ' chart-of-accounts sheet has been seen yet, it also stands in as
                            ' strAcctFile.
                            If strBalFile = "" Then
                                strBalFile = (strPath & ifileName)
                                isAcct = True
                            End If
                            If strAcctFile = "" Then
                                strAcctFile = strBalFile
                            End If
                        End If
                        If Not IsDBNull(AllData(Col, Row)) Then

                        End If
                        ' And binds tighter than Or, so "序时账" alone qualifies. A "年" cell
                        ' qualifies only when the cell below is "日" or "月".
                        If ((Trim(AllData(Col, Row) & "")) = "序时账") Or (Trim(AllData(Col, Row) & "") = "年") And ((Trim(AllData(Col, Row + 1) & "") = "日") Or (Trim(AllData(Col, Row + 1) & "") = "月")) Then
                            dictVchFile("TableCount") = dictVchFile("TableCount") + 1
                            dictVchFile("t_vch" & dictVchFile("TableCount")) = strPath + ifileName
                            dictVchFile("t_vch" & dictVchFile("TableCount") & "_SheetName") = TableName

                            ' The full-width colon is normalised so that "期间：" and "期间:" strip the
                            ' same way. For "期间:2021-03" the year is "2021" and the period is
                            ' "03".
                            If IIf(IsDBNull(AllData(Col, Row + 1)), "", AllData(Col, Row + 1)) <> "" Then
                                AllData(Col, Row + 1) = Replace(AllData(Col, Row + 1), "：", ":")
                                dictVchFile("t_vch" & dictVchFile("TableCount") & "_BegYear") = Mid(Trim(Replace(AllData(Col, Row + 1), "期间:", "")), 1, 4)

                                dictVchFile("t_vch" & dictVchFile("TableCount") & "_BegPeriod") = Mid(Trim(Replace(AllData(Col, Row + 1), "期间:", "")), 6, 2)

                                If Not (IsNumeric(dictVchFile("t_vch" & dictVchFile("TableCount") & "_BegYear"))) Then
                                    ' The fallback takes the year from the file name text before
                                    ' "年" and keeps its last four characters. For example,
                                    ' "账套2021年.xls" gives "2021".
                                    dictVchFile("t_vch" & dictVchFile("TableCount") & "_BegYear") = IIf((Len(Trim(Mid(ifileName, 1, InStr(ifileName, "年") - 1))) > 4), Strings.Right(Trim(Mid(ifileName, 1, InStr(ifileName, "年") - 1)), 4), Trim(Mid(ifileName, 1, InStr(ifileName, "年") - 1)))
                                    If Not (IsNumeric(dictVchFile("t_vch" & dictVchFile("TableCount") & "_BegYear"))) Then
                                        CommLib.ModPub.MsgBox("未找到凭证文件：" + ifileName + "的年度", MsgBoxStyle.Information, "")
                                        Exit Function
                                    End If
                                End If
                            End If
                            isAcct = True
                        End If
                        ' The first marker found ends the scan of this workbook. isAcct is reset
                        ' for each file.
                        If isAcct Then
                            Exit For
                        End If
                    Next
                    If isAcct Then
                        Exit For
                    End If
                Next
                Application.DoEvents()
            Next
            ifileName = Dir()
            Application.DoEvents()
        Loop
        ' Dictionaries are reference types, so dictAcctFile and dictBalFile now refer to the same
        ' object.
        dictAcctFile = dictBalFile
        If (strAcctFile <> "" And (dictBalFile("TableCount") > 0) And (dictVchFile("TableCount") > 0)) Then
            onExcelDataCheck = True
        Else
            onExcelDataCheck = False
        End If
        Exit Function
ErrHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' An .xlsx file that fails the engine test returns False at once and leaves iTotalFileCount
    ''' unchanged. Otherwise the result is True for two or more files.
    ''' </summary>
    Private Function onExcelNumCheck(strFile As String) As Boolean
        On Error GoTo ErrHandle

        Dim strPath As String = Mid(strFile, 1, InStrRev(strFile, "\"))
        Dim strFileName As String = Dir(strPath + "*.xls")
        Dim lngCount As Long = 0

        Do While strFileName <> ""
            If InStr(1, LCase(strFileName), ".xlsx") > 0 Then
                If xlsxEngineCheck(strPath + strFileName) Then
                    ' Do nothing
                Else
                    Return False
                End If
            End If
            lngCount = lngCount + 1
            strFileName = Dir()
            Application.DoEvents()
        Loop

        If lngCount >= 2 Then
            onExcelNumCheck = True
        Else
            onExcelNumCheck = False
            ' Only the first error message is kept. An earlier one from xlsxEngineCheck takes
            ' precedence.
            If strErrMsg = "" Then strErrMsg = "用友NC导出的Excel文件，应为2个以上"
        End If
        iTotalFileCount = lngCount
        Exit Function

ErrHandle:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Tests the Excel 12.0 driver by opening and closing an ADO connection. Success records "12.0"
    ''' and failure records "8.0", so the last file tested decides the version used by
    ''' onExcelDataCheck.
    ''' </summary>
    Private Function xlsxEngineCheck(ByVal strFileName As String) As Boolean
        On Error GoTo ErrHandle
        Dim iRecordset
        iRecordset = CreateObject("ADODB.Connection")
        iRecordset.ConnectionString = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "" + strFileName + "", "", "", "", "", "", "", "", "Extended Properties='Excel 12.0;HDR=NO;IMEX=1'")
        ' 3 is ADO's client-side cursor location.
        iRecordset.CursorLocation = 3
        iRecordset.Open()
        iRecordset.Close()
        xlsxEngineCheck = True
        dictSet("xlsVersion") = "12.0"
        Exit Function
ErrHandle:
        xlsxEngineCheck = False
        dictSet("xlsVersion") = "8.0"
        If strErrMsg = "" Then strErrMsg = "本机无法打开文件：" + strFileName + ""
    End Function

    ''' <summary>
    ''' Counts how many of vRow(0,0) through vRow(9,0) are known journal header names. Six or more
    ''' matches give True, and five give False. Any error, such as fewer than ten entries, also
    ''' gives False.
    ''' </summary>
    Private Function VchCol_Check(ByVal vRow) As Boolean
        On Error GoTo ErrHandle
        Dim I As Integer
        Dim lngCount As Integer = 0
        Dim blnRtn As Boolean = False
        For I = 0 To 9
            Select Case Trim$(vRow(I, 0))
                Case "公司", "记账日期", "期间"
                Case "凭证类型", "凭证号", "状态", "制单", "审核", "摘要", "科目编码", "科目名称"
                Case Else
                    ' Unknown names jump past the increment. Both Case lists without a body fall
                    ' through to the count.
                    GoTo GoNext
            End Select
            lngCount = lngCount + 1
GoNext:
        Next

        If lngCount > 5 Then
            VchCol_Check = True
        Else
            VchCol_Check = blnRtn
        End If
        Exit Function
ErrHandle:
        VchCol_Check = False
    End Function


End Class
