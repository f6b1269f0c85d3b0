<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConn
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
        Me.pnMain = New System.Windows.Forms.Panel()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnReset = New System.Windows.Forms.Button()
        Me.btnTest = New System.Windows.Forms.Button()
        Me.txtConn = New System.Windows.Forms.TextBox()
        Me.cobLinkType = New System.Windows.Forms.ComboBox()
        Me.cobDataBase = New System.Windows.Forms.ComboBox()
        Me.lblLinkType = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.pnMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnMain
        '
        Me.pnMain.Controls.Add(Me.btnExit)
        Me.pnMain.Controls.Add(Me.btnSave)
        Me.pnMain.Controls.Add(Me.btnReset)
        Me.pnMain.Controls.Add(Me.btnTest)
        Me.pnMain.Controls.Add(Me.txtConn)
        Me.pnMain.Controls.Add(Me.cobLinkType)
        Me.pnMain.Controls.Add(Me.cobDataBase)
        Me.pnMain.Controls.Add(Me.lblLinkType)
        Me.pnMain.Controls.Add(Me.Label4)
        Me.pnMain.Controls.Add(Me.Label3)
        Me.pnMain.Controls.Add(Me.Label1)
        Me.pnMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnMain.Location = New System.Drawing.Point(0, 0)
        Me.pnMain.Name = "pnMain"
        Me.pnMain.Size = New System.Drawing.Size(390, 195)
        Me.pnMain.TabIndex = 0
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(297, 158)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(67, 28)
        Me.btnExit.TabIndex = 11
        Me.btnExit.Text = "关闭(&E)"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btnSave.Location = New System.Drawing.Point(208, 158)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(67, 28)
        Me.btnSave.TabIndex = 10
        Me.btnSave.Text = "保存(&S)"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnReset
        '
        Me.btnReset.Location = New System.Drawing.Point(83, 158)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(83, 28)
        Me.btnReset.TabIndex = 5
        Me.btnReset.Text = "恢复默认(&R)"
        Me.btnReset.UseVisualStyleBackColor = True
        '
        'btnTest
        '
        Me.btnTest.Location = New System.Drawing.Point(14, 158)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(67, 28)
        Me.btnTest.TabIndex = 4
        Me.btnTest.Text = "测试(&T)"
        Me.btnTest.UseVisualStyleBackColor = True
        '
        'txtConn
        '
        Me.txtConn.Location = New System.Drawing.Point(14, 66)
        Me.txtConn.Multiline = True
        Me.txtConn.Name = "txtConn"
        Me.txtConn.Size = New System.Drawing.Size(358, 83)
        Me.txtConn.TabIndex = 0
        '
        'cobLinkType
        '
        Me.cobLinkType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobLinkType.FormattingEnabled = True
        Me.cobLinkType.Location = New System.Drawing.Point(266, 9)
        Me.cobLinkType.Name = "cobLinkType"
        Me.cobLinkType.Size = New System.Drawing.Size(106, 20)
        Me.cobLinkType.TabIndex = 2
        Me.cobLinkType.Visible = False
        '
        'cobDataBase
        '
        Me.cobDataBase.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobDataBase.FormattingEnabled = True
        Me.cobDataBase.Location = New System.Drawing.Point(83, 9)
        Me.cobDataBase.Name = "cobDataBase"
        Me.cobDataBase.Size = New System.Drawing.Size(105, 20)
        Me.cobDataBase.TabIndex = 1
        '
        'lblLinkType
        '
        Me.lblLinkType.AutoSize = True
        Me.lblLinkType.Location = New System.Drawing.Point(213, 12)
        Me.lblLinkType.Name = "lblLinkType"
        Me.lblLinkType.Size = New System.Drawing.Size(53, 12)
        Me.lblLinkType.TabIndex = 0
        Me.lblLinkType.Text = "驱动类型"
        Me.lblLinkType.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 51)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(365, 12)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "（可用关键字{SRV}、{DBQ}、{UID}、{PWD}、{INSTANCE}、{PORT}）"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 32)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(77, 12)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "连接字符串："
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "数据库类型"
        '
        'frmConn
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(390, 195)
        Me.Controls.Add(Me.pnMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConn"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "链接方式"
        Me.pnMain.ResumeLayout(False)
        Me.pnMain.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnMain As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cobDataBase As System.Windows.Forms.ComboBox
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnTest As System.Windows.Forms.Button
    Friend WithEvents txtConn As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cobLinkType As System.Windows.Forms.ComboBox
    Friend WithEvents lblLinkType As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnReset As System.Windows.Forms.Button
End Class
