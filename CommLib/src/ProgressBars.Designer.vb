<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProgressBars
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ProgressBars))
        Me.pnWait = New System.Windows.Forms.Panel
        Me.progressBarMain = New System.Windows.Forms.ProgressBar
        Me.lblTime = New System.Windows.Forms.Label
        Me.btnExit = New System.Windows.Forms.Button
        Me.lblNotice = New System.Windows.Forms.Label
        Me.progressBarSub = New System.Windows.Forms.ProgressBar
        Me.pnWait.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnWait
        '
        Me.pnWait.BackColor = System.Drawing.Color.Transparent
        Me.pnWait.BackgroundImage = CType(resources.GetObject("pnWait.BackgroundImage"), System.Drawing.Image)
        Me.pnWait.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnWait.Controls.Add(Me.progressBarMain)
        Me.pnWait.Controls.Add(Me.lblTime)
        Me.pnWait.Controls.Add(Me.btnExit)
        Me.pnWait.Controls.Add(Me.lblNotice)
        Me.pnWait.Controls.Add(Me.progressBarSub)
        Me.pnWait.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnWait.Location = New System.Drawing.Point(1, 1)
        Me.pnWait.Name = "pnWait"
        Me.pnWait.Size = New System.Drawing.Size(389, 128)
        Me.pnWait.TabIndex = 19
        '
        'progressBarMain
        '
        Me.progressBarMain.BackColor = System.Drawing.Color.White
        Me.progressBarMain.ForeColor = System.Drawing.Color.Green
        Me.progressBarMain.Location = New System.Drawing.Point(9, 41)
        Me.progressBarMain.Name = "progressBarMain"
        Me.progressBarMain.Size = New System.Drawing.Size(370, 20)
        Me.progressBarMain.TabIndex = 16
        '
        'lblTime
        '
        Me.lblTime.AutoSize = True
        Me.lblTime.BackColor = System.Drawing.Color.Transparent
        Me.lblTime.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTime.Location = New System.Drawing.Point(13, 104)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(47, 12)
        Me.lblTime.TabIndex = 18
        Me.lblTime.Text = "lblTime"
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(315, 94)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(64, 28)
        Me.btnExit.TabIndex = 14
        Me.btnExit.TabStop = False
        Me.btnExit.Text = "取消"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'lblNotice
        '
        Me.lblNotice.BackColor = System.Drawing.Color.Transparent
        Me.lblNotice.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNotice.Location = New System.Drawing.Point(26, 6)
        Me.lblNotice.Name = "lblNotice"
        Me.lblNotice.Size = New System.Drawing.Size(334, 28)
        Me.lblNotice.TabIndex = 18
        Me.lblNotice.Text = "正在处理数据..."
        Me.lblNotice.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'progressBarSub
        '
        Me.progressBarSub.BackColor = System.Drawing.Color.White
        Me.progressBarSub.ForeColor = System.Drawing.Color.Green
        Me.progressBarSub.Location = New System.Drawing.Point(9, 68)
        Me.progressBarSub.Name = "progressBarSub"
        Me.progressBarSub.Size = New System.Drawing.Size(370, 20)
        Me.progressBarSub.TabIndex = 17
        '
        'ProgressBars
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(391, 130)
        Me.ControlBox = False
        Me.Controls.Add(Me.pnWait)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ProgressBars"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "pDotNet"
        Me.pnWait.ResumeLayout(False)
        Me.pnWait.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents lblNotice As System.Windows.Forms.Label
    Private WithEvents progressBarSub As System.Windows.Forms.ProgressBar
    Private WithEvents progressBarMain As System.Windows.Forms.ProgressBar
    Private WithEvents lblTime As System.Windows.Forms.Label
    Private WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents pnWait As System.Windows.Forms.Panel
End Class
