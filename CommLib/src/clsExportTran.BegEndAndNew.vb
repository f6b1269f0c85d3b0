' Writes export data either to text files under an export path or to a pluggable export object,
' chosen once in the constructor. OnExportBeg picks the target name and caption for an export type
' and opens it, the public xExport methods write their data, and OnExportEnd closes it, so Beg
' must run before End for each export. The OnGetProject helpers turn a record's project columns,
' or one delimited field, into a fixed run of tab-prefixed slots. Shared state such as
' m_ExportStream, m_ExportFileName and m_ExportCaption is set by Beg and read by the writers and
' by End.
Option Strict Off
Option Explicit On
Imports SysProg
Partial Public Class clsExportTran
	
    Private m_clsComm As New clsComm
	''' <summary>
	''' Name of the field that InitExportTran looks for by reflection on the export object; when
	''' found, the progress reporter is handed to that field.
	''' </summary>
	Private mStrExpPgr As String = "mExportPgr"
	
	''' <summary>
	''' Splits the formatted field on sSplitKey and counts only the non-empty pieces, capped at
	''' m_iMaxProjects. For example, "a||b" split on "|" gives three pieces, two of them non-empty,
	''' so the result is 2.
	''' </summary>
	Private Function OnGetProjectCount(ByVal Field As Object, ByVal sSplitKey As String) As Integer
		Dim newnum As Object
		Dim itemnum2 As Long = 0
		newnum = Split(CStr(clsComm.xFormat(Field, clsComm.iDataFormat.iString,  , 0)), sSplitKey)
		Dim i As Long
		For i = 0 To UBound(newnum)
			If clsComm.xFormat(newnum(i), clsComm.iDataFormat.iString, "", 255) <> "" Then
				itemnum2 = itemnum2 + 1
			End If
		Next i

        If itemnum2 > m_iMaxProjects Then itemnum2 = m_iMaxProjects
        OnGetProjectCount = CInt(itemnum2)
	End Function
	
	
	'-分析导出核算类型
	Private Function OnGetProject(ByRef iNext As Integer, ByVal iCount As Integer, ByVal Rec As Object, Optional ByVal sSplitKey As String = "") As String
		Dim iCol As Integer
		Dim itemnum As Integer
		Dim newnum As Object = Nothing
		Dim UBound_newnum As Integer
        Dim sItemText As String
		OnGetProject = ""
		itemnum = 0
        If sSplitKey = "" Then
            For iCol = iNext To iNext + iCount - 1
                ' A column past the end of the record still fills a slot with an empty value. An
                ' empty value inside the record is skipped and does not use up a slot.
                If iCol > Rec.Current.FieldCount - 1 Then
                    OnGetProject = OnGetProject & vbTab
                    itemnum = itemnum + 1
                Else
                    sItemText = CStr(clsComm.xFormat(Rec.Current.Item(iCol), clsComm.iDataFormat.iString, "", 255))
                    If sItemText <> "" Then
                        OnGetProject = OnGetProject & vbTab & sItemText
                        itemnum = itemnum + 1
                    End If
                End If
                If itemnum = m_iMaxProjects Then GoTo L1
            Next iCol
L1:
            ' Pads with empty slots so the total reaches six. For example, with itemnum = 2 the
            ' loop runs from 2 to 5 and adds four tabs.
            If itemnum < m_iMaxProjects Then
                For iCol = itemnum To 5
                    OnGetProject = OnGetProject & vbTab
                Next 
            End If
            ' iNext is ByRef. It is left on the last column consumed, not one past it; the
            ' split-key branch does not move it at all.
            iNext = iNext + iCount - 1
        Else
            If clsComm.xFormat(Rec.Current().Item(iNext), clsComm.iDataFormat.iString) = "" Then
                UBound_newnum = 0
            Else
                newnum = Split(CStr(clsComm.xFormat(Rec.Current().Item(iNext), clsComm.iDataFormat.iString)), sSplitKey)
                UBound_newnum = UBound(newnum) + 1
            End If
            ' The split-key branch always emits exactly m_iMaxProjects slots: pieces beyond the
            ' cap are dropped and missing ones become empty slots.
            If UBound_newnum > m_iMaxProjects Then UBound_newnum = m_iMaxProjects
            For iCol = 1 To m_iMaxProjects  '最多只有6个取值
                If iCol > UBound_newnum Then
                    OnGetProject = OnGetProject & vbTab
                Else
                    OnGetProject = OnGetProject & vbTab & clsComm.xFormat(newnum(iCol - 1), clsComm.iDataFormat.iString, "", 255)
                End If
            Next 
		End If
	End Function
	
	''' <summary>
	''' Same slot-building rules as OnGetProject, but values come from dict under keys
	''' "row{iRow}col{n}", where n is the zero-based column index plus one.
	''' </summary>
	Private Function OnGetProject2(ByRef iNext As Integer, ByVal iCount As Integer, ByVal dict As Object, ByVal iRow As Long, Optional ByVal sSplitKey As String = "") As String
		Dim iCol As Integer
		Dim itemnum As Integer
		Dim newnum As Object = Nothing
		Dim UBound_newnum As Integer
        Dim sResult As String
		OnGetProject2 = ""
		itemnum = 0
		If sSplitKey = "" Then
			For iCol = iNext To iNext + iCount - 1
				' Any column index above 13 + 2*iCount - 1 counts as missing and fills an empty
				' slot. For example, with iCount = 3 the limit is 18.
				If iCol > 13 + iCount + iCount - 1 Then
					OnGetProject2 = OnGetProject2 & vbTab
					itemnum = itemnum + 1
				Else
                    sResult = CStr(clsComm.xFormat(dict("row" & iRow & "col" & (iCol + 1)), clsComm.iDataFormat.iString, "", 255))
					If sResult <> "" Then
						OnGetProject2 = OnGetProject2 & vbTab & sResult
						itemnum = itemnum + 1
					End If
				End If
				If itemnum = m_iMaxProjects Then GoTo L1
			Next iCol
L1: 
            If itemnum < m_iMaxProjects Then
                For iCol = itemnum To 5
                    OnGetProject2 = OnGetProject2 & vbTab
                Next 
            End If
			' As in OnGetProject, iNext ends on the last column read.
			iNext = iNext + iCount - 1
		Else
			If clsComm.xFormat(dict("row" & iRow & "col" & (iNext + 1)), clsComm.iDataFormat.iString) = "" Then
				UBound_newnum = 0
			Else
				newnum = Split(CStr(clsComm.xFormat(dict("row" & iRow & "col" & (iNext + 1)), clsComm.iDataFormat.iString)), sSplitKey)
				UBound_newnum = UBound(newnum) + 1
			End If
			If UBound_newnum > m_iMaxProjects Then UBound_newnum = m_iMaxProjects
            For iCol = 1 To m_iMaxProjects  '最多只有6个取值
				If iCol > UBound_newnum Then
					OnGetProject2 = OnGetProject2 & vbTab
				Else
					OnGetProject2 = OnGetProject2 & vbTab & clsComm.xFormat(newnum(iCol - 1), clsComm.iDataFormat.iString, "", 255)
				End If
			Next 
		End If
	End Function
	
	''' <summary>
	''' Returns "" on success or an error description. It first picks the file name and caption for
	''' the export type; an unlisted type keeps the previous name and caption.
	''' </summary>
	Private Function OnExportBeg(ByVal iExportFileType As eExportFileType, Optional ByVal bAppend As Boolean = False) As String
		On Error GoTo L4
        OnExportBeg = ""
		Select Case iExportFileType
			Case eExportFileType.iExportPeriod
				m_ExportFileName = "Period.txt"
				m_ExportCaption = "会计期间"
			Case eExportFileType.iExportProjectType
                m_ExportFileName = "ProjectType.txt"
                m_ExportCaption = "项目类别"
			Case eExportFileType.iExportProject
                m_ExportFileName = "Project.txt"
                m_ExportCaption = "核算项目"
			Case eExportFileType.iExportAccount, eExportFileType.iExportAccount2
                m_ExportFileName = "Account.txt"
                m_ExportCaption = "会计科目"

                '-余额
            Case eExportFileType.iExportGLBal
                m_ExportFileName = "Balance.txt"
                m_ExportCaption = "科目余额"

                '-凭证单据
            Case eExportFileType.iExportGLVoucher
                m_ExportFileName = "Voucher.txt"
                m_ExportCaption = "会计凭证"

                '-存货模块
            Case eExportFileType.iExportICCate, eExportFileType.iExportICCate2
                m_ExportFileName = "ItemCate.txt"
                m_ExportCaption = "存货类别"
			Case eExportFileType.iExportICType
                m_ExportFileName = "ItemType.txt"
                m_ExportCaption = "存货性质"
			Case eExportFileType.iExportICBussType
                m_ExportFileName = "ICType.txt"
                m_ExportCaption = "业务类型"
			Case eExportFileType.iExportICStock
                m_ExportFileName = "Stock.txt"
                m_ExportCaption = "仓库"
			Case eExportFileType.iExportICBal
                m_ExportFileName = "ICBal.txt"
                m_ExportCaption = "存货总帐"
			Case eExportFileType.iExportICItem
                m_ExportFileName = "Item.txt"
                m_ExportCaption = "存货"
			Case eExportFileType.iExportICList
                m_ExportFileName = "ICList.txt"
                m_ExportCaption = "存货单据"
			Case eExportFileType.iExportIC_Buy
                m_ExportFileName = "IC_Buy.txt"
                m_ExportCaption = "采购发票"
			Case eExportFileType.iExportIC_Sale
                m_ExportFileName = "IC_Sale.txt"
                m_ExportCaption = "销售发票"


            Case eExportFileType.iExportWage
                m_ExportFileName = "Wage.txt"
                m_ExportCaption = "工资数据"
			Case eExportFileType.iExportFA_Cate
                m_ExportFileName = "FA_Cate.txt"
                m_ExportCaption = "固定资产类别"
			Case eExportFileType.iExportFA_ChangeType
                m_ExportFileName = "FA_ChangeType.txt"
                m_ExportCaption = "固定资产变动方式"
			Case eExportFileType.iExportFA_State
                m_ExportFileName = "FA_State.txt"
                m_ExportCaption = "固定资产状态"
			Case eExportFileType.iExportFA_Card
                m_ExportFileName = "FA_Card.txt"
                m_ExportCaption = "固定资产卡片"
			Case eExportFileType.iExportFA_Change
                m_ExportFileName = "FA_Change.txt"
                m_ExportCaption = "固定资产变动单"
			Case eExportFileType.iExportFA_Depreciation
                m_ExportFileName = "FA_Depreciation.txt"
                m_ExportCaption = "固定资产折旧明细"
		End Select
		If m_ExportType = eExportType.iExportType_File Then
			m_ExportFileName = m_ExportPath & "\" & m_ExportFileName
			' When appending, clsComm.DoExchange is called on the existing file before it is
			' reopened. OnExportEnd calls the same helper after closing.
			If bAppend = True Then clsComm.DoExchange(m_ExportFileName)
            ' bAppend chooses between appending and overwriting. The writer uses the system's
            ' default ANSI encoding.
            m_ExportStream = New IO.StreamWriter(m_ExportFileName, bAppend, System.Text.Encoding.Default)
		Else
			' In class mode no file is written, so any stream left open is closed and the file
			' name is cleared before the work is passed to OnExportBeg6. Its return value becomes
			' this method's result.
			If Not IsNothing(m_ExportStream) Then
				m_ExportStream.Flush()
				m_ExportStream.Close()
			End If
			m_ExportFileName = ""
			OnExportBeg = m_ExportClass.OnExportBeg6(iExportFileType, bAppend)
        End If
        Exit Function
L4:
        OnExportBeg = Err.Description
    End Function
	
	'----------------------------------------------------
	'-业务逻辑:无
	Private Function OnExportEnd() As String
		On Error GoTo L0


		OnExportEnd = ""
		If m_ExportType = eExportType.iExportType_File Then
			If Not IsNothing(m_ExportStream) Then
				m_ExportStream.Flush()
				m_ExportStream.Close()
				m_ExportStream = Nothing
			End If
			If m_ExportFileName <> "" Then clsComm.DoExchange(m_ExportFileName)
		Else
            ' In class mode the result of the export object's OnExportEnd6 is returned as the
            ' error text.
            OnExportEnd = m_ExportClass.OnExportEnd6

        End If
        If Not IsNothing(m_ExportStream) Then
            m_ExportStream.Flush()
            m_ExportStream.Close()
            m_ExportStream = Nothing
        End If
        m_ExportFileName = ""
        Exit Function
L0:
        OnExportEnd = Err.Description
    End Function
	
	''' <summary>
	''' Builds a period table for CurYear, writes it with its schema to a temporary XML file, and
	''' passes that file to xExport_ToFile as a single non-appended Period export. Any error jumps
	''' to the end and returns False.
	''' </summary>
	Public Function xExportPeriod(ByVal sPath As String, ByVal lPeriodMode As clsComm.ePeriodType, ByVal lPeriodCount As Integer, ByVal lDays As Integer, ByVal CurYear As Integer, ByVal pgr As IProgress, ByVal m_P8Client As P8Client) As Boolean
        Dim dBeg As Date
		Dim dEnd As Date
		On Error GoTo L0
		Dim file As String
		xExportPeriod = False
		Dim ds As New DataSet
		Dim dt As New DataTable("Period")
		Dim dc As DataColumn
		Dim dr As DataRow
		
		dc = New DataColumn("fPeriod")
		dt.Columns.Add(dc)
		dc = New DataColumn("fBegDate")
		dt.Columns.Add(dc)
		dc = New DataColumn("fEndDate")
		dt.Columns.Add(dc)
		
		Dim i As Integer
		For i = 1 To lPeriodCount
			If lPeriodMode = clsComm.ePeriodType.iPeriodMonth Then
				dBeg = clsComm.xOnGetBegDate(CurYear, i)
				dEnd = clsComm.xOnGetEndDate(CurYear, i)
			ElseIf lPeriodMode = clsComm.ePeriodType.iPeriodDay Then 
				If i = 1 Then
					dBeg = clsComm.xFormat(DateSerial(CurYear, i, 1), clsComm.iDataFormat.iDate)
				Else
					dBeg = dEnd.AddDays(1)
				End If
				If i = lPeriodCount Then
					dEnd = clsComm.xFormat(DateSerial(CurYear, 12, 31), clsComm.iDataFormat.iDate)
				Else
					dEnd = dBeg.AddDays(lDays - 1)
				End If
			ElseIf lPeriodMode = clsComm.ePeriodType.iPeriodAcct Then 
				dBeg = clsComm.xOnGetBegDate(CurYear, i, lDays)
				dEnd = clsComm.xOnGetEndDate(CurYear, i, lDays)
			End If

            
			dr = dt.NewRow()
			dr("fPeriod") = i
			dr("fBegDate") = dBeg
			dr("fEndDate") = dEnd
			dt.Rows.Add(dr)
		Next 
		ds.Tables.Add(dt)
		file = System.IO.Path.GetTempFileName
		ds.WriteXml(file, XmlWriteMode.WriteSchema)
		xExportPeriod = xExport_ToFile(sPath, eExportFileType.iExportPeriod, m_P8Client, file, pgr, False, 1, "")
		' The temporary XML file is only needed while xExport_ToFile reads it.
		Call System.IO.File.Delete(file)
		Exit Function
L0:
	End Function
	
	'-导出零文件
	Public Function xExportZeroFile(ByVal sPath As String, ByVal iExportFileType As eExportFileType, ByVal objAvi As IProgress) As Boolean
		On Error GoTo L0


		Dim sResult As String
        Dim bResult As Boolean = False
        m_ExportPath = sPath

        sResult = OnExportBeg(iExportFileType, False)
        If sResult <> "" Then GoTo L1
        objAvi.SetTipText(m_ClsForm.sExportCaption & vbCrLf & "正在导出" & m_ExportCaption & "...")
        objAvi.SetProgressValue(1, 0)
        objAvi.SetProgressValue(10)
        sResult = OnExportEnd()
        If sResult <> "" Then GoTo L1
        Call clsFile.xWriteLogs(sPath, "导出" & m_ExportCaption & "记录数: " & 0, True)
        xExportZeroFile = True
        Exit Function
L0:
        sResult = Err.Description
L1:
        Call clsFile.xWriteLogs(sPath, "导出" & m_ExportCaption & "出错: " & sResult, True)
        ' Closes the target on the error path, so a failed export does not leave the stream open.
        Call OnExportEnd()
        xExportZeroFile = bResult
    End Function
	
    ''' <summary>
    ''' Always uses file mode, with the system temp folder as the default export path.
    ''' </summary>
    Public Sub New(ByVal v_ClsForm As Object)
        MyBase.New()
        m_ClsForm = v_ClsForm
        m_ExportPath = System.IO.Path.GetTempPath
        m_ExportType = eExportType.iExportType_File
        m_ExportClass = Nothing
        mSupportPgr = False
    End Sub

    ''' <summary>
    ''' Uses class mode only when an export object is supplied; a Nothing object falls back to file
    ''' mode.
    ''' </summary>
    Public Sub New(ByVal v_ClsForm As Object, ByVal v_ExportClass As Object)
        MyBase.New()
        m_ClsForm = v_ClsForm
        m_ExportPath = System.IO.Path.GetTempPath
        If IsNothing(v_ExportClass) Then
            m_ExportType = eExportType.iExportType_File
            m_ExportClass = Nothing
            mSupportPgr = False
        Else
            m_ExportType = eExportType.iExportType_Class
            m_ExportClass = v_ExportClass
            Call InitExportTran()
        End If
    End Sub

	''' <summary>
	''' Progress support is turned on only when the export object has a field named by mStrExpPgr.
	''' That field is then given the form's TranPgr, through a late-bound call that Option Strict
	''' Off allows.
	''' </summary>
	Private Sub InitExportTran()
		mSupportPgr = False
		If m_ExportClass Is Nothing Then Exit Sub
		If m_ExportClass.GetType.GetField(mStrExpPgr) Is Nothing Then
			Exit Sub
		End If
		m_ExportClass.mExportPgr = m_ClsForm.TranPgr
		mSupportPgr = True
	End Sub
	
    ''' <summary>
    ''' Exports rows held in dict through OnExport2. A Nothing dict goes to xExportZeroFile, so the
    ''' target is still created. Returns True only when every step returns "".
    ''' </summary>
    Public Function xExport_ToFile2(ByVal sPath As String, ByVal iExportFileType As eExportFileType, ByVal vP8Client As P8Client, ByVal dict As Object, ByVal objAvi As IProgress, Optional ByVal bAppend As Boolean = False, Optional ByVal iProjectCount As Long = 1, Optional ByVal sProjSplitKey As String = "") As Boolean
        On Error GoTo L0
		Dim sResult As String
        Dim iCount As Integer
		Dim iDivide As Long
        Dim bResult As Boolean = True
        ' When progress is supported, the export object gets this call's progress reporter,
        ' replacing the one set in InitExportTran.
        If (mSupportPgr) Then
            m_ExportClass.mExportPgr = objAvi
        End If
        If dict Is Nothing Then
            ' 没用记录时，交给"xExportZeroFile"处理 
            Return xExportZeroFile(sPath, iExportFileType, objAvi)
        End If
        m_ExportPath = sPath
        sResult = OnExportBeg(iExportFileType, bAppend)
        If sResult <> "" Then GoTo L1
        objAvi.SetTipText(m_ClsForm.sExportCaption & vbCrLf & "正在搜索" & m_ExportCaption & "...")
        If sResult <> "" Then GoTo L1
        iCount = 0
        If Not dict Is Nothing Then
            ' The progress range is fixed at 10000 with a divisor of 1000 and does not depend on
            ' the real row count. iCount is passed to OnExport2, and the log line uses whatever
            ' value it holds afterwards.
            iCount = 10000
            iDivide = 1000
            objAvi.SetTipText(m_ClsForm.sExportCaption & vbCrLf & "正在导出" & m_ExportCaption & "...")
            objAvi.SetProgressValue(iCount, 0)
            sResult = OnExport2(iExportFileType, dict, iProjectCount, objAvi, iDivide, sProjSplitKey, iCount)
            If sResult <> "" Then GoTo L1
        End If
        sResult = OnExportEnd()
        If sResult <> "" Then GoTo L1
        '-通知计算数据
        If m_ExportType = eExportType.iExportType_Class And iExportFileType = eExportFileType.iExportGLVoucher Then
            sResult = m_ExportClass.OnCalcData6(objAvi)
            If sResult <> "" Then
                m_ExportCaption = "过程(计算数据)中"
                GoTo L1
            End If
        End If
        Call clsFile.xWriteLogs(sPath, "导出" & m_ExportCaption & "记录数: " & iCount, True)
        Return bResult
' Runtime errors record their description and then fall through to the same logging and cleanup
' used for errors that were returned.
L0:
        bResult = False
        sResult = Err.Description
L1:
        bResult = False
        Call clsFile.xWriteLogs(sPath, "导出" & m_ExportCaption & "出错: " & sResult, True)
        OnExportEnd()
        Return bResult
    End Function

End Class
