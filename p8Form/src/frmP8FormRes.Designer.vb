Partial Class frmP8Form
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmP8Form))
        Me.pnLeft = New System.Windows.Forms.Panel
        Me.btnHelp = New p8Form.SuperButton
        Me.btnRemote = New p8Form.SuperButton
        Me.btnLinkSet = New p8Form.SuperButton
        Me.btnAdv = New p8Form.SuperButton
        Me.picTop = New System.Windows.Forms.PictureBox
        Me.pnRight = New System.Windows.Forms.Panel
        Me.pnMain = New System.Windows.Forms.Panel
        Me.pnCtrlKind = New System.Windows.Forms.Panel
        Me.btnloadAcctMore = New System.Windows.Forms.Button
        Me.btnAcctView = New System.Windows.Forms.Button
        Me.TVItems = New System.Windows.Forms.TreeView
        Me.pnPeriod = New System.Windows.Forms.Panel
        Me.pnCollectSelect = New System.Windows.Forms.Panel
        Me.lblCollectType = New System.Windows.Forms.Label
        Me.cobCollectType = New System.Windows.Forms.ComboBox
        Me.pnYear = New System.Windows.Forms.Panel
        Me.cobEndYear = New System.Windows.Forms.ComboBox
        Me.lblEndYear = New System.Windows.Forms.Label
        Me.cobYear = New System.Windows.Forms.ComboBox
        Me.cobEndPeriod = New System.Windows.Forms.ComboBox
        Me.lblYear = New System.Windows.Forms.Label
        Me.lblPeriod = New System.Windows.Forms.Label
        Me.cobBegPeriod = New System.Windows.Forms.ComboBox
        Me.lblBegPeriod = New System.Windows.Forms.Label
        Me.pnCtrlUsePwd = New System.Windows.Forms.Panel
        Me.txtPWD = New System.Windows.Forms.TextBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.btnloadAcct = New System.Windows.Forms.Button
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
        Me.pnCtrlTab = New System.Windows.Forms.Panel
        Me.tsTab = New System.Windows.Forms.ToolStrip
        Me.tsItemAuto = New System.Windows.Forms.ToolStripButton
        Me.tsItemhand = New System.Windows.Forms.ToolStripButton
        Me.pnBottom = New System.Windows.Forms.Panel
        Me.pnOp = New System.Windows.Forms.Panel
        Me.btnTran = New System.Windows.Forms.Button
        Me.btnExit = New System.Windows.Forms.Button
        Me.pnExportPath = New System.Windows.Forms.Panel
        Me.txtExportPath = New System.Windows.Forms.TextBox
        Me.btnExportPath = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.pnCustName = New System.Windows.Forms.Panel
        Me.txtCustName = New System.Windows.Forms.TextBox
        Me.lbldw = New System.Windows.Forms.Label
        Me.pnCollectType = New System.Windows.Forms.Panel
        Me.gbExport = New System.Windows.Forms.GroupBox
        Me.chkExportInfo_FA = New System.Windows.Forms.CheckBox
        Me.chkExportInfo_Wag = New System.Windows.Forms.CheckBox
        Me.chkExportInfo_Inv = New System.Windows.Forms.CheckBox
        Me.chkExportInfo_Fin = New System.Windows.Forms.CheckBox
        Me.fbd = New System.Windows.Forms.FolderBrowserDialog
        Me.lblCaption = New System.Windows.Forms.Label
        Me.ofd = New System.Windows.Forms.OpenFileDialog
        Me.pnLeft.SuspendLayout()
        CType(Me.picTop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnRight.SuspendLayout()
        Me.pnMain.SuspendLayout()
        Me.pnCtrlKind.SuspendLayout()
        Me.pnPeriod.SuspendLayout()
        Me.pnCollectSelect.SuspendLayout()
        Me.pnYear.SuspendLayout()
        Me.pnCtrlUsePwd.SuspendLayout()
        Me.pnCtrlServerSet.SuspendLayout()
        Me.pnCtrlServerSet2.SuspendLayout()
        Me.pnCtrlTab.SuspendLayout()
        Me.tsTab.SuspendLayout()
        Me.pnBottom.SuspendLayout()
        Me.pnOp.SuspendLayout()
        Me.pnExportPath.SuspendLayout()
        Me.pnCustName.SuspendLayout()
        Me.pnCollectType.SuspendLayout()
        Me.gbExport.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnLeft
        '
        Me.pnLeft.BackColor = System.Drawing.Color.White
        Me.pnLeft.Controls.Add(Me.btnHelp)
        Me.pnLeft.Controls.Add(Me.btnRemote)
        Me.pnLeft.Controls.Add(Me.btnLinkSet)
        Me.pnLeft.Controls.Add(Me.btnAdv)
        Me.pnLeft.Controls.Add(Me.picTop)
        Me.pnLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnLeft.Location = New System.Drawing.Point(0, 0)
        Me.pnLeft.Name = "pnLeft"
        Me.pnLeft.Size = New System.Drawing.Size(153, 416)
        Me.pnLeft.TabIndex = 0
        '
        'btnHelp
        '
        Me.btnHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnHelp.ArrItems = CType(resources.GetObject("btnHelp.ArrItems"), System.Collections.ArrayList)
        Me.btnHelp.AutoSize = True
        Me.btnHelp.BackColor = System.Drawing.Color.Transparent
        Me.btnHelp.Location = New System.Drawing.Point(53, 323)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.ShowTxt = Nothing
        Me.btnHelp.Size = New System.Drawing.Size(50, 26)
        Me.btnHelp.TabIndex = 4
        '
        'btnRemote
        '
        Me.btnRemote.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnRemote.ArrItems = CType(resources.GetObject("btnRemote.ArrItems"), System.Collections.ArrayList)
        Me.btnRemote.AutoSize = True
        Me.btnRemote.BackColor = System.Drawing.Color.Transparent
        Me.btnRemote.Location = New System.Drawing.Point(53, 292)
        Me.btnRemote.Name = "btnRemote"
        Me.btnRemote.ShowTxt = Nothing
        Me.btnRemote.Size = New System.Drawing.Size(50, 26)
        Me.btnRemote.TabIndex = 4
        '
        'btnLinkSet
        '
        Me.btnLinkSet.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnLinkSet.ArrItems = CType(resources.GetObject("btnLinkSet.ArrItems"), System.Collections.ArrayList)
        Me.btnLinkSet.AutoSize = True
        Me.btnLinkSet.BackColor = System.Drawing.Color.Transparent
        Me.btnLinkSet.Location = New System.Drawing.Point(53, 354)
        Me.btnLinkSet.Name = "btnLinkSet"
        Me.btnLinkSet.ShowTxt = Nothing
        Me.btnLinkSet.Size = New System.Drawing.Size(50, 26)
        Me.btnLinkSet.TabIndex = 3
        '
        'btnAdv
        '
        Me.btnAdv.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnAdv.ArrItems = CType(resources.GetObject("btnAdv.ArrItems"), System.Collections.ArrayList)
        Me.btnAdv.AutoSize = True
        Me.btnAdv.BackColor = System.Drawing.Color.Transparent
        Me.btnAdv.Location = New System.Drawing.Point(53, 386)
        Me.btnAdv.Name = "btnAdv"
        Me.btnAdv.ShowTxt = Nothing
        Me.btnAdv.Size = New System.Drawing.Size(50, 26)
        Me.btnAdv.TabIndex = 2
        '
        'picTop
        '
        Me.picTop.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.picTop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.picTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picTop.Location = New System.Drawing.Point(0, 0)
        Me.picTop.Name = "picTop"
        Me.picTop.Size = New System.Drawing.Size(153, 416)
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
        Me.pnRight.Size = New System.Drawing.Size(506, 416)
        Me.pnRight.TabIndex = 1
        '
        'pnMain
        '
        Me.pnMain.Controls.Add(Me.pnCtrlKind)
        Me.pnMain.Controls.Add(Me.pnPeriod)
        Me.pnMain.Controls.Add(Me.pnCtrlUsePwd)
        Me.pnMain.Controls.Add(Me.pnCtrlServerSet)
        Me.pnMain.Controls.Add(Me.pnCtrlTab)
        Me.pnMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnMain.Location = New System.Drawing.Point(0, 0)
        Me.pnMain.Name = "pnMain"
        Me.pnMain.Size = New System.Drawing.Size(506, 287)
        Me.pnMain.TabIndex = 4
        '
        'pnCtrlKind
        '
        Me.pnCtrlKind.Controls.Add(Me.btnloadAcctMore)
        Me.pnCtrlKind.Controls.Add(Me.btnAcctView)
        Me.pnCtrlKind.Controls.Add(Me.TVItems)
        Me.pnCtrlKind.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnCtrlKind.Location = New System.Drawing.Point(0, 88)
        Me.pnCtrlKind.Name = "pnCtrlKind"
        Me.pnCtrlKind.Padding = New System.Windows.Forms.Padding(12, 5, 32, 5)
        Me.pnCtrlKind.Size = New System.Drawing.Size(506, 170)
        Me.pnCtrlKind.TabIndex = 12
        '
        'btnloadAcctMore
        '
        Me.btnloadAcctMore.BackgroundImage = My.Resources.Resources._179
        Me.btnloadAcctMore.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnloadAcctMore.Location = New System.Drawing.Point(474, 4)
        Me.btnloadAcctMore.Name = "btnloadAcctMore"
        Me.btnloadAcctMore.Size = New System.Drawing.Size(24, 24)
        Me.btnloadAcctMore.TabIndex = 8
        Me.btnloadAcctMore.Tag = ""
        Me.btnloadAcctMore.UseVisualStyleBackColor = True
        '
        'btnAcctView
        '
        Me.btnAcctView.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnAcctView.BackgroundImage = CType(resources.GetObject("btnAcctView.BackgroundImage"), System.Drawing.Image)
        Me.btnAcctView.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnAcctView.Location = New System.Drawing.Point(474, 142)
        Me.btnAcctView.Name = "btnAcctView"
        Me.btnAcctView.Size = New System.Drawing.Size(24, 24)
        Me.btnAcctView.TabIndex = 12
        Me.btnAcctView.Tag = ""
        Me.btnAcctView.UseVisualStyleBackColor = True
        '
        'TVItems
        '
        Me.TVItems.BackColor = System.Drawing.Color.White
        Me.TVItems.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TVItems.CheckBoxes = True
        Me.TVItems.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TVItems.LabelEdit = True
        Me.TVItems.Location = New System.Drawing.Point(12, 5)
        Me.TVItems.Name = "TVItems"
        Me.TVItems.Size = New System.Drawing.Size(462, 160)
        Me.TVItems.TabIndex = 9
        '
        'pnPeriod
        '
        Me.pnPeriod.Controls.Add(Me.pnCollectSelect)
        Me.pnPeriod.Controls.Add(Me.pnYear)
        Me.pnPeriod.Controls.Add(Me.cobYear)
        Me.pnPeriod.Controls.Add(Me.cobEndPeriod)
        Me.pnPeriod.Controls.Add(Me.lblYear)
        Me.pnPeriod.Controls.Add(Me.lblPeriod)
        Me.pnPeriod.Controls.Add(Me.cobBegPeriod)
        Me.pnPeriod.Controls.Add(Me.lblBegPeriod)
        Me.pnPeriod.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnPeriod.Location = New System.Drawing.Point(0, 258)
        Me.pnPeriod.Name = "pnPeriod"
        Me.pnPeriod.Size = New System.Drawing.Size(506, 29)
        Me.pnPeriod.TabIndex = 13
        '
        'pnCollectSelect
        '
        Me.pnCollectSelect.Controls.Add(Me.lblCollectType)
        Me.pnCollectSelect.Controls.Add(Me.cobCollectType)
        Me.pnCollectSelect.Location = New System.Drawing.Point(358, 0)
        Me.pnCollectSelect.Name = "pnCollectSelect"
        Me.pnCollectSelect.Size = New System.Drawing.Size(148, 29)
        Me.pnCollectSelect.TabIndex = 23
        '
        'lblCollectType
        '
        Me.lblCollectType.AutoSize = True
        Me.lblCollectType.Location = New System.Drawing.Point(2, 8)
        Me.lblCollectType.Name = "lblCollectType"
        Me.lblCollectType.Size = New System.Drawing.Size(59, 12)
        Me.lblCollectType.TabIndex = 14
        Me.lblCollectType.Text = "采集方式:"
        '
        'cobCollectType
        '
        Me.cobCollectType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobCollectType.FormattingEnabled = True
        Me.cobCollectType.Location = New System.Drawing.Point(62, 4)
        Me.cobCollectType.Name = "cobCollectType"
        Me.cobCollectType.Size = New System.Drawing.Size(78, 20)
        Me.cobCollectType.TabIndex = 15
        '
        'pnYear
        '
        Me.pnYear.Controls.Add(Me.cobEndYear)
        Me.pnYear.Controls.Add(Me.lblEndYear)
        Me.pnYear.Location = New System.Drawing.Point(182, 0)
        Me.pnYear.Name = "pnYear"
        Me.pnYear.Size = New System.Drawing.Size(163, 29)
        Me.pnYear.TabIndex = 23
        '
        'cobEndYear
        '
        Me.cobEndYear.FormattingEnabled = True
        Me.cobEndYear.Location = New System.Drawing.Point(63, 4)
        Me.cobEndYear.Name = "cobEndYear"
        Me.cobEndYear.Size = New System.Drawing.Size(70, 20)
        Me.cobEndYear.TabIndex = 11
        '
        'lblEndYear
        '
        Me.lblEndYear.AutoSize = True
        Me.lblEndYear.Location = New System.Drawing.Point(3, 8)
        Me.lblEndYear.Name = "lblEndYear"
        Me.lblEndYear.Size = New System.Drawing.Size(59, 12)
        Me.lblEndYear.TabIndex = 0
        Me.lblEndYear.Text = "截止年度:"
        '
        'cobYear
        '
        Me.cobYear.FormattingEnabled = True
        Me.cobYear.Location = New System.Drawing.Point(68, 4)
        Me.cobYear.Name = "cobYear"
        Me.cobYear.Size = New System.Drawing.Size(70, 20)
        Me.cobYear.TabIndex = 10
        '
        'cobEndPeriod
        '
        Me.cobEndPeriod.FormattingEnabled = True
        Me.cobEndPeriod.Location = New System.Drawing.Point(285, 4)
        Me.cobEndPeriod.Name = "cobEndPeriod"
        Me.cobEndPeriod.Size = New System.Drawing.Size(50, 20)
        Me.cobEndPeriod.TabIndex = 13
        '
        'lblYear
        '
        Me.lblYear.AutoSize = True
        Me.lblYear.Location = New System.Drawing.Point(10, 8)
        Me.lblYear.Name = "lblYear"
        Me.lblYear.Size = New System.Drawing.Size(59, 12)
        Me.lblYear.TabIndex = 0
        Me.lblYear.Text = "数据年度:"
        '
        'lblPeriod
        '
        Me.lblPeriod.AutoSize = True
        Me.lblPeriod.Location = New System.Drawing.Point(273, 8)
        Me.lblPeriod.Name = "lblPeriod"
        Me.lblPeriod.Size = New System.Drawing.Size(11, 12)
        Me.lblPeriod.TabIndex = 0
        Me.lblPeriod.Text = "-"
        '
        'cobBegPeriod
        '
        Me.cobBegPeriod.FormattingEnabled = True
        Me.cobBegPeriod.Location = New System.Drawing.Point(218, 4)
        Me.cobBegPeriod.Name = "cobBegPeriod"
        Me.cobBegPeriod.Size = New System.Drawing.Size(52, 20)
        Me.cobBegPeriod.TabIndex = 12
        '
        'lblBegPeriod
        '
        Me.lblBegPeriod.AutoSize = True
        Me.lblBegPeriod.Location = New System.Drawing.Point(186, 8)
        Me.lblBegPeriod.Name = "lblBegPeriod"
        Me.lblBegPeriod.Size = New System.Drawing.Size(35, 12)
        Me.lblBegPeriod.TabIndex = 0
        Me.lblBegPeriod.Text = "期间:"
        '
        'pnCtrlUsePwd
        '
        Me.pnCtrlUsePwd.Controls.Add(Me.txtPWD)
        Me.pnCtrlUsePwd.Controls.Add(Me.Label6)
        Me.pnCtrlUsePwd.Controls.Add(Me.btnloadAcct)
        Me.pnCtrlUsePwd.Controls.Add(Me.txtUID)
        Me.pnCtrlUsePwd.Controls.Add(Me.Label5)
        Me.pnCtrlUsePwd.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnCtrlUsePwd.Location = New System.Drawing.Point(0, 59)
        Me.pnCtrlUsePwd.Name = "pnCtrlUsePwd"
        Me.pnCtrlUsePwd.Size = New System.Drawing.Size(506, 29)
        Me.pnCtrlUsePwd.TabIndex = 11
        '
        'txtPWD
        '
        Me.txtPWD.Location = New System.Drawing.Point(268, 4)
        Me.txtPWD.Name = "txtPWD"
        Me.txtPWD.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPWD.Size = New System.Drawing.Size(206, 21)
        Me.txtPWD.TabIndex = 7
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(235, 8)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(35, 12)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "密码:"
        '
        'btnloadAcct
        '
        Me.btnloadAcct.BackgroundImage = My.Resources.Resources.search
        Me.btnloadAcct.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnloadAcct.Location = New System.Drawing.Point(474, 2)
        Me.btnloadAcct.Name = "btnloadAcct"
        Me.btnloadAcct.Size = New System.Drawing.Size(24, 24)
        Me.btnloadAcct.TabIndex = 8
        Me.btnloadAcct.UseVisualStyleBackColor = True
        '
        'txtUID
        '
        Me.txtUID.Location = New System.Drawing.Point(68, 4)
        Me.txtUID.Name = "txtUID"
        Me.txtUID.Size = New System.Drawing.Size(158, 21)
        Me.txtUID.TabIndex = 6
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(59, 12)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "用户名称:"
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
        Me.pnCtrlServerSet.Location = New System.Drawing.Point(0, 30)
        Me.pnCtrlServerSet.Name = "pnCtrlServerSet"
        Me.pnCtrlServerSet.Size = New System.Drawing.Size(506, 29)
        Me.pnCtrlServerSet.TabIndex = 10
        '
        'pnCtrlServerSet2
        '
        Me.pnCtrlServerSet2.Controls.Add(Me.cobServer)
        Me.pnCtrlServerSet2.Controls.Add(Me.lblServer)
        Me.pnCtrlServerSet2.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnCtrlServerSet2.Location = New System.Drawing.Point(0, 0)
        Me.pnCtrlServerSet2.Name = "pnCtrlServerSet2"
        Me.pnCtrlServerSet2.Size = New System.Drawing.Size(474, 29)
        Me.pnCtrlServerSet2.TabIndex = 6
        '
        'cobServer
        '
        Me.cobServer.FormattingEnabled = True
        Me.cobServer.Location = New System.Drawing.Point(68, 4)
        Me.cobServer.Name = "cobServer"
        Me.cobServer.Size = New System.Drawing.Size(406, 20)
        Me.cobServer.TabIndex = 12
        '
        'lblServer
        '
        Me.lblServer.AutoSize = True
        Me.lblServer.Location = New System.Drawing.Point(10, 8)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(59, 12)
        Me.lblServer.TabIndex = 10
        Me.lblServer.Text = "帐套文件:"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(430, 4)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(44, 21)
        Me.txtPort.TabIndex = 5
        '
        'btnSearchMachine
        '
        Me.btnSearchMachine.BackgroundImage = CType(resources.GetObject("btnSearchMachine.BackgroundImage"), System.Drawing.Image)
        Me.btnSearchMachine.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnSearchMachine.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btnSearchMachine.Location = New System.Drawing.Point(202, 2)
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
        Me.cmbDisplayCheck.Location = New System.Drawing.Point(474, 2)
        Me.cmbDisplayCheck.Name = "cmbDisplayCheck"
        Me.cmbDisplayCheck.Size = New System.Drawing.Size(24, 24)
        Me.cmbDisplayCheck.TabIndex = 11
        Me.cmbDisplayCheck.Tag = ""
        Me.cmbDisplayCheck.UseVisualStyleBackColor = True
        '
        'cmdServer
        '
        Me.cmdServer.BackgroundImage = My.Resources.Resources.search
        Me.cmdServer.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdServer.Location = New System.Drawing.Point(474, 2)
        Me.cmdServer.Name = "cmdServer"
        Me.cmdServer.Size = New System.Drawing.Size(24, 24)
        Me.cmdServer.TabIndex = 11
        Me.cmdServer.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(397, 8)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(35, 12)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "端口:"
        '
        'txtInstance
        '
        Me.txtInstance.Location = New System.Drawing.Point(268, 4)
        Me.txtInstance.Name = "txtInstance"
        Me.txtInstance.Size = New System.Drawing.Size(116, 21)
        Me.txtInstance.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(235, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(35, 12)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "实例:"
        '
        'txtIP
        '
        Me.txtIP.Location = New System.Drawing.Point(68, 4)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(134, 21)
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
        'pnCtrlTab
        '
        Me.pnCtrlTab.Controls.Add(Me.tsTab)
        Me.pnCtrlTab.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnCtrlTab.Location = New System.Drawing.Point(0, 0)
        Me.pnCtrlTab.Name = "pnCtrlTab"
        Me.pnCtrlTab.Size = New System.Drawing.Size(506, 30)
        Me.pnCtrlTab.TabIndex = 7
        '
        'tsTab
        '
        Me.tsTab.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsItemAuto, Me.tsItemhand})
        Me.tsTab.Location = New System.Drawing.Point(0, 0)
        Me.tsTab.Name = "tsTab"
        Me.tsTab.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsTab.Size = New System.Drawing.Size(506, 34)
        Me.tsTab.TabIndex = 0
        Me.tsTab.Text = "ToolStrip1"
        '
        'tsItemAuto
        '
        Me.tsItemAuto.Checked = True
        Me.tsItemAuto.CheckState = System.Windows.Forms.CheckState.Indeterminate
        Me.tsItemAuto.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemAuto.Image = CType(resources.GetObject("tsItemAuto.Image"), System.Drawing.Image)
        Me.tsItemAuto.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemAuto.Name = "tsItemAuto"
        Me.tsItemAuto.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.tsItemAuto.Padding = New System.Windows.Forms.Padding(5)
        Me.tsItemAuto.Size = New System.Drawing.Size(70, 31)
        Me.tsItemAuto.Tag = "acct"
        Me.tsItemAuto.Text = "自动采集"
        '
        'tsItemhand
        '
        Me.tsItemhand.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemhand.Image = CType(resources.GetObject("tsItemhand.Image"), System.Drawing.Image)
        Me.tsItemhand.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemhand.Name = "tsItemhand"
        Me.tsItemhand.Padding = New System.Windows.Forms.Padding(5)
        Me.tsItemhand.Size = New System.Drawing.Size(70, 31)
        Me.tsItemhand.Tag = "data"
        Me.tsItemhand.Text = "手工采集"
        '
        'pnBottom
        '
        Me.pnBottom.Controls.Add(Me.pnOp)
        Me.pnBottom.Controls.Add(Me.pnExportPath)
        Me.pnBottom.Controls.Add(Me.pnCustName)
        Me.pnBottom.Controls.Add(Me.pnCollectType)
        Me.pnBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnBottom.Location = New System.Drawing.Point(0, 287)
        Me.pnBottom.Name = "pnBottom"
        Me.pnBottom.Size = New System.Drawing.Size(506, 129)
        Me.pnBottom.TabIndex = 14
        '
        'pnOp
        '
        Me.pnOp.Controls.Add(Me.btnTran)
        Me.pnOp.Controls.Add(Me.btnExit)
        Me.pnOp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnOp.Location = New System.Drawing.Point(0, 95)
        Me.pnOp.Name = "pnOp"
        Me.pnOp.Size = New System.Drawing.Size(506, 34)
        Me.pnOp.TabIndex = 26
        '
        'btnTran
        '
        Me.btnTran.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btnTran.Location = New System.Drawing.Point(334, 3)
        Me.btnTran.Name = "btnTran"
        Me.btnTran.Size = New System.Drawing.Size(67, 28)
        Me.btnTran.TabIndex = 21
        Me.btnTran.Text = "开始(&S)"
        Me.btnTran.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(407, 3)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(67, 28)
        Me.btnExit.TabIndex = 22
        Me.btnExit.Text = "关闭(&E)"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'pnExportPath
        '
        Me.pnExportPath.Controls.Add(Me.txtExportPath)
        Me.pnExportPath.Controls.Add(Me.btnExportPath)
        Me.pnExportPath.Controls.Add(Me.Label2)
        Me.pnExportPath.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnExportPath.Location = New System.Drawing.Point(0, 66)
        Me.pnExportPath.Name = "pnExportPath"
        Me.pnExportPath.Size = New System.Drawing.Size(506, 29)
        Me.pnExportPath.TabIndex = 25
        '
        'txtExportPath
        '
        Me.txtExportPath.Location = New System.Drawing.Point(68, 4)
        Me.txtExportPath.Name = "txtExportPath"
        Me.txtExportPath.Size = New System.Drawing.Size(406, 21)
        Me.txtExportPath.TabIndex = 19
        '
        'btnExportPath
        '
        Me.btnExportPath.BackgroundImage = CType(resources.GetObject("btnExportPath.BackgroundImage"), System.Drawing.Image)
        Me.btnExportPath.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnExportPath.Location = New System.Drawing.Point(474, 2)
        Me.btnExportPath.Name = "btnExportPath"
        Me.btnExportPath.Size = New System.Drawing.Size(24, 24)
        Me.btnExportPath.TabIndex = 20
        Me.btnExportPath.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(59, 12)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "导出路径:"
        '
        'pnCustName
        '
        Me.pnCustName.Controls.Add(Me.txtCustName)
        Me.pnCustName.Controls.Add(Me.lbldw)
        Me.pnCustName.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnCustName.Location = New System.Drawing.Point(0, 37)
        Me.pnCustName.Name = "pnCustName"
        Me.pnCustName.Size = New System.Drawing.Size(506, 29)
        Me.pnCustName.TabIndex = 24
        '
        'txtCustName
        '
        Me.txtCustName.Location = New System.Drawing.Point(68, 4)
        Me.txtCustName.Name = "txtCustName"
        Me.txtCustName.Size = New System.Drawing.Size(430, 21)
        Me.txtCustName.TabIndex = 18
        '
        'lbldw
        '
        Me.lbldw.AutoSize = True
        Me.lbldw.Location = New System.Drawing.Point(10, 8)
        Me.lbldw.Name = "lbldw"
        Me.lbldw.Size = New System.Drawing.Size(59, 12)
        Me.lbldw.TabIndex = 3
        Me.lbldw.Text = "单位名称:"
        '
        'pnCollectType
        '
        Me.pnCollectType.Controls.Add(Me.gbExport)
        Me.pnCollectType.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnCollectType.Location = New System.Drawing.Point(0, 0)
        Me.pnCollectType.Name = "pnCollectType"
        Me.pnCollectType.Size = New System.Drawing.Size(506, 37)
        Me.pnCollectType.TabIndex = 23
        '
        'gbExport
        '
        Me.gbExport.Controls.Add(Me.chkExportInfo_FA)
        Me.gbExport.Controls.Add(Me.chkExportInfo_Wag)
        Me.gbExport.Controls.Add(Me.chkExportInfo_Inv)
        Me.gbExport.Controls.Add(Me.chkExportInfo_Fin)
        Me.gbExport.Location = New System.Drawing.Point(12, -3)
        Me.gbExport.Name = "gbExport"
        Me.gbExport.Size = New System.Drawing.Size(486, 35)
        Me.gbExport.TabIndex = 0
        Me.gbExport.TabStop = False
        '
        'chkExportInfo_FA
        '
        Me.chkExportInfo_FA.AutoSize = True
        Me.chkExportInfo_FA.Enabled = False
        Me.chkExportInfo_FA.Location = New System.Drawing.Point(261, 11)
        Me.chkExportInfo_FA.Name = "chkExportInfo_FA"
        Me.chkExportInfo_FA.Size = New System.Drawing.Size(72, 16)
        Me.chkExportInfo_FA.TabIndex = 17
        Me.chkExportInfo_FA.Text = "固定资产"
        Me.chkExportInfo_FA.UseVisualStyleBackColor = True
        '
        'chkExportInfo_Wag
        '
        Me.chkExportInfo_Wag.AutoSize = True
        Me.chkExportInfo_Wag.Enabled = False
        Me.chkExportInfo_Wag.Location = New System.Drawing.Point(177, 11)
        Me.chkExportInfo_Wag.Name = "chkExportInfo_Wag"
        Me.chkExportInfo_Wag.Size = New System.Drawing.Size(72, 16)
        Me.chkExportInfo_Wag.TabIndex = 16
        Me.chkExportInfo_Wag.Text = "工资数据"
        Me.chkExportInfo_Wag.UseVisualStyleBackColor = True
        '
        'chkExportInfo_Inv
        '
        Me.chkExportInfo_Inv.AutoSize = True
        Me.chkExportInfo_Inv.Enabled = False
        Me.chkExportInfo_Inv.Location = New System.Drawing.Point(93, 11)
        Me.chkExportInfo_Inv.Name = "chkExportInfo_Inv"
        Me.chkExportInfo_Inv.Size = New System.Drawing.Size(72, 16)
        Me.chkExportInfo_Inv.TabIndex = 15
        Me.chkExportInfo_Inv.Text = "存货数据"
        Me.chkExportInfo_Inv.UseVisualStyleBackColor = True
        '
        'chkExportInfo_Fin
        '
        Me.chkExportInfo_Fin.AutoSize = True
        Me.chkExportInfo_Fin.Enabled = False
        Me.chkExportInfo_Fin.Location = New System.Drawing.Point(9, 11)
        Me.chkExportInfo_Fin.Name = "chkExportInfo_Fin"
        Me.chkExportInfo_Fin.Size = New System.Drawing.Size(72, 16)
        Me.chkExportInfo_Fin.TabIndex = 14
        Me.chkExportInfo_Fin.Text = "财务数据"
        Me.chkExportInfo_Fin.UseVisualStyleBackColor = True
        '
        'lblCaption
        '
        Me.lblCaption.AutoSize = True
        Me.lblCaption.BackColor = System.Drawing.Color.White
        Me.lblCaption.Font = New System.Drawing.Font("宋体", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lblCaption.Location = New System.Drawing.Point(12, 170)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Size = New System.Drawing.Size(76, 16)
        Me.lblCaption.TabIndex = 6
        Me.lblCaption.Text = "财务软件"
        Me.lblCaption.Visible = False
        '
        'ofd
        '
        Me.ofd.FileName = "OpenFileDialog1"
        '
        'frmP8Form
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(659, 416)
        Me.Controls.Add(Me.lblCaption)
        Me.Controls.Add(Me.pnRight)
        Me.Controls.Add(Me.pnLeft)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmP8Form"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "财务软件"
        Me.pnLeft.ResumeLayout(False)
        Me.pnLeft.PerformLayout()
        CType(Me.picTop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnRight.ResumeLayout(False)
        Me.pnMain.ResumeLayout(False)
        Me.pnCtrlKind.ResumeLayout(False)
        Me.pnPeriod.ResumeLayout(False)
        Me.pnPeriod.PerformLayout()
        Me.pnCollectSelect.ResumeLayout(False)
        Me.pnCollectSelect.PerformLayout()
        Me.pnYear.ResumeLayout(False)
        Me.pnYear.PerformLayout()
        Me.pnCtrlUsePwd.ResumeLayout(False)
        Me.pnCtrlUsePwd.PerformLayout()
        Me.pnCtrlServerSet.ResumeLayout(False)
        Me.pnCtrlServerSet.PerformLayout()
        Me.pnCtrlServerSet2.ResumeLayout(False)
        Me.pnCtrlServerSet2.PerformLayout()
        Me.pnCtrlTab.ResumeLayout(False)
        Me.pnCtrlTab.PerformLayout()
        Me.tsTab.ResumeLayout(False)
        Me.tsTab.PerformLayout()
        Me.pnBottom.ResumeLayout(False)
        Me.pnOp.ResumeLayout(False)
        Me.pnExportPath.ResumeLayout(False)
        Me.pnExportPath.PerformLayout()
        Me.pnCustName.ResumeLayout(False)
        Me.pnCustName.PerformLayout()
        Me.pnCollectType.ResumeLayout(False)
        Me.gbExport.ResumeLayout(False)
        Me.gbExport.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
