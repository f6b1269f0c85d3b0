' Lets the user pick a detail menu entry from a tree built from the tMenu table of a shared
' configuration DataSet. It then records that entry's fID under section FormFormat, key RunForm,
' in the tSys table and passes the DataSet to EncrptData. The caller supplies m_ConfigData before
' the form loads. OnLoadTree adds folder rows and calls OnLoadMenuItem on each to hang its detail
' rows beneath it. OK or a double click saves the chosen leaf through xSetSystemProFile and sets
' DialogResult.OK only when that save succeeds.
Imports System.Data.SqlClient
Imports CommLib
Imports CommLib.ModPub
Imports CommLib.clsEncrypt

Public Class frmConfig
    ''' <summary>
    ''' File path handed to EncrptData on every save; it stays empty unless the caller assigns it.
    ''' </summary>
    Public sConfigFile As String = ""
    ''' <summary>
    ''' Must contain tables tMenu and tSys.
    ''' </summary>
    Public m_ConfigData As DataSet

    Private m_SelectMenu As clsMenu

    ''' <summary>
    ''' Set when OK picks a leaf, even if the save that follows fails.
    ''' </summary>
    Public Property SelectMenu() As clsMenu
        Get
            Return m_SelectMenu
        End Get
        Set(ByVal Value As clsMenu)
            m_SelectMenu = Value
        End Set
    End Property

    Private Sub frmConfig_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ConfigData = m_ConfigData
        Call clsFormExpand.setFormBackgroundImage(Me)
        'get config
        If m_ConfigData Is Nothing Then
            MsgBox("请勿单独启动此模块", MsgBoxStyle.Exclamation, "")
            Me.Close()
        End If
        Call OnLoadTree()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' An empty tree falls through and does nothing. Folder nodes carry a String Tag, so only
        ' leaf nodes with a clsMenu Tag get past these checks.
        If TVMenu.Nodes.Count = 0 Then
        ElseIf TVMenu.SelectedNode Is Nothing Then
            Exit Sub
        ElseIf TVMenu.SelectedNode.Tag.GetType IsNot GetType(clsMenu) Then
            Exit Sub
        Else
            m_SelectMenu = TVMenu.SelectedNode.Tag
            '将用户选择的信息写入到配置文件
            If Not xSetSystemProFile(m_ConfigData, "FormFormat", "RunForm", m_SelectMenu.fID) Then
                MsgBox("保存配置失败", MsgBoxStyle.Exclamation, "")
                Exit Sub
            End If
            ' Set only when saving succeeded.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub btnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect.Click
        ' Rebuilds the tree from the current tMenu rows and discards the selection.
        TVMenu.Nodes.Clear()
        Call OnLoadTree()
    End Sub

    Private Sub OnLoadTree()
        On Error GoTo ErrHandle
        Dim dt As DataTable = Nothing
        ' Only folder rows are taken, sorted by fID. The sort matters because each second-level
        ' row is attached to the root added last, so it must sort after its own root and before
        ' the next one.
        Dim dv As New DataView(m_ConfigData.Tables("tMenu"), _
            "fIsDetail = 0 ", _
            "fID ", _
            DataViewRowState.CurrentRows)
        dt = dv.ToTable
        TVMenu.Nodes.Clear()
        TVMenu.ImageList = imgBase

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then Exit Sub

        Dim tmpTV As TreeNode
        For i As Integer = 0 To dt.Rows.Count - 1
            ' A null or empty fParent marks a root. If a child row comes before any root, indexing
            ' Count - 1 fails and jumps to ErrHandle.
            If IsDBNull(dt.Rows(i).Item("fParent")) OrElse dt.Rows(i).Item("fParent") = "" Then
                '1级菜单
                tmpTV = New TreeNode
                tmpTV.Text = dt.Rows(i).Item("fName")
                tmpTV.ImageKey = "treeclose"
                tmpTV.SelectedImageKey = "treeopen"
                ' Folder tags hold the fID string that OnLoadMenuItem uses as its fParent filter.
                tmpTV.Tag = dt.Rows(i).Item("fID")
                TVMenu.Nodes.Add(tmpTV)
            Else
                '2级菜单
                tmpTV = New TreeNode
                tmpTV.Text = dt.Rows(i).Item("fName")
                tmpTV.ImageKey = "treeclose"
                tmpTV.SelectedImageKey = "treeopen"
                tmpTV.Tag = dt.Rows(i).Item("fID")
                TVMenu.Nodes.Item(TVMenu.Nodes.Count - 1).Nodes.Add(tmpTV)
            End If
            'call OnLoadMenuItem
            Call OnLoadMenuItem(tmpTV)
        Next
        Exit Sub
ErrHandle:
        ' An error stops the load and keeps only the nodes added so far.
        Debug.WriteLine("OnLoadSystemMenu" & Err.Description)
    End Sub

    Private Function OnLoadMenuItem(ByVal ParaNode As TreeNode) As Boolean
        On Error GoTo ErrHandle
        OnLoadMenuItem = False
        Dim dt As DataTable
        ' Takes this folder's detail rows. A two-character fID sorts its items by fName; any other
        ' length sorts them by fID.
        Dim dv As New DataView(m_ConfigData.Tables("tMenu"), _
             "fParent = '" & ParaNode.Tag & "' and fIsDetail = 1 ", _
             IIf(Len(ParaNode.Tag) = 2, "fName", "fID"), _
             DataViewRowState.CurrentRows)
        dt = dv.ToTable

        ' Returns True with no children added.
        If dt.Rows.Count = 0 Then
            OnLoadMenuItem = True
            Exit Function
        End If

        Dim tmpMenu As clsMenu
        Dim tmpTV As TreeNode
        For i As Integer = 0 To dt.Rows.Count - 1
            tmpMenu = New clsMenu
            ' A null fID becomes "" and null fID1 to fID3 become 0. The other columns are copied
            ' unchecked, so a null there jumps to ErrHandle and stops this folder's remaining
            ' items.
            tmpMenu.fID = IIf(IsDBNull(dt.Rows(i).Item("fID")), "", dt.Rows(i).Item("fID"))
            tmpMenu.fClass = dt.Rows(i).Item("fClass")
            tmpMenu.fID1 = IIf(IsDBNull(dt.Rows(i).Item("fID1")), 0, dt.Rows(i).Item("fID1"))
            tmpMenu.fID2 = IIf(IsDBNull(dt.Rows(i).Item("fID2")), 0, dt.Rows(i).Item("fID2"))
            tmpMenu.fID3 = IIf(IsDBNull(dt.Rows(i).Item("fID3")), 0, dt.Rows(i).Item("fID3"))
            tmpMenu.fIsDetail = dt.Rows(i).Item("fIsDetail")
            tmpMenu.fLevel = dt.Rows(i).Item("fLevel")
            tmpMenu.fName = dt.Rows(i).Item("fName")
            tmpMenu.fParent = dt.Rows(i).Item("fParent")

            tmpTV = New TreeNode
            tmpTV.Text = tmpMenu.fName
            tmpTV.ImageKey = "treeitem"
            tmpTV.SelectedImageKey = "treeitem"
            ' Leaf tags hold the clsMenu that btnOK_Click tests for.
            tmpTV.Tag = tmpMenu
            ParaNode.Nodes.Add(tmpTV)
        Next
        Exit Function
ErrHandle:
        Debug.WriteLine("OnLoadMenuItem" & Err.Description)
    End Function

    Private Sub TVMenu_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TVMenu.DoubleClick
        ' On a folder node this does nothing, because of the type check in btnOK_Click.
        Call btnOK_Click(Nothing, Nothing)
    End Sub

    Function xSetSystemProFile(ByVal ConfigData As DataSet, ByVal Section As String, ByVal Key As String, ByVal Value As String) As Boolean
        Dim dv As DataView
        Dim dt As DataTable
        Dim dr As DataRowView

        xSetSystemProFile = False '默认值

        Try
            'get
            dv = New DataView(ConfigData.Tables("tSys"), "fCate = '" & Section & "' and fKey = '" & Key & "' ", "fcate", DataViewRowState.CurrentRows)
            dt = dv.ToTable
            If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                '没找到
                dv.AllowNew = True
                ' When there is no match, a new row is appended with an empty fComment.
                dr = dv.AddNew
                dr.BeginEdit()
                dr.Item("fCate") = Section
                dr.Item("fKey") = Key
                dr.Item("fValue") = Value
                dr.Item("fComment") = ""
                dr.EndEdit()
            Else
                dv.AllowEdit = True
                ' If duplicate rows match, every one of them gets the new value.
                For i As Integer = 0 To dv.Count - 1
                    dv(i).BeginEdit()
                    dv(i).Item("fValue") = Value
                    dv(i).EndEdit()
                Next
            End If
            ' Commits the edits before the whole DataSet goes to EncrptData. An exception at any
            ' step leaves the result False.
            ConfigData.AcceptChanges()

            EncrptData(ConfigData, sConfigFile)
            xSetSystemProFile = True
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try
    End Function
End Class
