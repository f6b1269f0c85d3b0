<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SuperButton
    Inherits System.Windows.Forms.UserControl

    'UserControl 重写 Dispose，以清理组件列表。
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
        Me.MenuDropDown = New System.Windows.Forms.MenuStrip
        Me.DefaultMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuDropDown.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuDropDown
        '
        Me.MenuDropDown.BackColor = System.Drawing.Color.Transparent
        Me.MenuDropDown.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MenuDropDown.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DefaultMenuItem})
        Me.MenuDropDown.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Table
        Me.MenuDropDown.Location = New System.Drawing.Point(0, 0)
        Me.MenuDropDown.Name = "MenuDropDown"
        Me.MenuDropDown.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.MenuDropDown.Size = New System.Drawing.Size(47, 26)
        Me.MenuDropDown.TabIndex = 2
        '
        'DefaultMenuItem
        '
        Me.DefaultMenuItem.Name = "DefaultMenuItem"
        Me.DefaultMenuItem.Size = New System.Drawing.Size(41, 16)
        Me.DefaultMenuItem.Text = "待定"
        '
        'SuperButton
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.MenuDropDown)
        Me.Name = "SuperButton"
        Me.Size = New System.Drawing.Size(47, 26)
        Me.MenuDropDown.ResumeLayout(False)
        Me.MenuDropDown.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuDropDown As System.Windows.Forms.MenuStrip
    Friend WithEvents DefaultMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
