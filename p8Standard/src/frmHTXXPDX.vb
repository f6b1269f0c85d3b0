''' <summary>
''' Builds a company tree from the tax information table of a local Paradox invoice file, then
''' exports the checked companies on a background worker. OnLoadTree stores the chosen file in
''' m_sFile and fills the tree through OnLoadDataFile. Selecting a company node stores its row in
''' vAcct and loads the year and the periods 1 to 12. OnTranProc starts the worker, which calls
''' OnTranBatch once for each checked node. CompleteProc then either shows the error text or calls
''' OnTranBatchOK. OnLoadYear reads vAcct, so a company node must be selected before it runs.
''' </summary>
Public Class frmHTXXPDX

  Private mFormInfo As New p8Form.clsForm
  Private m_clsdbset As CommLib.clsDBset
  ''' <summary>
  ''' Stays empty until OnLoadTree gets a non-empty path.
  ''' </summary>
  Private m_sFile As String = ""
  Private vPeriod
  Private TranPgr As SysProg.AsyncHelper
  ''' <summary>
  ''' Holds the row from OnLoadDataFile's query, whose third column (index 2) is the company name.
  ''' </summary>
  Private vAcct As DataRow '科目
  Private m_sConn As String
  Private mCurYear As Long

  Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
    MyBase.OnP8Start(Nothing)
    mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile
    ' Only invoice export is configured, and OnMyTranProc checks for it in the export list.
    mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Inv}
    mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Paradox}
    mFormInfo.DataUsePath = False
    mFormInfo.DataFile = "销项发票明细.db"
    mFormInfo.DataFileCaption = "防伪开票数据(*.db)"
    MyBase.OnP8Start(mFormInfo)
  End Sub
  Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
    On Error GoTo L0
    Return False
L0:
  End Function
  Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
    Dim vTmp As New ArrayList
    ' The incoming dbname list is ignored, so the base always gets a one-item list holding the
    ' loaded file path.
    vTmp.Add(m_sFile)
    MyBase.OnTranTableProc(vTmp, v)
  End Sub
  Public Overrides Function OnTranProc() As Boolean
    ' A failed input check returns the default False, and the controls stay enabled.
    If MyBase.OnCheckInput = False Then Exit Function
    ' Controls stay disabled until CompleteProc re-enables them after the worker ends.
    MyBase.EnableTranStatus(False)
    TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
    AddHandler TranPgr.DoWork, AddressOf WorkProc
    AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
    Me.TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
    mFormInfo.TranPgr = TranPgr
    TranPgr.RunWorkerAsync()
  End Function
  Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
    Try
      For i As Integer = 0 To TVItems.Nodes.Count - 1
        If TVItems.Nodes(i).Checked = True Then
          MyBase.OnTranBatch()
        End If
      Next
    Catch ex As Exception
      ' The error text goes into Result, which is how CompleteProc tells a failure from success;
      ' Finally still disposes the progress display.
      e.Result = ex.Message
      Exit Sub
    Finally
      TranPgr.DisposeProgress()
    End Try
  End Sub
  Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
    MyBase.EnableTranStatus(True)
    If Not IsNothing(e.Result) Then
      MsgBox(e.Result.ToString, MsgBoxStyle.Critical, "")
      Exit Sub
    End If
    MyBase.OnTranBatchOK()
  End Sub

  ''' <summary>
  ''' Returns Nothing when the file is missing, the query yields nothing, or it yields no rows.
  ''' </summary>
  Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
    OnLoadDataFile = Nothing
    If IO.File.Exists(sFile) = False Then
      Exit Function
    End If
    Dim tmpPath As String = ""
    ' The connection points at the file's folder, not the file itself.
    tmpPath = System.IO.Path.GetDirectoryName(sFile)
    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, tmpPath, cobServer.Text, "", "", "", "<DB_PASSWORD>", "", "", "")
    Dim tmpComp As String = "SELECT 企业编号"
    tmpComp += ",企业编号 + '|' + 企业名称"
    tmpComp += ",企业名称 "
    ' The fourth column carries the folder path, with each single quote doubled so the SQL literal
    ' stays valid, e.g. a'b becomes a''b.
    tmpComp += ",'" & tmpPath.Replace("'", "''") & "'"
    tmpComp += " FROM 系统税务信息 "
    tmpComp += " order by 1"
    mFormInfo.MyP8Client.CommandText = tmpComp
    mFormInfo.MyP8Client.ConnectionString = m_sConn
    Dim vData = mFormInfo.MyP8Client.GetDataTable
    If Not (Not IsNothing(vData) AndAlso Not vData.Rows.Count = 0) Then Exit Function
    Return vData
  End Function
  Public Overrides Sub OnLoadTree(ByVal sFile As Object)
    MyBase.OnLoadTree(Nothing)
    Dim vDataTable As DataTable = Nothing
    Dim sHead As String = ""
    ' With Nothing or an empty path, the tree is left as the base reset it.
    If IsNothing(sFile) = False AndAlso Not sFile = "" Then
      m_sFile = sFile
      vDataTable = Me.OnLoadDataFile(sFile)
      MyBase.OnLoadTree(vDataTable)
      OnSelectFristAcct(TVItems)
    End If
  End Sub
  Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
    MyBase.OnLoadTreeItem(Nothing)
    ' Only nodes tagged with a DataRow load years and periods; any other node is ignored.
    If e.Tag.GetType Is GetType(DataRow) Then
      vAcct = e.Tag
      ' Text such as "001|Name" yields "Name"; text without "|" is used whole after trimming.
      If InStr(e.Text, "|") > 0 Then
        sCompanyName = Trim(Split(e.Text, "|")(1))
      Else
        sCompanyName = Trim(e.Text)
      End If
      OnLoadYear(0, 0)
      OnLoadPeriod(Nothing)
    End If
  End Sub
  Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
    MyBase.OnLoadYear(0, 0)
    ' The parameters are ignored, and the name set by OnLoadTreeItem is replaced with the row's
    ' name column.
    Dim sCompName As String = vAcct(2).ToString
    sCompanyName = sCompName
    iStartYear = 2011
    iEndYear = 2011
    MyBase.OnLoadYear(iStartYear, iEndYear)
  End Function

  Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
    MyBase.OnLoadPeriod(Nothing)
    iBegPeriod = 1
    iEndPeriod = 12
    Dim tmpArr As New ArrayList
    ' The loop adds 1 through 12, twelve periods in all.
    For i As Integer = 0 To iEndPeriod - iBegPeriod
      tmpArr.Add(iBegPeriod + i)
    Next
    MyBase.OnLoadPeriod(tmpArr)
    ' Nothing converts to False as the Boolean result.
    Return Nothing
  End Function

  Public Overrides Function OnMyTranProc() As Boolean
    On Error GoTo L0
    Dim vTmp As Boolean = False

    Dim sYear As Integer = iCurYear
    ' These local copies hide the fields of the same name for the rest of the method.
    Dim iBegPeriod As Integer = Me.iBegPeriod
    Dim iEndPeriod As Integer = Me.iEndPeriod

    Dim sPath As String = sTmpExportPath
    Dim eDataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Paradox
    Dim arrExport As ArrayList = mArrExportInfo

    Dim vMenu = Nothing
    ' With periods 1 to 12 the count is 12.
    Dim iCount As Integer = iEndPeriod - iBegPeriod + 1

    TranPgr.SetTipText("正在创建主文件...")

    ' If the main file fails, the method returns False before the progress step is added.
    If mExportClass.xExportDefineFile(m_ClsMenu, sPath, eDataBaseType, _
                         arrExport, iCount, sYear, iBegPeriod, iEndPeriod, _
                         "", 0, 0, _
                         "", "") = False Then
      Return vTmp
    End If
    TranPgr.AddStep()
    If arrExport.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Inv) Then
      xExportDefineFile()
    End If
    Return True

L0:
    ' On Error sends any failure here, logs it in the export path and returns False.
    CommLib.clsFile.xWriteLogs(sPath, "导出数据失败:" & Err.Description, True)
    Return vTmp
  End Function

  Private Sub xExportDefineFile()

  End Sub
End Class
