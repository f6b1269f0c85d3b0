<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOther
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOther))
        Me.pnLeft = New System.Windows.Forms.Panel()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.btnLinkSet = New p8Form.SuperButton()
        Me.picTop = New System.Windows.Forms.PictureBox()
        Me.pnRight = New System.Windows.Forms.Panel()
        Me.pnMain = New System.Windows.Forms.Panel()
        Me.pnCtrlData = New System.Windows.Forms.Panel()
        Me.cobDB = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmdAcctMore = New System.Windows.Forms.Button()
        Me.pnCtrlUsePwd = New System.Windows.Forms.Panel()
        Me.txtPWD = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmdAcct = New System.Windows.Forms.Button()
        Me.txtUID = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.pnCtrlServerSet = New System.Windows.Forms.Panel()
        Me.pnCtrlServerSet2 = New System.Windows.Forms.Panel()
        Me.cobServer = New System.Windows.Forms.ComboBox()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.btnSearchMachine = New System.Windows.Forms.Button()
        Me.cmbDisplayCheck = New System.Windows.Forms.Button()
        Me.cmdServer = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtInstance = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtIP = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.pnCtrlTab = New System.Windows.Forms.Panel()
        Me.tsTab = New System.Windows.Forms.ToolStrip()
        Me.tsItemODBC = New System.Windows.Forms.ToolStripButton()
        Me.tsItemSQL = New System.Windows.Forms.ToolStripButton()
        Me.tsItemSybase = New System.Windows.Forms.ToolStripButton()
        Me.tsItemOracle = New System.Windows.Forms.ToolStripButton()
        Me.tsItemAccess = New System.Windows.Forms.ToolStripButton()
        Me.tsItemOther = New System.Windows.Forms.ToolStripDropDownButton()
        Me.tsItemAnyWhere = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsItemDB2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsItemDBaseIII = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsItemFoxProv = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsItemInterBase = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsItemParadox = New System.Windows.Forms.ToolStripMenuItem()
        Me.pnBottom = New System.Windows.Forms.Panel()
        Me.pnOp = New System.Windows.Forms.Panel()
        Me.btnTran = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.pnPath = New System.Windows.Forms.Panel()
        Me.txtExportPath = New System.Windows.Forms.TextBox()
        Me.btnExportPath = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.pnCust = New System.Windows.Forms.Panel()
        Me.txtCustName = New System.Windows.Forms.TextBox()
        Me.lbldw = New System.Windows.Forms.Label()
        Me.fbd = New System.Windows.Forms.FolderBrowserDialog()
        Me.pnLeft.SuspendLayout()
        CType(Me.picTop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnRight.SuspendLayout()
        Me.pnMain.SuspendLayout()
        Me.pnCtrlData.SuspendLayout()
        Me.pnCtrlUsePwd.SuspendLayout()
        Me.pnCtrlServerSet.SuspendLayout()
        Me.pnCtrlServerSet2.SuspendLayout()
        Me.pnCtrlTab.SuspendLayout()
        Me.tsTab.SuspendLayout()
        Me.pnBottom.SuspendLayout()
        Me.pnOp.SuspendLayout()
        Me.pnPath.SuspendLayout()
        Me.pnCust.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnLeft
        '
        Me.pnLeft.Controls.Add(Me.Label8)
        Me.pnLeft.Controls.Add(Me.btnLinkSet)
        Me.pnLeft.Controls.Add(Me.picTop)
        Me.pnLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnLeft.Location = New System.Drawing.Point(0, 0)
        Me.pnLeft.Name = "pnLeft"
        Me.pnLeft.Size = New System.Drawing.Size(153, 290)
        Me.pnLeft.TabIndex = 0
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.BackColor = System.Drawing.Color.White
        Me.Label8.Location = New System.Drawing.Point(42, 141)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(83, 12)
        Me.Label8.TabIndex = 5
        Me.Label8.Text = "通用数据导出-"
        Me.Label8.Visible = False
        '
        'btnLinkSet
        '
        Me.btnLinkSet.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnLinkSet.ArrItems = CType(resources.GetObject("btnLinkSet.ArrItems"), System.Collections.ArrayList)
        Me.btnLinkSet.AutoSize = True
        Me.btnLinkSet.BackColor = System.Drawing.Color.Transparent
        Me.btnLinkSet.Location = New System.Drawing.Point(44, 252)
        Me.btnLinkSet.Name = "btnLinkSet"
        Me.btnLinkSet.ShowTxt = Nothing
        Me.btnLinkSet.Size = New System.Drawing.Size(50, 26)
        Me.btnLinkSet.TabIndex = 4
        '
        'picTop
        '
        Me.picTop.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.picTop.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picTop.Location = New System.Drawing.Point(0, 0)
        Me.picTop.Name = "picTop"
        Me.picTop.Size = New System.Drawing.Size(153, 290)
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
        Me.pnRight.Size = New System.Drawing.Size(504, 290)
        Me.pnRight.TabIndex = 1
        '
        'pnMain
        '
        Me.pnMain.Controls.Add(Me.pnCtrlData)
        Me.pnMain.Controls.Add(Me.pnCtrlUsePwd)
        Me.pnMain.Controls.Add(Me.pnCtrlServerSet)
        Me.pnMain.Controls.Add(Me.pnCtrlTab)
        Me.pnMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnMain.Location = New System.Drawing.Point(0, 0)
        Me.pnMain.Name = "pnMain"
        Me.pnMain.Size = New System.Drawing.Size(504, 197)
        Me.pnMain.TabIndex = 4
        '
        'pnCtrlData
        '
        Me.pnCtrlData.Controls.Add(Me.cobDB)
        Me.pnCtrlData.Controls.Add(Me.Label7)
        Me.pnCtrlData.Controls.Add(Me.cmdAcctMore)
        Me.pnCtrlData.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnCtrlData.Location = New System.Drawing.Point(0, 88)
        Me.pnCtrlData.Name = "pnCtrlData"
        Me.pnCtrlData.Size = New System.Drawing.Size(504, 29)
        Me.pnCtrlData.TabIndex = 20
        '
        'cobDB
        '
        Me.cobDB.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cobDB.FormattingEnabled = True
        Me.cobDB.Location = New System.Drawing.Point(68, 4)
        Me.cobDB.Name = "cobDB"
        Me.cobDB.Size = New System.Drawing.Size(406, 20)
        Me.cobDB.TabIndex = 9
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 8)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(59, 12)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "数据信息:"
        '
        'cmdAcctMore
        '
        Me.cmdAcctMore.BackgroundImage = CType(resources.GetObject("cmdAcctMore.BackgroundImage"), System.Drawing.Image)
        Me.cmdAcctMore.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdAcctMore.Location = New System.Drawing.Point(474, 2)
        Me.cmdAcctMore.Name = "cmdAcctMore"
        Me.cmdAcctMore.Size = New System.Drawing.Size(24, 24)
        Me.cmdAcctMore.TabIndex = 8
        Me.cmdAcctMore.UseVisualStyleBackColor = True
        '
        'pnCtrlUsePwd
        '
        Me.pnCtrlUsePwd.Controls.Add(Me.txtPWD)
        Me.pnCtrlUsePwd.Controls.Add(Me.Label6)
        Me.pnCtrlUsePwd.Controls.Add(Me.cmdAcct)
        Me.pnCtrlUsePwd.Controls.Add(Me.txtUID)
        Me.pnCtrlUsePwd.Controls.Add(Me.Label5)
        Me.pnCtrlUsePwd.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnCtrlUsePwd.Location = New System.Drawing.Point(0, 59)
        Me.pnCtrlUsePwd.Name = "pnCtrlUsePwd"
        Me.pnCtrlUsePwd.Size = New System.Drawing.Size(504, 29)
        Me.pnCtrlUsePwd.TabIndex = 19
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
        'cmdAcct
        '
        Me.cmdAcct.BackgroundImage = CType(resources.GetObject("cmdAcct.BackgroundImage"), System.Drawing.Image)
        Me.cmdAcct.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdAcct.Location = New System.Drawing.Point(474, 2)
        Me.cmdAcct.Name = "cmdAcct"
        Me.cmdAcct.Size = New System.Drawing.Size(24, 24)
        Me.cmdAcct.TabIndex = 8
        Me.cmdAcct.UseVisualStyleBackColor = True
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
        Me.pnCtrlServerSet.Size = New System.Drawing.Size(504, 29)
        Me.pnCtrlServerSet.TabIndex = 14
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
        Me.pnCtrlTab.Size = New System.Drawing.Size(504, 30)
        Me.pnCtrlTab.TabIndex = 7
        '
        'tsTab
        '
        Me.tsTab.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsItemODBC, Me.tsItemSQL, Me.tsItemSybase, Me.tsItemOracle, Me.tsItemAccess, Me.tsItemOther})
        Me.tsTab.Location = New System.Drawing.Point(0, 0)
        Me.tsTab.Name = "tsTab"
        Me.tsTab.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsTab.Size = New System.Drawing.Size(504, 34)
        Me.tsTab.TabIndex = 0
        Me.tsTab.Text = "ToolStrip1"
        '
        'tsItemODBC
        '
        Me.tsItemODBC.Checked = True
        Me.tsItemODBC.CheckState = System.Windows.Forms.CheckState.Indeterminate
        Me.tsItemODBC.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemODBC.Image = CType(resources.GetObject("tsItemODBC.Image"), System.Drawing.Image)
        Me.tsItemODBC.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemODBC.Name = "tsItemODBC"
        Me.tsItemODBC.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.tsItemODBC.Padding = New System.Windows.Forms.Padding(5)
        Me.tsItemODBC.Size = New System.Drawing.Size(57, 31)
        Me.tsItemODBC.Tag = ""
        Me.tsItemODBC.Text = "ODBC"
        '
        'tsItemSQL
        '
        Me.tsItemSQL.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemSQL.Image = CType(resources.GetObject("tsItemSQL.Image"), System.Drawing.Image)
        Me.tsItemSQL.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemSQL.Name = "tsItemSQL"
        Me.tsItemSQL.Padding = New System.Windows.Forms.Padding(5)
        Me.tsItemSQL.Size = New System.Drawing.Size(86, 31)
        Me.tsItemSQL.Tag = ""
        Me.tsItemSQL.Text = "SQL Server"
        '
        'tsItemSybase
        '
        Me.tsItemSybase.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemSybase.Image = CType(resources.GetObject("tsItemSybase.Image"), System.Drawing.Image)
        Me.tsItemSybase.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemSybase.Name = "tsItemSybase"
        Me.tsItemSybase.Padding = New System.Windows.Forms.Padding(5)
        Me.tsItemSybase.Size = New System.Drawing.Size(63, 31)
        Me.tsItemSybase.Tag = ""
        Me.tsItemSybase.Text = "Sybase"
        '
        'tsItemOracle
        '
        Me.tsItemOracle.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemOracle.Image = CType(resources.GetObject("tsItemOracle.Image"), System.Drawing.Image)
        Me.tsItemOracle.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemOracle.Name = "tsItemOracle"
        Me.tsItemOracle.Padding = New System.Windows.Forms.Padding(5)
        Me.tsItemOracle.Size = New System.Drawing.Size(60, 31)
        Me.tsItemOracle.Tag = ""
        Me.tsItemOracle.Text = "Oracle"
        '
        'tsItemAccess
        '
        Me.tsItemAccess.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemAccess.Image = CType(resources.GetObject("tsItemAccess.Image"), System.Drawing.Image)
        Me.tsItemAccess.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemAccess.Name = "tsItemAccess"
        Me.tsItemAccess.Padding = New System.Windows.Forms.Padding(5)
        Me.tsItemAccess.Size = New System.Drawing.Size(61, 31)
        Me.tsItemAccess.Tag = ""
        Me.tsItemAccess.Text = "Access"
        '
        'tsItemOther
        '
        Me.tsItemOther.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsItemOther.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsItemAnyWhere, Me.tsItemDB2, Me.tsItemDBaseIII, Me.tsItemFoxProv, Me.tsItemInterBase, Me.tsItemParadox})
        Me.tsItemOther.Image = CType(resources.GetObject("tsItemOther.Image"), System.Drawing.Image)
        Me.tsItemOther.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsItemOther.Name = "tsItemOther"
        Me.tsItemOther.Size = New System.Drawing.Size(45, 31)
        Me.tsItemOther.Text = "其它"
        '
        'tsItemAnyWhere
        '
        Me.tsItemAnyWhere.Name = "tsItemAnyWhere"
        Me.tsItemAnyWhere.Size = New System.Drawing.Size(135, 22)
        Me.tsItemAnyWhere.Text = "AnyWhere"
        '
        'tsItemDB2
        '
        Me.tsItemDB2.Name = "tsItemDB2"
        Me.tsItemDB2.Size = New System.Drawing.Size(135, 22)
        Me.tsItemDB2.Text = "DB2"
        '
        'tsItemDBaseIII
        '
        Me.tsItemDBaseIII.Name = "tsItemDBaseIII"
        Me.tsItemDBaseIII.Size = New System.Drawing.Size(135, 22)
        Me.tsItemDBaseIII.Text = "DBaseIII"
        '
        'tsItemFoxProv
        '
        Me.tsItemFoxProv.Name = "tsItemFoxProv"
        Me.tsItemFoxProv.Size = New System.Drawing.Size(135, 22)
        Me.tsItemFoxProv.Text = "FoxProv"
        '
        'tsItemInterBase
        '
        Me.tsItemInterBase.Name = "tsItemInterBase"
        Me.tsItemInterBase.Size = New System.Drawing.Size(135, 22)
        Me.tsItemInterBase.Text = "InterBase"
        '
        'tsItemParadox
        '
        Me.tsItemParadox.Name = "tsItemParadox"
        Me.tsItemParadox.Size = New System.Drawing.Size(135, 22)
        Me.tsItemParadox.Text = "Paradox"
        '
        'pnBottom
        '
        Me.pnBottom.Controls.Add(Me.pnOp)
        Me.pnBottom.Controls.Add(Me.pnPath)
        Me.pnBottom.Controls.Add(Me.pnCust)
        Me.pnBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnBottom.Location = New System.Drawing.Point(0, 197)
        Me.pnBottom.Name = "pnBottom"
        Me.pnBottom.Size = New System.Drawing.Size(504, 93)
        Me.pnBottom.TabIndex = 14
        '
        'pnOp
        '
        Me.pnOp.Controls.Add(Me.btnTran)
        Me.pnOp.Controls.Add(Me.btnExit)
        Me.pnOp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnOp.Location = New System.Drawing.Point(0, 58)
        Me.pnOp.Name = "pnOp"
        Me.pnOp.Size = New System.Drawing.Size(504, 35)
        Me.pnOp.TabIndex = 27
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
        'pnPath
        '
        Me.pnPath.Controls.Add(Me.txtExportPath)
        Me.pnPath.Controls.Add(Me.btnExportPath)
        Me.pnPath.Controls.Add(Me.Label2)
        Me.pnPath.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnPath.Location = New System.Drawing.Point(0, 29)
        Me.pnPath.Name = "pnPath"
        Me.pnPath.Size = New System.Drawing.Size(504, 29)
        Me.pnPath.TabIndex = 26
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
        'pnCust
        '
        Me.pnCust.Controls.Add(Me.txtCustName)
        Me.pnCust.Controls.Add(Me.lbldw)
        Me.pnCust.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnCust.Location = New System.Drawing.Point(0, 0)
        Me.pnCust.Name = "pnCust"
        Me.pnCust.Size = New System.Drawing.Size(504, 29)
        Me.pnCust.TabIndex = 25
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
        'frmOther
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(657, 290)
        Me.Controls.Add(Me.pnRight)
        Me.Controls.Add(Me.pnLeft)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOther"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "数据导出"
        Me.pnLeft.ResumeLayout(False)
        Me.pnLeft.PerformLayout()
        CType(Me.picTop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnRight.ResumeLayout(False)
        Me.pnMain.ResumeLayout(False)
        Me.pnCtrlData.ResumeLayout(False)
        Me.pnCtrlData.PerformLayout()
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
        Me.pnPath.ResumeLayout(False)
        Me.pnPath.PerformLayout()
        Me.pnCust.ResumeLayout(False)
        Me.pnCust.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnLeft As System.Windows.Forms.Panel
    Friend WithEvents pnRight As System.Windows.Forms.Panel
    Friend WithEvents picTop As System.Windows.Forms.PictureBox
    Friend WithEvents pnBottom As System.Windows.Forms.Panel
    Friend WithEvents pnMain As System.Windows.Forms.Panel
    Friend WithEvents pnCtrlTab As System.Windows.Forms.Panel
    Friend WithEvents tsItemODBC As System.Windows.Forms.ToolStripButton
    Friend WithEvents fbd As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents btnLinkSet As p8Form.SuperButton
    Friend WithEvents tsItemSQL As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsTab As System.Windows.Forms.ToolStrip
    Friend WithEvents tsItemSybase As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsItemOracle As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsItemAccess As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsItemOther As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents tsItemAnyWhere As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsItemDB2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsItemDBaseIII As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsItemFoxProv As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsItemInterBase As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsItemParadox As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label8 As System.Windows.Forms.Label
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
    Friend WithEvents pnCtrlData As System.Windows.Forms.Panel
    Friend WithEvents cobDB As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmdAcctMore As System.Windows.Forms.Button
    Friend WithEvents pnCtrlUsePwd As System.Windows.Forms.Panel
    Protected WithEvents txtPWD As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmdAcct As System.Windows.Forms.Button
    Protected WithEvents txtUID As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents pnCust As System.Windows.Forms.Panel
    Friend WithEvents txtCustName As System.Windows.Forms.TextBox
    Friend WithEvents lbldw As System.Windows.Forms.Label
    Friend WithEvents pnPath As System.Windows.Forms.Panel
    Friend WithEvents txtExportPath As System.Windows.Forms.TextBox
    Friend WithEvents btnExportPath As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents pnOp As System.Windows.Forms.Panel
    Friend WithEvents btnTran As System.Windows.Forms.Button
    Friend WithEvents btnExit As System.Windows.Forms.Button
End Class
