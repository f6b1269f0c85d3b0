' Reads one accounting data set that is described by an INI-style descriptor file and its
' tab-separated text data files, and exports it through the base form's export class. OnLoadTree,
' OnLoadYear and OnLoadPeriod read header values and the period calendar from the descriptor,
' which is held in m_sFile. OnLoadPeriod also caches the kept periods in vPeriod for export.
' OnTranProc starts WorkProc on a background helper, and WorkProc runs a base batch for each
' checked tree node. OnMyTranProc turns each data kind into a 2-D array, writes it to a temporary
' XML file through OnCreateXML, exports that file and then deletes it.
Imports CommLib
Public Class frmNational
    Inherits p8Form.frmP8Form

    Dim mFormInfo As New p8Form.clsForm
    Private m_clsdbset As CommLib.clsDBset
    ''' <summary>
    ''' Descriptor path. OnLoadTree, OnLoadTreeItem and WorkProc overwrite it, and OnLoadPeriod and
    ''' OnInitData read from whatever it holds at the time.
    ''' </summary>
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Becomes a 3-by-n array after OnLoadPeriod: row 0 holds the period name, row 1 the start and
    ''' row 2 the end. Column 0 stays empty, and it stays Nothing until periods load.
    ''' </summary>
    Dim vPeriod

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called once with Nothing before the settings are filled in, and again at the
        ' end with them.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_TextCVS}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "FORMAT.INI"
        mFormInfo.DataFileCaption = "中国财务软件数据接口标准数据文件"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        ' Both the normal path and the error label return False.
        Return False
L0:
    End Function

    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim vDbName As New ArrayList
        ' Ignores the incoming list and passes a single-entry list holding the current descriptor
        ' path.
        vDbName.Add(m_sFile)
        MyBase.OnTranTableProc(vDbName, v)
    End Sub

    Dim TranPgr As SysProg.AsyncHelper
    Public Overrides Function OnTranProc() As Boolean
        ' When validation fails, nothing is disabled and no worker is started.
        If MyBase.OnCheckInput = False Then Exit Function

        ' The controls stay disabled until CompleteProc runs, on success or failure.
        MyBase.EnableTranStatus(False)
        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)

        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()
    End Function

    Private Sub WorkProc(ByVal o As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            ' m_sFile is set from each checked node's tag before its batch, so each batch reads
            ' that node's descriptor.
            For i As Integer = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked = True Then
                    m_sFile = TVItems.Nodes(i).Tag
                    MyBase.OnTranBatch()
                End If
            Next
        Catch ex As Exception
            ' The message becomes the result that CompleteProc treats as failure. Checked nodes
            ' after the failing one are not processed.
            e.Result = ex.Message
        Finally
            ' The progress display is closed whether the loop finished or threw.
            TranPgr.DisposeProgress()
        End Try
    End Sub
    Private Sub CompleteProc(ByVal o As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        MyBase.EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(e.Result.ToString, MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        MyBase.OnTranBatchOK()
    End Sub

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        MyBase.OnLoadTree(Nothing)

        Dim vItems = Nothing, vFiles As String = ""
        ' Empty or missing input leaves the tree as the base's Nothing call left it.
        If IsNothing(sFile) = True OrElse sFile = "" Then Exit Sub
        m_sFile = sFile
        ' Account-set items are built only in account-set collect style. In other styles the base
        ' receives Nothing.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            If System.IO.File.Exists(sFile) = False Then Exit Sub
            Dim vSets As New ArrayList
            m_clsdbset = New CommLib.clsDBset
            m_clsdbset.id = ""
            m_clsdbset.db = sFile
            ' zt, info1 and info2 come from the descriptor's account-set section. OnLoadYear later
            ' reads info1 and info2.
            m_clsdbset.zt = CommLib.DBExpand.xReadProFile(sFile, "账套", "帐套号")
            m_clsdbset.info1 = CommLib.DBExpand.xReadProFile(sFile, "账套", "单位名称")
            m_clsdbset.info2 = CommLib.DBExpand.xReadProFile(sFile, "账套", "会计年度")
            vSets.Add(m_clsdbset)
            vItems = vSets
        End If
        MyBase.OnLoadTree(vItems)
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        MyBase.OnLoadTreeItem(Nothing)
        ' A node without a tag gives an empty path.
        Dim sFile As String = IIf(IsNothing(e.Tag) = True, "", e.Tag)

        e.Nodes.Clear()
        m_sFile = sFile
        ' Year and periods are reloaded for the node's descriptor. OnLoadYear relies on
        ' m_clsdbset, which OnLoadTree sets.
        Me.OnLoadYear(0, 0)
        Me.OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
    End Sub

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim sCompName As String = m_clsdbset.info1
        ' An existing company name is kept, so only the first descriptor fills it.
        If sCompanyName = "" Then sCompanyName = sCompName
        ' Val gives 0 for non-numeric text. The same year is passed as both start and end.
        Dim iYear As Integer = Val(m_clsdbset.info2)
        iEndYear = iYear
        MyBase.OnLoadYear(iYear, iEndYear)
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)

        Dim iCNT As Integer = clsComm.xFormat(CommLib.DBExpand.xReadProFile(m_sFile, "会计月历", "期间数"), clsComm.iDataFormat.iInteger, Nothing, 0)
        ' A missing or non-positive period count exits after the base got Nothing, and vPeriod
        ' keeps its previous contents.
        If iCNT <= 0 Then Exit Function

        Dim sStartPeriod As String = CommLib.DBExpand.xReadProFile(m_sFile, "账套", "启用会计期")
        Dim vTime As String, vPeriods() As String
        ' Row 0 is left empty because OnCreateXML writes from row 1.
        Dim iStartPeriodIDX As Integer = 1
        Dim curPeriod As Integer
        Dim arrTimes As New ArrayList
        ' Period keys are numbered from 1. Each value splits on commas into name, start, end and
        ' flag. Only entries whose flag is "1" and whose start sorts at or after the configured
        ' start period, compared as strings, are kept.
        For curPeriod = 0 To iCNT - 1
            vTime = clsComm.xFormat(CommLib.DBExpand.xReadProFile(m_sFile, "会计月历", "期间" & curPeriod + 1), clsComm.iDataFormat.iString, Nothing, 0)
            vPeriods = Split(vTime, ",", -1, CompareMethod.Binary)
            If vPeriods(3) = "1" And sStartPeriod <= vPeriods(1) Then
                ' Only the last dimension can grow under ReDim Preserve, so periods are the second
                ' index. For example, three kept periods leave vPeriod sized (2,3) with data in
                ' columns 1 to 3.
                ReDim Preserve vPeriod(2, iStartPeriodIDX)
                vPeriod(0, iStartPeriodIDX) = vPeriods(0)
                vPeriod(1, iStartPeriodIDX) = TO_Date(vPeriods(1))
                vPeriod(2, iStartPeriodIDX) = TO_Date(vPeriods(2))
                arrTimes.Add(vPeriods(0))

                iStartPeriodIDX += 1
            End If
        Next

        MyBase.OnLoadPeriod(arrTimes)
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L0
        ' Any runtime error jumps to L0, which logs the error and returns False.
        OnMyTranProc = False
        Dim iYear As Integer = Me.iCurYear
        Dim iBegPeriod As Integer = Me.iBegPeriod
        Dim iEndPeriod As Integer = Me.iEndPeriod
        Dim sExportPath As String = Me.sTmpExportPath
        Dim eDBType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
        Dim vExportInfo As ArrayList = Me.mArrExportInfo

        Dim vData = Nothing, vXMLFile As String
        ' For example, begin period 3 and end period 5 give 3.
        Dim iPeriodCnt As Integer = iEndPeriod - iBegPeriod + 1
        Dim i As Integer
        TranPgr.SetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, eDBType, vExportInfo, iPeriodCnt, iYear, iBegPeriod, _
            iEndPeriod, "", 0, 0, "", "") = False Then Exit Function

        TranPgr.AddStep()
        ' All data exports happen only when the financial export info is selected. Otherwise only
        ' the define file is written.
        If vExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            If OnGetData(clsExportTran.eExportFileType.iExportPeriod, vData) = False Then Exit Function
            vXMLFile = OnCreateXML(vData)
            ' The period export passes 1 in this argument, while the later exports pass i, which
            ' is 0.
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, Me.mFormInfo.MyP8Client, vXMLFile, TranPgr, False, 1, "") = False Then Exit Function
            Kill(vXMLFile)
            ' A stop request is checked after each export. The function then returns False without
            ' the remaining steps.
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            i = 0
            ' The project-type and project exports go through xExportZeroFile without any data
            ' being read.
            If mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, TranPgr) = False Then Exit Function
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
            If mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProject, TranPgr) = False Then Exit Function

            If OnGetData(clsExportTran.eExportFileType.iExportAccount, vData) = False Then Exit Function
            vXMLFile = OnCreateXML(vData)
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, Me.mFormInfo.MyP8Client, vXMLFile, TranPgr, False, i, "") = False Then Exit Function
            Kill(vXMLFile)
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()

            If OnGetData(clsExportTran.eExportFileType.iExportGLBal, vData) = False Then Exit Function
            vXMLFile = OnCreateXML(vData)
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, vXMLFile, TranPgr, False, i, "") = False Then Exit Function
            Kill(vXMLFile)
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()

            If OnGetData(clsExportTran.eExportFileType.iExportGLVoucher, vData) = False Then Exit Function
            vXMLFile = OnCreateXML(vData)
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, vXMLFile, TranPgr, False, i, "") = False Then Exit Function
            Kill(vXMLFile)
            If TranPgr.Stoped Then Exit Function

            TranPgr.AddStep()
        End If
        Return True
L0:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function

    ''' <summary>
    ''' Values that IsDate accepts are formatted by xFormat. Other values are used only if they are
    ''' exactly 8 characters, for example "12345678" becomes "1234-56-78". Anything else returns an
    ''' empty string.
    ''' </summary>
    Private Function TO_Date(ByVal vDate) As String
        Dim vTime As Object, sDateTime As String = ""
        If IsDate(vDate) = True Then
            sDateTime = clsComm.xFormat(vDate, clsComm.iDataFormat.iDate, Nothing, 0)
        Else
            vTime = clsComm.xFormat(vDate, clsComm.iDataFormat.iString, Nothing, 0)
            If Len(vTime) = 8 Then sDateTime = Strings.Left(vTime, 4) & "-" & Mid(vTime, 5, 2) & "-" & Strings.Right(vTime, 2)
        End If
        TO_Date = sDateTime
    End Function

    ''' <summary>
    ''' Builds one column per first index, named f0, f1 and so on, and one row per second index from
    ''' 1 upward. On error it shows a message box and returns an empty path.
    ''' </summary>
    Private Function OnCreateXML(ByVal vData) As String
        On Error GoTo L0

        Dim vDataSet As New System.Data.DataSet
        Dim vDataRow As DataRow
        Dim vDataTable As New System.Data.DataTable("Table")
        Dim vXMLFile As String = "", sRet As String = ""
        Dim i As Integer, iR As Integer, iMaxRowCnt As Integer
        ' With vPeriod sized (2,3), iCnt is 3 columns and iMaxRowCnt is 3.
        Dim iCnt As Integer = UBound(vData) + 1
        iMaxRowCnt = UBound(vData, 2)
        For i = 0 To iCnt - 1
            vDataTable.Columns.Add(New System.Data.DataColumn("f" & i))
        Next

        ' Starting at 1 means row 0 of any input array is never written. That includes the first
        ' line OnReadData stores.
        For iR = 1 To iMaxRowCnt
            vDataRow = vDataTable.NewRow
            For i = 0 To iCnt - 1
                If IsNothing(vData(i, iR)) = True Then
                    vDataRow(i) = Nothing
                Else
                    vDataRow(i) = clsComm.xFormat(vData(i, iR), clsComm.iDataFormat.iString, Nothing, 0)
                End If
            Next
            vDataTable.Rows.Add(vDataRow)
        Next

        vDataSet.Tables.Add(vDataTable)
        ' The schema is written along with the data.
        vXMLFile = System.IO.Path.GetTempFileName
        vDataSet.WriteXml(vXMLFile, Data.XmlWriteMode.WriteSchema)

        Return vXMLFile
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return sRet
    End Function

    Private Function OnGetData(ByVal iType As clsExportTran.eExportFileType, ByRef vReturn As Object) As Boolean
        OnGetData = False
        Select Case iType
            ' Period data comes from the vPeriod cache instead of a file. If periods never loaded
            ' it is not an array, so the function returns False.
            Case clsExportTran.eExportFileType.iExportPeriod : vReturn = vPeriod
            Case Else : vReturn = OnReadData(iType)
        End Select
        If IsArray(vReturn) = True Then OnGetData = True
    End Function

    ''' <summary>
    ''' Returns Nothing when OnInitData reports 0 columns, which happens for a missing data file, no
    ''' field entries or an unknown type.
    ''' </summary>
    Private Function OnReadData(ByVal iType As clsExportTran.eExportFileType)
        Dim iCols As Integer, i As Integer, iRows As Integer
        Dim vData = Nothing, vCols = Nothing
        Dim sFile As String = "", sMap As String = "", txt As System.IO.StreamReader
        Dim sLine As String, sItems
        iCols = OnInitData(iType, sFile, vData, vCols)

        OnReadData = Nothing

        If iCols = 0 Then Exit Function
        iRows = 0

        ' Lines are decoded with the system default encoding.
        txt = New System.IO.StreamReader(sFile, System.Text.Encoding.Default)
        Try
        Do While txt.Peek > -1
            sLine = txt.ReadLine
            ' Blank lines are skipped, so they take no row.
            If Trim(sLine) = "" Then Continue Do

            sItems = Split(sLine, vbTab, , CompareMethod.Binary)

            ReDim Preserve vData(iCols - 1, iRows)
            For i = 0 To iCols - 1
                If vCols(i) >= 0 Then
                    ' vCols holds the source field index for each output column. A line with fewer
                    ' fields than a mapped index throws, and Finally still closes the reader.
                    vData(i, iRows) = sItems(vCols(i))
                Else
                    vData(i, iRows) = Nothing
                End If
            Next
            iRows += 1
        Loop
        Finally
            txt.Close()
        End Try
        OnReadData = vData


    End Function

    ''' <summary>
    ''' Picks the descriptor section and the target field names for the data kind. It then maps each
    ''' target column to a source field index, with -1 meaning no source.
    ''' </summary>
    Private Function OnInitData(ByVal iType As clsExportTran.eExportFileType, ByRef sFile As String, ByRef vData As Object, _
                                ByRef vCols As Object) As Long
        On Error GoTo L0
        Dim iMaxCol As Long, i As Long, j As Long
        Dim sIniFile As String, vSect As String, vFileds As Object = Nothing, vMap, vField
        Dim iSectCnt As Long = 0
        Select Case iType
            Case clsExportTran.eExportFileType.iExportAccount

                vSect = "科目"
                iMaxCol = 5
                vMap = New Object(iMaxCol - 1) {}
                vMap(0) = "科目代码"
                vMap(1) = "科目名称"
                vMap(2) = "科目类别"
                vMap(3) = "借贷方向"
                vMap(4) = ""

            Case clsExportTran.eExportFileType.iExportGLBal

                vSect = "余额"
                iMaxCol = 3
                vMap = New Object(iMaxCol - 1) {}
                vMap(0) = "科目代码"
                vMap(1) = ""
                vMap(2) = ""


            Case clsExportTran.eExportFileType.iExportGLVoucher

                vSect = "凭证"
                iMaxCol = 13
                vMap = New Object(iMaxCol - 1) {}
                vMap(0) = ""
                vMap(1) = "凭证日期"
                vMap(2) = "期间"
                vMap(3) = "凭证字"
                vMap(4) = "凭证号"
                vMap(5) = "附单据数"
                vMap(6) = "科目代码"
                vMap(7) = "摘要"
                vMap(8) = "借方金额"
                vMap(9) = "贷方金额"
                vMap(10) = ""
                vMap(11) = ""
                vMap(12) = "制单人"

            Case Else : Exit Function
        End Select

        ReDim vCols(iMaxCol - 1)
        ' vData is reset here so OnReadData starts growing it from row 0.
        ReDim vData(iMaxCol - 1, 0)
        For i = 0 To iMaxCol - 1
            vCols(i) = -1
        Next

        sIniFile = m_sFile
        sFile = CommLib.DBExpand.xReadProFile(sIniFile, vSect, "文件名")
        ' The data file name from the descriptor is resolved against the descriptor's own folder.
        sFile = clsFile.GetParentPath(sIniFile) & "\" & sFile
        If System.IO.File.Exists(sFile) = False Then Exit Function
        iSectCnt = CommLib.DBExpand.xReadProFileSection(sIniFile, vSect, vFileds, "字段")
        ' With no field entries the function returns 0, so no data is read.
        If (iSectCnt) = 0 Then Exit Function
        For i = 0 To iSectCnt - 1
            ' The first three characters of each entry are dropped before it is split on a comma.
            ' For example, a remainder of "科目代码,2" maps that target column to source field 2.
            vField = Split(Strings.Right(vFileds(i), Len(vFileds(i)) - 3), ",")
            For j = 0 To iMaxCol - 1
                ' The first matching target column takes the index. Columns that no entry matches
                ' stay at -1.
                If vField(0) = vMap(j) Then
                    vCols(j) = clsComm.xFormat(vField(1), clsComm.iDataFormat.iInteger, Nothing, 0)
                    Exit For
                End If
            Next
        Next

        Return iMaxCol

L0:
        Exit Function
    End Function
End Class
