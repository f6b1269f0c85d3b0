<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAbout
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
        Me.picMain = New System.Windows.Forms.PictureBox
        Me.lblCompEn = New System.Windows.Forms.Label
        Me.lblMail = New System.Windows.Forms.Label
        Me.lblCompCH = New System.Windows.Forms.Label
        Me.lblTel = New System.Windows.Forms.Label
        Me.lblAddress = New System.Windows.Forms.Label
        Me.lblVersion = New System.Windows.Forms.Label
        Me.lblSite = New System.Windows.Forms.Label
        Me.pnMain.SuspendLayout()
        CType(Me.picMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.picMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnMain
        '
        Me.pnMain.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.pnMain.Controls.Add(Me.picMain)
        Me.pnMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnMain.Location = New System.Drawing.Point(1, 1)
        Me.pnMain.Name = "pnMain"
        Me.pnMain.Size = New System.Drawing.Size(478, 318)
        Me.pnMain.TabIndex = 0
        '
        'picMain
        '
        Me.picMain.BackColor = System.Drawing.Color.Transparent
        Me.picMain.Controls.Add(Me.lblCompEn)
        Me.picMain.Controls.Add(Me.lblMail)
        Me.picMain.Controls.Add(Me.lblCompCH)
        Me.picMain.Controls.Add(Me.lblTel)
        Me.picMain.Controls.Add(Me.lblAddress)
        Me.picMain.Controls.Add(Me.lblVersion)
        Me.picMain.Controls.Add(Me.lblSite)
        Me.picMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picMain.Location = New System.Drawing.Point(0, 0)
        Me.picMain.Name = "picMain"
        Me.picMain.Size = New System.Drawing.Size(478, 318)
        Me.picMain.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picMain.TabIndex = 11
        Me.picMain.TabStop = False
        '
        'lblCompEn
        '
        Me.lblCompEn.AutoSize = True
        Me.lblCompEn.BackColor = System.Drawing.Color.Transparent
        Me.lblCompEn.Location = New System.Drawing.Point(182, 266)
        Me.lblCompEn.Name = "lblCompEn"
        Me.lblCompEn.Size = New System.Drawing.Size(239, 12)
        Me.lblCompEn.TabIndex = 13
        Me.lblCompEn.Text = "Contoso Solutions Inc."
        '
        'lblMail
        '
        Me.lblMail.AutoSize = True
        Me.lblMail.BackColor = System.Drawing.Color.Transparent
        Me.lblMail.Location = New System.Drawing.Point(182, 222)
        Me.lblMail.Name = "lblMail"
        Me.lblMail.Size = New System.Drawing.Size(179, 12)
        Me.lblMail.TabIndex = 13
        Me.lblMail.Text = "邮件: contact@contoso.example"
        '
        'lblCompCH
        '
        Me.lblCompCH.AutoSize = True
        Me.lblCompCH.BackColor = System.Drawing.Color.Transparent
        Me.lblCompCH.Location = New System.Drawing.Point(182, 244)
        Me.lblCompCH.Name = "lblCompCH"
        Me.lblCompCH.Size = New System.Drawing.Size(149, 12)
        Me.lblCompCH.TabIndex = 13
        Me.lblCompCH.Text = "示例信息集团"
        '
        'lblTel
        '
        Me.lblTel.AutoSize = True
        Me.lblTel.BackColor = System.Drawing.Color.Transparent
        Me.lblTel.Location = New System.Drawing.Point(182, 178)
        Me.lblTel.Name = "lblTel"
        Me.lblTel.Size = New System.Drawing.Size(191, 12)
        Me.lblTel.TabIndex = 13
        Me.lblTel.Text = "电话: 400-555-0100 400-555-0101"
        '
        'lblAddress
        '
        Me.lblAddress.AutoSize = True
        Me.lblAddress.BackColor = System.Drawing.Color.Transparent
        Me.lblAddress.Location = New System.Drawing.Point(182, 156)
        Me.lblAddress.Name = "lblAddress"
        Me.lblAddress.Size = New System.Drawing.Size(275, 12)
        Me.lblAddress.TabIndex = 13
        Me.lblAddress.Text = "地址:示例市示例路1号示例大厦1楼"
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.BackColor = System.Drawing.Color.Transparent
        Me.lblVersion.Location = New System.Drawing.Point(222, 97)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(35, 12)
        Me.lblVersion.TabIndex = 13
        Me.lblVersion.Text = "V 8.0"
        '
        'lblSite
        '
        Me.lblSite.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSite.AutoSize = True
        Me.lblSite.BackColor = System.Drawing.Color.Transparent
        Me.lblSite.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lblSite.ForeColor = System.Drawing.Color.Blue
        Me.lblSite.Location = New System.Drawing.Point(182, 200)
        Me.lblSite.Name = "lblSite"
        Me.lblSite.Size = New System.Drawing.Size(215, 12)
        Me.lblSite.TabIndex = 14
        Me.lblSite.Text = "网址: http://www.contoso.example"
        '
        'frmAbout
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(480, 320)
        Me.Controls.Add(Me.pnMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmAbout"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "关于..."
        Me.pnMain.ResumeLayout(False)
        CType(Me.picMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.picMain.ResumeLayout(False)
        Me.picMain.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnMain As System.Windows.Forms.Panel
    Friend WithEvents picMain As System.Windows.Forms.PictureBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblMail As System.Windows.Forms.Label
    Friend WithEvents lblTel As System.Windows.Forms.Label
    Friend WithEvents lblAddress As System.Windows.Forms.Label
    Friend WithEvents lblCompEn As System.Windows.Forms.Label
    Friend WithEvents lblCompCH As System.Windows.Forms.Label
    Friend WithEvents lblSite As System.Windows.Forms.Label
End Class
