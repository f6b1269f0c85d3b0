<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSAPRFCnew
    Inherits p8Form.frmP8Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.chkTest = New System.Windows.Forms.CheckBox
        Me.ttipTest = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnOp.SuspendLayout()
        Me.pnCtrlKind.SuspendLayout()
        Me.SuspendLayout()
        '
        'TVItems
        '
        Me.TVItems.LineColor = System.Drawing.Color.Black
        '
        'pnOp
        '
        Me.pnOp.Controls.Add(Me.chkTest)
        Me.pnOp.Controls.SetChildIndex(Me.chkTest, 0)
        '
        'chkTest
        '
        Me.chkTest.AutoSize = True
        Me.chkTest.Location = New System.Drawing.Point(21, 10)
        Me.chkTest.Name = "chkTest"
        Me.chkTest.Size = New System.Drawing.Size(72, 16)
        Me.chkTest.TabIndex = 23
        Me.chkTest.Text = "验证数据"
        Me.ttipTest.SetToolTip(Me.chkTest, "勾选后，每期只采10张凭证，查看数据是否完整或乱码")
        Me.chkTest.UseVisualStyleBackColor = True
        '
        'ttipTest
        '
        Me.ttipTest.IsBalloon = True
        '
        'AutoCollectVisible
        '
        Me.AutoCollectVisible = True
        '
        'frmSAPRFCnew
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(659, 416)
        Me.HandCollectVisible = True
        Me.Name = "frmSAPRFCnew"
        Me.Text = "frmSAPRFCnew"
        Me.pnOp.ResumeLayout(False)
        Me.pnOp.PerformLayout()
        Me.pnCtrlKind.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkTest As System.Windows.Forms.CheckBox
    Friend WithEvents ttipTest As System.Windows.Forms.ToolTip
End Class
