<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFileSearch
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFileSearch))
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtPattern = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtSearchPath = New System.Windows.Forms.TextBox
        Me.cobSearchRange = New System.Windows.Forms.ComboBox
        Me.LVFile = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.btnPath = New System.Windows.Forms.Button
        Me.btnFile = New System.Windows.Forms.Button
        Me.btnClear = New System.Windows.Forms.Button
        Me.btnsearch = New System.Windows.Forms.Button
        Me.btnselect = New System.Windows.Forms.Button
        Me.btnExit = New System.Windows.Forms.Button
        Me.pnBack = New System.Windows.Forms.Panel
        Me.fbd = New System.Windows.Forms.FolderBrowserDialog
        Me.pnBack.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 12)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "搜索文件:"
        '
        'txtPattern
        '
        Me.txtPattern.Location = New System.Drawing.Point(77, 5)
        Me.txtPattern.Name = "txtPattern"
        Me.txtPattern.Size = New System.Drawing.Size(214, 21)
        Me.txtPattern.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(297, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(59, 12)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "搜索范围:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 35)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(59, 12)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "搜索路径:"
        '
        'txtSearchPath
        '
        Me.txtSearchPath.Location = New System.Drawing.Point(77, 32)
        Me.txtSearchPath.Name = "txtSearchPath"
        Me.txtSearchPath.Size = New System.Drawing.Size(440, 21)
        Me.txtSearchPath.TabIndex = 3
        '
        'cobSearchRange
        '
        Me.cobSearchRange.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobSearchRange.FormattingEnabled = True
        Me.cobSearchRange.Location = New System.Drawing.Point(368, 5)
        Me.cobSearchRange.Name = "cobSearchRange"
        Me.cobSearchRange.Size = New System.Drawing.Size(172, 20)
        Me.cobSearchRange.TabIndex = 2
        '
        'LVFile
        '
        Me.LVFile.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.LVFile.FullRowSelect = True
        Me.LVFile.GridLines = True
        Me.LVFile.Location = New System.Drawing.Point(8, 60)
        Me.LVFile.Name = "LVFile"
        Me.LVFile.Size = New System.Drawing.Size(532, 269)
        Me.LVFile.TabIndex = 5
        Me.LVFile.UseCompatibleStateImageBehavior = False
        Me.LVFile.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Tag = "filename"
        Me.ColumnHeader1.Text = "名称"
        Me.ColumnHeader1.Width = 100
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Tag = "filepath"
        Me.ColumnHeader2.Text = "位置"
        Me.ColumnHeader2.Width = 350
        '
        'btnPath
        '
        Me.btnPath.BackgroundImage = CType(resources.GetObject("btnPath.BackgroundImage"), System.Drawing.Image)
        Me.btnPath.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnPath.Location = New System.Drawing.Point(516, 30)
        Me.btnPath.Name = "btnPath"
        Me.btnPath.Size = New System.Drawing.Size(24, 24)
        Me.btnPath.TabIndex = 4
        Me.btnPath.UseVisualStyleBackColor = True
        '
        'btnFile
        '
        Me.btnFile.Location = New System.Drawing.Point(8, 335)
        Me.btnFile.Name = "btnFile"
        Me.btnFile.Size = New System.Drawing.Size(122, 28)
        Me.btnFile.TabIndex = 6
        Me.btnFile.Text = "指定文件(&D)"
        Me.btnFile.UseVisualStyleBackColor = True
        '
        'btnClear
        '
        Me.btnClear.Location = New System.Drawing.Point(261, 335)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(67, 28)
        Me.btnClear.TabIndex = 7
        Me.btnClear.Text = "清空(&C)"
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'btnsearch
        '
        Me.btnsearch.Location = New System.Drawing.Point(332, 335)
        Me.btnsearch.Name = "btnsearch"
        Me.btnsearch.Size = New System.Drawing.Size(67, 28)
        Me.btnsearch.TabIndex = 8
        Me.btnsearch.Text = "搜索(&S)"
        Me.btnsearch.UseVisualStyleBackColor = True
        '
        'btnselect
        '
        Me.btnselect.Location = New System.Drawing.Point(403, 335)
        Me.btnselect.Name = "btnselect"
        Me.btnselect.Size = New System.Drawing.Size(67, 28)
        Me.btnselect.TabIndex = 9
        Me.btnselect.Text = "选择"
        Me.btnselect.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(474, 335)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(67, 28)
        Me.btnExit.TabIndex = 10
        Me.btnExit.Text = "取消"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'pnBack
        '
        Me.pnBack.Controls.Add(Me.LVFile)
        Me.pnBack.Controls.Add(Me.btnExit)
        Me.pnBack.Controls.Add(Me.txtSearchPath)
        Me.pnBack.Controls.Add(Me.btnselect)
        Me.pnBack.Controls.Add(Me.Label1)
        Me.pnBack.Controls.Add(Me.btnsearch)
        Me.pnBack.Controls.Add(Me.txtPattern)
        Me.pnBack.Controls.Add(Me.btnClear)
        Me.pnBack.Controls.Add(Me.Label2)
        Me.pnBack.Controls.Add(Me.btnFile)
        Me.pnBack.Controls.Add(Me.Label3)
        Me.pnBack.Controls.Add(Me.btnPath)
        Me.pnBack.Controls.Add(Me.cobSearchRange)
        Me.pnBack.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnBack.Location = New System.Drawing.Point(0, 0)
        Me.pnBack.Name = "pnBack"
        Me.pnBack.Size = New System.Drawing.Size(552, 387)
        Me.pnBack.TabIndex = 11
        '
        'frmFileSearch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(552, 368)
        Me.Controls.Add(Me.pnBack)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFileSearch"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "文件搜索"
        Me.pnBack.ResumeLayout(False)
        Me.pnBack.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtPattern As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtSearchPath As System.Windows.Forms.TextBox
    Friend WithEvents cobSearchRange As System.Windows.Forms.ComboBox
    Friend WithEvents LVFile As System.Windows.Forms.ListView
    Friend WithEvents btnPath As System.Windows.Forms.Button
    Friend WithEvents btnFile As System.Windows.Forms.Button
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents btnsearch As System.Windows.Forms.Button
    Friend WithEvents btnselect As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents pnBack As System.Windows.Forms.Panel
    Friend WithEvents fbd As System.Windows.Forms.FolderBrowserDialog
End Class
