<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class FrmProgress
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.tlpAll = New System.Windows.Forms.TableLayoutPanel
        Me.tlpTop = New System.Windows.Forms.TableLayoutPanel
        Me.lblNotice = New System.Windows.Forms.Label
        Me.picLeftRightShow = New System.Windows.Forms.PictureBox
        Me.pnlCancel = New System.Windows.Forms.Panel
        Me.lblFinishTime = New System.Windows.Forms.Label
        Me.lblTime = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.picUpDownShow = New System.Windows.Forms.PictureBox
        Me.pgbMain = New System.Windows.Forms.ProgressBar
        Me.pgbSub = New System.Windows.Forms.ProgressBar
        Me.lblEnd = New System.Windows.Forms.Label
        Me.tmrRunTime = New System.Windows.Forms.Timer(Me.components)
        Me.tlpAll.SuspendLayout()
        Me.tlpTop.SuspendLayout()
        CType(Me.picLeftRightShow, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCancel.SuspendLayout()
        CType(Me.picUpDownShow, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tlpAll
        '
        Me.tlpAll.BackColor = System.Drawing.Color.Transparent
        Me.tlpAll.ColumnCount = 1
        Me.tlpAll.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpAll.Controls.Add(Me.tlpTop, 0, 0)
        Me.tlpAll.Controls.Add(Me.pnlCancel, 0, 4)
        Me.tlpAll.Controls.Add(Me.picUpDownShow, 0, 1)
        Me.tlpAll.Controls.Add(Me.pgbMain, 0, 2)
        Me.tlpAll.Controls.Add(Me.pgbSub, 0, 3)
        Me.tlpAll.Controls.Add(Me.lblEnd, 0, 5)
        Me.tlpAll.Location = New System.Drawing.Point(0, 0)
        Me.tlpAll.Name = "tlpAll"
        Me.tlpAll.RowCount = 6
        Me.tlpAll.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.tlpAll.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.tlpAll.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.tlpAll.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.tlpAll.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.tlpAll.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlpAll.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlpAll.Size = New System.Drawing.Size(384, 206)
        Me.tlpAll.TabIndex = 4
        '
        'tlpTop
        '
        Me.tlpTop.ColumnCount = 2
        Me.tlpTop.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.tlpTop.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.tlpTop.Controls.Add(Me.lblNotice, 1, 0)
        Me.tlpTop.Controls.Add(Me.picLeftRightShow, 0, 0)
        Me.tlpTop.Location = New System.Drawing.Point(3, 3)
        Me.tlpTop.Name = "tlpTop"
        Me.tlpTop.RowCount = 1
        Me.tlpTop.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpTop.Size = New System.Drawing.Size(374, 44)
        Me.tlpTop.TabIndex = 24
        '
        'lblNotice
        '
        Me.lblNotice.BackColor = System.Drawing.Color.Transparent
        Me.lblNotice.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblNotice.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNotice.Location = New System.Drawing.Point(50, 0)
        Me.lblNotice.Name = "lblNotice"
        Me.lblNotice.Size = New System.Drawing.Size(321, 39)
        Me.lblNotice.TabIndex = 20
        Me.lblNotice.Text = "正在处理..."
        Me.lblNotice.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'picLeftRightShow
        '
        Me.picLeftRightShow.Location = New System.Drawing.Point(3, 3)
        Me.picLeftRightShow.Name = "picLeftRightShow"
        Me.picLeftRightShow.Size = New System.Drawing.Size(41, 36)
        Me.picLeftRightShow.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picLeftRightShow.TabIndex = 21
        Me.picLeftRightShow.TabStop = False
        Me.picLeftRightShow.Visible = False
        '
        'pnlCancel
        '
        Me.pnlCancel.BackColor = System.Drawing.Color.Transparent
        Me.pnlCancel.Controls.Add(Me.lblFinishTime)
        Me.pnlCancel.Controls.Add(Me.lblTime)
        Me.pnlCancel.Controls.Add(Me.btnCancel)
        Me.pnlCancel.Location = New System.Drawing.Point(3, 148)
        Me.pnlCancel.Name = "pnlCancel"
        Me.pnlCancel.Size = New System.Drawing.Size(378, 34)
        Me.pnlCancel.TabIndex = 3
        Me.pnlCancel.Visible = False
        '
        'lblFinishTime
        '
        Me.lblFinishTime.AutoSize = True
        Me.lblFinishTime.BackColor = System.Drawing.Color.Transparent
        Me.lblFinishTime.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFinishTime.Location = New System.Drawing.Point(144, 11)
        Me.lblFinishTime.Name = "lblFinishTime"
        Me.lblFinishTime.Size = New System.Drawing.Size(137, 12)
        Me.lblFinishTime.TabIndex = 20
        Me.lblFinishTime.Text = "预计完成时间：00:00:00"
        Me.lblFinishTime.Visible = False
        '
        'lblTime
        '
        Me.lblTime.AutoSize = True
        Me.lblTime.BackColor = System.Drawing.Color.Transparent
        Me.lblTime.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTime.Location = New System.Drawing.Point(6, 11)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(113, 12)
        Me.lblTime.TabIndex = 20
        Me.lblTime.Text = "运行时间：00:00:00"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(310, 3)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(64, 28)
        Me.btnCancel.TabIndex = 19
        Me.btnCancel.TabStop = False
        Me.btnCancel.Text = "取消(&C)"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'picUpDownShow
        '
        Me.picUpDownShow.Location = New System.Drawing.Point(3, 53)
        Me.picUpDownShow.Name = "picUpDownShow"
        Me.picUpDownShow.Size = New System.Drawing.Size(374, 37)
        Me.picUpDownShow.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picUpDownShow.TabIndex = 20
        Me.picUpDownShow.TabStop = False
        Me.picUpDownShow.Visible = False
        '
        'pgbMain
        '
        Me.pgbMain.BackColor = System.Drawing.Color.White
        Me.pgbMain.ForeColor = System.Drawing.Color.Green
        Me.pgbMain.Location = New System.Drawing.Point(3, 96)
        Me.pgbMain.Name = "pgbMain"
        Me.pgbMain.Size = New System.Drawing.Size(374, 20)
        Me.pgbMain.TabIndex = 21
        Me.pgbMain.Visible = False
        '
        'pgbSub
        '
        Me.pgbSub.BackColor = System.Drawing.Color.White
        Me.pgbSub.ForeColor = System.Drawing.Color.Green
        Me.pgbSub.Location = New System.Drawing.Point(3, 122)
        Me.pgbSub.Name = "pgbSub"
        Me.pgbSub.Size = New System.Drawing.Size(374, 20)
        Me.pgbSub.TabIndex = 22
        Me.pgbSub.Visible = False
        '
        'lblEnd
        '
        Me.lblEnd.AutoSize = True
        Me.lblEnd.Location = New System.Drawing.Point(3, 185)
        Me.lblEnd.Name = "lblEnd"
        Me.lblEnd.Size = New System.Drawing.Size(23, 12)
        Me.lblEnd.TabIndex = 23
        Me.lblEnd.Text = "End"
        '
        'tmrRunTime
        '
        Me.tmrRunTime.Interval = 1000
        '
        'FrmProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(381, 185)
        Me.ControlBox = False
        Me.Controls.Add(Me.tlpAll)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmProgress"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.tlpAll.ResumeLayout(False)
        Me.tlpAll.PerformLayout()
        Me.tlpTop.ResumeLayout(False)
        CType(Me.picLeftRightShow, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCancel.ResumeLayout(False)
        Me.pnlCancel.PerformLayout()
        CType(Me.picUpDownShow, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlpAll As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnlCancel As System.Windows.Forms.Panel
    Private WithEvents lblTime As System.Windows.Forms.Label
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents picUpDownShow As System.Windows.Forms.PictureBox
    Private WithEvents pgbMain As System.Windows.Forms.ProgressBar
    Private WithEvents pgbSub As System.Windows.Forms.ProgressBar
    Friend WithEvents lblEnd As System.Windows.Forms.Label
    Friend WithEvents tlpTop As System.Windows.Forms.TableLayoutPanel
    Private WithEvents lblNotice As System.Windows.Forms.Label
    Friend WithEvents picLeftRightShow As System.Windows.Forms.PictureBox
    Private WithEvents lblFinishTime As System.Windows.Forms.Label
    Friend WithEvents tmrRunTime As System.Windows.Forms.Timer
End Class
