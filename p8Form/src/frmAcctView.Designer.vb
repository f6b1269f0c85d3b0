<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAcctView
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
        Me.pnMain = New System.Windows.Forms.Panel
        Me.pnTop = New System.Windows.Forms.Panel
        Me.pnBottom = New System.Windows.Forms.Panel
        Me.btnSearch = New System.Windows.Forms.Button
        Me.cmdSelectNone = New System.Windows.Forms.Button
        Me.cmdSelectKey = New System.Windows.Forms.Button
        Me.cmdSelectRev = New System.Windows.Forms.Button
        Me.cmdSelectAll = New System.Windows.Forms.Button
        Me.btnExit = New System.Windows.Forms.Button
        Me.pnlAll = New System.Windows.Forms.Panel
        Me.pnMain.SuspendLayout()
        Me.pnBottom.SuspendLayout()
        Me.pnlAll.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnMain
        '
        Me.pnMain.Controls.Add(Me.pnTop)
        Me.pnMain.Controls.Add(Me.pnBottom)
        Me.pnMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnMain.Location = New System.Drawing.Point(0, 0)
        Me.pnMain.Name = "pnMain"
        Me.pnMain.Size = New System.Drawing.Size(659, 416)
        Me.pnMain.TabIndex = 0
        '
        'pnTop
        '
        Me.pnTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnTop.Location = New System.Drawing.Point(0, 0)
        Me.pnTop.Name = "pnTop"
        Me.pnTop.Size = New System.Drawing.Size(659, 378)
        Me.pnTop.TabIndex = 1
        '
        'pnBottom
        '
        Me.pnBottom.Controls.Add(Me.btnSearch)
        Me.pnBottom.Controls.Add(Me.cmdSelectNone)
        Me.pnBottom.Controls.Add(Me.cmdSelectKey)
        Me.pnBottom.Controls.Add(Me.cmdSelectRev)
        Me.pnBottom.Controls.Add(Me.cmdSelectAll)
        Me.pnBottom.Controls.Add(Me.btnExit)
        Me.pnBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnBottom.Location = New System.Drawing.Point(0, 378)
        Me.pnBottom.Name = "pnBottom"
        Me.pnBottom.Size = New System.Drawing.Size(659, 38)
        Me.pnBottom.TabIndex = 0
        '
        'btnSearch
        '
        Me.btnSearch.Location = New System.Drawing.Point(256, 5)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(95, 28)
        Me.btnSearch.TabIndex = 6
        Me.btnSearch.Text = "关键字查找(&F)"
        Me.btnSearch.UseVisualStyleBackColor = True
        '
        'cmdSelectNone
        '
        Me.cmdSelectNone.Location = New System.Drawing.Point(357, 5)
        Me.cmdSelectNone.Name = "cmdSelectNone"
        Me.cmdSelectNone.Size = New System.Drawing.Size(67, 28)
        Me.cmdSelectNone.TabIndex = 4
        Me.cmdSelectNone.Text = "全否(&N)"
        Me.cmdSelectNone.UseVisualStyleBackColor = True
        '
        'cmdSelectKey
        '
        Me.cmdSelectKey.Location = New System.Drawing.Point(155, 5)
        Me.cmdSelectKey.Name = "cmdSelectKey"
        Me.cmdSelectKey.Size = New System.Drawing.Size(95, 28)
        Me.cmdSelectKey.TabIndex = 5
        Me.cmdSelectKey.Text = "关键字选择(&K)"
        Me.cmdSelectKey.UseVisualStyleBackColor = True
        '
        'cmdSelectRev
        '
        Me.cmdSelectRev.Location = New System.Drawing.Point(82, 5)
        Me.cmdSelectRev.Name = "cmdSelectRev"
        Me.cmdSelectRev.Size = New System.Drawing.Size(67, 28)
        Me.cmdSelectRev.TabIndex = 2
        Me.cmdSelectRev.Text = "反选(&U)"
        Me.cmdSelectRev.UseVisualStyleBackColor = True
        '
        'cmdSelectAll
        '
        Me.cmdSelectAll.Location = New System.Drawing.Point(9, 5)
        Me.cmdSelectAll.Name = "cmdSelectAll"
        Me.cmdSelectAll.Size = New System.Drawing.Size(67, 28)
        Me.cmdSelectAll.TabIndex = 3
        Me.cmdSelectAll.Text = "全选(&A)"
        Me.cmdSelectAll.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Location = New System.Drawing.Point(560, 5)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(67, 28)
        Me.btnExit.TabIndex = 1
        Me.btnExit.Text = "返回(&E)"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'pnlAll
        '
        Me.pnlAll.Controls.Add(Me.pnMain)
        Me.pnlAll.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlAll.Location = New System.Drawing.Point(0, 0)
        Me.pnlAll.Name = "pnlAll"
        Me.pnlAll.Size = New System.Drawing.Size(659, 416)
        Me.pnlAll.TabIndex = 1
        '
        'frmAcctView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(659, 416)
        Me.Controls.Add(Me.pnlAll)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MinimizeBox = False
        Me.Name = "frmAcctView"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "帐套选择"
        Me.pnMain.ResumeLayout(False)
        Me.pnBottom.ResumeLayout(False)
        Me.pnlAll.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnMain As System.Windows.Forms.Panel
    Friend WithEvents pnTop As System.Windows.Forms.Panel
    Friend WithEvents pnBottom As System.Windows.Forms.Panel
    Friend WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents cmdSelectNone As System.Windows.Forms.Button
    Friend WithEvents cmdSelectKey As System.Windows.Forms.Button
    Friend WithEvents cmdSelectRev As System.Windows.Forms.Button
    Friend WithEvents cmdSelectAll As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents pnlAll As System.Windows.Forms.Panel
End Class
