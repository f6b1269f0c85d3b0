<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpgrade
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpgrade))
        Me.lblStatus = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cobOption = New System.Windows.Forms.ComboBox
        Me.btnFile = New System.Windows.Forms.Button
        Me.txtFile = New System.Windows.Forms.TextBox
        Me.btnExit = New System.Windows.Forms.Button
        Me.btnDownLoad = New System.Windows.Forms.Button
        Me.ofd = New System.Windows.Forms.OpenFileDialog
        Me.ni = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.pnAuto = New System.Windows.Forms.Panel
        Me.rdoManual = New System.Windows.Forms.RadioButton
        Me.rdoAuto = New System.Windows.Forms.RadioButton
        Me.TimerDel = New System.Windows.Forms.Timer(Me.components)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnAuto.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus.Location = New System.Drawing.Point(11, 43)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(311, 12)
        Me.lblStatus.TabIndex = 2
        Me.lblStatus.Text = "正在下载文件..."
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.PictureBox1.Location = New System.Drawing.Point(-13, 67)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(381, 1)
        Me.PictureBox1.TabIndex = 30
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(10, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 12)
        Me.Label1.TabIndex = 33
        Me.Label1.Text = "升级方式:"
        '
        'cobOption
        '
        Me.cobOption.BackColor = System.Drawing.Color.White
        Me.cobOption.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobOption.FormattingEnabled = True
        Me.cobOption.Location = New System.Drawing.Point(69, 12)
        Me.cobOption.Name = "cobOption"
        Me.cobOption.Size = New System.Drawing.Size(79, 20)
        Me.cobOption.TabIndex = 37
        '
        'btnFile
        '
        Me.btnFile.BackgroundImage = CType(resources.GetObject("btnFile.BackgroundImage"), System.Drawing.Image)
        Me.btnFile.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnFile.Enabled = False
        Me.btnFile.Location = New System.Drawing.Point(298, 9)
        Me.btnFile.Name = "btnFile"
        Me.btnFile.Size = New System.Drawing.Size(24, 24)
        Me.btnFile.TabIndex = 39
        Me.btnFile.UseVisualStyleBackColor = True
        '
        'txtFile
        '
        Me.txtFile.Location = New System.Drawing.Point(151, 11)
        Me.txtFile.Name = "txtFile"
        Me.txtFile.Size = New System.Drawing.Size(147, 21)
        Me.txtFile.TabIndex = 38
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(255, 74)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(67, 28)
        Me.btnExit.TabIndex = 41
        Me.btnExit.Text = "退出(&E)"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnDownLoad
        '
        Me.btnDownLoad.Location = New System.Drawing.Point(171, 74)
        Me.btnDownLoad.Name = "btnDownLoad"
        Me.btnDownLoad.Size = New System.Drawing.Size(67, 28)
        Me.btnDownLoad.TabIndex = 40
        Me.btnDownLoad.Text = "升级(&U)"
        Me.btnDownLoad.UseVisualStyleBackColor = True
        '
        'ofd
        '
        Me.ofd.FileName = "OpenFileDialog1"
        '
        'ni
        '
        Me.ni.Text = "NotifyIcon1"
        Me.ni.Visible = True
        '
        'pnAuto
        '
        Me.pnAuto.BackgroundImage = CType(resources.GetObject("pnAuto.BackgroundImage"), System.Drawing.Image)
        Me.pnAuto.Controls.Add(Me.rdoManual)
        Me.pnAuto.Controls.Add(Me.rdoAuto)
        Me.pnAuto.Location = New System.Drawing.Point(150, 9)
        Me.pnAuto.Name = "pnAuto"
        Me.pnAuto.Size = New System.Drawing.Size(172, 25)
        Me.pnAuto.TabIndex = 42
        '
        'rdoManual
        '
        Me.rdoManual.AutoSize = True
        Me.rdoManual.BackColor = System.Drawing.Color.Transparent
        Me.rdoManual.Checked = True
        Me.rdoManual.Location = New System.Drawing.Point(77, 5)
        Me.rdoManual.Name = "rdoManual"
        Me.rdoManual.Size = New System.Drawing.Size(71, 16)
        Me.rdoManual.TabIndex = 0
        Me.rdoManual.TabStop = True
        Me.rdoManual.Text = "差异升级"
        Me.rdoManual.UseVisualStyleBackColor = False
        '
        'rdoAuto
        '
        Me.rdoAuto.AutoSize = True
        Me.rdoAuto.BackColor = System.Drawing.Color.Transparent
        Me.rdoAuto.Location = New System.Drawing.Point(4, 5)
        Me.rdoAuto.Name = "rdoAuto"
        Me.rdoAuto.Size = New System.Drawing.Size(71, 16)
        Me.rdoAuto.TabIndex = 0
        Me.rdoAuto.Text = "完全升级"
        Me.rdoAuto.UseVisualStyleBackColor = False
        '
        'TimerDel
        '
        Me.TimerDel.Interval = 200
        '
        'frmUpgrade
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = New System.Drawing.Size(329, 108)
        Me.Controls.Add(Me.pnAuto)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnDownLoad)
        Me.Controls.Add(Me.btnFile)
        Me.Controls.Add(Me.txtFile)
        Me.Controls.Add(Me.cobOption)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lblStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUpgrade"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "程序升级"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnAuto.ResumeLayout(False)
        Me.pnAuto.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cobOption As System.Windows.Forms.ComboBox
    Friend WithEvents btnFile As System.Windows.Forms.Button
    Public WithEvents txtFile As System.Windows.Forms.TextBox
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents btnDownLoad As System.Windows.Forms.Button
    Friend WithEvents ofd As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ni As System.Windows.Forms.NotifyIcon
    Friend WithEvents pnAuto As System.Windows.Forms.Panel
    Friend WithEvents rdoAuto As System.Windows.Forms.RadioButton
    Friend WithEvents rdoManual As System.Windows.Forms.RadioButton
    Friend WithEvents TimerDel As System.Windows.Forms.Timer

End Class
