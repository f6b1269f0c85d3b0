<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBackup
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBackup))
        Me.pnLeft = New System.Windows.Forms.Panel
        Me.Label8 = New System.Windows.Forms.Label
        Me.picTop = New System.Windows.Forms.PictureBox
        Me.pnRight = New System.Windows.Forms.Panel
        Me.pnMain = New System.Windows.Forms.Panel
        Me.pnCollectType = New System.Windows.Forms.Panel
        Me.gbExport = New System.Windows.Forms.GroupBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.txtDir = New System.Windows.Forms.TextBox
        Me.btnDes = New System.Windows.Forms.Button
        Me.lblDir = New System.Windows.Forms.Label
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.txtFile = New System.Windows.Forms.TextBox
        Me.btnBack = New System.Windows.Forms.Button
        Me.lblFile = New System.Windows.Forms.Label
        Me.pnCtrlData = New System.Windows.Forms.Panel
        Me.cobDB = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.cmdFindDB = New System.Windows.Forms.Button
        Me.pnCtrlUsePwd = New System.Windows.Forms.Panel
        Me.txtPWD = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.cmdAcct = New System.Windows.Forms.Button
        Me.txtUID = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.pnCtrlServerSet = New System.Windows.Forms.Panel
        Me.pnCtrlServerSet2 = New System.Windows.Forms.Panel
        Me.cobServer = New System.Windows.Forms.ComboBox
        Me.lblServer = New System.Windows.Forms.Label
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.btnSearchMachine = New System.Windows.Forms.Button
        Me.cmbDisplayCheck = New System.Windows.Forms.Button
        Me.cmdServer = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtInstance = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtIP = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Label9 = New System.Windows.Forms.Label
        Me.tsOp = New System.Windows.Forms.ToolStrip
        Me.tsItemBackup = New System.Windows.Forms.ToolStripButton
        Me.tsItemRestore = New System.Windows.Forms.ToolStripButton
        Me.tsItemBackUpData = New System.Windows.Forms.ToolStripButton
        Me.tsItemRestoreData = New System.Windows.Forms.ToolStripButton
        Me.pnCtrlTab = New System.Windows.Forms.Panel
        Me.chkFllBackup = New System.Windows.Forms.CheckBox
        Me.tsTab = New System.Windows.Forms.ToolStrip
        Me.tsItemSQL = New System.Windows.Forms.ToolStripButton
        Me.tsItemSybase = New System.Windows.Forms.ToolStripButton
        Me.tsItemOracle = New System.Windows.Forms.ToolStripButton
        Me.pnBottom = New System.Windows.Forms.Panel
        Me.btnExit = New System.Windows.Forms.Button
        Me.btnQSQL = New System.Windows.Forms.Button
        Me.btnBackUp = New System.Windows.Forms.Button
        Me.fbd = New System.Windows.Forms.FolderBrowserDialog
        Me.pnLeft.SuspendLayout()
        CType(Me.picTop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnRight.SuspendLayout()
        Me.pnMain.SuspendLayout()
        Me.pnCollectType.SuspendLayout()
        Me.gbExport.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.pnCtrlData.SuspendLayout()
        Me.pnCtrlUsePwd.SuspendLayout()
        Me.pnCtrlServerSet.SuspendLayout()
        Me.pnCtrlServerSet2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.tsOp.SuspendLayout()
        Me.pnCtrlTab.SuspendLayout()
        Me.tsTab.SuspendLayout()
        Me.pnBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnLeft
        '
        Me.pnLeft.Controls.Add(Me.Label8)
        Me.pnLeft.Controls.Add(Me.picTop)
        Me.pnLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnLeft.Location = New System.Drawing.Point(0, 0)
        Me.pnLeft.Name = "pnLeft"
        Me.pnLeft.Size = New System.Drawing.Size(153, 324)
        Me.pnLeft.TabIndex = 1
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.BackColor = System.Drawing.Color.White
        Me.Label8.Location = New System.Drawing.Point(12, 201)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(95, 12)
        Me.Label8.TabIndex = 5
        Me.Label8.Text = "数据库备份/恢复"
        Me.Label8.Visible = False
        '
        'picTop
        '
        Me.picTop.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.picTop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picTop.Location = New System.Drawing.Point(0, 0)
        Me.picTop.Name = "picTop"
        Me.picTop.Size = New System.Drawing.Size(153, 324)
        Me.picTop.TabIndex = 1
        Me.picTop.TabStop = False
        '
        'pnRight
        '
        Me.pnRight.Controls.Add(Me.pnMain)
        Me.pnRight.Controls.Add(Me.pnBottom)
        Me.pnRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnRight.Location = New System.Drawing.Point(153, 0)
        Me.pnRight.Name = "pnRight"
        Me.pnRight.Size = New System.Drawing.Size(434, 324)
        Me.pnRight.TabIndex = 2
        '
        'pnMain
        '
        Me.pnMain.Controls.Add(Me.pnCollectType)
        Me.pnMain.Controls.Add(Me.Panel3)
        Me.pnMain.Controls.Add(Me.Panel2)
        Me.pnMain.Controls.Add(Me.pnCtrlData)
        Me.pnMain.Controls.Add(Me.pnCtrlUsePwd)
        Me.pnMain.Controls.Add(Me.pnCtrlServerSet)
        Me.pnMain.Controls.Add(Me.Panel1)
        Me.pnMain.Controls.Add(Me.pnCtrlTab)
        Me.pnMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnMain.Location = New System.Drawing.Point(0, 0)
        Me.pnMain.Name = "pnMain"
        Me.pnMain.Size = New System.Drawing.Size(434, 283)
        Me.pnMain.TabIndex = 4
        '
        'pnCollectType
        '
        Me.pnCollectType.Controls.Add(Me.gbExport)
        Me.pnCollectType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnCollectType.Location = New System.Drawing.Point(0, 204)
        Me.pnCollectType.Name = "pnCollectType"
        Me.pnCollectType.Size = New System.Drawing.Size(434, 79)
        Me.pnCollectType.TabIndex = 29
        '
        'gbExport
        '
        Me.gbExport.Controls.Add(Me.PictureBox1)
        Me.gbExport.Controls.Add(Me.Label13)
        Me.gbExport.Controls.Add(Me.Label12)
        Me.gbExport.Location = New System.Drawing.Point(11, -3)
        Me.gbExport.Name = "gbExport"
        Me.gbExport.Size = New System.Drawing.Size(415, 79)
        Me.gbExport.TabIndex = 0
        Me.gbExport.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(25, 30)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(24, 24)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(58, 52)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(293, 12)
        Me.Label13.TabIndex = 4
        Me.Label13.Text = "恢复或附加数据库操作，请不要在客户的机器上进行！"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(58, 24)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(293, 12)
        Me.Label12.TabIndex = 4
        Me.Label12.Text = "备份或复制数据库操作，建议在数据库服务器端进行！"
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.txtDir)
        Me.Panel3.Controls.Add(Me.btnDes)
        Me.Panel3.Controls.Add(Me.lblDir)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(0, 175)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(434, 29)
        Me.Panel3.TabIndex = 28
        '
        'txtDir
        '
        Me.txtDir.Location = New System.Drawing.Point(68, 4)
        Me.txtDir.Name = "txtDir"
        Me.txtDir.Size = New System.Drawing.Size(334, 21)
        Me.txtDir.TabIndex = 19
        '
        'btnDes
        '
        Me.btnDes.BackgroundImage = CType(resources.GetObject("btnDes.BackgroundImage"), System.Drawing.Image)
        Me.btnDes.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnDes.Location = New System.Drawing.Point(402, 2)
        Me.btnDes.Name = "btnDes"
        Me.btnDes.Size = New System.Drawing.Size(24, 24)
        Me.btnDes.TabIndex = 20
        Me.btnDes.UseVisualStyleBackColor = True
        '
        'lblDir
        '
        Me.lblDir.AutoSize = True
        Me.lblDir.Location = New System.Drawing.Point(10, 8)
        Me.lblDir.Name = "lblDir"
        Me.lblDir.Size = New System.Drawing.Size(59, 12)
        Me.lblDir.TabIndex = 4
        Me.lblDir.Text = "备份目录:"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.txtFile)
        Me.Panel2.Controls.Add(Me.btnBack)
        Me.Panel2.Controls.Add(Me.lblFile)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 146)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(434, 29)
        Me.Panel2.TabIndex = 27
        '
        'txtFile
        '
        Me.txtFile.Location = New System.Drawing.Point(68, 4)
        Me.txtFile.Name = "txtFile"
        Me.txtFile.Size = New System.Drawing.Size(334, 21)
        Me.txtFile.TabIndex = 19
        '
        'btnBack
        '
        Me.btnBack.BackgroundImage = CType(resources.GetObject("btnBack.BackgroundImage"), System.Drawing.Image)
        Me.btnBack.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnBack.Location = New System.Drawing.Point(402, 2)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(24, 24)
        Me.btnBack.TabIndex = 20
        Me.btnBack.UseVisualStyleBackColor = True
        '
        'lblFile
        '
        Me.lblFile.AutoSize = True
        Me.lblFile.Location = New System.Drawing.Point(10, 8)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(59, 12)
        Me.lblFile.TabIndex = 4
        Me.lblFile.Text = "备份文件:"
        '
        'pnCtrlData
        '
        Me.pnCtrlData.Controls.Add(Me.cobDB)
        Me.pnCtrlData.Controls.Add(Me.Label7)
        Me.pnCtrlData.Controls.Add(Me.cmdFindDB)
        Me.pnCtrlData.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnCtrlData.Location = New System.Drawing.Point(0, 117)
        Me.pnCtrlData.Name = "pnCtrlData"
        Me.pnCtrlData.Size = New System.Drawing.Size(434, 29)
        Me.pnCtrlData.TabIndex = 24
        '
        'cobDB
        '
        Me.cobDB.FormattingEnabled = True
        Me.cobDB.Location = New System.Drawing.Point(68, 4)
        Me.cobDB.Name = "cobDB"
        Me.cobDB.Size = New System.Drawing.Size(334, 20)
        Me.cobDB.TabIndex = 9
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 8)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(59, 12)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "数据库名:"
        '
        'cmdFindDB
        '
        Me.cmdFindDB.BackgroundImage = CType(resources.GetObject("cmdFindDB.BackgroundImage"), System.Drawing.Image)
        Me.cmdFindDB.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdFindDB.Location = New System.Drawing.Point(402, 2)
        Me.cmdFindDB.Name = "cmdFindDB"
        Me.cmdFindDB.Size = New System.Drawing.Size(24, 24)
        Me.cmdFindDB.TabIndex = 8
        Me.cmdFindDB.UseVisualStyleBackColor = True
        '
        'pnCtrlUsePwd
        '
        Me.pnCtrlUsePwd.Controls.Add(Me.txtPWD)
        Me.pnCtrlUsePwd.Controls.Add(Me.Label6)
        Me.pnCtrlUsePwd.Controls.Add(Me.cmdAcct)
        Me.pnCtrlUsePwd.Controls.Add(Me.txtUID)
        Me.pnCtrlUsePwd.Controls.Add(Me.Label5)
        Me.pnCtrlUsePwd.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnCtrlUsePwd.Location = New System.Drawing.Point(0, 88)
        Me.pnCtrlUsePwd.Name = "pnCtrlUsePwd"
        Me.pnCtrlUsePwd.Size = New System.Drawing.Size(434, 29)
        Me.pnCtrlUsePwd.TabIndex = 23
        '
        'txtPWD
        '
        Me.txtPWD.Location = New System.Drawing.Point(240, 4)
        Me.txtPWD.Name = "txtPWD"
        Me.txtPWD.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPWD.Size = New System.Drawing.Size(162, 21)
        Me.txtPWD.TabIndex = 7
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(207, 8)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(35, 12)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "密码:"
        '
        'cmdAcct
        '
        Me.cmdAcct.BackgroundImage = CType(resources.GetObject("cmdAcct.BackgroundImage"), System.Drawing.Image)
        Me.cmdAcct.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdAcct.Location = New System.Drawing.Point(402, 2)
        Me.cmdAcct.Name = "cmdAcct"
        Me.cmdAcct.Size = New System.Drawing.Size(24, 24)
        Me.cmdAcct.TabIndex = 8
        Me.cmdAcct.UseVisualStyleBackColor = True
        Me.cmdAcct.Visible = False
        '
        'txtUID
        '
        Me.txtUID.Location = New System.Drawing.Point(68, 4)
        Me.txtUID.Name = "txtUID"
        Me.txtUID.Size = New System.Drawing.Size(128, 21)
        Me.txtUID.TabIndex = 6
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(59, 12)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "登录用户:"
        '
        'pnCtrlServerSet
        '
        Me.pnCtrlServerSet.Controls.Add(Me.pnCtrlServerSet2)
        Me.pnCtrlServerSet.Controls.Add(Me.txtPort)
        Me.pnCtrlServerSet.Controls.Add(Me.btnSearchMachine)
        Me.pnCtrlServerSet.Controls.Add(Me.cmbDisplayCheck)
        Me.pnCtrlServerSet.Controls.Add(Me.cmdServer)
        Me.pnCtrlServerSet.Controls.Add(Me.Label4)
        Me.pnCtrlServerSet.Controls.Add(Me.txtInstance)
        Me.pnCtrlServerSet.Controls.Add(Me.Label3)
        Me.pnCtrlServerSet.Controls.Add(Me.txtIP)
        Me.pnCtrlServerSet.Controls.Add(Me.Label1)
        Me.pnCtrlServerSet.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnCtrlServerSet.Location = New System.Drawing.Point(0, 59)
        Me.pnCtrlServerSet.Name = "pnCtrlServerSet"
        Me.pnCtrlServerSet.Size = New System.Drawing.Size(434, 29)
        Me.pnCtrlServerSet.TabIndex = 22
        '
        'pnCtrlServerSet2
        '
        Me.pnCtrlServerSet2.Controls.Add(Me.cobServer)
        Me.pnCtrlServerSet2.Controls.Add(Me.lblServer)
        Me.pnCtrlServerSet2.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnCtrlServerSet2.Location = New System.Drawing.Point(0, 0)
        Me.pnCtrlServerSet2.Name = "pnCtrlServerSet2"
        Me.pnCtrlServerSet2.Size = New System.Drawing.Size(402, 29)
        Me.pnCtrlServerSet2.TabIndex = 6
        '
        'cobServer
        '
        Me.cobServer.FormattingEnabled = True
        Me.cobServer.Location = New System.Drawing.Point(68, 4)
        Me.cobServer.Name = "cobServer"
        Me.cobServer.Size = New System.Drawing.Size(334, 20)
        Me.cobServer.TabIndex = 12
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(10, 8)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(59, 12)
        Me.lblServer.TabIndex = 10
        Me.lblServer.Text = "服务器名:"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(358, 4)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(44, 21)
        Me.txtPort.TabIndex = 5
        '
        'btnSearchMachine
        '
        Me.btnSearchMachine.BackgroundImage = CType(resources.GetObject("btnSearchMachine.BackgroundImage"), System.Drawing.Image)
        Me.btnSearchMachine.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnSearchMachine.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btnSearchMachine.Location = New System.Drawing.Point(172, 2)
        Me.btnSearchMachine.Name = "btnSearchMachine"
        Me.btnSearchMachine.Size = New System.Drawing.Size(24, 24)
        Me.btnSearchMachine.TabIndex = 11
        Me.btnSearchMachine.Tag = ""
        Me.btnSearchMachine.UseVisualStyleBackColor = True
        '
        'cmbDisplayCheck
        '
        Me.cmbDisplayCheck.BackgroundImage = CType(resources.GetObject("cmbDisplayCheck.BackgroundImage"), System.Drawing.Image)
        Me.cmbDisplayCheck.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmbDisplayCheck.Location = New System.Drawing.Point(402, 2)
        Me.cmbDisplayCheck.Name = "cmbDisplayCheck"
        Me.cmbDisplayCheck.Size = New System.Drawing.Size(24, 24)
        Me.cmbDisplayCheck.TabIndex = 11
        Me.cmbDisplayCheck.Tag = ""
        Me.cmbDisplayCheck.UseVisualStyleBackColor = True
        '
        'cmdServer
        '
        Me.cmdServer.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdServer.Location = New System.Drawing.Point(402, 2)
        Me.cmdServer.Name = "cmdServer"
        Me.cmdServer.Size = New System.Drawing.Size(24, 24)
        Me.cmdServer.TabIndex = 11
        Me.cmdServer.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(325, 8)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(35, 12)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "端口:"
        '
        'txtInstance
        '
        Me.txtInstance.Location = New System.Drawing.Point(240, 4)
        Me.txtInstance.Name = "txtInstance"
        Me.txtInstance.Size = New System.Drawing.Size(81, 21)
        Me.txtInstance.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(207, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(35, 12)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "实例:"
        '
        'txtIP
        '
        Me.txtIP.Location = New System.Drawing.Point(68, 4)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(104, 21)
        Me.txtIP.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "I P 地址:"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Label9)
        Me.Panel1.Controls.Add(Me.tsOp)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 30)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(434, 29)
        Me.Panel1.TabIndex = 21
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(9, 8)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(59, 12)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "操作方式:"
        '
        'tsOp
        '
        Me.tsOp.Dock = System.Windows.Forms.DockStyle.None
        Me.tsOp.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsItemBackup, Me.tsItemRestore, Me.tsItemBackUpData, Me.tsItemRestoreData})
        Me.tsOp.Location = New System.Drawing.Point(65, -1)
        Me.tsOp.Name = "tsOp"
        Me.tsOp.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsOp.Size = New System.Drawing.Size(270, 30)
        Me.tsOp.TabIndex = 2
        Me.tsOp.Text = "ToolStrip1"
        '
        'tsItemBackup
        '
        Me.tsItemBackup.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemBackup.Image = CType(resources.GetObject("tsItemBackup.Image"), System.Drawing.Image)
        Me.tsItemBackup.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemBackup.Name = "tsItemBackup"
        Me.tsItemBackup.Padding = New System.Windows.Forms.Padding(2)
        Me.tsItemBackup.Size = New System.Drawing.Size(39, 27)
        Me.tsItemBackup.Tag = "backup"
        Me.tsItemBackup.Text = "备份"
        '
        'tsItemRestore
        '
        Me.tsItemRestore.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemRestore.Image = CType(resources.GetObject("tsItemRestore.Image"), System.Drawing.Image)
        Me.tsItemRestore.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemRestore.Name = "tsItemRestore"
        Me.tsItemRestore.Padding = New System.Windows.Forms.Padding(5)
        Me.tsItemRestore.Size = New System.Drawing.Size(45, 27)
        Me.tsItemRestore.Tag = "restore"
        Me.tsItemRestore.Text = "恢复"
        '
        'tsItemBackUpData
        '
        Me.tsItemBackUpData.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemBackUpData.Image = CType(resources.GetObject("tsItemBackUpData.Image"), System.Drawing.Image)
        Me.tsItemBackUpData.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemBackUpData.Name = "tsItemBackUpData"
        Me.tsItemBackUpData.Padding = New System.Windows.Forms.Padding(5)
        Me.tsItemBackUpData.Size = New System.Drawing.Size(93, 27)
        Me.tsItemBackUpData.Tag = "backupdata"
        Me.tsItemBackUpData.Text = "备份数据文件"
        '
        'tsItemRestoreData
        '
        Me.tsItemRestoreData.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemRestoreData.Image = CType(resources.GetObject("tsItemRestoreData.Image"), System.Drawing.Image)
        Me.tsItemRestoreData.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemRestoreData.Name = "tsItemRestoreData"
        Me.tsItemRestoreData.Size = New System.Drawing.Size(83, 27)
        Me.tsItemRestoreData.Tag = "restoredata"
        Me.tsItemRestoreData.Text = "恢复数据文件"
        '
        'pnCtrlTab
        '
        Me.pnCtrlTab.Controls.Add(Me.chkFllBackup)
        Me.pnCtrlTab.Controls.Add(Me.tsTab)
        Me.pnCtrlTab.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnCtrlTab.Location = New System.Drawing.Point(0, 0)
        Me.pnCtrlTab.Name = "pnCtrlTab"
        Me.pnCtrlTab.Size = New System.Drawing.Size(434, 30)
        Me.pnCtrlTab.TabIndex = 7
        '
        'chkFllBackup
        '
        Me.chkFllBackup.AutoSize = True
        Me.chkFllBackup.Location = New System.Drawing.Point(209, 7)
        Me.chkFllBackup.Name = "chkFllBackup"
        Me.chkFllBackup.Size = New System.Drawing.Size(72, 16)
        Me.chkFllBackup.TabIndex = 3
        Me.chkFllBackup.Text = "全库备份"
        Me.chkFllBackup.UseVisualStyleBackColor = True
        Me.chkFllBackup.Visible = False
        '
        'tsTab
        '
        Me.tsTab.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsItemSQL, Me.tsItemSybase, Me.tsItemOracle})
        Me.tsTab.Location = New System.Drawing.Point(0, 0)
        Me.tsTab.Name = "tsTab"
        Me.tsTab.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsTab.Size = New System.Drawing.Size(434, 30)
        Me.tsTab.TabIndex = 0
        Me.tsTab.Text = "ToolStrip1"
        '
        'tsItemSQL
        '
        Me.tsItemSQL.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemSQL.Image = CType(resources.GetObject("tsItemSQL.Image"), System.Drawing.Image)
        Me.tsItemSQL.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemSQL.Name = "tsItemSQL"
        Me.tsItemSQL.Padding = New System.Windows.Forms.Padding(5)
        Me.tsItemSQL.Size = New System.Drawing.Size(75, 27)
        Me.tsItemSQL.Tag = "sqlserver"
        Me.tsItemSQL.Text = "SQL Server"
        '
        'tsItemSybase
        '
        Me.tsItemSybase.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemSybase.Image = CType(resources.GetObject("tsItemSybase.Image"), System.Drawing.Image)
        Me.tsItemSybase.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemSybase.Name = "tsItemSybase"
        Me.tsItemSybase.Padding = New System.Windows.Forms.Padding(5)
        Me.tsItemSybase.Size = New System.Drawing.Size(56, 27)
        Me.tsItemSybase.Tag = "sybase"
        Me.tsItemSybase.Text = "Sybase"
        '
        'tsItemOracle
        '
        Me.tsItemOracle.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemOracle.Image = CType(resources.GetObject("tsItemOracle.Image"), System.Drawing.Image)
        Me.tsItemOracle.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemOracle.Name = "tsItemOracle"
        Me.tsItemOracle.Padding = New System.Windows.Forms.Padding(5)
        Me.tsItemOracle.Size = New System.Drawing.Size(52, 27)
        Me.tsItemOracle.Tag = "oracle"
        Me.tsItemOracle.Text = "Oracle"
        '
        'pnBottom
        '
        Me.pnBottom.Controls.Add(Me.btnExit)
        Me.pnBottom.Controls.Add(Me.btnQSQL)
        Me.pnBottom.Controls.Add(Me.btnBackUp)
        Me.pnBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnBottom.Location = New System.Drawing.Point(0, 283)
        Me.pnBottom.Name = "pnBottom"
        Me.pnBottom.Size = New System.Drawing.Size(434, 41)
        Me.pnBottom.TabIndex = 14
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(359, 6)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(67, 28)
        Me.btnExit.TabIndex = 22
        Me.btnExit.Text = "关闭"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnQSQL
        '
        Me.btnQSQL.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btnQSQL.Location = New System.Drawing.Point(68, 6)
        Me.btnQSQL.Name = "btnQSQL"
        Me.btnQSQL.Size = New System.Drawing.Size(152, 28)
        Me.btnQSQL.TabIndex = 21
        Me.btnQSQL.Text = "启动SQL Server虚拟机"
        Me.btnQSQL.UseVisualStyleBackColor = True
        '
        'btnBackUp
        '
        Me.btnBackUp.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btnBackUp.Location = New System.Drawing.Point(283, 6)
        Me.btnBackUp.Name = "btnBackUp"
        Me.btnBackUp.Size = New System.Drawing.Size(67, 28)
        Me.btnBackUp.TabIndex = 21
        Me.btnBackUp.Text = "备份"
        Me.btnBackUp.UseVisualStyleBackColor = True
        '
        'frmBackup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(587, 324)
        Me.Controls.Add(Me.pnRight)
        Me.Controls.Add(Me.pnLeft)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBackup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "数据库备份/恢复"
        Me.pnLeft.ResumeLayout(False)
        Me.pnLeft.PerformLayout()
        CType(Me.picTop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnRight.ResumeLayout(False)
        Me.pnMain.ResumeLayout(False)
        Me.pnCollectType.ResumeLayout(False)
        Me.gbExport.ResumeLayout(False)
        Me.gbExport.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.pnCtrlData.ResumeLayout(False)
        Me.pnCtrlData.PerformLayout()
        Me.pnCtrlUsePwd.ResumeLayout(False)
        Me.pnCtrlUsePwd.PerformLayout()
        Me.pnCtrlServerSet.ResumeLayout(False)
        Me.pnCtrlServerSet.PerformLayout()
        Me.pnCtrlServerSet2.ResumeLayout(False)
        Me.pnCtrlServerSet2.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.tsOp.ResumeLayout(False)
        Me.tsOp.PerformLayout()
        Me.pnCtrlTab.ResumeLayout(False)
        Me.pnCtrlTab.PerformLayout()
        Me.tsTab.ResumeLayout(False)
        Me.tsTab.PerformLayout()
        Me.pnBottom.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnLeft As System.Windows.Forms.Panel
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents picTop As System.Windows.Forms.PictureBox
    Friend WithEvents pnRight As System.Windows.Forms.Panel
    Friend WithEvents pnMain As System.Windows.Forms.Panel
    Friend WithEvents pnCtrlTab As System.Windows.Forms.Panel
    Friend WithEvents tsTab As System.Windows.Forms.ToolStrip
    Friend WithEvents tsItemSQL As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsItemSybase As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsItemOracle As System.Windows.Forms.ToolStripButton
    Friend WithEvents pnBottom As System.Windows.Forms.Panel
    Friend WithEvents btnBackUp As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents pnCtrlData As System.Windows.Forms.Panel
    Friend WithEvents cobDB As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmdFindDB As System.Windows.Forms.Button
    Friend WithEvents pnCtrlUsePwd As System.Windows.Forms.Panel
    Protected WithEvents txtPWD As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmdAcct As System.Windows.Forms.Button
    Protected WithEvents txtUID As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents pnCtrlServerSet As System.Windows.Forms.Panel
    Friend WithEvents pnCtrlServerSet2 As System.Windows.Forms.Panel
    Protected WithEvents cobServer As System.Windows.Forms.ComboBox
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents btnSearchMachine As System.Windows.Forms.Button
    Friend WithEvents cmbDisplayCheck As System.Windows.Forms.Button
    Friend WithEvents cmdServer As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtInstance As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Protected WithEvents txtIP As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents tsOp As System.Windows.Forms.ToolStrip
    Friend WithEvents tsItemBackup As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsItemRestore As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsItemBackUpData As System.Windows.Forms.ToolStripButton
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents txtDir As System.Windows.Forms.TextBox
    Friend WithEvents btnDes As System.Windows.Forms.Button
    Friend WithEvents lblDir As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents txtFile As System.Windows.Forms.TextBox
    Friend WithEvents btnBack As System.Windows.Forms.Button
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents pnCollectType As System.Windows.Forms.Panel
    Friend WithEvents gbExport As System.Windows.Forms.GroupBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents btnQSQL As System.Windows.Forms.Button
    Friend WithEvents tsItemRestoreData As System.Windows.Forms.ToolStripButton
    Friend WithEvents chkFllBackup As System.Windows.Forms.CheckBox
    Friend WithEvents fbd As System.Windows.Forms.FolderBrowserDialog
End Class
