' Turns each row of an ExportRecorder into one tab-separated text line, with the column layout
' picked by the export file type: periods, project types, projects, accounts, ledger balances and
' vouchers, inventory categories, items, balances, lists, purchases and sales, wages, and fixed
' assets. Each line that is not empty goes either to m_ExportStream or to m_ExportClass, depending
' on m_ExportType. Voucher, list, purchase and sale exports number their rows by grouping
' consecutive rows whose key columns match, and they keep running state across rows. Progress and
' the tip text on the IProgress object are updated every iModeNum rows, and cancellation is
' checked after every row.
Option Strict Off
Option Explicit On

Imports System.Text
Imports SysProg
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Partial Public Class clsExportTran



#Region "导出数据过程"

    ''' <summary>
    ''' Returns "" when every row is exported, the cancel message if objAvi reports Stoped, or the
    ''' runtime error text otherwise. On entry iRecord is the caller's estimate of the total, which
    ''' becomes the first progress maximum. On exit it holds the number of rows read, including rows
    ''' that produced no line. Lines written before a cancel or an error are not undone.
    ''' </summary>
    Private Function OnExport(ByVal ExportFileType As eExportFileType, ByVal Rec As ExportRecorder, ByVal iProjectCount As Integer, _
                              ByVal objAvi As IProgress, ByVal iModeNum As Integer, ByVal sProjSplitKey As String, ByRef iRecord As Integer) As String
        ' Any runtime error, such as a failed encoding lookup, a bad conversion or a Mod by zero,
        ' jumps to L10. The caller then gets Err.Description back as a string and no exception is
        ' raised.
        On Error GoTo L10
        Dim bEof As Boolean
        Dim bFirstEvent As Boolean
        bFirstEvent = False

        ' iProgress counts the rows added since the last rescale of the bar, and iProgressStep is
        ' the bar's current maximum. The progress block near the end of the loop rescales both.
        Dim iProgress As Integer
        Dim iProgressStep As Integer
        Dim iLevel As Integer
        ' iVoucher is the running document number shared by every row of one call. It starts at 0,
        ' so the first automatically assigned number is 1.
        Dim iVoucher As Integer
        Dim iNum As Integer
        ' sFlag is an Object because it holds either a raw column value or "". It is compared
        ' late-bound against sFlagTMP, which is allowed under Option Strict Off.
        Dim sFlag As Object
        ' iMonth is set only in the voucher case, where it is both written to the row and used as
        ' part of the voucher grouping key.
        Dim iMonth As Integer
        ' These are Object and start as Nothing, so the first key comparison is late-bound.
        ' Nothing equals 0 against a number and "" against a string, so the list case checks for
        ' Nothing so that a first row whose keys are empty still starts a new number.
        Dim sMsgTMP As Object = Nothing
        Dim sFlagTMP As Object = Nothing
        Dim iVoucherTMP As Object = Nothing
        iProgress = 0
        ' Sets the success result up front, so the normal exit after the loop returns an empty
        ' string.
        OnExport = ""
        ' The incoming iRecord value is the first bar maximum. iRecord is then reused as the row
        ' counter.
        iProgressStep = iRecord

        iVoucher = 0
        iRecord = 0
        ' bEof is computed once, before any row is read. Bar values are only pushed while HasRows
        ' reported rows.
        bEof = Not Rec.HasRows()
        '开始导出数据
        While Rec.MoveNext()
            Dim sRow As String
            Dim sExportMsg As String
            Dim sMsg As String
            sRow = ""
            ' Every supported type builds sRow from fixed column positions of Rec.Current. A type
            ' with no Case branch leaves sRow as "", so nothing is written for it, but the row
            ' still counts toward iRecord.
            Select Case ExportFileType
                Case eExportFileType.iExportPeriod
                    ' A period row has three columns: an integer and two dates.
                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iInteger, 0)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iDate)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iDate)
                Case eExportFileType.iExportProjectType
                    ' String columns are capped at 255 characters by the last xFormat argument,
                    ' and this cap applies throughout the method.
                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255)
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255)
                    Else
                        ' When clsComm.mEncoding is set, the text is first formatted without a
                        ' cap. It is then encoded to bytes with mEncoding, and those bytes are
                        ' decoded as gb2312. The result is formatted again with the 255 cap, so
                        ' the cap counts characters after the conversion. Every later block that
                        ' branches on mEncoding repeats this same conversion for its column.
                        sRow = sRow & vbTab & clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString))), _
                               clsComm.iDataFormat.iString, , 255)
                    End If
                ' A project row has six columns. Only column 2 goes through the encoding
                ' conversion, while columns 0, 1 and 3 are written as plain strings.
                Case eExportFileType.iExportProject
                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255)
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString))), _
                               clsComm.iDataFormat.iString, , 255)
                    End If
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iInteger, 0) '行业
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iBit, 0) '是否被锁定
                Case eExportFileType.iExportAccount, eExportFileType.iExportAccount2
                    ' Levels outside 1 to 5 are folded to 6. For example, 0 becomes 6, 9 becomes
                    ' 6, and 3 stays 3.
                    iLevel = clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iInteger)
                    If iLevel > 5 Or iLevel < 1 Then iLevel = 6
                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255)
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString))), _
                               clsComm.iDataFormat.iString, , 255)
                    End If

                    ' The clamped level is written, not the raw column 2 value.
                    sRow = sRow & vbTab & iLevel
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iInteger, 0)
                    ' With no split key, column 4 is a project count capped at m_iMaxProjects. For
                    ' example, a cap of 4 and a value of 7 writes 4. The project columns are then
                    ' read by OnGetProject starting at index 5.
                    If sProjSplitKey = "" Then
                        sRow = sRow & vbTab & IIf(clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iInteger, 0) > m_iMaxProjects, m_iMaxProjects, clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iInteger, 0))
                        iNum = 5
                        sRow = sRow + OnGetProject(iNum, iProjectCount, Rec, "")
                    Else
                        ' With a split key, column 4 holds the project data itself.
                        ' OnGetProjectCount derives the count from that one value, and
                        ' OnGetProject reads starting from index 4 using the same key.
                        iNum = 4
                        sRow = sRow & vbTab & OnGetProjectCount(Rec.Current.item(iNum), sProjSplitKey)
                        sRow = sRow + OnGetProject(iNum, iProjectCount, Rec, sProjSplitKey)
                    End If
                    ' The three extra account columns are read relative to iNum as it stands after
                    ' OnGetProject returns. Changing the project column layout therefore shifts
                    ' which columns are read here.
                    If ExportFileType = eExportFileType.iExportAccount2 Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(iNum + 1), clsComm.iDataFormat.iString, , 255)
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(iNum + 2), clsComm.iDataFormat.iInteger, 0)
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(iNum + 3), clsComm.iDataFormat.iBit, 0)
                        iNum = iNum + 3
                    End If
                Case eExportFileType.iExportGLBal
                    ' OnIsZZGLBal decides between two layouts. The first is code plus project
                    ' columns plus direction and amount, positioned relative to iNum. The second
                    ' is a fixed eight-column layout with a department code in column 1.
                    If Not (clsFormExpand.OnIsZZGLBal(m_ClsForm)) Then
                        '科目类
                        sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255) '科目代码
                        ' iNum starts at 1 because column 0 holds the account code. The direction
                        ' and amount are then read at iNum + 1 and iNum + 2.
                        iNum = 1
                        sRow = sRow + OnGetProject(iNum, iProjectCount, Rec, sProjSplitKey) '项目类标记
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(iNum + 1), clsComm.iDataFormat.iDouble, 0, 2) '期初方向
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(iNum + 2), clsComm.iDataFormat.iDouble, 0, 4) '期初金额
                    Else
                        sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255) '科目代码
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255) '部门编码
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iDouble, 0, 2)
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iDouble, 0, 4)
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iDouble, 0, 2)
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iDouble, 0, 2)
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(6), clsComm.iDataFormat.iDouble, 0, 4)
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(7), clsComm.iDataFormat.iDouble, 0, 4)
                    End If

                ' If column 2 is DBNull or Nothing, the month comes from characters 6 and 7 of the
                ' formatted date in column 1 via Val. This relies on the iDate format placing a
                ' two-digit month there. Otherwise column 2 is used as the month directly.
                Case eExportFileType.iExportGLVoucher
                    '记帐凭证不管是否在期间内都导入，业务凭证只导入在选中期间的凭证
                    If IsDBNull(Rec.Current.item(2)) = True OrElse IsNothing(Rec.Current.item(2)) = True Then
                        '业务模块凭证
                        iMonth = Val(Mid(clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iDate), 6, 2))
                    Else
                        '记帐凭证
                        iMonth = clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iInteger, 0)
                    End If
                    ' An empty summary becomes the default text. Because of this, sMsg is never ""
                    ' when it is compared with the grouping key below.
                    sMsg = clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iString)
                    If sMsg = "" Then sMsg = "记帐"

                    ' A non-empty column 0 supplies the voucher number directly. Later automatic
                    ' numbers continue from that value, so an explicit 10 followed by a row whose
                    ' key changes gives 11.
                    If clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString) <> "" Then
                        iVoucher = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iInteger, 0)
                    Else
                        ' Column 4 is part of the grouping key, and it is the same column written
                        ' later as the account code. A change of account code therefore starts a
                        ' new automatic voucher number.
                        If IsDBNull(Rec.Current.item(4)) = True OrElse IsNothing(Rec.Current.item(4)) = True Then
                            sFlag = ""
                        Else
                            sFlag = Rec.Current.item(4)
                        End If

                        ' A new number starts when the month, the summary or column 4 differs from
                        ' the previous automatically numbered row. On the first such row sMsgTMP
                        ' is Nothing, which compares as "", while sMsg is never "", so the first
                        ' automatic voucher is always 1.
                        If iVoucherTMP <> iMonth Or sMsgTMP <> sMsg Or sFlagTMP <> sFlag Then
                            iVoucher = iVoucher + 1
                            iVoucherTMP = iMonth
                            sMsgTMP = sMsg
                            sFlagTMP = sFlag
                        End If
                    End If


                    ' The Integer voucher number is implicitly converted to text and begins the
                    ' line.
                    sRow = iVoucher
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iDate) '日期
                    sRow = sRow & vbTab & iMonth
                    ' The default summary is written without the encoding conversion even when
                    ' mEncoding is set. Any summary is cut to 255 characters before conversion.
                    If clsComm.mEncoding = "" Or sMsg = "记帐" Then
                        sRow = sRow & vbTab & Left(sMsg, 255) '摘要
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(Left(clsComm.xFormat(sMsg, clsComm.iDataFormat.iString), 255))), _
                                        clsComm.iDataFormat.iString, , 255) '摘要
                    End If

                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iString, , 255) '科目代码
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iInteger, 0) '分录号
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(6), clsComm.iDataFormat.iString, , 255) '项目类

                    ' Project columns start at index 7, after the entry number and project class
                    ' columns.
                    iNum = 7
                    sRow = sRow + OnGetProject(iNum, iProjectCount, Rec, sProjSplitKey)
                    If clsComm.mEncoding = "" Then
                        ' This summary, the four amounts and the final text column are all read
                        ' relative to iNum after OnGetProject. The column count depends on how
                        ' many project columns that call consumed.
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(iNum + 1), clsComm.iDataFormat.iString, , 255) '摘要
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(iNum + 1), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255) '摘要
                    End If

                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(iNum + 2), clsComm.iDataFormat.iDouble, 0, 2) '借方方向
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(iNum + 3), clsComm.iDataFormat.iDouble, 0, 2) '借方金额
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(iNum + 4), clsComm.iDataFormat.iDouble, 0, 4) '贷方方向
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(iNum + 5), clsComm.iDataFormat.iDouble, 0, 4) '贷方金额
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(iNum + 6), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(iNum + 6), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255)
                    End If
                    ' A row whose four amount columns all format to 0 is dropped by clearing sRow.
                    ' Its voucher number has already been assigned and iRecord still counts it, so
                    ' dropped rows can leave gaps in the numbering.
                    If clsComm.xFormat(Rec.Current.item(iNum + 2), clsComm.iDataFormat.iDouble, 0, 2) = 0 And clsComm.xFormat(Rec.Current.item(iNum + 3), clsComm.iDataFormat.iDouble, 0, 2) = 0 _
                        And clsComm.xFormat(Rec.Current.item(iNum + 4), clsComm.iDataFormat.iDouble, 0, 4) = 0 And clsComm.xFormat(Rec.Current.item(iNum + 5), clsComm.iDataFormat.iDouble, 0, 4) = 0 Then
                        sRow = ""
                    End If
                ' Both category types share the code and name columns. Only the second type adds
                ' the parent code, sequence and leaf flag from columns 2 to 4.
                Case eExportFileType.iExportICCate, eExportFileType.iExportICCate2
                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255) '代码
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255)
                    End If
                    If ExportFileType = eExportFileType.iExportICCate2 Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString, , 255) '代码
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iInteger, 0) '序号
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iBit, 0) '是否末级
                    End If


                ' Both columns are written without the encoding conversion, even when mEncoding is
                ' set.
                Case eExportFileType.iExportICType

                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255) '代码
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255) '名称
                Case eExportFileType.iExportICBussType
                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255) '代码
                    ' An empty name is replaced by a placeholder that embeds the code. For
                    ' example, code 05 with no name writes 05, a tab, then 未知类型(05).
                    If clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255) = "" Then
                        sRow = sRow & vbTab & "未知类型(" & clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255) & ")"
                    Else
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255) '名称
                    End If

                    ' Column 2 is written as an integer and defaults to 0.
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iInteger, 0)

                ' A stock row has only the code and the optionally converted name.
                Case eExportFileType.iExportICStock
                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255) '代码
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255) '名称
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255) '名称
                    End If
                ' An item row has six text columns, of which all but the code are optionally
                ' converted, followed by three decimals and an integer.
                Case eExportFileType.iExportICItem
                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255) '代码
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255) '名称
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255) '名称
                    End If

                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString, , 255) '简称
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255) '简称
                    End If
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iString, , 255) '型号
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255) '型号
                    End If
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255)
                    End If
                    ' Column 5 is capped at 50 characters instead of 255, and the cap is applied
                    ' after any conversion.
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iString, , 50)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 50)
                    End If
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(6), clsComm.iDataFormat.iDouble, 0, 6)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(7), clsComm.iDataFormat.iDouble, 0, 6)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(8), clsComm.iDataFormat.iDouble, 0, 6)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(9), clsComm.iDataFormat.iInteger, 0)
                ' A balance row is a fixed twenty-column layout, from columns 0 to 19. No text
                ' column goes through the encoding conversion, and adding a column means appending
                ' at index 20.
                Case eExportFileType.iExportICBal
                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iInteger, 0) '年度
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255) '编码
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iDouble, 0, 4) '期末结存数量
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iDouble, 0, 2) '期末结存单价
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iDouble, 0, 4) '结存金额
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iDouble, 0, 2) '暂估发票票价，用于红字回冲的发票数量
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(6), clsComm.iDataFormat.iDouble, 0, 4) '暂估发票票价，用于红字回冲的发票票价
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(7), clsComm.iDataFormat.iDouble, 0, 2) '大于当月销售的累计入库数量（该数量用于计算销售成本）
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(8), clsComm.iDataFormat.iDouble, 0, 4) '年初结存数量
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(9), clsComm.iDataFormat.iDouble, 0, 2) '年初结存单价
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(10), clsComm.iDataFormat.iDouble, 0, 4) '年初结存金额
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(11), clsComm.iDataFormat.iDouble, 0, 2) '如果是标准单价核算，累计完工数量

                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(12), clsComm.iDataFormat.iDouble, 0, 4) '如果是标准单价核算，累计完工金额
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(13), clsComm.iDataFormat.iDouble, 0, 2) '如果是标准单价核算，完工单价
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(14), clsComm.iDataFormat.iDouble, 0, 2) '标准单价核算。记数量自动平衡时，需要调整单价
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(15), clsComm.iDataFormat.iDouble, 0, 2) '标准单价核算。记期初金额自动平衡时，需要调节金额
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(16), clsComm.iDataFormat.iDouble, 0, 2) '直接采购金额
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(17), clsComm.iDataFormat.iDouble, 0, 2) '自制，委托成本标识借方汇总金额
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(18), clsComm.iDataFormat.iDouble, 0, 2) '对外销售金额，用于计算售出商品成本
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(19), clsComm.iDataFormat.iDouble, 0, 2) '月末金额，用在调整有余额期初结转时候，需要与期初金额一致，否则会导致总帐不平 
                ' List rows are numbered by the summary in column 1 and the document number in
                ' column 2.
                Case eExportFileType.iExportICList
                    sMsg = clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255)
                    ' An explicit number is taken whenever column 0 is neither DBNull nor Nothing.
                    ' This differs from the voucher case, which tests whether the formatted string
                    ' is non-empty.
                    If IsDBNull(Rec.Current.item(0)) = False AndAlso Not (IsNothing(Rec.Current.item(0))) Then
                        iVoucher = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iInteger, 0)
                    Else
                        ' Column 2 is formatted with "" as its third argument, and the result is
                        ' compared with the value from the previous numbered row.
                        sFlag = clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString, "")
                        If sMsgTMP Is Nothing OrElse sMsgTMP <> sMsg Or sFlagTMP <> sFlag Then
                            iVoucher = iVoucher + 1
                            sMsgTMP = sMsg
                            sFlagTMP = sFlag
                        End If
                    End If
                    sRow = iVoucher
                    ' The summary is written as formatted at the start of this case, already
                    ' capped at 255 and with no encoding conversion.
                    sRow = sRow & vbTab & sMsg
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString, , 255) '单号
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iDate) '日期
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iString, , 255) '客户编码
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iString, , 255)
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(6), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(6), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255)
                    End If
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(7), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(8), clsComm.iDataFormat.iDouble, 0, 6)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(9), clsComm.iDataFormat.iDouble, 0, 4)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(10), clsComm.iDataFormat.iDouble, 0, 2)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(11), clsComm.iDataFormat.iDouble, 0, 6)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(12), clsComm.iDataFormat.iDouble, 0, 2)
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(13), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(13), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255)
                    End If
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(14), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(14), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255)
                    End If

                ' A purchase row is numbered by the summary in column 2, defaulting to 采购, and the
                ' line number in column 3. A non-empty column 0 overrides the automatic number.
                Case eExportFileType.iExportIC_Buy
                    sMsg = clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString)
                    If sMsg = "" Then sMsg = "采购"

                    If IsDBNull(Rec.Current.item(3)) = True OrElse IsNothing(Rec.Current.item(3)) = True Then
                        sFlag = ""
                    Else
                        sFlag = Rec.Current.item(3)
                    End If
                    If clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString) <> "" Then
                        iVoucher = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iInteger, 0)
                    Else
                        ' For the first numbered row sMsgTMP is Nothing, which compares as "".
                        ' Since sMsg is never empty, the first automatic number is 1. After that,
                        ' a change in either the summary or the line number starts the next
                        ' number.
                        If sMsgTMP <> sMsg Or sFlagTMP <> sFlag Then
                            iVoucher = iVoucher + 1
                            sMsgTMP = sMsg
                            sFlagTMP = sFlag
                        End If
                    End If
                    ' The line starts with the document number, date and summary. The summary is
                    ' written without the encoding conversion.
                    sRow = iVoucher
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iDate) '日期
                    sRow = sRow & vbTab & Left(sMsg, 255) '摘要
                    ' The line number written here is the grouping value, with DBNull already
                    ' mapped to "".
                    sRow = sRow & vbTab & clsComm.xFormat(sFlag, clsComm.iDataFormat.iString, , 255) '行号
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iString, , 255) '操作员
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255)
                    End If
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(6), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(7), clsComm.iDataFormat.iDouble, 0, 8)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(8), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(9), clsComm.iDataFormat.iDouble, 0, 4)
                    If clsComm.mEncoding = "" Then
                        ' The batch number column is capped at 50 characters after any conversion.
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(10), clsComm.iDataFormat.iString, , 50) '产品批号
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(10), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 50) '产品批号
                    End If
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(11), clsComm.iDataFormat.iDouble, 0, 6)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(12), clsComm.iDataFormat.iDouble, 0, 2)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(13), clsComm.iDataFormat.iBit)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(14), clsComm.iDataFormat.iDouble, 0, 8)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(15), clsComm.iDataFormat.iDouble, 0, 2)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(16), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(17), clsComm.iDataFormat.iString, , 255)
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(18), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(18), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255)
                    End If

                ' A sale row uses the same column layout and numbering rules as a purchase row.
                ' The only difference is the default summary, 销售.
                Case eExportFileType.iExportIC_Sale
                    sMsg = clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString)
                    If sMsg = "" Then sMsg = "销售"

                    If IsDBNull(Rec.Current.item(3)) = True OrElse IsNothing(Rec.Current.item(3)) = True Then
                        sFlag = ""
                    Else
                        sFlag = Rec.Current.item(3)
                    End If
                    If clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString) <> "" Then
                        iVoucher = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iInteger, 0)
                    Else
                        ' Automatic numbering follows the same comparison against the previous
                        ' summary and line number as in the purchase case.
                        If sMsgTMP <> sMsg Or sFlagTMP <> sFlag Then
                            iVoucher = iVoucher + 1
                            sMsgTMP = sMsg
                            sFlagTMP = sFlag
                        End If
                    End If
                    sRow = iVoucher
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iDate) '日期
                    sRow = sRow & vbTab & Left(sMsg, 255) '摘要
                    sRow = sRow & vbTab & clsComm.xFormat(sFlag, clsComm.iDataFormat.iString, , 255) '行号
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iString, , 255) '操作员
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255)
                    End If
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(6), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(7), clsComm.iDataFormat.iDouble, 0, 8)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(8), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(9), clsComm.iDataFormat.iDouble, 0, 4)
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(10), clsComm.iDataFormat.iString, , 50) '批号
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(10), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 50) '批号
                    End If
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(11), clsComm.iDataFormat.iDouble, 0, 6) '销货单价
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(12), clsComm.iDataFormat.iDouble, 0, 2) '销货金额
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(13), clsComm.iDataFormat.iBit) '是否费用
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(14), clsComm.iDataFormat.iDouble, 0, 8)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(15), clsComm.iDataFormat.iDouble, 0, 2)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(16), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(17), clsComm.iDataFormat.iString, , 255)
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(18), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(18), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255)
                    End If
                ' A wage row has seven columns. Only columns 2 and 3 are optionally converted.
                Case eExportFileType.iExportWage
                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iInteger, 0)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255) '月份
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString, , 255) '员工编码
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255) '员工编码
                    End If

                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iString, , 255) '员工姓名
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255) '员工姓名
                    End If

                    ' Column 4 is written in the bit format and defaults to 0.
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iBit, 0) '是否结转
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(6), clsComm.iDataFormat.iDouble, 0, 2) '实发工资
                ' A fixed-asset category row has the same layout as the second inventory category
                ' type: code, converted name, parent code, sequence and leaf flag.
                Case eExportFileType.iExportFA_Cate
                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255) '代码
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255) '名称
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255) '名称
                    End If

                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString, , 255) '代码
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iInteger) '序号
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iBit) '是否末级
                ' A fixed-asset card row has thirteen columns. Columns 3 to 5 are optionally
                ' converted, with column 5 capped at 50 characters.
                Case eExportFileType.iExportFA_Card
                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255) '代码
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString, , 255)
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255)
                    End If
                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iString, , 255)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 255)
                    End If

                    If clsComm.mEncoding = "" Then
                        sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iString, , 50)
                    Else
                        sRow = sRow & vbTab & _
                            clsComm.xFormat(System.Text.Encoding.GetEncoding("gb2312").GetString(System.Text.Encoding.GetEncoding(clsComm.mEncoding).GetBytes(clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iString))), _
                                        clsComm.iDataFormat.iString, , 50)
                    End If
                    ' Column 6 is the only numeric column here that passes 1 instead of 0 as the
                    ' third xFormat argument.
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(6), clsComm.iDataFormat.iDouble, 1, 4)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(7), clsComm.iDataFormat.iDate)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(8), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(9), clsComm.iDataFormat.iInteger)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(10), clsComm.iDataFormat.iDouble, 0, 2)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(11), clsComm.iDataFormat.iDouble, 0, 2)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(12), clsComm.iDataFormat.iDouble, 0, 8)
                ' A depreciation row has eight columns, none of which go through the encoding
                ' conversion.
                Case eExportFileType.iExportFA_Depreciation
                    sRow = clsComm.xFormat(Rec.Current.item(0), clsComm.iDataFormat.iString, , 255) '代码
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(1), clsComm.iDataFormat.iDate, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(2), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(3), clsComm.iDataFormat.iDouble, 0, 2)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(4), clsComm.iDataFormat.iDouble, 0, 8)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(5), clsComm.iDataFormat.iDouble, 0, 2)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(6), clsComm.iDataFormat.iString, , 255)
                    sRow = sRow & vbTab & clsComm.xFormat(Rec.Current.item(7), clsComm.iDataFormat.iString, , 255)

            End Select
            ' Only non-empty lines are emitted. In file mode the line is written to the open
            ' stream, and in class mode it is passed to OnExport6 together with the file type.
            If sRow <> "" Then
                Select Case m_ExportType
                    Case eExportType.iExportType_File
                        m_ExportStream.WriteLine(sRow)
                    Case eExportType.iExportType_Class
                        sExportMsg = m_ExportClass.OnExport6(ExportFileType, sRow)
                End Select

            End If

            ' The counter goes up for every row read, whether or not a line was emitted. Its value
            ' is also what the caller sees after a cancel or an error.
            iRecord = iRecord + 1
            ' Cancellation is checked after the row has been written, so a cancelled export keeps
            ' every line up to and including the current row.
            If objAvi.Stoped Then
                Return "用户中断导出!"
            End If

            ' Progress is updated once every iModeNum rows. iModeNum must not be zero, because Mod
            ' by zero raises an error that the handler returns as the result string.
            If iRecord Mod iModeNum = 0 Then
                iProgress = iProgress + iModeNum
                If bEof = False Then
                    ' When the rows since the last rescale pass the bar maximum, the bar is
                    ' rescaled. For example, with a starting iRecord of 5000 and iModeNum of 100,
                    ' the 5100th row pushes iProgress to 5100. iModeNum then becomes 1100, the
                    ' maximum becomes 11000 and the bar restarts at 0. The next update comes at
                    ' row 5500.
                    If iProgress > iProgressStep Then
                        iModeNum = iModeNum + 1000
                        iProgressStep = iModeNum * 10
                        iProgress = 0

                        bFirstEvent = True
                        objAvi.SetProgressValue(iProgressStep, iProgress)
                    Else
                        ' Before the first rescale the bar shows the raw row count against the
                        ' caller's estimate. After it, the bar shows the rows counted since the
                        ' last rescale against the new maximum.
                        If bFirstEvent Then
                            objAvi.SetProgressValue(iProgressStep, iProgress)
                        Else
                            objAvi.SetProgressValue(iProgressStep, iRecord)
                        End If
                    End If
                End If
                ' The tip text shows the running row count, refreshed at the same interval as the
                ' bar.
                objAvi.SetTipText(m_ClsForm.sExportCaption & vbCrLf & "正在导出" & m_ExportCaption & "(" & iRecord & ")...")
            End If
        End While
        ' The final count is shown once more after the loop, because the last rows may not have
        ' reached a multiple of iModeNum.
        objAvi.SetTipText(m_ClsForm.sExportCaption & vbCrLf & "正在导出" & m_ExportCaption & "(" & iRecord & ")...")
        ' The bar is set to full on completion, regardless of where the last step left it.
        objAvi.SetProgressValue(iProgressStep, iProgressStep)
        ' This returns the "" set at the start, which means success.
        Return OnExport
L10:
        ' The error text becomes the result. Nothing written before the error is rolled back, and
        ' iRecord holds the number of rows read up to that point.
        Return Err.Description
    End Function
#End Region

End Class
