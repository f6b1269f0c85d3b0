' A dialog for finding a file by name pattern, either under a chosen folder or across every drive,
' which returns the picked full path in File with DialogResult OK. Load either just asks for a
' folder (UsePath) or prepares the controls and reloads up to 500 earlier rows from SearchResult.
' A search starts an AsyncHelper worker that walks directories recursively and hands each hit to
' the UI thread. On closing, the list items are written back into SearchResult, where a later
' instance given that value reads them again.
Imports SysProg.SysProgress

Public Class frmFileSearch
    ''' <summary>
    ''' When true, Load only shows a folder picker and stores its result in File, skipping initform.
    ''' </summary>
    Private m_UsePath As Boolean
    Public Property UsePath() As Boolean
        Set(ByVal value As Boolean)
            m_UsePath = value
        End Set
        Get
            Return m_UsePath
        End Get
    End Property
    ''' <summary>
    ''' Holds the pattern copied into txtPattern on load, and after a selection the chosen item's
    ''' full path from its Tag.
    ''' </summary>
    Private m_File As String
    ''' <summary>
    ''' 搜索文件
    ''' </summary>
    Public Property File() As String
        Set(ByVal value As String)
            m_File = value
        End Set
        Get
            Return m_File
        End Get
    End Property

    ''' <summary>
    ''' Read late-bound in initform, where each element needs Text, Tag and SubItems(1). FormClosing
    ''' refills it with the list's items.
    ''' </summary>
    Public mSearchResult As Object

    Public Property SearchResult() As Object
        Set(ByVal value As Object)
            mSearchResult = value
        End Set
        Get
            Return mSearchResult
        End Get
    End Property
    ''' <summary>
    ''' Also used as the description half of the open-dialog filter in btnFile_Click.
    ''' </summary>
    Private m_FileCaption As String = "文件搜索"
    Public Property FileCaption() As String
        Set(ByVal value As String)
            m_FileCaption = value
        End Set
        Get
            Return m_FileCaption
        End Get
    End Property

    ''' <summary> 初始化窗口属性 </summary>
    Private Sub initform()
        Call CommLib.clsFormExpand.setFormBackgroundImage(Me)
        Call CommLib.clsFormExpand.setAppIcon(Me)

        cobSearchRange.Items.Add("搜索指定路径")
        cobSearchRange.Items.Add("搜索整个电脑")
        ' Index 1 is the whole-computer range, so the SelectedIndexChanged handler starts the path
        ' box and browse button disabled.
        cobSearchRange.SelectedIndex = 1
        txtPattern.Text = File
        Me.Text = FileCaption
        Me.btnsearch.Select()
        If Not mSearchResult Is Nothing Then
            LVFile.Items.Clear()


            ' Caps the reloaded rows at 500: 1200 stored results show the first 500, while 30 show
            ' all 30. Only the shown rows are written back on close.
            mDefaultMaxCount = IIf(CType(mSearchResult, Array).Length > 500, 500, CType(mSearchResult, Array).Length)


            For i As Integer = 0 To mDefaultMaxCount - 1
                LVFile.Items.Add(mSearchResult(i).Text)
                LVFile.Items(LVFile.Items.Count - 1).Tag = mSearchResult(i).Tag
                LVFile.Items(LVFile.Items.Count - 1).SubItems.Add(mSearchResult(i).SubItems(1).Text)
            Next
        End If
    End Sub


    Private Sub cobSearchRange_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cobSearchRange.SelectedIndexChanged
        ' Compares the display text, so only the first entry enables the path controls.
        Me.txtSearchPath.Enabled = cobSearchRange.Text = "搜索指定路径"
        Me.btnPath.Enabled = Me.txtSearchPath.Enabled
    End Sub

    Private Sub frmFileSearch_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        On Error Resume Next



        ' Closing while a search runs takes the progress window down.
        If Not mProgress Is Nothing Then mProgress.DisposeProgress()
        If LVFile.Items.Count > 0 Then
            ' The array is sized to the item count before CopyTo. An empty list leaves the
            ' previous SearchResult untouched.
            ReDim mSearchResult(LVFile.Items.Count - 1)
            LVFile.Items.CopyTo(mSearchResult, 0)
        End If
    End Sub


    Private Sub frmFileSearch_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If Me.UsePath Then
            Me.File = CommLib.clsComm.xGetFolder(Me.FileCaption)
            ' OK is returned whether or not a folder was picked.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            Call initform()
        End If

    End Sub


    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub btnselect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnselect.Click
        Call selectfile()
    End Sub
    Private Sub LVFile_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LVFile.DoubleClick
        Call selectfile()
    End Sub


    Private Sub selectfile()
        If LVFile.Items.Count = 0 OrElse IsNothing(LVFile.SelectedItems) OrElse LVFile.SelectedItems.Count = 0 Then
            CommLib.ModPub.MsgBox("请选择数据文件", Microsoft.VisualBasic.MsgBoxStyle.Information + Microsoft.VisualBasic.MsgBoxStyle.OkOnly, "系统提示")
        Else
            ' Tag carries the full path. With several rows selected, the first one wins.
            File = LVFile.SelectedItems(0).Tag
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub


    Private Sub btnPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPath.Click
        If fbd.ShowDialog() = Windows.Forms.DialogResult.OK Then txtSearchPath.Text = fbd.SelectedPath


    End Sub

    Private Sub btnFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFile.Click
        Dim strfile As String
        Dim strfilter As String = ""
        ' A caption "Data files" and pattern "*.dat" give "Data files|*.dat|" followed by the
        ' all-files entry. If either is empty, only the all-files entry remains.
        If FileCaption <> "" AndAlso File <> "" Then strfilter = FileCaption.Trim & "|" & File.Trim & "|"
        strfilter &= "所有文件(*.*)|*.*"

        strfile = CommLib.clsComm.xGetOpenFileName("", strfilter, "")
        If strfile <> "" Then
            ' Uses the same layout as search hits: name, directory subitem, full path in Tag.
            LVFile.Items.Add(System.IO.Path.GetFileName(strfile))
            LVFile.Items(LVFile.Items.Count - 1).Tag = strfile
            LVFile.Items(LVFile.Items.Count - 1).SubItems.Add(System.IO.Path.GetDirectoryName(strfile))
        End If
    End Sub

    ''' <summary> 清除搜索结果 </summary>
    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        If LVFile.Items.Count > 0 Then
            If CommLib.ModPub.MsgBox("是否清除搜索结果？", CType(Microsoft.VisualBasic.MsgBoxStyle.Question + Microsoft.VisualBasic.MsgBoxStyle.YesNo, Microsoft.VisualBasic.MsgBoxStyle), "") <> MsgBoxResult.Yes Then
                Exit Sub
            End If

            LVFile.Items.Clear()
        End If

    End Sub


    Private Sub btnsearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnsearch.Click

        If txtPattern.Text = "" Then
            CommLib.ModPub.MsgBox("请输入搜索文件!", Microsoft.VisualBasic.MsgBoxStyle.Information + Microsoft.VisualBasic.MsgBoxStyle.OkOnly, "")
            txtPattern.Focus()
            Exit Sub
        End If
        ' A path is required only for the specified-path range.
        If cobSearchRange.SelectedIndex = 0 And txtSearchPath.Text = "" Then
            CommLib.ModPub.MsgBox("请输入搜索路径!", Microsoft.VisualBasic.MsgBoxStyle.Information + Microsoft.VisualBasic.MsgBoxStyle.OkOnly, "")
            txtSearchPath.Focus()
            Exit Sub
        End If
        If LVFile.Items.Count > 0 Then
            ' Yes clears the old rows, No keeps them and appends the new hits (so duplicates can
            ' appear), and Cancel aborts the search.
            Dim i As MsgBoxResult = CommLib.ModPub.MsgBox("是否清除上次搜索结果？", CType(Microsoft.VisualBasic.MsgBoxStyle.Question + Microsoft.VisualBasic.MsgBoxStyle.YesNoCancel, Microsoft.VisualBasic.MsgBoxStyle), "")
            If i = MsgBoxResult.Yes Then
                LVFile.Items.Clear()
            ElseIf i = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        End If


        ' "*.dat;*.txt" yields two patterns, each matched separately per directory. A file
        ' matching both is listed twice.
        Me.mPattern = Split(txtPattern.Text, ";")
        Call ExecSearch()

    End Sub


    Private Sub EnableTranStatus(ByVal bFlag As Boolean)
        ' Disabling pnBack locks its controls until CompleteProc re-enables them.
        Me.pnBack.Enabled = bFlag
    End Sub

    ''' <summary>
    ''' Once set, every pending recursive searchfile call returns on entry.
    ''' </summary>
    Private mbStop As Boolean = False
    Private mPattern() As String

    Private mProgress As SysProg.AsyncHelper


    Private Sub ExecSearch()
        EnableTranStatus(False)

        mbStop = False


        ' A fresh helper is created for each search. WorkProc runs as its background work and
        ' CompleteProc when it finishes.
        mProgress = New SysProg.AsyncHelper(Me, FormStyle.iShowStop, AviType.iCopy)
        AddHandler mProgress.DoWork, AddressOf WorkProc
        AddHandler mProgress.RunWorkerCompleted, AddressOf CompleteProc


        mProgress.SetTipText("正在搜索文件...")
        mProgress.RunWorkerAsync()
    End Sub

    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            If Me.cobSearchRange.SelectedIndex = 0 Then
                searchfile(Me.txtSearchPath.Text)
            Else
                ' Each drive root, such as "C:\", is searched in turn.
                For Each drive As System.IO.DriveInfo In System.IO.DriveInfo.GetDrives
                    searchfile(drive.Name)
                Next

            End If
            Return
        Catch ex As Exception
            ' A String Result signals failure to CompleteProc. Normal completion leaves Result
            ' empty.
            e.Result = ex.Message
            Return
        Finally
            ' Runs on both success and failure, so the progress window is always closed.
            CType(o, SysProg.AsyncHelper).DisposeProgress()
        End Try
    End Sub

    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        ' Any outcome without a String Result, including cancellation or an error, shows the
        ' completion message.
        If e.Error Is Nothing AndAlso Not e.Cancelled AndAlso TypeOf e.Result Is String Then
            CommLib.ModPub.MsgBox(CStr(e.Result), Microsoft.VisualBasic.MsgBoxStyle.Exclamation + Microsoft.VisualBasic.MsgBoxStyle.OkOnly, "")
        Else
            CommLib.ModPub.MsgBox("搜索完成 ! ", Microsoft.VisualBasic.MsgBoxStyle.Information + Microsoft.VisualBasic.MsgBoxStyle.OkOnly, "")
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, reached through Invoke from searchfile.
    ''' </summary>
    Private Sub AddFoundFile(ByVal vFile As String)
        LVFile.Items.Add(System.IO.Path.GetFileName(vFile))
        LVFile.Items(LVFile.Items.Count - 1).SubItems.Add(System.IO.Path.GetDirectoryName(vFile))
        LVFile.Items(LVFile.Items.Count - 1).Tag = vFile
    End Sub

    ''' <summary>
    ''' Depth first: lists subfolders, adds matches for each pattern, then recurses into each
    ''' subfolder. An inaccessible folder is skipped with its contents, and any other exception
    ''' silently ends the current folder.
    ''' </summary>
    Private Sub searchfile(ByVal vPath As String)
        Try
            If mbStop Then Exit Sub
            Dim dir() As String
            Try
                dir = System.IO.Directory.GetDirectories(vPath)
            Catch ex As System.UnauthorizedAccessException
                Exit Sub
            End Try

            mProgress.SetTipText("正在搜索 " & vbCrLf & vPath & "...")

            ' Stop is polled once per folder, after the tip text shows the folder's path.
            If mProgress.Stoped Then
                mbStop = True
                Exit Sub
            End If

            For i As Integer = 0 To mPattern.Length - 1
                Dim filename() As String = System.IO.Directory.GetFiles(vPath, mPattern(i))
                If filename.Length > 0 Then
                    For j As Integer = 0 To filename.Length - 1
                        ' Invoke waits until the row is added, so rows appear in discovery order.
                        Me.Invoke(New Action(Of String)(AddressOf AddFoundFile), filename(j))

                    Next
                End If
            Next
            If dir.Length > 0 Then
                For m As Integer = 0 To dir.Length - 1
                    searchfile(dir(m))
                Next
            Else
                Exit Sub
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Number of rows reloaded in initform, never more than 500.
    ''' </summary>
    Private mDefaultMaxCount As Integer
End Class
