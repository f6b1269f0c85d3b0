<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.pnTop = New System.Windows.Forms.Panel
        Me.lblTool0 = New System.Windows.Forms.Label
        Me.picMiddle = New System.Windows.Forms.PictureBox
        Me.picLeft = New System.Windows.Forms.PictureBox
        Me.picRight = New System.Windows.Forms.PictureBox
        Me.MenuMain = New System.Windows.Forms.MenuStrip
        Me.muSearch = New System.Windows.Forms.ToolStripMenuItem
        Me.mnu_searchAuto = New System.Windows.Forms.ToolStripMenuItem
        Me.mnu_searchmanual = New System.Windows.Forms.ToolStripMenuItem
        Me.muHelp = New System.Windows.Forms.ToolStripMenuItem
        Me.mnu_Help = New System.Windows.Forms.ToolStripMenuItem
        Me.mnu_DataLink = New System.Windows.Forms.ToolStripMenuItem
        Me.mnu_About = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator
        Me.mnu_Update = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem
        Me.pnLeft = New System.Windows.Forms.Panel
        Me.tvMenu = New System.Windows.Forms.TreeView
        Me.m_ImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.pnRight = New System.Windows.Forms.Panel
        Me.LVItem = New System.Windows.Forms.ListView
        Me.m_ImageTree = New System.Windows.Forms.ImageList(Me.components)
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem
        Me.pnTop.SuspendLayout()
        CType(Me.picMiddle, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picLeft, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picRight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuMain.SuspendLayout()
        Me.pnLeft.SuspendLayout()
        Me.pnRight.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnTop
        '
        Me.pnTop.BackColor = System.Drawing.Color.White
        Me.pnTop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnTop.Controls.Add(Me.lblTool0)
        Me.pnTop.Controls.Add(Me.picMiddle)
        Me.pnTop.Controls.Add(Me.picLeft)
        Me.pnTop.Controls.Add(Me.picRight)
        Me.pnTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnTop.Location = New System.Drawing.Point(0, 24)
        Me.pnTop.Name = "pnTop"
        Me.pnTop.Size = New System.Drawing.Size(1159, 105)
        Me.pnTop.TabIndex = 0
        '
        'lblTool0
        '
        Me.lblTool0.AutoSize = True
        Me.lblTool0.BackColor = System.Drawing.Color.Transparent
        Me.lblTool0.Location = New System.Drawing.Point(207, 87)
        Me.lblTool0.Name = "lblTool0"
        Me.lblTool0.Size = New System.Drawing.Size(53, 12)
        Me.lblTool0.TabIndex = 3
        Me.lblTool0.Text = "智能搜索"
        Me.lblTool0.Visible = False
        '
        'picMiddle
        '
        Me.picMiddle.BackColor = System.Drawing.Color.Transparent
        Me.picMiddle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picMiddle.Location = New System.Drawing.Point(408, 0)
        Me.picMiddle.Name = "picMiddle"
        Me.picMiddle.Size = New System.Drawing.Size(219, 105)
        Me.picMiddle.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picMiddle.TabIndex = 2
        Me.picMiddle.TabStop = False
        '
        'picLeft
        '
        Me.picLeft.BackColor = System.Drawing.Color.Transparent
        Me.picLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.picLeft.Location = New System.Drawing.Point(0, 0)
        Me.picLeft.Name = "picLeft"
        Me.picLeft.Size = New System.Drawing.Size(408, 105)
        Me.picLeft.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picLeft.TabIndex = 0
        Me.picLeft.TabStop = False
        '
        'picRight
        '
        Me.picRight.BackColor = System.Drawing.Color.Transparent
        Me.picRight.Dock = System.Windows.Forms.DockStyle.Right
        Me.picRight.Location = New System.Drawing.Point(627, 0)
        Me.picRight.Name = "picRight"
        Me.picRight.Size = New System.Drawing.Size(532, 105)
        Me.picRight.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picRight.TabIndex = 1
        Me.picRight.TabStop = False
        '
        'MenuMain
        '
        Me.MenuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.muSearch, Me.muHelp, Me.mnuExit})
        Me.MenuMain.Location = New System.Drawing.Point(0, 0)
        Me.MenuMain.Name = "MenuMain"
        Me.MenuMain.Size = New System.Drawing.Size(1159, 24)
        Me.MenuMain.TabIndex = 1
        Me.MenuMain.Text = "MenuStrip1"
        '
        'muSearch
        '
        Me.muSearch.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnu_searchAuto, Me.mnu_searchmanual})
        Me.muSearch.Name = "muSearch"
        Me.muSearch.Size = New System.Drawing.Size(59, 20)
        Me.muSearch.Text = "搜索(&F)"
        '
        'mnu_searchAuto
        '
        Me.mnu_searchAuto.Name = "mnu_searchAuto"
        Me.mnu_searchAuto.Size = New System.Drawing.Size(154, 22)
        Me.mnu_searchAuto.Text = "智能搜索(&A) F5"
        '
        'mnu_searchmanual
        '
        Me.mnu_searchmanual.Name = "mnu_searchmanual"
        Me.mnu_searchmanual.Size = New System.Drawing.Size(154, 22)
        Me.mnu_searchmanual.Text = "手工搜索(&M) F3"
        '
        'muHelp
        '
        Me.muHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnu_Help, Me.mnu_DataLink, Me.mnu_About, Me.ToolStripMenuItem1, Me.mnu_Update})
        Me.muHelp.Name = "muHelp"
        Me.muHelp.Size = New System.Drawing.Size(59, 20)
        Me.muHelp.Text = "帮助(&H)"
        '
        'mnu_Help
        '
        Me.mnu_Help.Name = "mnu_Help"
        Me.mnu_Help.Size = New System.Drawing.Size(154, 22)
        Me.mnu_Help.Text = "帮助内容(&C) F1"
        '
        'mnu_DataLink
        '
        Me.mnu_DataLink.Name = "mnu_DataLink"
        Me.mnu_DataLink.Size = New System.Drawing.Size(154, 22)
        Me.mnu_DataLink.Text = "链接方式(&L)"
        '
        'mnu_About
        '
        Me.mnu_About.Name = "mnu_About"
        Me.mnu_About.Size = New System.Drawing.Size(154, 22)
        Me.mnu_About.Text = "关于(&A)"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(151, 6)
        '
        'mnu_Update
        '
        Me.mnu_Update.Name = "mnu_Update"
        Me.mnu_Update.Size = New System.Drawing.Size(154, 22)
        Me.mnu_Update.Text = "检测更新(&U)"
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(59, 20)
        Me.mnuExit.Text = "退出(&X)"
        '
        'pnLeft
        '
        Me.pnLeft.Controls.Add(Me.tvMenu)
        Me.pnLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnLeft.Location = New System.Drawing.Point(0, 129)
        Me.pnLeft.Name = "pnLeft"
        Me.pnLeft.Size = New System.Drawing.Size(200, 364)
        Me.pnLeft.TabIndex = 2
        '
        'tvMenu
        '
        Me.tvMenu.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvMenu.ImageIndex = 0
        Me.tvMenu.ImageList = Me.m_ImageList
        Me.tvMenu.Location = New System.Drawing.Point(0, 0)
        Me.tvMenu.Name = "tvMenu"
        Me.tvMenu.SelectedImageIndex = 0
        Me.tvMenu.Size = New System.Drawing.Size(200, 364)
        Me.tvMenu.TabIndex = 0
        '
        'm_ImageList
        '
        Me.m_ImageList.ImageStream = CType(resources.GetObject("m_ImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.m_ImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.m_ImageList.Images.SetKeyName(0, "listitem")
        '
        'pnRight
        '
        Me.pnRight.Controls.Add(Me.LVItem)
        Me.pnRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnRight.Location = New System.Drawing.Point(200, 129)
        Me.pnRight.Name = "pnRight"
        Me.pnRight.Size = New System.Drawing.Size(959, 364)
        Me.pnRight.TabIndex = 3
        '
        'LVItem
        '
        Me.LVItem.BackColor = System.Drawing.SystemColors.Window
        Me.LVItem.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LVItem.Location = New System.Drawing.Point(0, 0)
        Me.LVItem.Name = "LVItem"
        Me.LVItem.Size = New System.Drawing.Size(959, 364)
        Me.LVItem.SmallImageList = Me.m_ImageList
        Me.LVItem.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me.LVItem.TabIndex = 0
        Me.LVItem.UseCompatibleStateImageBehavior = False
        '
        'm_ImageTree
        '
        Me.m_ImageTree.ImageStream = CType(resources.GetObject("m_ImageTree.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.m_ImageTree.TransparentColor = System.Drawing.Color.Transparent
        Me.m_ImageTree.Images.SetKeyName(0, "treeitem")
        Me.m_ImageTree.Images.SetKeyName(1, "treeclose")
        Me.m_ImageTree.Images.SetKeyName(2, "treeopen")
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(125, 20)
        Me.ToolStripMenuItem2.Text = "ToolStripMenuItem2"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1159, 493)
        Me.Controls.Add(Me.pnRight)
        Me.Controls.Add(Me.pnLeft)
        Me.Controls.Add(Me.pnTop)
        Me.Controls.Add(Me.MenuMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "数据采集软件"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnTop.ResumeLayout(False)
        Me.pnTop.PerformLayout()
        CType(Me.picMiddle, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picLeft, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picRight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuMain.ResumeLayout(False)
        Me.MenuMain.PerformLayout()
        Me.pnLeft.ResumeLayout(False)
        Me.pnRight.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnTop As System.Windows.Forms.Panel

    Friend WithEvents pnLeft As System.Windows.Forms.Panel
    Friend WithEvents pnRight As System.Windows.Forms.Panel
    Friend WithEvents tvMenu As System.Windows.Forms.TreeView
    Friend WithEvents LVItem As System.Windows.Forms.ListView
    Friend WithEvents mnu_searchAuto As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnu_searchmanual As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnu_Help As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnu_DataLink As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnu_About As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnu_Update As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents m_ImageTree As System.Windows.Forms.ImageList
    Friend WithEvents picLeft As System.Windows.Forms.PictureBox
    Friend WithEvents picRight As System.Windows.Forms.PictureBox
    Friend WithEvents picMiddle As System.Windows.Forms.PictureBox
    Friend WithEvents lblTool0 As System.Windows.Forms.Label
    Friend WithEvents m_ImageList As System.Windows.Forms.ImageList
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents muSearch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents muHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
End Class
