<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSearchValue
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSearchValue))
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtSearch = New System.Windows.Forms.TextBox
        Me.btnSearchNext = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.chkAll = New System.Windows.Forms.CheckBox
        Me.chkSize = New System.Windows.Forms.CheckBox
        Me.pnMain = New System.Windows.Forms.Panel
        Me.gbDirect = New System.Windows.Forms.GroupBox
        Me.RadioButton1 = New System.Windows.Forms.RadioButton
        Me.rdoDown = New System.Windows.Forms.RadioButton
        Me.pnMain.SuspendLayout()
        Me.gbDirect.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "查找内容:"
        '
        'txtSearch
        '
        Me.txtSearch.Location = New System.Drawing.Point(80, 16)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(211, 21)
        Me.txtSearch.TabIndex = 1
        '
        'btnSearchNext
        '
        Me.btnSearchNext.Location = New System.Drawing.Point(299, 13)
        Me.btnSearchNext.Name = "btnSearchNext"
        Me.btnSearchNext.Size = New System.Drawing.Size(101, 28)
        Me.btnSearchNext.TabIndex = 2
        Me.btnSearchNext.Text = "查找下一个(&F)"
        Me.btnSearchNext.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(299, 50)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(101, 28)
        Me.btnClose.TabIndex = 2
        Me.btnClose.Text = "取消"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'chkAll
        '
        Me.chkAll.AutoSize = True
        Me.chkAll.Location = New System.Drawing.Point(12, 50)
        Me.chkAll.Name = "chkAll"
        Me.chkAll.Size = New System.Drawing.Size(90, 16)
        Me.chkAll.TabIndex = 3
        Me.chkAll.Text = "全字匹配(&W)"
        Me.chkAll.UseVisualStyleBackColor = True
        '
        'chkSize
        '
        Me.chkSize.AutoSize = True
        Me.chkSize.Location = New System.Drawing.Point(12, 72)
        Me.chkSize.Name = "chkSize"
        Me.chkSize.Size = New System.Drawing.Size(102, 16)
        Me.chkSize.TabIndex = 3
        Me.chkSize.Text = "区分大小写(&C)"
        Me.chkSize.UseVisualStyleBackColor = True
        '
        'pnMain
        '
        Me.pnMain.Controls.Add(Me.gbDirect)
        Me.pnMain.Controls.Add(Me.txtSearch)
        Me.pnMain.Controls.Add(Me.chkSize)
        Me.pnMain.Controls.Add(Me.Label1)
        Me.pnMain.Controls.Add(Me.chkAll)
        Me.pnMain.Controls.Add(Me.btnSearchNext)
        Me.pnMain.Controls.Add(Me.btnClose)
        Me.pnMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnMain.Location = New System.Drawing.Point(0, 0)
        Me.pnMain.Name = "pnMain"
        Me.pnMain.Size = New System.Drawing.Size(416, 108)
        Me.pnMain.TabIndex = 4
        '
        'gbDirect
        '
        Me.gbDirect.BackColor = System.Drawing.Color.Transparent
        Me.gbDirect.Controls.Add(Me.RadioButton1)
        Me.gbDirect.Controls.Add(Me.rdoDown)
        Me.gbDirect.Location = New System.Drawing.Point(154, 42)
        Me.gbDirect.Name = "gbDirect"
        Me.gbDirect.Size = New System.Drawing.Size(137, 46)
        Me.gbDirect.TabIndex = 4
        Me.gbDirect.TabStop = False
        Me.gbDirect.Text = "方向"
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Location = New System.Drawing.Point(72, 19)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(47, 16)
        Me.RadioButton1.TabIndex = 1
        Me.RadioButton1.Text = "向上"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'rdoDown
        '
        Me.rdoDown.AutoSize = True
        Me.rdoDown.Checked = True
        Me.rdoDown.Location = New System.Drawing.Point(6, 19)
        Me.rdoDown.Name = "rdoDown"
        Me.rdoDown.Size = New System.Drawing.Size(47, 16)
        Me.rdoDown.TabIndex = 1
        Me.rdoDown.TabStop = True
        Me.rdoDown.Text = "向下"
        Me.rdoDown.UseVisualStyleBackColor = True
        '
        'frmSearchValue
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(416, 108)
        Me.Controls.Add(Me.pnMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSearchValue"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "查找"
        Me.TopMost = True
        Me.pnMain.ResumeLayout(False)
        Me.pnMain.PerformLayout()
        Me.gbDirect.ResumeLayout(False)
        Me.gbDirect.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnSearchNext As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents chkAll As System.Windows.Forms.CheckBox
    Friend WithEvents chkSize As System.Windows.Forms.CheckBox
    Private WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents pnMain As System.Windows.Forms.Panel
    Friend WithEvents rdoDown As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Public WithEvents gbDirect As System.Windows.Forms.GroupBox
End Class
