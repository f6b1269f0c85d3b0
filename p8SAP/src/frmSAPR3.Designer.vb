<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSAPR3
    Inherits p8Form.frmP8Form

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
        Me.CmbType = New System.Windows.Forms.ComboBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'TVItems
        '
        Me.TVItems.LineColor = System.Drawing.Color.Black
        '
        'pnOp
        '
        Me.pnOp.Controls.Add(Me.Label8)
        Me.pnOp.Controls.Add(Me.CmbType)
        '
        'CmbType
        '
        Me.CmbType.FormattingEnabled = True
        Me.CmbType.Items.AddRange(New Object() {"方式一", "方式二"})
        Me.CmbType.Location = New System.Drawing.Point(68, 6)
        Me.CmbType.Name = "CmbType"
        Me.CmbType.Size = New System.Drawing.Size(69, 20)
        Me.CmbType.TabIndex = 24
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(10, 9)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(59, 12)
        Me.Label8.TabIndex = 26
        Me.Label8.Text = "导出方式:"
        '
        'frmSAPR3
        '
        Me.AutoCollectVisible = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.HandCollectVisible = True
        Me.Name = "frmSAPR3"
        Me.Text = "frmSAPR3"
        Me.pnOp.ResumeLayout(False)
        Me.pnOp.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CmbType As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
End Class
