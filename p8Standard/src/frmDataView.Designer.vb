<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDataView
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDataView))
        Me.tsTab = New System.Windows.Forms.ToolStrip
        Me.tsItemAuto = New System.Windows.Forms.ToolStripButton
        Me.tsItemhand = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton
        Me.pnLeft = New System.Windows.Forms.Panel
        Me.tvTable = New System.Windows.Forms.TreeView
        Me.pnRight = New System.Windows.Forms.Panel
        Me.pnResult = New System.Windows.Forms.Panel
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.GridTable = New System.Windows.Forms.DataGridView
        Me.tsTool = New System.Windows.Forms.ToolStrip
        Me.ToolStripButton2 = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButton3 = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButton4 = New System.Windows.Forms.ToolStripButton
        Me.ToolStripButton5 = New System.Windows.Forms.ToolStripButton
        Me.pnExec = New System.Windows.Forms.Panel
        Me.txtSQL = New System.Windows.Forms.TextBox
        Me.sfd = New System.Windows.Forms.SaveFileDialog
        Me.ToolStripButton6 = New System.Windows.Forms.ToolStripButton
        Me.tsTab.SuspendLayout()
        Me.pnLeft.SuspendLayout()
        Me.pnRight.SuspendLayout()
        Me.pnResult.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.GridTable, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tsTool.SuspendLayout()
        Me.pnExec.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsTab
        '
        Me.tsTab.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsItemAuto, Me.tsItemhand, Me.ToolStripButton1})
        Me.tsTab.Location = New System.Drawing.Point(0, 0)
        Me.tsTab.Name = "tsTab"
        Me.tsTab.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsTab.Size = New System.Drawing.Size(756, 34)
        Me.tsTab.TabIndex = 1
        Me.tsTab.Text = "ToolStrip1"
        '
        'tsItemAuto
        '
        Me.tsItemAuto.Image = CType(resources.GetObject("tsItemAuto.Image"), System.Drawing.Image)
        Me.tsItemAuto.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemAuto.Name = "tsItemAuto"
        Me.tsItemAuto.Padding = New System.Windows.Forms.Padding(2)
        Me.tsItemAuto.Size = New System.Drawing.Size(56, 31)
        Me.tsItemAuto.Tag = "save"
        Me.tsItemAuto.Text = "保存"
        '
        'tsItemhand
        '
        Me.tsItemhand.Image = CType(resources.GetObject("tsItemhand.Image"), System.Drawing.Image)
        Me.tsItemhand.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemhand.Name = "tsItemhand"
        Me.tsItemhand.Padding = New System.Windows.Forms.Padding(5)
        Me.tsItemhand.Size = New System.Drawing.Size(62, 31)
        Me.tsItemhand.Tag = "exec"
        Me.tsItemhand.Text = "执行"
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Padding = New System.Windows.Forms.Padding(5)
        Me.ToolStripButton1.Size = New System.Drawing.Size(62, 31)
        Me.ToolStripButton1.Tag = "exit"
        Me.ToolStripButton1.Text = "退出"
        '
        'pnLeft
        '
        Me.pnLeft.Controls.Add(Me.tvTable)
        Me.pnLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnLeft.Location = New System.Drawing.Point(0, 34)
        Me.pnLeft.Name = "pnLeft"
        Me.pnLeft.Size = New System.Drawing.Size(216, 359)
        Me.pnLeft.TabIndex = 2
        '
        'tvTable
        '
        Me.tvTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvTable.Location = New System.Drawing.Point(0, 0)
        Me.tvTable.Name = "tvTable"
        Me.tvTable.Size = New System.Drawing.Size(216, 359)
        Me.tvTable.TabIndex = 1
        '
        'pnRight
        '
        Me.pnRight.Controls.Add(Me.pnResult)
        Me.pnRight.Controls.Add(Me.pnExec)
        Me.pnRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnRight.Location = New System.Drawing.Point(216, 34)
        Me.pnRight.Name = "pnRight"
        Me.pnRight.Size = New System.Drawing.Size(540, 359)
        Me.pnRight.TabIndex = 3
        '
        'pnResult
        '
        Me.pnResult.Controls.Add(Me.Panel1)
        Me.pnResult.Controls.Add(Me.tsTool)
        Me.pnResult.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnResult.Location = New System.Drawing.Point(0, 98)
        Me.pnResult.Name = "pnResult"
        Me.pnResult.Size = New System.Drawing.Size(540, 261)
        Me.pnResult.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.GridTable)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 34)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(540, 227)
        Me.Panel1.TabIndex = 4
        '
        'GridTable
        '
        Me.GridTable.AllowUserToAddRows = False
        Me.GridTable.AllowUserToDeleteRows = False
        Me.GridTable.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.GridTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GridTable.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.GridTable.Location = New System.Drawing.Point(0, 0)
        Me.GridTable.Name = "GridTable"
        Me.GridTable.RowTemplate.Height = 23
        Me.GridTable.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.GridTable.Size = New System.Drawing.Size(540, 227)
        Me.GridTable.TabIndex = 2
        '
        'tsTool
        '
        Me.tsTool.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripButton2, Me.ToolStripButton3, Me.ToolStripButton4, Me.ToolStripButton6, Me.ToolStripButton5})
        Me.tsTool.Location = New System.Drawing.Point(0, 0)
        Me.tsTool.Name = "tsTool"
        Me.tsTool.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsTool.Size = New System.Drawing.Size(540, 34)
        Me.tsTool.TabIndex = 3
        Me.tsTool.Text = "ToolStrip1"
        '
        'ToolStripButton2
        '
        Me.ToolStripButton2.Image = CType(resources.GetObject("ToolStripButton2.Image"), System.Drawing.Image)
        Me.ToolStripButton2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton2.Name = "ToolStripButton2"
        Me.ToolStripButton2.Padding = New System.Windows.Forms.Padding(2)
        Me.ToolStripButton2.Size = New System.Drawing.Size(56, 31)
        Me.ToolStripButton2.Tag = "get"
        Me.ToolStripButton2.Text = "定位"
        '
        'ToolStripButton3
        '
        Me.ToolStripButton3.Image = CType(resources.GetObject("ToolStripButton3.Image"), System.Drawing.Image)
        Me.ToolStripButton3.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton3.Name = "ToolStripButton3"
        Me.ToolStripButton3.Padding = New System.Windows.Forms.Padding(5)
        Me.ToolStripButton3.Size = New System.Drawing.Size(62, 31)
        Me.ToolStripButton3.Tag = "search"
        Me.ToolStripButton3.Text = "查找"
        '
        'ToolStripButton4
        '
        Me.ToolStripButton4.Image = CType(resources.GetObject("ToolStripButton4.Image"), System.Drawing.Image)
        Me.ToolStripButton4.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton4.Name = "ToolStripButton4"
        Me.ToolStripButton4.Padding = New System.Windows.Forms.Padding(5)
        Me.ToolStripButton4.Size = New System.Drawing.Size(98, 31)
        Me.ToolStripButton4.Tag = "searchnext"
        Me.ToolStripButton4.Text = "查找下一个"
        '
        'ToolStripButton5
        '
        Me.ToolStripButton5.Image = CType(resources.GetObject("ToolStripButton5.Image"), System.Drawing.Image)
        Me.ToolStripButton5.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton5.Name = "ToolStripButton5"
        Me.ToolStripButton5.Size = New System.Drawing.Size(76, 31)
        Me.ToolStripButton5.Tag = "allrecords"
        Me.ToolStripButton5.Text = "所有记录"
        '
        'pnExec
        '
        Me.pnExec.Controls.Add(Me.txtSQL)
        Me.pnExec.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnExec.Location = New System.Drawing.Point(0, 0)
        Me.pnExec.Name = "pnExec"
        Me.pnExec.Size = New System.Drawing.Size(540, 98)
        Me.pnExec.TabIndex = 0
        '
        'txtSQL
        '
        Me.txtSQL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSQL.Location = New System.Drawing.Point(0, 0)
        Me.txtSQL.Multiline = True
        Me.txtSQL.Name = "txtSQL"
        Me.txtSQL.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtSQL.Size = New System.Drawing.Size(540, 98)
        Me.txtSQL.TabIndex = 0
        '
        'ToolStripButton6
        '
        Me.ToolStripButton6.Image = CType(resources.GetObject("ToolStripButton6.Image"), System.Drawing.Image)
        Me.ToolStripButton6.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton6.Name = "ToolStripButton6"
        Me.ToolStripButton6.Size = New System.Drawing.Size(76, 31)
        Me.ToolStripButton6.Tag = "morerecords"
        Me.ToolStripButton6.Text = "更多记录"
        '
        'frmDataView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(756, 393)
        Me.Controls.Add(Me.pnRight)
        Me.Controls.Add(Me.pnLeft)
        Me.Controls.Add(Me.tsTab)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.Name = "frmDataView"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "数据查看"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tsTab.ResumeLayout(False)
        Me.tsTab.PerformLayout()
        Me.pnLeft.ResumeLayout(False)
        Me.pnRight.ResumeLayout(False)
        Me.pnResult.ResumeLayout(False)
        Me.pnResult.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        CType(Me.GridTable, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tsTool.ResumeLayout(False)
        Me.tsTool.PerformLayout()
        Me.pnExec.ResumeLayout(False)
        Me.pnExec.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tsTab As System.Windows.Forms.ToolStrip
    Friend WithEvents tsItemAuto As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsItemhand As System.Windows.Forms.ToolStripButton
    Friend WithEvents pnLeft As System.Windows.Forms.Panel
    Friend WithEvents pnRight As System.Windows.Forms.Panel
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Friend WithEvents tvTable As System.Windows.Forms.TreeView
    Friend WithEvents pnExec As System.Windows.Forms.Panel
    Friend WithEvents pnResult As System.Windows.Forms.Panel
    Friend WithEvents txtSQL As System.Windows.Forms.TextBox
    Friend WithEvents GridTable As System.Windows.Forms.DataGridView
    Friend WithEvents sfd As System.Windows.Forms.SaveFileDialog
    Friend WithEvents tsTool As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButton2 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton3 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton4 As System.Windows.Forms.ToolStripButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents ToolStripButton5 As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripButton6 As System.Windows.Forms.ToolStripButton
End Class
