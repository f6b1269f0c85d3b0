''' <summary>
''' 帐套选择画面
''' </summary>

Imports CommLib.ModPub
Imports SysProg.ModPub

Partial Public Class frmAcctView

    ''' <summary>
    ''' The tree's parent before this form borrowed it; FormClosing puts the tree back under this
    ''' control when it was not Nothing.
    ''' </summary>
    Private mTreeParent As Control                              ' 树原始父窗体
    Private mTreeView As TreeView                               ' 树控件
    ''' <summary>
    ''' Every node of the tree in depth-first pre-order (parent before its children), filled once by
    ''' InitItems; the search walks this list by position.
    ''' </summary>
    Private mArrayItems As New List(Of TreeNode)                ' 记录节点
    ''' <summary>
    ''' Maps each node to its position in mArrayItems, so a selected node can be turned back into a
    ''' list position for the search.
    ''' </summary>
    Private mDictItemIndexs As New Dictionary(Of TreeNode, Integer) ' 节点索引
    Private mTmpNode As TreeNode
    ''' <summary>
    ''' List position the search starts from; btnSearch_Click, mTreeView_AfterSelect and SelectNode
    ''' keep it on the selected node.
    ''' </summary>
    Private mCurIndex As Integer                                ' 查找时用到
    ''' <summary>
    ''' The delegate is kept in a field so FormClosing can remove the same instance that Load added.
    ''' </summary>
    Private mAfterSelect As TreeViewEventHandler

    Public Sub New()
        InitializeComponent()
        AddHandler cmdSelectRev.Click, AddressOf cmdSelectRev_Click
    End Sub

    ' 公开方法
    Public Sub OnStart(ByVal _TreeView As TreeView)
        ' The tree belongs to the caller; this form only moves it into pnTop while the dialog is
        ' open.
        mTreeView = _TreeView
        If mTreeView Is Nothing Then
            Throw New Exception("必须指定数！")
        End If
        mTreeParent = _TreeView.Parent
        InitItems(mTreeView)
        ' Modal, so the caller gets control back only after FormClosing has returned the tree to
        ' its parent.
        Me.ShowDialog()
    End Sub

    ''' <summary>
    ''' Late-bound so both a TreeView and a TreeNode can be passed, as both expose Nodes; each new
    ''' index equals the list count before the add, so the dictionary value always matches the list
    ''' position.
    ''' </summary>
    Private Sub InitItems(ByVal obj As Object)
        For i As Integer = 0 To obj.Nodes.Count - 1
            mTmpNode = obj.Nodes(i)
            mArrayItems.Add(mTmpNode)
            mDictItemIndexs.Add(mTmpNode, mDictItemIndexs.Count)
            If mTmpNode.Nodes.Count > 0 Then
                InitItems(mTmpNode)
            End If
        Next
    End Sub

    Private Sub frmAcctView_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Not IsNothing(mTreeParent) Then
            mTreeView.Parent = mTreeParent
        End If
        ' Without this, selecting in the tree after the dialog closes would still run this form's
        ' handler.
        RemoveHandler mTreeView.AfterSelect, mAfterSelect
    End Sub

    Private Sub frmAcctView_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CommLib.clsFormExpand.setFormBackgroundImage(Me)
        CommLib.clsFormExpand.setAppIcon(Me)

        ' Reparenting moves the caller's tree into this form; FormClosing undoes it.
        mTreeView.Parent = pnTop
        mTreeView.Select()
        mAfterSelect = New TreeViewEventHandler(AddressOf mTreeView_AfterSelect)
        AddHandler mTreeView.AfterSelect, mAfterSelect
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sets every descendant to isChecked; when the TreeView itself is passed, only nodes are
    ''' changed, never the view.
    ''' </summary>
    Private Sub TreenCheckChange(ByVal e As Object, ByVal isChecked As Boolean)
        If e.Nodes.Count = 0 Then
            Return
        End If
        For Each n As TreeNode In e.Nodes
            n.Checked = isChecked
            TreenCheckChange(n, isChecked)
        Next
    End Sub

    ''' <summary>
    ''' First pass of invert: each leaf is toggled, and a leaf that becomes unchecked unchecks its
    ''' ancestors where every child is now unchecked; inner nodes are never toggled directly.
    ''' </summary>
    Private Sub TreenCheckRev(ByVal e As Object)
        If e.Nodes.Count = 0 Then
            e.Checked = Not e.Checked
            If e.Checked = False Then
                fn_CheckRev2(e.Parent, e.Checked)
            End If
            Return
        End If
        For Each n As TreeNode In e.Nodes
            TreenCheckRev(n)
        Next
    End Sub

    ''' <summary>
    ''' Second pass: for each checked leaf, ancestors whose children are all checked become checked.
    ''' Example: P with checked A and B; pass one unchecks A, then B, and P is unchecked once both
    ''' are; if both start unchecked, pass two checks P.
    ''' </summary>
    Private Sub TreenCheckRev2(ByVal e As Object)
        If e.Nodes.Count = 0 Then
            If e.Checked Then
                fn_CheckRev2(e.Parent, e.Checked)
            End If
            Return
        End If
        For Each n As TreeNode In e.Nodes
            TreenCheckRev2(n)
        Next
    End Sub

    Private Sub TreenCheckKey(ByVal e As Object, ByVal sKey As String)
        If e.Nodes.Count = 0 Then
            Return
        End If
        For Each n As TreeNode In e.Nodes
            ' A key that is not a valid pattern (an unbalanced "[") is compared as plain text.
            Dim bLike As Boolean
            Try
                ' Like matches the whole text, not a part of it: key "A*" checks "AB" but not
                ' "XA".
                bLike = n.Text Like sKey
            Catch ex As ArgumentException
                bLike = (n.Text = sKey)
            End Try
            If bLike Then
                ' Non-matching nodes are left as they are, so the caller clears all checks first.
                n.Checked = True
            End If
            TreenCheckKey(n, sKey)
        Next
    End Sub

    ''' <summary>
    ''' Counts children from the first one while they equal isChecked and stops at the first
    ''' mismatch; only when all children match is the parent set and the same test repeated one
    ''' level up. A Nothing parent, above a top-level node, ends the climb.
    ''' </summary>
    Private Sub fn_CheckRev2(ByVal TmpParNode As TreeNode, ByVal isChecked As Boolean)
        Dim lCount As Integer = 0
        If IsNothing(TmpParNode) = True Then
            Exit Sub
        End If
        For Each n As Object In TmpParNode.Nodes
            If n.Checked = isChecked Then
                lCount += 1
            Else
                Exit For
            End If
        Next
        If lCount = TmpParNode.Nodes.Count Then
            TmpParNode.Checked = isChecked
            fn_CheckRev2(TmpParNode.Parent, isChecked)
        End If
    End Sub

    Private Sub cmdSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectAll.Click
        If IsNothing(mTreeView) Then
            Exit Sub
        End If
        TreenCheckChange(mTreeView, True)
    End Sub

    '反选：叶子节点的勾选取反，再把全部勾选的子节点同步到父节点
    Private Sub cmdSelectRev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If IsNothing(mTreeView) Then
            Exit Sub
        End If
        TreenCheckRev(mTreeView)
        TreenCheckRev2(mTreeView)
    End Sub

    Private Sub cmdSelectKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectKey.Click
        If IsNothing(mTreeView) Then
            Exit Sub
        End If
        Dim strInfo As String
        strInfo = "? 任意单个字符"
        strInfo &= vbCrLf & "* 任意字符"
        strInfo &= vbCrLf & "# 任意单个数字(0 - 9)"
        strInfo &= vbCrLf & "[字符串] 在字符串中任意单个字符"
        strInfo &= vbCrLf & "[!字符串] 不包含在字符串中任意单个字符"
        ' Static keeps the last key between clicks, so the input box offers it again.
        Static strKey As String
        Dim Temp As String = InputBox(strInfo, "输入关键字", strKey)
        ' An empty result, as from Cancel, leaves the current checks untouched.
        If Temp = "" Then
            Exit Sub
        Else
            strKey = Temp
        End If
        TreenCheckChange(mTreeView, False)
        TreenCheckKey(mTreeView, strKey)
    End Sub

    Private Sub cmdSelectNone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectNone.Click
        If IsNothing(mTreeView) Then
            Exit Sub
        End If
        TreenCheckChange(mTreeView, False)
    End Sub

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        If mTreeView Is Nothing Then
            Exit Sub
        End If
        Dim sValue As String
        If mTreeView.SelectedNode Is Nothing Then
            sValue = ""
            mCurIndex = 0
        Else
            sValue = mTreeView.SelectedNode.Text
            ' The search starts from the selected node's position in the pre-order list.
            mCurIndex = mDictItemIndexs.Item(mTreeView.SelectedNode)
        End If
        Dim frm As New frmSearchValue
        frm.OnStart(sValue, Me)
        ' SearchValue runs each time the search form raises EventSearch.
        AddHandler frm.EventSearch, AddressOf SearchValue

    End Sub

    ''' <summary>
    ''' 查找节点
    ''' </summary>
    Private Sub SearchValue(ByVal sValue As String, ByVal bAll As Boolean, ByVal bSize As Boolean, ByVal bDirectDown As Boolean)
        If mTreeView Is Nothing OrElse mTreeView.Nodes.Count = 0 Then
            Exit Sub
        End If
        Dim sn As TreeNode
        If mTreeView.SelectedNode Is Nothing Then
            sn = mTreeView.Nodes(0)
        Else
            sn = mTreeView.SelectedNode
        End If

        ' sn is passed on, but both directions take their start from mCurIndex.
        If bDirectDown Then
            SearchDown(sn, sValue, bAll, bSize)
        Else
            SearchUp(sn, sValue, bAll, bSize)
        End If
    End Sub

    ''' <summary>
    ''' 检查节点值
    ''' </summary>
    Private Function CheckNodeValue(ByVal sn As TreeNode, ByVal sValue As String, ByVal bAll As Boolean, ByVal bSize As Boolean) As Boolean
        Dim bRs As Boolean = True
        ' bAll compares the whole text and bSize keeps case; otherwise both sides are upper-cased
        ' before comparing.
        If bAll Then
            If bSize Then
                If sn.Text = sValue Then
                    SelectNode(sn)
                    Return bRs
                End If
            Else
                If sn.Text.ToUpper = sValue.ToUpper Then
                    SelectNode(sn)
                    Return bRs
                End If
            End If
        Else
            If bSize Then
                If TextLike(sn.Text, sValue) Then
                    SelectNode(sn)
                    Return bRs
                End If
            Else
                If TextLike(sn.Text.ToUpper, sValue.ToUpper) Then
                    SelectNode(sn)
                    Return bRs
                End If
            End If
        End If
        bRs = False ' 没有找到匹配项
        Return bRs
    End Function

    ''' <summary>
    ''' Like match inside the text; a value that is not a valid pattern is compared as plain text.
    ''' </summary>
    Private Function TextLike(ByVal sText As String, ByVal sValue As String) As Boolean
        Try
            ' Wrapping in "*" turns Like into a containment test that still honours wildcards:
            ' "A#" matches "XA1Y".
            Return sText Like "*" & sValue & "*"
        Catch ex As ArgumentException
            Return sText.Contains(sValue)
        End Try
    End Function

    ''' <summary>
    ''' 选择节点
    ''' </summary>
    Private Sub SelectNode(ByVal n As TreeNode)
        Me.Focus()
        mTreeView.Select()
        ' Setting SelectedNode raises AfterSelect, which moves mCurIndex to the hit, so the next
        ' search continues after it.
        mTreeView.SelectedNode = n
        mTreeView.SelectedNode.Expand()

    End Sub

    ''' <summary>
    ''' 向下查找
    ''' </summary>
    Private Sub SearchDown(ByVal sn As TreeNode, ByVal sValue As String, ByVal bAll As Boolean, ByVal bSize As Boolean)
        If sValue = "" Then
            Exit Sub
        End If
        ' Scans from after the current position to the end, then wraps to 0 through mCurIndex, so
        ' the current node is tested last. With 5 items and mCurIndex 3: 4, then 0, 1, 2, 3.
        If mCurIndex < mArrayItems.Count - 1 Then
            For i As Integer = mCurIndex + 1 To mArrayItems.Count - 1
                If CheckNodeValue(mArrayItems(i), sValue, bAll, bSize) Then
                    Exit Sub
                End If
            Next
        End If
        If mCurIndex >= 0 Then
            For i As Integer = 0 To mCurIndex
                If CheckNodeValue(mArrayItems(i), sValue, bAll, bSize) Then
                    Exit Sub
                End If
            Next
        End If
        MsgBox("未找到匹配项! ", MsgBoxStyle.Information)
    End Sub

    ''' <summary>
    ''' 向上查找
    ''' </summary>
    Private Sub SearchUp(ByVal sn As TreeNode, ByVal sValue As String, ByVal bAll As Boolean, ByVal bSize As Boolean)
        If sValue = "" Then
            Exit Sub
        End If
        ' Scans backward to 0, then wraps from the last item down to mCurIndex. With 5 items and
        ' mCurIndex 1: 0, then 4, 3, 2, 1. When mCurIndex is the last item, the second loop is
        ' skipped.
        If mCurIndex > 0 Then
            For i As Integer = mCurIndex - 1 To 0 Step -1
                If CheckNodeValue(mArrayItems(i), sValue, bAll, bSize) Then
                    Exit Sub
                End If
            Next
        End If
        If mCurIndex < mArrayItems.Count - 1 Then
            For i As Integer = mArrayItems.Count - 1 To mCurIndex Step -1
                If CheckNodeValue(mArrayItems(i), sValue, bAll, bSize) Then
                    Exit Sub
                End If
            Next
        End If
        MsgBox("未找到匹配项! ", MsgBoxStyle.Information)
    End Sub

    Private Sub mTreeView_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
        ' A node missing from the dictionary, as one added after OnStart, sends the search back to
        ' position 0.
        If mDictItemIndexs.ContainsKey(mTreeView.SelectedNode) Then
            mCurIndex = mDictItemIndexs.Item(mTreeView.SelectedNode)
        Else
            mCurIndex = 0
        End If

    End Sub

End Class
