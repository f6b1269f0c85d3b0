' Shows a catalogue of software packages held in the "tMenu" table of fConfigData: categories in
' the tree, entries in the list, and a double-click loads a plug-in form from a DLL named after
' the entry's class and shows it modally. Search results are kept as rows whose fID starts with
' "00" under parent "00". ClearSearchData removes them, SearchManual refills them from a keyword
' match, and SearchAuto starts a background worker (P8SearchWorkProc) that asks each plug-in's
' OnP8Search what it finds before P8SearchCompleteProc writes the hits back. Load runs in a fixed
' order: clear old search rows, apply the look from config, build the toolbar labels, then build
' the tree, which starts the automatic search. Toolbar labels and menu items route to the
' searches, to tool dialogs created by reflection, or to external programs named in config.
Imports SysProg
Imports CommLib.clsFile
Imports CommLib.clsComm
Imports CommLib.clsMenu
Imports CommLib

''' <summary>
''' CurMenu is the IP8Common member; the selected entry reaches plug-ins through it, and LoadP8Form
''' passes it to OnStart.
''' </summary>
Public Class frmMain
    Implements IP8Common

    ''' <summary>
    ''' Set from the double-clicked list item and filled with the collect format and config before
    ''' the plug-in starts; it is read back through CurMenu.
    ''' </summary>
    Private mCurMenu As clsMenu
    ''' <summary>
    ''' Read once at load from FormFormat/CollectFormat and copied onto every entry that is
    ''' launched.
    ''' </summary>
    Private mCollectFormat As String
    ''' <summary>
    ''' Root node of the last tree selection; it is collapsed when the user moves to a different
    ''' root.
    ''' </summary>
    Private mSelectNode As TreeNode
    ''' <summary>
    ''' Becomes True once a background search has begun, so any later automatic search first asks
    ''' for confirmation.
    ''' </summary>
    Private mbFirst As Boolean = False
    Private mImgOld As Bitmap
    Private mImgNew As Bitmap
    ''' <summary>
    ''' True while an automatic search is running. SearchAuto sets it, and it is cleared when the
    ''' user declines or in P8SearchCompleteProc's Finally.
    ''' </summary>
    Private mbSearch As Boolean

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Prompts for a keyword and replaces the search rows with copies of every detail entry whose
    ''' name contains it. An empty input or Cancel returns "", so the method exits before any row is
    ''' touched.
    ''' </summary>
    Private Sub SearchManual()
        Dim sInput As String = ""
        Dim tbTmp As Data.DataTable
        Dim NewRow As DataRowView
        Dim iPos As Integer

        Dim dvTree As DataView
        Dim arParent As New ArrayList

        sInput = InputBox("请输入查找软件关键字" & vbCrLf & "例如: 江苏税软", Text)
        If sInput = "" Then Exit Sub

        ' Selects earlier search rows (fID starting "00", level above 1); rows at level 1 or below
        ' are kept.
        dvTree = New DataView(fConfigData.Tables("tMenu"), "fID like '00%' and fLevel>1 ", "fID", DataViewRowState.CurrentRows)
        dvTree.AllowDelete = True
        ' Count is evaluated once, and each Delete(0) moves the next row to index 0. Three
        ' matching rows therefore take three Delete(0) calls and leave the view empty.
        For iPos = 0 To dvTree.Count - 1
            dvTree.BeginInit()
            dvTree.Delete(0)
            dvTree.EndInit()
        Next
        ' Commits the deletions so the rows leave the table instead of lingering in the Deleted
        ' state.
        fConfigData.AcceptChanges()

        ' Only detail rows outside the "00" branch are searched, so earlier copies never match
        ' again. The % wildcards make this a substring match, and doubling single quotes keeps a
        ' keyword such as O'X inside one literal.
        dvTree = New DataView(fConfigData.Tables("tMenu"), "not fID like '00%' and fIsDetail = 1 and fName like '%" & sInput.Replace("'", "''") & "%'", "fID", DataViewRowState.CurrentRows)
        dvTree.AllowNew = True
        ' The snapshot fixes the list of matches before rows are added through the same view.
        tbTmp = dvTree.ToTable

        For iPos = 0 To tbTmp.Rows.Count - 1
            NewRow = dvTree.AddNew
            NewRow.BeginEdit()
            ' The "00" prefix puts the copy under the search branch so the next clear removes it;
            ' for example "0305" becomes "000305". Parent "00" and level 2 place it under that
            ' category.
            NewRow.Item("fID") = "00" & tbTmp.Rows(iPos).Item("fID")
            NewRow.Item("fName") = tbTmp.Rows(iPos).Item("fName")
            NewRow.Item("fParent") = "00"
            NewRow.Item("fLevel") = "2"
            NewRow.Item("fIsDetail") = "1"
            NewRow.Item("fClass") = tbTmp.Rows(iPos).Item("fClass")
            NewRow.EndEdit()
        Next
        fConfigData.AcceptChanges()

        ' The first root in fID order is selected and the handler is called directly, because
        ' AfterSelect does not fire when that node is already selected. The handler ignores its
        ' arguments.
        If tbTmp.Rows.Count > 0 Then
            tvMenu.SelectedNode = tvMenu.Nodes.Item(0)
            tvMenu_AfterSelect(Nothing, Nothing)
            MsgBox("找到匹配关键字 [" & sInput & "] 的软件共 " & tbTmp.Rows.Count & " 个!", MsgBoxStyle.Information, "")
        Else
            MsgBox("未找到匹配关键字 [" & sInput & "] 的软件!", MsgBoxStyle.Information, "")
        End If

    End Sub

    ''' <summary>
    ''' Builds a flat table of every detail entry outside the search branch, holding its name, its
    ''' class and its parent's name, for the background search. It is called on the UI thread
    ''' through Invoke.
    ''' </summary>
    Private Function GetSearchData() As DataTable

        Dim tbTmp As Data.DataTable
        Dim NewRow As Data.DataRow
        Dim NewCol As Data.DataColumn
        Dim tbDat As New DataTable("tMenu")
        Dim dvTree As DataView
        Dim iPos As Integer

        NewCol = New Data.DataColumn("fName")
        tbDat.Columns.Add(NewCol)
        NewCol = New Data.DataColumn("fClass")
        tbDat.Columns.Add(NewCol)
        NewCol = New Data.DataColumn("fParName")
        tbDat.Columns.Add(NewCol)

        dvTree = New DataView(ModMain.fConfigData.Tables("tMenu"), "not fID like '00%' and fIsDetail = 1", "fID", DataViewRowState.CurrentRows)
        tbTmp = dvTree.ToTable

        For iPos = 0 To tbTmp.Rows.Count - 1
            NewRow = tbDat.NewRow
            NewRow.Item("fName") = tbTmp.Rows(iPos)("fName")
            NewRow.Item("fClass") = tbTmp.Rows(iPos)("fClass")
            ' The same view is refiltered to the parent ID; tbTmp is already a snapshot, so the
            ' loop is unaffected. If no parent row exists, Rows(0) raises, Invoke carries the
            ' exception to the worker's Catch, and the search ends with the message as its result.
            dvTree.RowFilter = "fID='" & tbTmp.Rows(iPos)("fParent") & "'"
            NewRow.Item("fParName") = dvTree.ToTable.Rows(0)("fName")
            tbDat.Rows.Add(NewRow)
        Next
        GetSearchData = tbDat

    End Function

    ''' <summary>
    ''' Runs as DoWork, with o being the AsyncHelper that owns the progress window. It collects one
    ''' Hashtable per hit, holding sName and sClass, and sets e.Result to that ArrayList, or to the
    ''' exception message on failure.
    ''' </summary>
    Private Sub P8SearchWorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Dim sDllFile As String
        Dim sName As String
        Dim sClass As String
        Dim aryReturn As New ArrayList
        Dim arResult As New ArrayList
        Dim hashPara As New Hashtable

        Try
            ' Setting this makes the next SearchAuto call ask before searching again.
            mbFirst = True
            ' The menu table is the UI's, which reads and changes it meanwhile (tree, manual
            ' search): it is cleared (ClearSearchData, as at load) and read on the UI thread
            ' (Invoke), and the search works on its own copy, tbData.
            Me.Invoke(New MethodInvoker(AddressOf ClearSearchData))

            Dim tbData As DataTable = Me.Invoke(New Func(Of DataTable)(AddressOf GetSearchData))
            For iPos As Integer = 0 To tbData.Rows.Count - 1

                ' Line breaks are dropped from the name, and only the class text before "#" is
                ' used. For example "abc.frmX#opt" loads type "abc.frmX" from "abc.dll" in the
                ' startup folder.
                sName = tbData.Rows(iPos)("fName").ToString.Replace(vbCrLf, "")
                sClass = Split(tbData.Rows(iPos)("fClass"), "#")(0)

                DirectCast(o, AsyncHelper).SetTipText("正在搜索 " & tbData.Rows(iPos)("fParName") & " ... ")
                ' For a name such as "Name@Ver", the part before the first "@" becomes the default
                ' display name "Name".
                If sName Like "*@*" Then
                    sDllFile = Split(sName, "@")(0)
                Else
                    sDllFile = sName
                End If
                DirectCast(o, AsyncHelper).SetTipText("正在搜索 " & sDllFile & " ... ")

                ' Nothing here means no DLL, no type, no OnP8Search, or an error, and the entry is
                ' skipped. The plug-in form is made on the UI thread (Invoke), like every other form.
                aryReturn = Me.Invoke(New Func(Of String, String, ArrayList)(AddressOf LoadSearchData), Application.StartupPath & "\" & Split(sClass, ".")(0) & ".dll", sClass)
                If Not IsNothing(aryReturn) Then
                    ' A single hit reuses the "#"-stripped class and appends "|" plus sPara when
                    ' the plug-in supplies one: "abc.frmX" with sPara "p1" becomes "abc.frmX|p1".
                    ' LVItem_DoubleClick later splits at "|" and passes "p1" to OnStart.
                    If aryReturn.Count = 1 Then
                        hashPara = New Hashtable
                        If CType(aryReturn(0), Hashtable)("sPara") <> "" Then sClass &= ("|" & CType(aryReturn(0), Hashtable)("sPara"))
                        ' A missing or empty sName falls back to the name derived from the entry.
                        If CType(aryReturn(0), Hashtable)("sName") Is Nothing OrElse CType(aryReturn(0), Hashtable)("sName") = "" Then
                            hashPara.Add("sName", sDllFile)
                        Else
                            hashPara.Add("sName", CType(aryReturn(0), Hashtable)("sName"))
                        End If
                        hashPara.Add("sClass", sClass)
                        arResult.Add(hashPara)
                    Else
                        sClass = tbData.Rows(iPos)("fClass")
                        For iIndex As Integer = 0 To aryReturn.Count - 1
                            hashPara = New Hashtable
                            sClass = tbData.Rows(iPos)("fClass")
                            If CType(aryReturn(iIndex), Hashtable)("sPara") <> "" Then sClass &= ("|" & CType(aryReturn(iIndex), Hashtable)("sPara"))
                            If CType(aryReturn(iIndex), Hashtable)("sName") Is Nothing OrElse CType(aryReturn(iIndex), Hashtable)("sName") = "" Then
                                hashPara.Add("sName", sDllFile)
                            Else
                                hashPara.Add("sName", CType(aryReturn(iIndex), Hashtable)("sName"))
                            End If
                            hashPara.Add("sClass", sClass)
                            arResult.Add(hashPara)
                        Next
                    End If
                End If

            Next

            ' More hits come from a fixed file on C:. It is copied to "zt.tmp" in the temp folder
            ' (any old copy is deleted first) and read only when DoExchange returns True. Each
            ' line is trimmed and split on a tab into name and class; a line without a tab makes
            ' sdat(1) raise and ends the search through the Catch.
            Dim sFileName As String = "C:\as.xml"
            Dim sTmpXML As String = System.IO.Path.GetTempPath() & "zt.tmp"
            If IO.File.Exists(sFileName) Then
                If IO.File.Exists(sTmpXML) Then
                    System.IO.File.Delete(sTmpXML)
                End If
                clsFile.xCopy(sFileName, sTmpXML)
                If DoExchange(sTmpXML) Then

                    Dim sr As New System.IO.StreamReader(sTmpXML, System.Text.Encoding.Default)
                    Dim sdat() As Object
                    Do While Not sr.EndOfStream
                        hashPara = New Hashtable
                        sdat = Split(Trim(sr.ReadLine()), vbTab)
                        hashPara.Add("sName", sdat(0))
                        hashPara.Add("sClass", sdat(1))
                        arResult.Add(hashPara)
                    Loop
                    sr.Close()
                End If
            End If
            ' File.Delete raises nothing when the file is absent, so this also runs when no copy
            ' was made.
            System.IO.File.Delete(sTmpXML)


            e.Result = arResult
        Catch vError As Exception
            ' A failure is returned as a string; the completion handler does not treat it as a
            ' list, so it reports that nothing was found.
            e.Result = vError.Message
        Finally
            ' The progress window is closed on success and on failure alike.
            DirectCast(o, AsyncHelper).DisposeProgress()
        End Try

    End Sub

    ''' <summary>
    ''' Writes the worker's hits into tMenu as search rows, then refreshes the tree selection and
    ''' the list.
    ''' </summary>
    Private Sub P8SearchCompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Dim arResult As New ArrayList
        Try
            Dim tbTree As Data.DataView
            Dim NewRow As DataRowView
            ' Any result that is not an ArrayList, such as an error message, leaves arResult
            ' empty.
            If e.Result.GetType() Is GetType(ArrayList) Then arResult = e.Result
            If arResult.Count <= 0 Then
                MsgBox("采集软件未能自动识别本机财务软件，请手动寻找!如需帮助请拨打服务热线：400-000-0000 400-000-0001", MsgBoxStyle.Information, "")
                Exit Sub
            End If
            ' DefaultView covers the whole table, so AddNew simply appends rows.
            tbTree = fConfigData.Tables("tMenu").DefaultView
            tbTree.AllowNew = True

            For iPos As Integer = 0 To arResult.Count - 1
                NewRow = tbTree.AddNew()
                NewRow.BeginEdit()
                ' IDs follow result order: the third hit becomes "00" & "03" = "0003". From the
                ' hundredth hit on, Format gives three digits, for example "00100". Old search
                ' rows were already cleared when the worker started.
                NewRow.Item("fID") = "00" & Format(iPos + 1, "00")
                NewRow.Item("fName") = CType(arResult(iPos), Hashtable)("sName")
                NewRow.Item("fParent") = "00"
                NewRow.Item("fLevel") = "2"
                NewRow.Item("fIsDetail") = "1"
                NewRow.Item("fClass") = CType(arResult(iPos), Hashtable)("sClass")
                NewRow.EndEdit()
            Next
            fConfigData.AcceptChanges()
            If tvMenu.Nodes.Count > 0 Then
                tvMenu.SelectedNode = tvMenu.Nodes(0)
                tvMenu_AfterSelect(Nothing, Nothing)
            End If

        Catch vError As Exception
            MsgBox(vError.Message, MsgBoxStyle.Exclamation, "")
        Finally
            ' Finally also runs on the Exit Sub above, so the flag is always reset after
            ' completion.
            mbSearch = False
        End Try
    End Sub

    ''' <summary>
    ''' Removes every search row, using the same Delete(0) loop as SearchManual. It runs at load
    ''' and, through Invoke, from the worker. On Error Resume Next means a missing table or a failed
    ''' delete cannot stop either caller.
    ''' </summary>
    Private Sub ClearSearchData()

        On Error Resume Next
        If fConfigData Is Nothing Then Exit Sub
        Dim dvTree As DataView = New DataView(fConfigData.Tables("tMenu"), "fID like '00%' and fLevel>1 ", "fID", DataViewRowState.CurrentRows)
        dvTree.AllowDelete = True
        For iPos As Integer = 0 To dvTree.Count - 1
            dvTree.BeginInit()
            dvTree.Delete(0)
            dvTree.EndInit()
        Next
        fConfigData.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Ignores the call while a search is running and asks for confirmation after the first run. It
    ''' starts the worker with a progress window and returns at once; the results arrive later in
    ''' P8SearchCompleteProc.
    ''' </summary>
    Private Function SearchAuto() As Boolean

        If mbSearch Then Exit Function
        mbSearch = True
        If mbFirst Then
            If MsgBox("是否确定重新进行智能搜索?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "") = MsgBoxResult.No Then
                mbSearch = False
                Exit Function
            End If
        End If
        Dim wp As New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iUp_Down, SysProg.SysProgress.AviType.iFind)
        wp.SetTipText("正在搜索...")
        AddHandler wp.DoWork, New System.ComponentModel.DoWorkEventHandler(AddressOf P8SearchWorkProc)
        AddHandler wp.RunWorkerCompleted, New System.ComponentModel.RunWorkerCompletedEventHandler(AddressOf P8SearchCompleteProc)
        wp.RunWorkerAsync()

    End Function

    ''' <summary>
    ''' Builds the tree from non-detail rows in fID order. A row with a null or empty parent becomes
    ''' a root, and every other row attaches to the most recently added root. Each child must
    ''' therefore sort after its own root and before the next one, so "01" then "0101" nests
    ''' correctly. Errors are logged and the function returns False.
    ''' </summary>
    Private Function LoadSystemMenu() As Boolean
        On Error GoTo HError
        Dim tbTree As Data.DataTable = Nothing
        Dim dvTree As New DataView(fConfigData.Tables("tMenu"), "fIsDetail = 0 ", "fID ", DataViewRowState.CurrentRows)
        tbTree = dvTree.ToTable

        tvMenu.Nodes.Clear()
        tvMenu.ShowLines = False
        tvMenu.ShowPlusMinus = False
        tvMenu.ImageList = m_ImageTree

        ' With no category rows, the function returns before adding the letter group or starting
        ' the search.
        If IsNothing(tbTree) OrElse tbTree.Rows.Count = 0 Then
            Return True
        End If

        Dim tnRoot As TreeNode '1、先读root
        For iPos As Integer = 0 To tbTree.Rows.Count - 1
            If IsDBNull(tbTree.Rows(iPos).Item("fParent")) OrElse tbTree.Rows(iPos).Item("fParent") = "" Then
                tnRoot = New TreeNode
                tnRoot.Text = tbTree.Rows(iPos).Item("fName")
                tnRoot.ImageKey = "treeclose"
                tnRoot.SelectedImageKey = "treeopen"
                tnRoot.Tag = tbTree.Rows(iPos).Item("fID")
                tvMenu.Nodes.Add(tnRoot)
            Else
                tnRoot = New TreeNode
                tnRoot.Text = tbTree.Rows(iPos).Item("fName")
                tnRoot.ImageKey = "treeitem"
                tnRoot.SelectedImageKey = "treeitem"
                tnRoot.Tag = tbTree.Rows(iPos).Item("fID")
                ' Attaches to the last root added. A child that sorts before any root hits
                ' Nodes(-1) and goes to HError.
                tvMenu.Nodes(tvMenu.Nodes.Count - 1).Nodes.Add(tnRoot)
            End If
        Next

        LoadLetter(tbTree)

        ' Every tree load ends by starting the automatic search.
        SearchAuto()

        Return True

HError:
        Debug.WriteLine("OnLoadSystemMenu" & Err.Description)

    End Function

    ''' <summary>
    ''' Adds a "by first letter" root with eight group children; each Tag holds the comma list that
    ''' LoadSystemMenuItem matches initials against. Insert(Count - 1) puts it just before the last
    ''' root: roots A, B, C become A, B, letter group, C.
    ''' </summary>
    Private Sub LoadLetter(ByVal tbTree As Data.DataTable)

        If tvMenu.Nodes.Count = 0 Then Exit Sub
        Dim tnRoot As TreeNode '1、先读root
        Dim tnLet As New TreeNode
        tnLet.Text = "按首字母"
        tnLet.ImageKey = "treeclose"
        tnLet.SelectedImageKey = "treeopen"
        tnLet.Tag = "letter"
        tnRoot = New TreeNode
        tnRoot.Text = "A,B,C,D"
        tnRoot.ImageKey = "treeitem"
        tnRoot.SelectedImageKey = "treeitem"
        tnRoot.Tag = "A,B,C,D"
        tnLet.Nodes.Add(tnRoot)
        tnRoot = New TreeNode
        tnRoot.Text = "E,F,G"
        tnRoot.ImageKey = "treeitem"
        tnRoot.SelectedImageKey = "treeitem"
        tnRoot.Tag = "E,F,G"
        tnLet.Nodes.Add(tnRoot)
        tnRoot = New TreeNode
        tnRoot.Text = "H,I,J,K"
        tnRoot.ImageKey = "treeitem"
        tnRoot.SelectedImageKey = "treeitem"
        tnRoot.Tag = "H,I,J,K"
        tnLet.Nodes.Add(tnRoot)
        tnRoot = New TreeNode
        tnRoot.Text = "L,M,N"
        tnRoot.ImageKey = "treeitem"
        tnRoot.SelectedImageKey = "treeitem"
        tnRoot.Tag = "L,M,N"
        tnLet.Nodes.Add(tnRoot)
        tnRoot = New TreeNode
        tnRoot.Text = "O,P,Q"
        tnRoot.ImageKey = "treeitem"
        tnRoot.SelectedImageKey = "treeitem"
        tnRoot.Tag = "O,P,Q"
        tnLet.Nodes.Add(tnRoot)
        tnRoot = New TreeNode
        tnRoot.Text = "R,S,T"
        tnRoot.ImageKey = "treeitem"
        tnRoot.SelectedImageKey = "treeitem"
        tnRoot.Tag = "R,S,T"
        tnLet.Nodes.Add(tnRoot)
        tnRoot = New TreeNode
        tnRoot.Text = "U,V,W"
        tnRoot.ImageKey = "treeitem"
        tnRoot.SelectedImageKey = "treeitem"
        tnRoot.Tag = "U,V,W"
        tnLet.Nodes.Add(tnRoot)
        tnRoot = New TreeNode
        tnRoot.Text = "X,Y,Z"
        tnRoot.ImageKey = "treeitem"
        tnRoot.SelectedImageKey = "treeitem"
        tnRoot.Tag = "X,Y,Z"
        tnLet.Nodes.Add(tnRoot)
        tvMenu.Nodes.Insert(tvMenu.Nodes.Count - 1, tnLet)
        fConfigData.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Gives a lowercase initial for the first character. The hex text of Asc is compared as a
    ''' string against the ranges, and any value outside them returns the character itself.
    ''' Single-byte characters give short hex such as "41" for "A", which sorts below every "FFFF…"
    ''' bound and so falls to Case Else. An empty string makes Asc raise.
    ''' </summary>
    Private Function GetLetter(ByVal sContent As String) As String

        Dim vTmp As String = Hex(Asc(sContent))

        Select Case vTmp
            Case "FFFFB0A1" To "FFFFB0C4"
                Return "a"
            Case "FFFFB0C5" To "FFFFB2C0"
                Return "b"
            Case "FFFFB2C1" To "FFFFB4ED"
                Return "c"
            Case "FFFFB4EE" To "FFFFB6E9"
                Return "d"
            Case "FFFFB6EA" To "FFFFB7A1"
                Return "e"
            Case "FFFFB7A2" To "FFFFB8C0"
                Return "f"
            Case "FFFFB8C1" To "FFFFB9FD"
                Return "g"
            Case "FFFFB9FE" To "FFFFBBF6"
                Return "h"
            Case "FFFFBBF7" To "FFFFBFA5"
                Return "j"
            Case "FFFFBFA6" To "FFFFC0AB"
                Return "k"
            Case "FFFFC0AC" To "FFFFC2E7"
                Return "l"
            Case "FFFFC2E8" To "FFFFC4C2"
                Return "m"
            Case "FFFFC4C3" To "FFFFC5B5"
                Return "n"
            Case "FFFFC5B6" To "FFFFC5BD"
                Return "o"
            Case "FFFFC5BE" To "FFFFC6D9"
                Return "p"
            Case "FFFFC6DA" To "FFFFC8BA"
                Return "q"
            Case "FFFFC8BB" To "FFFFC8F5"
                Return "r"
            Case "FFFFC8F6" To "FFFFCBF9"
                Return "s"
            Case "FFFFCBFA" To "FFFFCDD9"
                Return "t"
            Case "FFFFCDDA" To "FFFFCEF3"
                Return "w"
            Case "FFFFCEF4" To "FFFFD188"
                Return "x"
            Case "FFFFD189" To "FFFFD4D0"
                Return "y"
            Case "FFFFD4D1" To "FFFFD7F9"
                Return "z"
            Case Else
                Return Mid(sContent, 1, 1)
        End Select

    End Function

    ''' <summary>
    ''' Fills the list for the node selected in the tree. A letter group lists every detail entry
    ''' whose initial occurs in the group's Tag. Any other node lists the detail children of sKey,
    ''' sorted by name for a two-character key and by ID otherwise. Errors are only logged.
    ''' </summary>
    Private Function LoadSystemMenuItem(ByVal sKey As String) As Boolean
        On Error GoTo HError
        Dim blRet As Boolean = False
        Dim bLetter As Boolean = False
        Dim dvTree As DataView
        ' Requires a selected node; the letter branch is chosen by the parent's Tag, not by the
        ' key text.
        If Not IsNothing(tvMenu.SelectedNode.Parent) AndAlso tvMenu.SelectedNode.Parent.Tag = "letter" Then
            bLetter = True
            dvTree = New DataView(fConfigData.Tables("tMenu"), " fIsDetail = 1  ", "fname asc", DataViewRowState.CurrentRows)
        Else
            bLetter = False
            dvTree = New DataView(fConfigData.Tables("tMenu"), "fParent = '" & sKey & "' and fIsDetail = 1 ", IIf(Len(sKey) = 2, "fName", "fID"), DataViewRowState.CurrentRows)
        End If
        dim tbTree as System.Data.DataTable = dvTree.ToTable

        LVItem.Items.Clear()
        LVItem.SmallImageList = m_ImageList
        LVItem.View = View.List
        ' Sorting must be set before items are added; None keeps the DataView's order for category
        ' lists.
        If bLetter Then LVItem.Sorting = SortOrder.Ascending Else LVItem.Sorting = SortOrder.None
        If tbTree.Rows.Count = 0 Then Return True

        Dim lviItem As ListViewItem
        Dim mMenu As clsMenu
        For iPos As Integer = 0 To tbTree.Rows.Count - 1
            ' Example: under "A,B,C,D", a name whose GetLetter result is "b" is kept because "b"
            ' occurs in "a,b,c,d".
            If bLetter AndAlso sKey.ToLower.IndexOf(GetLetter(tbTree.Rows(iPos)("fName")).ToLower) = -1 Then Continue For
            mMenu = New clsMenu
            ' Null fID and numeric IDs get defaults; the remaining columns are assigned directly,
            ' so they must hold values in the table.
            mMenu.fID = IIf(IsDBNull(tbTree.Rows(iPos)("fID")), "", tbTree.Rows(iPos)("fID"))
            mMenu.fClass = tbTree.Rows(iPos)("fClass")
            mMenu.fID1 = IIf(IsDBNull(tbTree.Rows(iPos)("fID1")), 0, tbTree.Rows(iPos)("fID1"))
            mMenu.fID2 = IIf(IsDBNull(tbTree.Rows(iPos)("fID2")), 0, tbTree.Rows(iPos)("fID2"))
            mMenu.fID3 = IIf(IsDBNull(tbTree.Rows(iPos)("fID3")), 0, tbTree.Rows(iPos)("fID3"))
            mMenu.fIsDetail = tbTree.Rows(iPos)("fIsDetail")
            mMenu.fLevel = tbTree.Rows(iPos)("fLevel")
            mMenu.fName = tbTree.Rows(iPos)("fName")
            mMenu.fParent = tbTree.Rows(iPos)("fParent")
            lviItem = New ListViewItem
            ' Each "@" in the name becomes a line break in the list. The title given to the
            ' plug-in strips the breaks out again.
            lviItem.Text = tbTree.Rows(iPos)("fName").ToString.Replace("@", vbCrLf)
            lviItem.ImageKey = "listitem"
            lviItem.Tag = mMenu
            LVItem.Items.Add(lviItem)
        Next
        LVItem.Sort()
        Return blRet

HError:
        Debug.WriteLine("OnLoadSystemMenuItem" & Err.Description)

    End Function

    ''' <summary>
    ''' Loads the assembly at vDll and creates vType with its parameterless constructor. A missing
    ''' file or type shows a message and returns Nothing. Any other error, including an instance
    ''' that is not a Form, returns Nothing silently through HError.
    ''' </summary>
    Private Function GetObject(ByVal vDll As String, ByVal vType As String) As Form
        On Error GoTo HError

        If Not IO.File.Exists(vDll) Then
            MsgBox("未找到指定模块 ! ", MsgBoxStyle.Critical, "")
            Return Nothing
        End If

        Dim a As Reflection.Assembly = Reflection.Assembly.LoadFrom(vDll)
        Dim t As Type = a.GetType(vType)

        If IsNothing(t) Then
            MsgBox("未找到指定模块 ! ", MsgBoxStyle.Critical, "")
            Return Nothing
        End If

        GetObject = Activator.CreateInstance(t)

        Exit Function
HError:

    End Function

    ''' <summary>
    ''' Loads the plug-in the same way, without messages, and returns the late-bound result of its
    ''' public instance OnP8Search. The worker reads sName and sPara from each Hashtable in that
    ''' list. A missing file, type or method, or any error, gives Nothing.
    ''' </summary>
    Private Function LoadSearchData(ByVal vDll As String, ByVal vType As String) As ArrayList
        On Error GoTo HError
        If Not IO.File.Exists(vDll) Then Return Nothing

        Dim obj As Object
        Dim a As Reflection.Assembly = Reflection.Assembly.LoadFrom(vDll)
        Dim t As Type = a.GetType(vType)

        If IsNothing(t) Then Return Nothing
        obj = Activator.CreateInstance(t)

        Dim meth As Reflection.MethodInfo = t.GetMethod("OnP8Search", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        If Not meth Is Nothing Then 'If a function with this name isn't found in the class,
            Return obj.OnP8Search() 'it returns Nothing so you need to check for that
        Else
            Return Nothing
        End If

        Exit Function
HError:
        Return Nothing

    End Function

    ''' <summary>
    ''' Creates the plug-in form, sets its owner and title, and works out an export folder. It calls
    ''' OnStart with the title, that folder, the extra text sOther and CurMenu, then shows the form
    ''' modally. A progress window covers OnStart and is closed before the dialog opens.
    ''' </summary>
    Private Sub LoadP8Form(ByVal vDll As String, ByVal vType As String, ByVal sOther As String)
        On Error GoTo HError
        Dim obj As Object
        Dim sExpPath As String = ""

        If Not IO.File.Exists(vDll) Then
            MsgBox("暂不支持此财务软件 ! ", MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Dim a As Reflection.Assembly = Reflection.Assembly.LoadFrom(vDll)
        Dim t As Type = a.GetType(vType)

        If IsNothing(t) Then
            MsgBox("暂不支持此财务软件 ! ", MsgBoxStyle.Critical, "")
            Exit Sub
        End If

        Dim wprocess As New SysProg.SysProgress(Me, SysProg.SysProgress.FormStyle.iUp_Down, SysProg.SysProgress.AviType.iNone)
        wprocess.SetTipText("正在启动帐套搜索引擎...")

        obj = Activator.CreateInstance(t)
        obj.Owner = Me
        obj.Text = LVItem.SelectedItems(0).Text.Replace(vbCrLf, "")

        ' An app on a fixed or removable drive exports to a folder at that drive's root; for
        ' example, an app under E:\tool uses E:\ plus the folder name. Any other drive type uses
        ' that folder on the desktop.
        Select Case clsComm.xGetDriverType(Application.StartupPath)
            Case IO.DriveType.Removable, IO.DriveType.Fixed
                sExpPath = System.IO.Path.GetPathRoot(Application.StartupPath) & "数据导出"
            Case Else
                sExpPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop) & "\数据导出"
        End Select

        obj.OnStart(LVItem.SelectedItems(0).Text.Replace(vbCrLf, ""), sExpPath, sOther, CurMenu)

        wprocess.Dispose()

        Me.WindowState = FormWindowState.Maximized
        obj.ShowDialog()
        Activate()
' Reached after the dialog closes and, through GoTo, from HError, so the progress window is
' disposed on both paths.
Frm:
        If Not IsNothing(wprocess) Then wprocess.Dispose()

        Exit Sub
' Errors are reported and the main window is restored, even when the plug-in failed part-way.
HError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Me.WindowState = FormWindowState.Maximized
        Activate()

        GoTo Frm

    End Sub

    ''' <summary>
    ''' Applies the caption, icon, banner, toolbar and tree or list icons named under FormFormat in
    ''' the config. An image that is not found leaves the designer's image in place, and any error
    ''' silently skips the remaining steps.
    ''' </summary>
    Private Sub FormatForm()
        On Error GoTo HError
        Dim obj As Object
        Dim sFile As String = CommLib.DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "Caption")

        Me.Text = sFile

        sFile = CommLib.DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "image-app")
        obj = CommLib.DBExpand.xGetIcon(fConfigData, sFile)
        If Not IsNothing(obj) Then Me.Icon = CType(obj, System.Drawing.Icon)

        sFile = CommLib.DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "image-left")
        obj = CommLib.DBExpand.xGetImage(fConfigData, sFile)
        If Not IsNothing(obj) Then picLeft.Image = obj

        sFile = CommLib.DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "image-middle")
        obj = CommLib.DBExpand.xGetImage(fConfigData, sFile)
        If Not IsNothing(obj) Then
            picMiddle.Image = obj
            pnTop.BackgroundImage = obj
        End If

        sFile = CommLib.DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "image-right")
        obj = CommLib.DBExpand.xGetImage(fConfigData, sFile)
        If Not IsNothing(obj) Then picRight.Image = obj

        sFile = CommLib.DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "image-toolbar")
        obj = CommLib.DBExpand.xGetImage(fConfigData, sFile)
        If Not IsNothing(obj) Then MenuMain.BackgroundImage = obj

        sFile = CommLib.DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "image-treeopen")
        obj = CommLib.DBExpand.xGetIcon(fConfigData, sFile)
        If Not IsNothing(obj) Then
            ' Removing the key first keeps keys unique, so nodes that use "treeopen" pick up the
            ' new icon.
            m_ImageTree.Images.RemoveByKey("treeopen")
            m_ImageTree.Images.Add("treeopen", obj)
        End If

        sFile = CommLib.DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "image-treeclose")
        obj = CommLib.DBExpand.xGetIcon(fConfigData, sFile)
        If Not IsNothing(obj) Then
            m_ImageTree.Images.RemoveByKey("treeclose")
            m_ImageTree.Images.Add("treeclose", obj)
        End If

        sFile = CommLib.DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "image-treeitem")
        obj = CommLib.DBExpand.xGetIcon(fConfigData, sFile)
        If Not IsNothing(obj) Then
            m_ImageTree.Images.RemoveByKey("treeitem")
            m_ImageTree.Images.Add("treeitem", obj)
        End If

        sFile = CommLib.DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "image-listitem")
        obj = CommLib.DBExpand.xGetIcon(fConfigData, sFile)
        If Not IsNothing(obj) Then
            m_ImageList.Images.RemoveByKey("listitem")
            m_ImageList.Images.Add("listitem", obj)
        End If


        Exit Sub
HError:

    End Sub

    Private Sub frmMain_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelp()
    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Turns off the WinForms check that raises on control access from other threads; the
        ' worker still routes table work through Invoke.
        Control.CheckForIllegalCrossThreadCalls = False
        Try
            Activate()

            mCollectFormat = CommLib.DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "CollectFormat")

            ' Without a config that holds tMenu, the window stays empty after a message.
            If Not IsNothing(fConfigData) AndAlso fConfigData.Tables.Contains("tMenu") Then
            Else
                MsgBox("菜单配置信息不存在 ! ", MsgBoxStyle.Exclamation, "")
                Exit Sub
            End If

            ' Old search rows go first. The image lists are set before the tree uses their keys,
            ' and the tree load then starts the search. Exceptions in these steps are swallowed.
            ClearSearchData()
            FormatForm()
            LoadSystemTool()
            LoadSystemMenu()

        Catch vError As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Labels the toolbar with the eight tool names minus those listed in HideTool, a comma list
    ''' matched after trimming. Remaining names shift left: hiding the second tool makes lblTool1
    ''' show the third name. lblTool0 must exist, because new labels take its Top. Each new label
    ''' sits 30 pixels right of the previous one.
    ''' </summary>
    Private Function LoadSystemTool() As Boolean
        Dim aryTool As New ArrayList
        Dim sHideTool As String = ""

        aryTool.Add("智能搜索")
        aryTool.Add("手工搜索")
        aryTool.Add("文档搜索")
        aryTool.Add("主机搜索")
        aryTool.Add("数据备份")
        aryTool.Add("解密工具")
        aryTool.Add("恢复工具")
        aryTool.Add("远程协助")

        sHideTool = CommLib.DBExpand.xReadSystemProFile(fConfigData, "FormFormat", "HideTool")
        If sHideTool <> "" Then
            Dim btmp() As String = Split(sHideTool, ",")
            Dim iLen As Integer = btmp.Length
            For iPos As Integer = 0 To iLen - 1
                If aryTool.Contains(btmp(iPos).Trim) Then aryTool.Remove(btmp(iPos).Trim)
            Next
        End If

        Dim lblName As Label
        For iPos As Integer = 0 To aryTool.Count - 1
            lblName = pnTop.Controls("lblTool" & iPos)
            If IsNothing(lblName) Then
                lblName = New Label
                lblName.Name = "lblTool" & iPos
                lblName.Text = aryTool(iPos)
                lblName.AutoSize = True
                lblName.Top = lblTool0.Top
                lblName.BackColor = Color.Transparent
                ' The previous label always exists, because the loop fills lblTool0, lblTool1 and
                ' so on in order.
                lblName.Left = pnTop.Controls("lblTool" & (iPos - 1)).Left + pnTop.Controls("lblTool" & (iPos - 1)).Width + 30
                pnTop.Controls.Add(lblName)
            Else
                pnTop.Controls("lblTool" & iPos).Text = aryTool(iPos)
            End If
            lblName.Visible = True

            ' Clicks dispatch on label text rather than position, so hidden tools do not shift
            ' actions. Handlers are added on every call, and the form calls this once at load.
            AddHandler lblName.Click, AddressOf picBorder_Click
            AddHandler lblName.MouseEnter, AddressOf picBorder_MouseEnter
            AddHandler lblName.MouseLeave, AddressOf picBorder_MouseLeave
            lblName.BringToFront()
        Next

        Return True

    End Function

    ''' <summary>
    ''' The tree has only two levels, so a child's parent is its root.
    ''' </summary>
    Private Function GetRootNode(ByVal e As TreeNode) As TreeNode
        If e.Parent Is Nothing Then Return e Else Return e.Parent
    End Function

    ''' <summary>
    ''' Also called directly with Nothing arguments; it reads only tvMenu.SelectedNode. Choosing a
    ''' node under a different root collapses the previously used root.
    ''' </summary>
    Private Sub tvMenu_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvMenu.AfterSelect

        If tvMenu.SelectedNode.Tag Is Nothing Then Exit Sub

        If Not IsNothing(mSelectNode) Then
            If Not mSelectNode.Equals(GetRootNode(tvMenu.SelectedNode)) Then mSelectNode.Collapse(True)
        End If
        tvMenu.SelectedNode.Expand()
        LoadSystemMenuItem(tvMenu.SelectedNode.Tag)

        mSelectNode = GetRootNode(tvMenu.SelectedNode)

    End Sub

    ''' <summary>
    ''' mCurMenu must be set before LoadP8Form, because OnStart receives CurMenu. The class is cut
    ''' at "#" and then at "|", and the text after the cut becomes sOther. For example "abc.frmX|p1"
    ''' gives type "abc.frmX", sOther "p1" and DLL "abc.dll".
    ''' </summary>
    Private Sub LVItem_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LVItem.DoubleClick

        Dim sOther As String = ""

        If IsNothing(LVItem.SelectedItems) Then Exit Sub
        If LVItem.SelectedItems.Count = 0 Then Exit Sub

            mCurMenu = LVItem.SelectedItems(0).Tag
            mCurMenu.fCollectFormat = mCollectFormat
            mCurMenu.fConfigData = ModMain.fConfigData


            Dim sClass As String = CurMenu.fClass
            Dim sName As String = CurMenu.fName.Replace("@", "")


            Dim sDllFile As String = ""
            If sClass.IndexOf("#") > -1 Then
                sOther = sClass.Replace(sClass.Substring(0, sClass.IndexOf("#") + 1), "")
                sClass = sClass.Substring(0, sClass.IndexOf("#"))

            End If
            If sClass.IndexOf("|") > -1 Then
                sOther = sClass.Replace(sClass.Substring(0, sClass.IndexOf("|") + 1), "")
                sClass = sClass.Substring(0, sClass.IndexOf("|"))

            End If
            sDllFile = System.Windows.Forms.Application.StartupPath & "\" & Split(sClass, ".")(0) & ".dll"
            LoadP8Form(sDllFile, sClass, sOther)
    End Sub

    ''' <summary>
    ''' Returns Nothing until an entry has been double-clicked.
    ''' </summary>
    Public ReadOnly Property CurMenu() As clsMenu Implements IP8Common.CurMenu
        Get
            Return mCurMenu
        End Get
    End Property


    ''' <summary>
    ''' Handles both the search and help menus, dispatching on the clicked item's name. The
    ''' connection form from p8Form.dll receives the shared config before it is shown.
    ''' </summary>
    Private Sub muSearch_DropDownItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles muSearch.DropDownItemClicked, muHelp.DropDownItemClicked

        Dim ofrm As Object
        Dim frmAbout As frmAbout
        Try
            Select Case e.ClickedItem.Name
                Case mnu_searchAuto.Name
                    Call SearchAuto()
                Case mnu_searchmanual.Name
                    Call SearchManual()
                Case mnu_Help.Name
                    Call ShowHelp()
                Case mnu_DataLink.Name
                    ofrm = GetObject(Application.StartupPath & "\p8Form.dll", "p8Form.frmConn")
                    If IsNothing(ofrm) Then Exit Sub
                    ofrm.m_ConfigData = ModMain.fConfigData
                    ofrm.ShowInTaskBar = False
                    ofrm.ShowDialog()
                Case mnu_About.Name
                    frmAbout = New frmAbout
                    frmAbout.ShowDialog()
                Case mnu_Update.Name
            End Select
        Catch vError As Exception
            MsgBox(vError.Message, MsgBoxStyle.Exclamation, "")
        End Try
    End Sub

    ''' <summary>
    ''' Looks for the help file in "support" under the parent of the app path. A missing file does
    ''' nothing, and the message appears only on an exception.
    ''' </summary>
    Private Sub ShowHelp()

        Dim sFile As String
        Try
            sFile = CommLib.clsFile.GetParentPath(CommLib.clsFile.AppPath()) & "\support\help.chm"
            If IO.File.Exists(sFile) Then Process.Start(sFile)
        Catch vError As Exception
            MsgBox("帮助文件未找到 !", MsgBoxStyle.Exclamation, "")
        End Try

    End Sub

    ''' <summary>
    ''' Maps the sender to its label (picBorderN or picToolN becomes lblToolN) and acts on that
    ''' label's text. Decrypt, Recover and Remote are paths read from the Tools section, resolved
    ''' against the parent of the app path, and started only if the file exists.
    ''' </summary>
    Private Sub picBorder_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sFile As String = ""
        Dim sName As String = ""
        Dim ofrm As Object = Nothing

        On Error GoTo HError

        sName = CType(sender, Control).Name
        sName = sName.Replace("picBorder", "lblTool").Replace("picTool", "lblTool")
        Select Case pnTop.Controls.Item(sName).Text
            Case "智能搜索" : Call SearchAuto()
            Case "手工搜索" : Call SearchManual()
            Case "文档搜索"
                ' p8Tool's file search dialog does this work; it takes no config or export path.
                ofrm = GetObject(Application.StartupPath & "\p8Tool.dll", "p8Tool.frmFileSearch")
                If IsNothing(ofrm) Then Exit Sub
                ofrm.ShowInTaskBar = False
                ofrm.ShowDialog()
            Case "主机搜索"
                ' CommLib's computer picker browses the network's computers.
                ofrm = New ComputersDialog
                ofrm.GetComputers(Me)
            Case "数据备份"
                ofrm = GetObject(Application.StartupPath & "\p8Tool.dll", "p8Tool.frmBackup")
                If IsNothing(ofrm) Then Exit Sub
                ofrm.ShowInTaskBar = False
                ofrm.m_ConfigData = ModMain.fConfigData
                ofrm.ShowDialog()
            Case "解密工具"
                sFile = CommLib.DBExpand.xReadSystemProFile(fConfigData, "Tools", "Decrypt")
                sFile = CommLib.clsFile.GetParentPath(CommLib.clsFile.AppPath()) & "\" & sFile
                If IO.File.Exists(sFile) Then System.Diagnostics.Process.Start(sFile)
            Case "恢复工具"
                sFile = CommLib.DBExpand.xReadSystemProFile(fConfigData, "Tools", "Recover")
                sFile = CommLib.clsFile.GetParentPath(CommLib.clsFile.AppPath()) & "\" & sFile
                If IO.File.Exists(sFile) Then System.Diagnostics.Process.Start(sFile)
            Case "远程协助"
                sFile = CommLib.DBExpand.xReadSystemProFile(fConfigData, "Tools", "Remote")
                sFile = CommLib.clsFile.GetParentPath(CommLib.clsFile.AppPath()) & "\" & sFile
                If IO.File.Exists(sFile) Then System.Diagnostics.Process.Start(sFile)

        End Select

        Exit Sub
HError:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation, "")
    End Sub
    ''' <summary>
    ''' Strips the known prefixes to get the index: "picTool3" gives "3", and lblTool3 turns blue.
    ''' </summary>
    Private Sub picBorder_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sName As String = ""
        sName = CType(sender, Control).Name
        sName = sName.Replace("picBorder", "").Replace("picTool", "").Replace("lblTool", "")
        pnTop.Controls("lblTool" & sName).ForeColor = Drawing.Color.Blue
        CType(sender, Control).Cursor = Cursors.Hand
    End Sub
    ''' <summary>
    ''' Same index mapping as MouseEnter; restores black text and the default cursor.
    ''' </summary>
    Private Sub picBorder_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sName As String = ""
        sName = CType(sender, Control).Name
        sName = sName.Replace("picBorder", "").Replace("picTool", "").Replace("lblTool", "")
        pnTop.Controls("lblTool" & sName).ForeColor = System.Drawing.Color.Black
        CType(sender, Control).Cursor = Cursors.Default
    End Sub

End Class
