' Exports one query result to a file as part of clsExportTran, returning True on success and
' logging the outcome beside sPath. xExport_ToFile calls OnExportBeg, opens the source with
' OnOpenRecordset, passes the rows to OnExport and closes with OnExportEnd. The source is an XML
' file read into a DataSet when sSQL names an existing file, and otherwise a data reader wrapped
' in ExportRecorder. OnExportOK depends on m_ExportPath, which xExport_ToFile sets, so it must run
' after an export. Option Strict Off lets Rec be late-bound as either kind of source.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Checksums

Imports SysProg

Partial Public Class clsExportTran

    '''' 参数 iProjectCount: 采集的工程数; 只有在为 >1 或 -1 的时候 才进行 sProjSplitKey 拆分符的判断; 为1则不拆分数据
    '''' 参数 sProjSplitKey: 存放结构为： 字段名1|字段名2|... 多个字段名之间使用竖线（英文状态竖在 “L” 与 回车键之间,而不是回车键上面那个）隔开;
    '''' 格式结构要求：
    '''' 1、最好是两个字段,第一个字段为 菜单工程、第二个字段为 项目工程,
    '''' 2、但也可以放入任意字段,不过当其中有一个字段的值不同时,即会影响到拆分源数据
    '''' 3、注意,如果不想拆分数据的话，或与采集工程的设置分开,请将此值置空,或者勿输入 iProjectCount 值,
    Public Function xExport_ToFile(ByVal sPath As String, _
                         ByVal iExportFileType As eExportFileType, _
                         ByVal vP8Client As P8Client, _
                         ByVal sSQL As String, _
                         ByVal objAvi As [IProgress], _
                         Optional ByVal bAppend As Boolean = False, _
                         Optional ByVal iProjectCount As Long = 1, _
                         Optional ByVal sProjSplitKey As String = "") As Boolean
        ' Any runtime error jumps to LErr, which saves Err.Description and falls through into
        ' LErr1, so both error paths return False, log the message and still call OnExportEnd.
        On Error GoTo LErr

        Dim iCount As Integer
        Dim Rec As Object = Nothing
        Dim sResult As String

        ' Stays True unless execution reaches one of the error labels.
        xExport_ToFile = True
        If mSupportPgr Then
            m_ExportClass.mExportPgr = objAvi
        End If

        ' A blank query skips OnExportBeg and OnExportEnd and leaves the whole job to
        ' xExportZeroFile.
        If Trim(sSQL) = "" Then
            xExport_ToFile = xExportZeroFile(sPath, iExportFileType, objAvi)
            Exit Function
        End If

        ' Kept in a field so OnExportOK can later find MainDefine.txt in the same folder.
        m_ExportPath = sPath

        sResult = OnExportBeg(iExportFileType, bAppend)
        If sResult <> "" Then GoTo LErr1

        objAvi.SetTipText(m_ClsForm.sExportCaption & vbNewLine & "正在搜索" & m_ExportCaption & "...")
        OnOutputDebugInfo(sSQL)
        sResult = OnOpenRecordset(sSQL, vP8Client, Rec)
        If sResult <> "" Then GoTo LErr1

        iCount = 0
        Dim iStep As Long
        ' A DataSet knows its row count in advance, so the progress range can be exact.
        If Rec.GetType Is GetType(DataSet) Then
            If Not (IsNothing(Rec) OrElse Rec.Tables.Count = 0 OrElse Rec.Tables(0).Rows.Count = 0) Then
                iCount = Rec.Tables(0).Rows.Count
                ' The step sets how often progress is reported: 50 rows give a step of 1, 5000
                ' rows give 100, and 20000 rows give 1000.
                If iCount = -1 Then iStep = 1000 Else If iCount < 100 Then iStep = 1 Else If iCount < 10000 Then iStep = 100 Else iStep = 1000
                objAvi.SetTipText(m_ClsForm.sExportCaption & vbNewLine & "正在导出" & m_ExportCaption & "(" & iCount & ")...")
                objAvi.SetProgressValue(iCount, 0)
                sResult = OnExport(iExportFileType, New ExportRecorder(Rec.Tables(0).Rows.GetEnumerator, ExportRecorder.RecType.iDataRowReader), iProjectCount, objAvi, iStep, sProjSplitKey, iCount)
                If sResult <> "" Then GoTo LErr1
            End If
        Else
            ' A reader cannot report its row count in advance, so a fixed range of 10000 with a
            ' step of 1000 is used.
            If Not (Rec Is Nothing OrElse Not Rec.HasRows) Then
                iCount = 10000
                iStep = 1000
                objAvi.SetTipText(m_ClsForm.sExportCaption & vbNewLine & "正在导出" & m_ExportCaption & "...")
                objAvi.SetProgressValue(iCount, 0)

                sResult = OnExport(iExportFileType, Rec, iProjectCount, objAvi, iStep, sProjSplitKey, iCount)
                If sResult <> "" Then GoTo LErr1
            End If
        End If

        sResult = OnExportEnd()
        If sResult <> "" Then GoTo LErr1

        ' Only class-type exports of GL vouchers run OnCalcData6, after the file has been closed.
        ' On failure the caption is replaced so that the log names the calculation step.
        If m_ExportType = eExportType.iExportType_Class And iExportFileType = eExportFileType.iExportGLVoucher Then '爲成本 增加的計算數據，卻著該 數據沒有版本更新號
            sResult = m_ExportClass.OnCalcData6(objAvi)
            If sResult <> "" Then
                m_ExportCaption = "过程(计算数据)中"
                GoTo LErr1
            End If
        End If

        ' For reader exports iCount still holds the fixed progress range of 10000, not the number
        ' of rows.
        clsFile.xWriteLogs(sPath, "导出" + m_ExportCaption + "记录数: " + CStr(iCount), True)

        DisposeRec(Rec)
        Exit Function
LErr:
        xExport_ToFile = False
        sResult = Err.Description
        DisposeRec(Rec)
LErr1:
        xExport_ToFile = False
        DisposeRec(Rec)
        clsFile.xWriteLogs(sPath, "导出" + m_ExportCaption + "出错: " + sResult, True)
        OnExportEnd()
    End Function
    ''' <summary>
    ''' A DataSet needs no closing. For a reader, the underlying reader is closed through Current
    ''' unless it is already closed, and any error raised here is ignored.
    ''' </summary>
    Private Sub DisposeRec(ByVal rec As Object)
        On Error GoTo LErr
        If rec.GetType Is GetType(DataSet) Then Exit Sub
        If rec Is Nothing Then Exit Sub
        If rec.Current.IsClosed Then Exit Sub

        rec.Current.Close()
        rec = Nothing
        Exit Sub
LErr:
    End Sub
    ''' <summary>
    ''' Returns 0 when sSQL is a file path or when any error occurs. Everything from the first ORDER
    ''' BY onward (case-insensitive) is cut off, so "select a from t order by a" becomes "select
    ''' count(*) from (select a from t )", run on a new client that shares the caller's connection
    ''' string.
    ''' </summary>
    Private Function GetReaderRecordCount(ByVal sSQL As String, ByVal vP8Client As P8Client) As Integer
        On Error GoTo LErr

        Dim vDBClient As P8Client
        Dim iCount As Integer = 0
        Dim sCmd As String
        Dim iPos As Integer

        If IO.File.Exists(sSQL) Then Exit Function

        sCmd = "order by".ToUpper
        iPos = sSQL.ToUpper.IndexOf(sCmd)
        If iPos > -1 Then
            sSQL = sSQL.Substring(0, iPos)
        End If

        vDBClient = New P8Client(vP8Client.CurDataBaseType)
        vDBClient.ConnectionString = vP8Client.ConnectionString
        vDBClient.CommandText = "select count(*) from (" & sSQL & ")"
        GetReaderRecordCount = vDBClient.GetValue

        Exit Function
LErr:
    End Function
    ''' <summary>
    ''' Appends " 至 " and the current time to the stored start time and writes it as 采集时间 under 版本
    ''' in MainDefine.txt, between two DoExchange calls. It then clears the shared value. Class
    ''' exports return the result of OnExportOK6.
    ''' </summary>
    Public Function OnExportOK() As String
        Dim sFile As String

        OnExportOK = ""

        Dim sCollectTime As String = ModPub.m_ExportVersion.sCollectTime
        sCollectTime = sCollectTime & "  至  " & Format(Now, "G")
        ModPub.m_ExportVersion.sCollectTime = sCollectTime
        sFile = m_ExportPath & "\MainDefine.txt"

        Call clsComm.DoExchange(sFile)
        DBExpand.xWriteProFile(sFile, "版本", "采集时间", sCollectTime)
        ModPub.m_ExportVersion.sCollectTime = ""
        Call clsComm.DoExchange(sFile)

        If m_ExportType = eExportType.iExportType_Class Then
            OnExportOK = m_ExportClass.OnExportOK6
        Else
            OnExportOK = ""
        End If
    End Function
    ''' <summary>
    ''' Returns an empty string on success and the error text on failure; the opened source is
    ''' handed back through the ByRef Rec.
    ''' </summary>
    Private Function OnOpenRecordset(ByVal sSQL As String, ByVal vP8Client As P8Client, ByRef Rec As Object) As String
        On Error GoTo LErr
        OnOpenRecordset = ""

        Dim ds As New DataSet
        If IO.File.Exists(sSQL) Then
            ds.ReadXml(sSQL)
            Rec = ds
        Else
            vP8Client.CommandText = sSQL
            Rec = New ExportRecorder(vP8Client.GetDataReader, ExportRecorder.RecType.iDbDataReader)
        End If
        Exit Function
LErr:
        OnOpenRecordset = Err.Description
    End Function
    ''' <summary>
    ''' Writes only when the application runs from that exact folder. It appends the caption, the
    ''' text and a blank line, and ignores any error.
    ''' </summary>
    Private Sub OnOutputDebugInfo(ByVal sText As String)
        On Error Resume Next
        If UCase(clsFile.AppPath()) <> UCase("D:\P8GETDATA\App\") Then Exit Sub
        Dim fs As New IO.StreamWriter("D:\P8GETDATA\DebugInfo.log", True, Encoding.Default)
        fs.WriteLine("[" & m_ExportCaption & "]")
        fs.WriteLine(sText)
        fs.WriteLine("")
        fs.Flush()
        fs.Close()
        fs.Dispose()
    End Sub
End Class
