<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfig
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConfig))
        Me.pnMain = New System.Windows.Forms.Panel
        Me.pnTop = New System.Windows.Forms.Panel
        Me.TVMenu = New System.Windows.Forms.TreeView
        Me.pnBottom = New System.Windows.Forms.Panel
        Me.btnSelect = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnExit = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.imgBase = New System.Windows.Forms.ImageList(Me.components)
        Me.pnMain.SuspendLayout()
        Me.pnTop.SuspendLayout()
        Me.pnBottom.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnMain
        '
        Me.pnMain.Controls.Add(Me.pnTop)
        Me.pnMain.Controls.Add(Me.pnBottom)
        Me.pnMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnMain.Location = New System.Drawing.Point(0, 0)
        Me.pnMain.Name = "pnMain"
        Me.pnMain.Size = New System.Drawing.Size(308, 342)
        Me.pnMain.TabIndex = 0
        '
        'pnTop
        '
        Me.pnTop.Controls.Add(Me.TVMenu)
        Me.pnTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnTop.Location = New System.Drawing.Point(0, 0)
        Me.pnTop.Name = "pnTop"
        Me.pnTop.Size = New System.Drawing.Size(308, 304)
        Me.pnTop.TabIndex = 1
        '
        'TVMenu
        '
        Me.TVMenu.BackColor = System.Drawing.Color.White
        Me.TVMenu.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TVMenu.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TVMenu.Location = New System.Drawing.Point(0, 0)
        Me.TVMenu.Name = "TVMenu"
        Me.TVMenu.Size = New System.Drawing.Size(308, 304)
        Me.TVMenu.TabIndex = 10
        '
        'pnBottom
        '
        Me.pnBottom.Controls.Add(Me.btnSelect)
        Me.pnBottom.Controls.Add(Me.btnOK)
        Me.pnBottom.Controls.Add(Me.btnExit)
        Me.pnBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnBottom.Location = New System.Drawing.Point(0, 304)
        Me.pnBottom.Name = "pnBottom"
        Me.pnBottom.Size = New System.Drawing.Size(308, 38)
        Me.pnBottom.TabIndex = 0
        '
        'btnSelect
        '
        Me.btnSelect.Location = New System.Drawing.Point(9, 5)
        Me.btnSelect.Name = "btnSelect"
        Me.btnSelect.Size = New System.Drawing.Size(89, 28)
        Me.btnSelect.TabIndex = 30
        Me.btnSelect.Text = "手工选择(&S)"
        Me.btnSelect.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(156, 5)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(67, 28)
        Me.btnOK.TabIndex = 20
        Me.btnOK.Text = "确定(&O)"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Location = New System.Drawing.Point(229, 5)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(67, 28)
        Me.btnExit.TabIndex = 40
        Me.btnExit.Text = "返回(&E)"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.pnMain)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(308, 342)
        Me.Panel1.TabIndex = 2
        '
        'imgBase
        '
        Me.imgBase.ImageStream = CType(resources.GetObject("imgBase.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgBase.TransparentColor = System.Drawing.Color.Transparent
        Me.imgBase.Images.SetKeyName(0, "treeopen")
        Me.imgBase.Images.SetKeyName(1, "treeclose")
        Me.imgBase.Images.SetKeyName(2, "treeitem")
        '
        'frmConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(308, 342)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfig"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "采集软件配置"
        Me.pnMain.ResumeLayout(False)
        Me.pnTop.ResumeLayout(False)
        Me.pnBottom.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnMain As System.Windows.Forms.Panel
    Friend WithEvents pnTop As System.Windows.Forms.Panel
    Friend WithEvents pnBottom As System.Windows.Forms.Panel
    Friend WithEvents btnSelect As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Protected WithEvents TVMenu As System.Windows.Forms.TreeView
    Friend WithEvents imgBase As System.Windows.Forms.ImageList
End Class
