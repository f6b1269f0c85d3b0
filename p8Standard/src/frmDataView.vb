' Lists database tables by owner in a tree, runs SQL that is typed in or built from a tree node,
' and shows the result in a grid, with paging, text export, jump-to-row and column search. OnStart
' fills the tree from DBExpand.xSQL_GetTables, selects the node matching the requested table, and
' runs a query on it through OnExec. OnExec either loads every row with GetDataTable or copies
' pages of 20 rows from a data reader; iFetchData and tmpSQL keep their values between runs. The
' search fields keep the last criteria so that search-next can repeat them through the search
' form's event handler.
Imports p8Form
Imports CommLib
Public Class frmDataView

    Dim m_ClsComm As New clsComm
    Dim CurP8Client As P8Client
    Dim m_ImageList As ImageList

    ''' <summary>
    ''' Builds the image list with the keys "user" and "data", which the tree nodes use through
    ''' ImageKey and SelectedImageKey.
    ''' </summary>
    Private Sub initImage()
        m_ImageList = New ImageList
        m_ImageList.Images.Add("user", clsFormExpand.ResourceManager.GetObject("user"))
        m_ImageList.Images.Add("data", clsFormExpand.ResourceManager.GetObject("data"))
        tvTable.ImageList = m_ImageList

    End Sub
    ''' <summary>
    ''' Column 1 of each table row is read as the owner and column 2 as the table name; if no rows
    ''' come back, the method exits before it queries vTable or sets focus.
    ''' </summary>
    Public Sub OnStart(ByVal vP8Client As P8Client, ByVal vTable As String)
        initImage()
        Dim tmpdt As DataTable
        Dim tmpNode As TreeNode = Nothing
        CurP8Client = vP8Client
        tmpdt = DBExpand.xSQL_GetTables(vP8Client, "")
        If IsNothing(tmpdt) OrElse tmpdt.Rows.Count = 0 Then Exit Sub
        For i As Integer = 0 To tmpdt.Rows.Count - 1
            Dim tmpTable As String = clsComm.xFormat(tmpdt.Rows(i)(2), clsComm.iDataFormat.iString, vbNullString, 0)
            Dim tmpOwner As String = clsComm.xFormat(tmpdt.Rows(i)(1), clsComm.iDataFormat.iString, vbNullString, 0)

            Dim tmpItm As TreeNode

            If tmpOwner <> "" Then
                ' Each owner node is created once and keyed by its Name, so later tables of the
                ' same owner are added under it through Nodes(tmpOwner).
                If Not tvTable.Nodes.ContainsKey(tmpOwner) Then
                    tmpItm = New TreeNode
                    tmpItm.Text = tmpOwner
                    tmpItm.Name = tmpOwner
                    tmpItm.ImageKey = "user"
                    tmpItm.SelectedImageKey = "user"
                    tmpItm.Tag = "User"
                    tvTable.Nodes.Add(tmpItm)
                End If
                tmpItm = New TreeNode
                tmpItm.Text = tmpTable
                tmpItm.Name = tmpTable
                tmpItm.ImageKey = "data"
                tmpItm.SelectedImageKey = "data"
                tmpItm.Tag = "Table"
                tvTable.Nodes(tmpOwner).Nodes.Add(tmpItm)
            Else
                tmpItm = New TreeNode
                tmpItm.Text = tmpTable
                tmpItm.Name = tmpTable
                tmpItm.ImageKey = "data"
                tmpItm.SelectedImageKey = "data"
                tmpItm.Tag = "Table"
                tvTable.Nodes.Add(tmpItm)
            End If
            ' Rebuilds the qualified name in the same form as vTable before comparing: owner "dbo"
            ' and table "Order Detail" with vTable "dbo.[Order Detail]" give "dbo.[Order Detail]",
            ' which matches. If several rows match, the last one is selected.
            If tmpTable <> "" Then
                If vTable.EndsWith("]") Then
                    tmpTable = "[" & tmpTable & "]"
                End If
                If tmpOwner <> "" Then
                    tmpTable = tmpOwner & "." & tmpTable
                End If
                If vTable = tmpTable Then
                    tmpNode = tmpItm
                End If
            End If
        Next
        If Not IsNothing(tmpNode) Then
            tvTable.SelectedNode = tmpNode
            tmpNode.EnsureVisible()
        End If
        ' vTable is queried even when no tree node matched it.
        If vTable <> "" Then
            txtSQL.Text = "select * from " & vTable
            OnExec()
        End If
        txtSQL.Focus()
    End Sub

    ''' <summary>
    ''' Multiplier for the page size: the reader path keeps 20 × iFetchData rows, and 0 means load
    ''' all rows. tmpSQL holds the last SQL text that the reader path ran.
    ''' </summary>
    Dim iFetchData As Integer = 1
    Dim tmpSQL As String = ""
    ''' <summary>
    ''' Puts the query in txtSQL into GridTable, using either the full-table path or the paged
    ''' reader path.
    ''' </summary>
    Private Sub OnExec()
        Dim tmpSqlReader As Object = Nothing
        Dim tmpDt As DataTable
        Dim tmpdCol As DataColumn
        Dim tmpNewRow As DataRow
        Dim iRow As Integer, iCol As Integer
        Dim tmpfrmProg As SysProg.SysProgress = Nothing
        Try
            If txtSQL.Text = "" Then Exit Sub
            ' The progress window is shown only when the form is visible, because OnStart can run
            ' this method before the form is shown.
            If Me.Visible Then
                tmpfrmProg = New SysProg.SysProgress(Me)
                tmpfrmProg.SetTipText("正在检索数据...")
            End If
            GridTable.DataSource = Nothing
            CurP8Client.CommandText = txtSQL.Text
            ' The all-rows load happens once; iFetchData goes back to 1 so the next run is paged
            ' again.
            If iFetchData = 0 Then
                GridTable.DataSource = CurP8Client.GetDataTable
                iFetchData = 1
            Else
                ' New SQL text starts again at the first page of 20 rows.
                If txtSQL.Text <> tmpSQL Then iFetchData = 1 : tmpSQL = txtSQL.Text
                tmpSqlReader = CurP8Client.GetDataReader

                tmpDt = New DataTable
                ' Grid columns are built from the reader's field names and field types.
                For i As Integer = 0 To tmpSqlReader.FieldCount - 1
                    tmpdCol = New DataColumn
                    tmpdCol.ColumnName = tmpSqlReader.GetName(i)
                    tmpdCol.DataType = tmpSqlReader.GetFieldType(i)
                    tmpDt.Columns.Add(tmpdCol)
                Next
                iRow = 0
                Do While tmpSqlReader.Read()
                    iRow += 1
                    ' Stops after 20 × iFetchData rows: with iFetchData = 2, the 41st read ends
                    ' the loop and 40 rows remain.
                    If iFetchData > 0 AndAlso iRow > 20 * iFetchData Then Exit Do
                    tmpNewRow = tmpDt.NewRow()
                    For iCol = 0 To tmpSqlReader.FieldCount - 1
                        ' String values go through onChangeMessyCode before storage; other values,
                        ' DBNull included, are copied as they are.
                        If tmpSqlReader(iCol).GetType Is GetType(String) Then
                            tmpNewRow(iCol) = CurP8Client.onChangeMessyCode(tmpSqlReader(iCol))
                        Else
                            tmpNewRow(iCol) = tmpSqlReader(iCol)
                        End If
                    Next
                    tmpDt.Rows.Add(tmpNewRow)
                Loop

                GridTable.DataSource = tmpDt
                If iFetchData = 0 Then iFetchData = 1
            End If
            If Me.Visible Then tmpfrmProg.Dispose()
        Catch ex As Exception
            ModPub.MsgBox(ex.Message, MsgBoxStyle.Exclamation, "")
            Me.Focus()
        Finally
            ' Runs on both success and error, so the progress window is released and the reader is
            ' closed.
            If Not tmpfrmProg Is Nothing Then tmpfrmProg.Dispose()
            If Not tmpSqlReader Is Nothing Then tmpSqlReader.Close()
        End Try
    End Sub

    Private Sub frmDataView_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.GridTable.DisplayedRowCount(False)
        ' Single selection makes SelectedCells(0) the one current cell that search and row jump
        ' work from.
        Me.GridTable.MultiSelect = False
    End Sub

    ''' <summary>
    ''' Queries the double-clicked table. Names with a space get brackets and the parent owner is
    ''' added in front, so "Order Detail" under "dbo" gives "dbo.[Order Detail]". Owner nodes are
    ''' ignored.
    ''' </summary>
    Private Sub tvTable_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tvTable.DoubleClick
        Dim iNode As TreeNode
        Dim strTable As String
        If tvTable.SelectedNode Is Nothing Then Exit Sub
        iNode = tvTable.SelectedNode
        If iNode.Tag = "User" Then Exit Sub
        strTable = iNode.Text
        If InStr(1, strTable, " ") Then strTable = "[" & strTable & "]"
        If Not iNode.Parent Is Nothing Then strTable = iNode.Parent.Text & "." & strTable
        txtSQL.Text = "select * from " & strTable
        OnExec()
    End Sub
    ''' <summary>
    ''' Writes the grid to a text file in the system default encoding, replacing any existing file:
    ''' first the column names, then one line per row, with values joined by commas.
    ''' </summary>
    Private Sub OnSave()
        Dim strFile, strContent As String
        Dim sw As System.IO.StreamWriter = Nothing
        Dim iCol, iRow As Integer
        Try
            If GridTable.ColumnCount = 0 Then Exit Sub
            sfd.FileName = "数据导出"
            sfd.Filter = "文本文件(*.txt)|*.txt||"
            sfd.Title = "数据导出"
            If sfd.ShowDialog <> DialogResult.OK Then Exit Sub
            strFile = sfd.FileName
            sw = New System.IO.StreamWriter(strFile, False, System.Text.Encoding.Default)
            strContent = ""
            For i As Integer = 0 To GridTable.ColumnCount - 1
                strContent &= GridTable.Columns(i).Name & ","
            Next
            ' Drops the trailing comma that the loop left behind.
            If strContent.Length > 0 Then strContent = strContent.Substring(0, strContent.Length - 1)
            sw.WriteLine(strContent)
            strContent = ""
            For iRow = 0 To GridTable.RowCount - 1
                strContent = ""
                For iCol = 0 To GridTable.ColumnCount - 1
                    strContent &= GridTable(iCol, iRow).Value.ToString & ","
                Next iCol
                If strContent.Length > 0 Then strContent = strContent.Substring(0, strContent.Length - 1)
                sw.WriteLine(strContent)
            Next iRow

        Catch ex As Exception
            ModPub.MsgBox(ex.Message, MsgBoxStyle.Exclamation, "系统提示")
        Finally
            ' Flush and Close both belong to the If, so the file is closed even if writing stops
            ' partway.
            If Not IsNothing(sw) Then sw.Flush() : sw.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Toolbar items are dispatched by their Tag text.
    ''' </summary>
    Private Sub tsTab_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tsTab.ItemClicked
        Dim sTag As String = e.ClickedItem.Tag.ToString
        Select Case sTag
            Case "save"
                OnSave()
            Case "exec"
                OnExec()
            Case "exit"
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Handling this event suppresses the grid's default data-error dialog.
    ''' </summary>
    Private Sub GridTable_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles GridTable.DataError

    End Sub

    Private Sub tsTool_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tsTool.ItemClicked
        Dim sTag As String = e.ClickedItem.Tag.ToString
        Select Case sTag
            Case "get"
                OnGetLine()
            Case "search"
                OnSearch()
            Case "searchnext"
                OnSearchNext()
            ' Each "more" run adds 20 rows by running the query again from the start; "all" sets 0
            ' so the next run uses GetDataTable.
            Case "morerecords"
                iFetchData += 1
                OnExec()
            Case "allrecords"
                iFetchData = 0
                OnExec()
        End Select

    End Sub
    ''' <summary>
    ''' Repeats the stored search criteria; if nothing has been searched yet, it opens the search
    ''' form instead.
    ''' </summary>
    Private Sub OnSearchNext()
        If GridTable.Rows.Count = 0 Then Exit Sub
        If GridTable.SelectedCells.Count = 0 Then Exit Sub
        If sSearch = "" Then
            OnSearch()
            Exit Sub
        End If
        mfrmSearchValue_EventSearch(sSearch, isALl, isSize, isDown)
    End Sub
    Private Sub OnSearch()
        If GridTable.RowCount = 0 Then Exit Sub
        If GridTable.SelectedCells.Count = 0 Then Exit Sub
        ' The search form is reused unless it has been disposed. Its direction group is hidden,
        ' and it starts with the value of the selected cell.
        If IsNothing(mfrmSearchValue) OrElse mfrmSearchValue.IsDisposed Then mfrmSearchValue = New p8Form.frmSearchValue
        mfrmSearchValue.gbDirect.Visible = False
        mfrmSearchValue.OnStart(GridTable.SelectedCells(0).Value, Me)
    End Sub
    ''' <summary>
    ''' Asks for a 1-based row number, offering the current row + 1 as the default, and selects that
    ''' row in the current column; an entry of "5" selects row index 4.
    ''' </summary>
    Private Sub OnGetLine()
        Dim strVal As String
        Dim iRow, iCol, iRowPos As Integer
        strVal = "" : iRow = 0 : iCol = 0 : iRowPos = 0
        If GridTable.RowCount = 0 Then Exit Sub

        If GridTable.SelectedCells.Count > 0 Then
            iRow = GridTable.SelectedCells(0).RowIndex
            iCol = GridTable.SelectedCells(0).ColumnIndex
        End If

        strVal = InputBox("定位到第几行?(1-" & GridTable.RowCount & ")", "数据定位", iRow + 1)

        ' Val returns 0 for text that is not a number, so such input falls outside the range and
        ' is ignored.
        If Val(strVal) >= 1 AndAlso Val(strVal) <= GridTable.RowCount Then
            iRowPos = Val(strVal) - 1
            GridTable(iCol, iRowPos).Selected = True
        End If
    End Sub

    ''' <summary>
    ''' True lets cells be edited as soon as they are entered; False allows changes only from code.
    ''' </summary>
    Private Sub setGridModel(ByVal bState As Boolean)
        If bState Then
            GridTable.EditMode = DataGridViewEditMode.EditOnEnter
        Else
            GridTable.EditMode = DataGridViewEditMode.EditProgrammatically
        End If
    End Sub

    ''' <summary>
    ''' Builds the qualified name of the selected table in the same way as the double-click handler;
    ''' returns "" when nothing is selected or the node is an owner.
    ''' </summary>
    Private Function GetTable() As String
        Dim strTable As String
        Dim iNode As TreeNode
        GetTable = ""
        If tvTable.SelectedNode Is Nothing Then Exit Function
        iNode = tvTable.SelectedNode
        If iNode.Tag = "User" Then Exit Function
        strTable = iNode.Text
        If InStr(1, strTable, " ") Then strTable = "[" & strTable & "]"
        If Not iNode.Parent Is Nothing Then strTable = iNode.Parent.Text & "." & strTable
        Return strTable

    End Function
    ''' <summary>
    ''' Last search criteria: search text, whole-value match, case-sensitive match, and direction.
    ''' </summary>
    Dim sSearch As String = ""
    Dim isALl As Boolean
    Dim isSize As Boolean
    Dim isDown As Boolean
    Private WithEvents mfrmSearchValue As p8Form.frmSearchValue
    ''' <summary>
    ''' Searches only the selected column. bAll asks for a whole-value match and bSize for a
    ''' case-sensitive one; otherwise Like with "*" around the text finds partial matches, and Like
    ''' pattern characters in sValue act as patterns. The first match is selected and ends the
    ''' search.
    ''' </summary>
    Private Sub mfrmSearchValue_EventSearch(ByVal sValue As String, ByVal bAll As Boolean, ByVal bSize As Boolean, ByVal bDirectDown As Boolean) Handles mfrmSearchValue.EventSearch
        Dim iCol As Integer = GridTable.SelectedCells(0).ColumnIndex
        Dim iRow As Integer = GridTable.SelectedCells(0).RowIndex
        sSearch = sValue
        isALl = bAll
        isSize = bSize
        isDown = bDirectDown

        ' Starts on the row below the selection; on the last row the start stays put, so that row
        ' is checked again. With 10 rows and row 3 selected, the scan begins at row 4.
        If iRow < GridTable.Rows.Count - 1 Then iRow += 1

        For iRow = iRow To GridTable.Rows.Count - 1
            If bAll Then
                If bSize Then
                    If GridTable(iCol, iRow).Value.ToString = sValue Then GridTable(iCol, iRow).Selected = True : Exit Sub
                Else
                    If GridTable(iCol, iRow).Value.ToString.ToLower = sValue.ToLower Then GridTable(iCol, iRow).Selected = True : Exit Sub
                End If
            Else
                If bSize Then
                    If GridTable(iCol, iRow).Value.ToString Like "*" & sValue & "*" Then GridTable(iCol, iRow).Selected = True : Exit Sub
                Else
                    If GridTable(iCol, iRow).Value.ToString.ToLower Like "*" & sValue.ToLower & "*" Then GridTable(iCol, iRow).Selected = True : Exit Sub
                End If
            End If
        Next


        ' Wraps around to the top and includes the starting row, so when the current cell is the
        ' only match it is selected again.
        For iRow = 0 To GridTable.Rows.Count - 1
            If bAll Then
                If bSize Then
                    If GridTable(iCol, iRow).Value.ToString = sValue Then GridTable(iCol, iRow).Selected = True : Exit Sub
                Else
                    If GridTable(iCol, iRow).Value.ToString.ToLower = sValue.ToLower Then GridTable(iCol, iRow).Selected = True : Exit Sub
                End If
            Else
                If bSize Then
                    If GridTable(iCol, iRow).Value.ToString Like "*" & sValue & "*" Then GridTable(iCol, iRow).Selected = True : Exit Sub
                Else
                    If GridTable(iCol, iRow).Value.ToString.ToLower Like "*" & sValue.ToLower & "*" Then GridTable(iCol, iRow).Selected = True : Exit Sub
                End If
            End If
        Next
    End Sub


End Class
