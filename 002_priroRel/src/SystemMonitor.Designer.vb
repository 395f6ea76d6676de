Partial Class SystemMonitor
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SystemMonitor))
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.pboxConfig = New System.Windows.Forms.PictureBox()
        Me.pboxRefresh = New System.Windows.Forms.PictureBox()
        Me.lblHeadingStatus = New System.Windows.Forms.Label()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.PanelIxvadorAssetsAgent = New System.Windows.Forms.Panel()
        Me.LinkLabel7 = New System.Windows.Forms.LinkLabel()
        Me.lblError7 = New System.Windows.Forms.Label()
        Me.lblIxvadorAssetsAgent = New System.Windows.Forms.Label()
        Me.pboxStatus7 = New System.Windows.Forms.PictureBox()
        Me.btnIxvadorAssetsAgent = New System.Windows.Forms.Button()
        Me.lblStatus7 = New System.Windows.Forms.Label()
        Me.PanelIxvador3CXServer = New System.Windows.Forms.Panel()
        Me.LinkLabel8 = New System.Windows.Forms.LinkLabel()
        Me.lblError8 = New System.Windows.Forms.Label()
        Me.lblIxvador3CXServer = New System.Windows.Forms.Label()
        Me.pboxStatus8 = New System.Windows.Forms.PictureBox()
        Me.btnIxvador3CXServer = New System.Windows.Forms.Button()
        Me.lblStatus8 = New System.Windows.Forms.Label()
        Me.PanelIxvadorSRS = New System.Windows.Forms.Panel()
        Me.lblError = New System.Windows.Forms.Label()
        Me.lblIxvadorSRS = New System.Windows.Forms.Label()
        Me.pboxStatus = New System.Windows.Forms.PictureBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.PanelDalvaRia = New System.Windows.Forms.Panel()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.lblError1 = New System.Windows.Forms.Label()
        Me.lblDalvaRia = New System.Windows.Forms.Label()
        Me.pboxStatus1 = New System.Windows.Forms.PictureBox()
        Me.btnDalvaRia = New System.Windows.Forms.Button()
        Me.lblStatus1 = New System.Windows.Forms.Label()
        Me.PanelObnoTia = New System.Windows.Forms.Panel()
        Me.LinkLabel2 = New System.Windows.Forms.LinkLabel()
        Me.lblError2 = New System.Windows.Forms.Label()
        Me.lblObnoTia = New System.Windows.Forms.Label()
        Me.pboxStatus2 = New System.Windows.Forms.PictureBox()
        Me.btnObnoTia = New System.Windows.Forms.Button()
        Me.lblStatus2 = New System.Windows.Forms.Label()
        Me.PanelCaldaLor = New System.Windows.Forms.Panel()
        Me.LinkLabel3 = New System.Windows.Forms.LinkLabel()
        Me.lblError3 = New System.Windows.Forms.Label()
        Me.lblCaldaLor = New System.Windows.Forms.Label()
        Me.pboxStatus3 = New System.Windows.Forms.PictureBox()
        Me.btnCaldaLor = New System.Windows.Forms.Button()
        Me.lblStatus3 = New System.Windows.Forms.Label()
        Me.PanelIxvadorCRMMailIn = New System.Windows.Forms.Panel()
        Me.LinkLabel5 = New System.Windows.Forms.LinkLabel()
        Me.lblError5 = New System.Windows.Forms.Label()
        Me.lblIxvadorCRMMailIn = New System.Windows.Forms.Label()
        Me.pboxStatus5 = New System.Windows.Forms.PictureBox()
        Me.btnIxvadorCRMMailIn = New System.Windows.Forms.Button()
        Me.lblStatus5 = New System.Windows.Forms.Label()
        Me.PanelIxvadorCRMMailOut = New System.Windows.Forms.Panel()
        Me.LinkLabel6 = New System.Windows.Forms.LinkLabel()
        Me.lblError6 = New System.Windows.Forms.Label()
        Me.lblIxvadorCRMMailOut = New System.Windows.Forms.Label()
        Me.pboxStatus6 = New System.Windows.Forms.PictureBox()
        Me.btnIxvadorCRMMailOut = New System.Windows.Forms.Button()
        Me.lblStatus6 = New System.Windows.Forms.Label()
        Me.pboxRefreshing = New System.Windows.Forms.PictureBox()
        Me.Timer1 = New System.Timers.Timer()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblFooterStatus = New System.Windows.Forms.Label()
        Me.Panel4.SuspendLayout()
        CType(Me.pboxConfig, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pboxRefresh, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel3.SuspendLayout()
        Me.PanelIxvadorAssetsAgent.SuspendLayout()
        CType(Me.pboxStatus7, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelIxvador3CXServer.SuspendLayout()
        CType(Me.pboxStatus8, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelIxvadorSRS.SuspendLayout()
        CType(Me.pboxStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelDalvaRia.SuspendLayout()
        CType(Me.pboxStatus1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelObnoTia.SuspendLayout()
        CType(Me.pboxStatus2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelCaldaLor.SuspendLayout()
        CType(Me.pboxStatus3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelIxvadorCRMMailIn.SuspendLayout()
        CType(Me.pboxStatus5, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelIxvadorCRMMailOut.SuspendLayout()
        CType(Me.pboxStatus6, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pboxRefreshing, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.Label8)
        Me.Panel4.Controls.Add(Me.pboxConfig)
        Me.Panel4.Controls.Add(Me.pboxRefresh)
        Me.Panel4.Controls.Add(Me.lblHeadingStatus)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel4.Location = New System.Drawing.Point(0, 0)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(354, 30)
        Me.Panel4.TabIndex = 18
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.Label8.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Label8.Location = New System.Drawing.Point(0, 29)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(354, 1)
        Me.Label8.TabIndex = 15
        Me.Label8.Text = "Label8"
        '
        'pboxConfig
        '
        Me.pboxConfig.BackColor = System.Drawing.Color.Transparent
        Me.pboxConfig.Image = My.Resources.Resources.config
        Me.pboxConfig.Location = New System.Drawing.Point(319, 3)
        Me.pboxConfig.Name = "pboxConfig"
        Me.pboxConfig.Size = New System.Drawing.Size(22, 22)
        Me.pboxConfig.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pboxConfig.TabIndex = 18
        Me.pboxConfig.TabStop = False
        '
        'pboxRefresh
        '
        Me.pboxRefresh.BackColor = System.Drawing.Color.Transparent
        Me.pboxRefresh.Image = My.Resources.Resources.refresh
        Me.pboxRefresh.Location = New System.Drawing.Point(291, 3)
        Me.pboxRefresh.Name = "pboxRefresh"
        Me.pboxRefresh.Size = New System.Drawing.Size(22, 22)
        Me.pboxRefresh.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pboxRefresh.TabIndex = 18
        Me.pboxRefresh.TabStop = False
        '
        'lblHeadingStatus
        '
        Me.lblHeadingStatus.Location = New System.Drawing.Point(6, 7)
        Me.lblHeadingStatus.Name = "lblHeadingStatus"
        Me.lblHeadingStatus.Size = New System.Drawing.Size(175, 18)
        Me.lblHeadingStatus.TabIndex = 14
        Me.lblHeadingStatus.Text = "System is currently running successfully"
        '
        'Panel3
        '
        Me.Panel3.AutoSize = True
        Me.Panel3.Controls.Add(Me.PanelIxvadorAssetsAgent)
        Me.Panel3.Controls.Add(Me.PanelIxvador3CXServer)
        Me.Panel3.Controls.Add(Me.PanelIxvadorSRS)
        Me.Panel3.Controls.Add(Me.PanelDalvaRia)
        Me.Panel3.Controls.Add(Me.PanelObnoTia)
        Me.Panel3.Controls.Add(Me.PanelCaldaLor)
        Me.Panel3.Controls.Add(Me.PanelIxvadorCRMMailIn)
        Me.Panel3.Controls.Add(Me.PanelIxvadorCRMMailOut)
        Me.Panel3.Controls.Add(Me.pboxRefreshing)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(0, 30)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(354, 362)
        Me.Panel3.TabIndex = 17
        '
        'PanelIxvadorAssetsAgent
        '
        Me.PanelIxvadorAssetsAgent.Controls.Add(Me.LinkLabel7)
        Me.PanelIxvadorAssetsAgent.Controls.Add(Me.lblError7)
        Me.PanelIxvadorAssetsAgent.Controls.Add(Me.lblIxvadorAssetsAgent)
        Me.PanelIxvadorAssetsAgent.Controls.Add(Me.pboxStatus7)
        Me.PanelIxvadorAssetsAgent.Controls.Add(Me.btnIxvadorAssetsAgent)
        Me.PanelIxvadorAssetsAgent.Controls.Add(Me.lblStatus7)
        Me.PanelIxvadorAssetsAgent.Location = New System.Drawing.Point(3, 238)
        Me.PanelIxvadorAssetsAgent.Name = "PanelIxvadorAssetsAgent"
        Me.PanelIxvadorAssetsAgent.Size = New System.Drawing.Size(338, 38)
        Me.PanelIxvadorAssetsAgent.TabIndex = 15
        Me.PanelIxvadorAssetsAgent.Visible = False
        '
        'LinkLabel7
        '
        Me.LinkLabel7.AutoSize = True
        Me.LinkLabel7.BackColor = System.Drawing.Color.Transparent
        Me.LinkLabel7.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LinkLabel7.Location = New System.Drawing.Point(220, 45)
        Me.LinkLabel7.Name = "LinkLabel7"
        Me.LinkLabel7.Size = New System.Drawing.Size(49, 12)
        Me.LinkLabel7.TabIndex = 9
        Me.LinkLabel7.TabStop = True
        Me.LinkLabel7.Text = "LinkLabel6"
        Me.LinkLabel7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblError7
        '
        Me.lblError7.AutoSize = True
        Me.lblError7.BackColor = System.Drawing.Color.Transparent
        Me.lblError7.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblError7.Location = New System.Drawing.Point(10, 45)
        Me.lblError7.Name = "lblError7"
        Me.lblError7.Size = New System.Drawing.Size(52, 12)
        Me.lblError7.TabIndex = 7
        Me.lblError7.Text = "LabelError6"
        '
        'lblIxvadorAssetsAgent
        '
        Me.lblIxvadorAssetsAgent.AutoSize = True
        Me.lblIxvadorAssetsAgent.BackColor = System.Drawing.Color.Transparent
        Me.lblIxvadorAssetsAgent.Location = New System.Drawing.Point(6, 11)
        Me.lblIxvadorAssetsAgent.Name = "lblIxvadorAssetsAgent"
        Me.lblIxvadorAssetsAgent.Size = New System.Drawing.Size(92, 13)
        Me.lblIxvadorAssetsAgent.TabIndex = 4
        Me.lblIxvadorAssetsAgent.Text = "ixvadorAssetsAgent"
        '
        'pboxStatus7
        '
        Me.pboxStatus7.BackColor = System.Drawing.Color.Transparent
        Me.pboxStatus7.Location = New System.Drawing.Point(310, 4)
        Me.pboxStatus7.Name = "pboxStatus7"
        Me.pboxStatus7.Size = New System.Drawing.Size(20, 20)
        Me.pboxStatus7.TabIndex = 5
        Me.pboxStatus7.TabStop = False
        '
        'btnIxvadorAssetsAgent
        '
        Me.btnIxvadorAssetsAgent.Location = New System.Drawing.Point(271, 40)
        Me.btnIxvadorAssetsAgent.Name = "btnIxvadorAssetsAgent"
        Me.btnIxvadorAssetsAgent.Size = New System.Drawing.Size(59, 23)
        Me.btnIxvadorAssetsAgent.TabIndex = 3
        Me.btnIxvadorAssetsAgent.Text = "Refresh"
        Me.btnIxvadorAssetsAgent.UseVisualStyleBackColor = True
        '
        'lblStatus7
        '
        Me.lblStatus7.AutoEllipsis = True
        Me.lblStatus7.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus7.ForeColor = System.Drawing.Color.Black
        Me.lblStatus7.Location = New System.Drawing.Point(117, 11)
        Me.lblStatus7.Name = "lblStatus7"
        Me.lblStatus7.Size = New System.Drawing.Size(189, 13)
        Me.lblStatus7.TabIndex = 4
        Me.lblStatus7.Text = "ixvadorAssetsAgent Status"
        Me.lblStatus7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PanelIxvador3CXServer
        '
        Me.PanelIxvador3CXServer.Controls.Add(Me.LinkLabel8)
        Me.PanelIxvador3CXServer.Controls.Add(Me.lblError8)
        Me.PanelIxvador3CXServer.Controls.Add(Me.lblIxvador3CXServer)
        Me.PanelIxvador3CXServer.Controls.Add(Me.pboxStatus8)
        Me.PanelIxvador3CXServer.Controls.Add(Me.btnIxvador3CXServer)
        Me.PanelIxvador3CXServer.Controls.Add(Me.lblStatus8)
        Me.PanelIxvador3CXServer.Location = New System.Drawing.Point(4, 276)
        Me.PanelIxvador3CXServer.Name = "PanelIxvador3CXServer"
        Me.PanelIxvador3CXServer.Size = New System.Drawing.Size(338, 38)
        Me.PanelIxvador3CXServer.TabIndex = 16
        Me.PanelIxvador3CXServer.Visible = False
        '
        'LinkLabel8
        '
        Me.LinkLabel8.AutoSize = True
        Me.LinkLabel8.BackColor = System.Drawing.Color.Transparent
        Me.LinkLabel8.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LinkLabel8.Location = New System.Drawing.Point(220, 45)
        Me.LinkLabel8.Name = "LinkLabel8"
        Me.LinkLabel8.Size = New System.Drawing.Size(49, 12)
        Me.LinkLabel8.TabIndex = 9
        Me.LinkLabel8.TabStop = True
        Me.LinkLabel8.Text = "LinkLabel7"
        Me.LinkLabel8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblError8
        '
        Me.lblError8.AutoSize = True
        Me.lblError8.BackColor = System.Drawing.Color.Transparent
        Me.lblError8.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblError8.Location = New System.Drawing.Point(10, 45)
        Me.lblError8.Name = "lblError8"
        Me.lblError8.Size = New System.Drawing.Size(52, 12)
        Me.lblError8.TabIndex = 7
        Me.lblError8.Text = "LabelError7"
        '
        'lblIxvador3CXServer
        '
        Me.lblIxvador3CXServer.AutoSize = True
        Me.lblIxvador3CXServer.BackColor = System.Drawing.Color.Transparent
        Me.lblIxvador3CXServer.Location = New System.Drawing.Point(6, 11)
        Me.lblIxvador3CXServer.Name = "lblIxvador3CXServer"
        Me.lblIxvador3CXServer.Size = New System.Drawing.Size(84, 13)
        Me.lblIxvador3CXServer.TabIndex = 4
        Me.lblIxvador3CXServer.Text = "ixvador3CXServer"
        '
        'pboxStatus8
        '
        Me.pboxStatus8.BackColor = System.Drawing.Color.Transparent
        Me.pboxStatus8.Location = New System.Drawing.Point(310, 4)
        Me.pboxStatus8.Name = "pboxStatus8"
        Me.pboxStatus8.Size = New System.Drawing.Size(20, 20)
        Me.pboxStatus8.TabIndex = 5
        Me.pboxStatus8.TabStop = False
        '
        'btnIxvador3CXServer
        '
        Me.btnIxvador3CXServer.Location = New System.Drawing.Point(271, 40)
        Me.btnIxvador3CXServer.Name = "btnIxvador3CXServer"
        Me.btnIxvador3CXServer.Size = New System.Drawing.Size(59, 23)
        Me.btnIxvador3CXServer.TabIndex = 3
        Me.btnIxvador3CXServer.Text = "Start"
        Me.btnIxvador3CXServer.UseVisualStyleBackColor = True
        '
        'lblStatus8
        '
        Me.lblStatus8.AutoEllipsis = True
        Me.lblStatus8.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus8.ForeColor = System.Drawing.Color.Black
        Me.lblStatus8.Location = New System.Drawing.Point(117, 11)
        Me.lblStatus8.Name = "lblStatus8"
        Me.lblStatus8.Size = New System.Drawing.Size(189, 13)
        Me.lblStatus8.TabIndex = 4
        Me.lblStatus8.Text = "ixvador3CX Server Status"
        Me.lblStatus8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PanelIxvadorSRS
        '
        Me.PanelIxvadorSRS.Controls.Add(Me.lblError)
        Me.PanelIxvadorSRS.Controls.Add(Me.lblIxvadorSRS)
        Me.PanelIxvadorSRS.Controls.Add(Me.pboxStatus)
        Me.PanelIxvadorSRS.Controls.Add(Me.lblStatus)
        Me.PanelIxvadorSRS.Location = New System.Drawing.Point(3, 10)
        Me.PanelIxvadorSRS.Name = "PanelIxvadorSRS"
        Me.PanelIxvadorSRS.Size = New System.Drawing.Size(338, 38)
        Me.PanelIxvadorSRS.TabIndex = 13
        '
        'lblError
        '
        Me.lblError.AutoSize = True
        Me.lblError.BackColor = System.Drawing.Color.Transparent
        Me.lblError.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblError.Location = New System.Drawing.Point(10, 36)
        Me.lblError.Name = "lblError"
        Me.lblError.Size = New System.Drawing.Size(32, 12)
        Me.lblError.TabIndex = 6
        Me.lblError.Text = "Label9"
        '
        'lblIxvadorSRS
        '
        Me.lblIxvadorSRS.AutoSize = True
        Me.lblIxvadorSRS.BackColor = System.Drawing.Color.Transparent
        Me.lblIxvadorSRS.Location = New System.Drawing.Point(6, 11)
        Me.lblIxvadorSRS.Name = "lblIxvadorSRS"
        Me.lblIxvadorSRS.Size = New System.Drawing.Size(55, 13)
        Me.lblIxvadorSRS.TabIndex = 4
        Me.lblIxvadorSRS.Text = "ixvadorSRS"
        '
        'pboxStatus
        '
        Me.pboxStatus.BackColor = System.Drawing.Color.Transparent
        Me.pboxStatus.Location = New System.Drawing.Point(310, 3)
        Me.pboxStatus.Name = "pboxStatus"
        Me.pboxStatus.Size = New System.Drawing.Size(20, 20)
        Me.pboxStatus.TabIndex = 5
        Me.pboxStatus.TabStop = False
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.Black
        Me.lblStatus.Location = New System.Drawing.Point(114, 11)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(192, 13)
        Me.lblStatus.TabIndex = 4
        Me.lblStatus.Text = "ixvadorSRS Status"
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PanelDalvaRia
        '
        Me.PanelDalvaRia.Controls.Add(Me.LinkLabel1)
        Me.PanelDalvaRia.Controls.Add(Me.lblError1)
        Me.PanelDalvaRia.Controls.Add(Me.lblDalvaRia)
        Me.PanelDalvaRia.Controls.Add(Me.pboxStatus1)
        Me.PanelDalvaRia.Controls.Add(Me.btnDalvaRia)
        Me.PanelDalvaRia.Controls.Add(Me.lblStatus1)
        Me.PanelDalvaRia.Location = New System.Drawing.Point(3, 48)
        Me.PanelDalvaRia.Name = "PanelDalvaRia"
        Me.PanelDalvaRia.Size = New System.Drawing.Size(338, 38)
        Me.PanelDalvaRia.TabIndex = 10
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.BackColor = System.Drawing.Color.Transparent
        Me.LinkLabel1.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LinkLabel1.Location = New System.Drawing.Point(220, 45)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(49, 12)
        Me.LinkLabel1.TabIndex = 8
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "LinkLabel1"
        Me.LinkLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblError1
        '
        Me.lblError1.AutoSize = True
        Me.lblError1.BackColor = System.Drawing.Color.Transparent
        Me.lblError1.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblError1.Location = New System.Drawing.Point(10, 45)
        Me.lblError1.Name = "lblError1"
        Me.lblError1.Size = New System.Drawing.Size(52, 12)
        Me.lblError1.TabIndex = 7
        Me.lblError1.Text = "LabelError1"
        '
        'lblDalvaRia
        '
        Me.lblDalvaRia.AutoSize = True
        Me.lblDalvaRia.BackColor = System.Drawing.Color.Transparent
        Me.lblDalvaRia.Location = New System.Drawing.Point(6, 11)
        Me.lblDalvaRia.Name = "lblDalvaRia"
        Me.lblDalvaRia.Size = New System.Drawing.Size(83, 13)
        Me.lblDalvaRia.TabIndex = 4
        Me.lblDalvaRia.Text = "dalvaRia"
        '
        'pboxStatus1
        '
        Me.pboxStatus1.BackColor = System.Drawing.Color.Transparent
        Me.pboxStatus1.Location = New System.Drawing.Point(310, 3)
        Me.pboxStatus1.Name = "pboxStatus1"
        Me.pboxStatus1.Size = New System.Drawing.Size(20, 20)
        Me.pboxStatus1.TabIndex = 5
        Me.pboxStatus1.TabStop = False
        '
        'btnDalvaRia
        '
        Me.btnDalvaRia.Location = New System.Drawing.Point(271, 40)
        Me.btnDalvaRia.Name = "btnDalvaRia"
        Me.btnDalvaRia.Size = New System.Drawing.Size(59, 23)
        Me.btnDalvaRia.TabIndex = 3
        Me.btnDalvaRia.Text = "Refresh"
        Me.btnDalvaRia.UseVisualStyleBackColor = True
        '
        'lblStatus1
        '
        Me.lblStatus1.AutoEllipsis = True
        Me.lblStatus1.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus1.ForeColor = System.Drawing.Color.Black
        Me.lblStatus1.Location = New System.Drawing.Point(117, 10)
        Me.lblStatus1.Name = "lblStatus1"
        Me.lblStatus1.Size = New System.Drawing.Size(189, 13)
        Me.lblStatus1.TabIndex = 4
        Me.lblStatus1.Text = "dalvaRia Status"
        Me.lblStatus1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PanelObnoTia
        '
        Me.PanelObnoTia.Controls.Add(Me.LinkLabel2)
        Me.PanelObnoTia.Controls.Add(Me.lblError2)
        Me.PanelObnoTia.Controls.Add(Me.lblObnoTia)
        Me.PanelObnoTia.Controls.Add(Me.pboxStatus2)
        Me.PanelObnoTia.Controls.Add(Me.btnObnoTia)
        Me.PanelObnoTia.Controls.Add(Me.lblStatus2)
        Me.PanelObnoTia.Location = New System.Drawing.Point(3, 86)
        Me.PanelObnoTia.Name = "PanelObnoTia"
        Me.PanelObnoTia.Size = New System.Drawing.Size(338, 38)
        Me.PanelObnoTia.TabIndex = 9
        '
        'LinkLabel2
        '
        Me.LinkLabel2.AutoSize = True
        Me.LinkLabel2.BackColor = System.Drawing.Color.Transparent
        Me.LinkLabel2.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LinkLabel2.Location = New System.Drawing.Point(220, 45)
        Me.LinkLabel2.Name = "LinkLabel2"
        Me.LinkLabel2.Size = New System.Drawing.Size(49, 12)
        Me.LinkLabel2.TabIndex = 9
        Me.LinkLabel2.TabStop = True
        Me.LinkLabel2.Text = "LinkLabel2"
        Me.LinkLabel2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblError2
        '
        Me.lblError2.AutoSize = True
        Me.lblError2.BackColor = System.Drawing.Color.Transparent
        Me.lblError2.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblError2.Location = New System.Drawing.Point(10, 45)
        Me.lblError2.Name = "lblError2"
        Me.lblError2.Size = New System.Drawing.Size(52, 12)
        Me.lblError2.TabIndex = 6
        Me.lblError2.Text = "LabelError2"
        '
        'lblObnoTia
        '
        Me.lblObnoTia.AutoSize = True
        Me.lblObnoTia.BackColor = System.Drawing.Color.Transparent
        Me.lblObnoTia.Location = New System.Drawing.Point(6, 11)
        Me.lblObnoTia.Name = "lblObnoTia"
        Me.lblObnoTia.Size = New System.Drawing.Size(91, 13)
        Me.lblObnoTia.TabIndex = 4
        Me.lblObnoTia.Text = "obnoTia"
        '
        'pboxStatus2
        '
        Me.pboxStatus2.BackColor = System.Drawing.Color.Transparent
        Me.pboxStatus2.Location = New System.Drawing.Point(310, 4)
        Me.pboxStatus2.Name = "pboxStatus2"
        Me.pboxStatus2.Size = New System.Drawing.Size(20, 20)
        Me.pboxStatus2.TabIndex = 5
        Me.pboxStatus2.TabStop = False
        '
        'btnObnoTia
        '
        Me.btnObnoTia.Location = New System.Drawing.Point(271, 40)
        Me.btnObnoTia.Name = "btnObnoTia"
        Me.btnObnoTia.Size = New System.Drawing.Size(59, 23)
        Me.btnObnoTia.TabIndex = 3
        Me.btnObnoTia.Text = "Refresh"
        Me.btnObnoTia.UseVisualStyleBackColor = True
        '
        'lblStatus2
        '
        Me.lblStatus2.AutoEllipsis = True
        Me.lblStatus2.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus2.ForeColor = System.Drawing.Color.Black
        Me.lblStatus2.Location = New System.Drawing.Point(117, 11)
        Me.lblStatus2.Name = "lblStatus2"
        Me.lblStatus2.Size = New System.Drawing.Size(189, 13)
        Me.lblStatus2.TabIndex = 4
        Me.lblStatus2.Text = "obnoTia Status"
        Me.lblStatus2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PanelCaldaLor
        '
        Me.PanelCaldaLor.Controls.Add(Me.LinkLabel3)
        Me.PanelCaldaLor.Controls.Add(Me.lblError3)
        Me.PanelCaldaLor.Controls.Add(Me.lblCaldaLor)
        Me.PanelCaldaLor.Controls.Add(Me.pboxStatus3)
        Me.PanelCaldaLor.Controls.Add(Me.btnCaldaLor)
        Me.PanelCaldaLor.Controls.Add(Me.lblStatus3)
        Me.PanelCaldaLor.Location = New System.Drawing.Point(3, 124)
        Me.PanelCaldaLor.Name = "PanelCaldaLor"
        Me.PanelCaldaLor.Size = New System.Drawing.Size(338, 38)
        Me.PanelCaldaLor.TabIndex = 8
        '
        'LinkLabel3
        '
        Me.LinkLabel3.AutoSize = True
        Me.LinkLabel3.BackColor = System.Drawing.Color.Transparent
        Me.LinkLabel3.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LinkLabel3.Location = New System.Drawing.Point(220, 45)
        Me.LinkLabel3.Name = "LinkLabel3"
        Me.LinkLabel3.Size = New System.Drawing.Size(49, 12)
        Me.LinkLabel3.TabIndex = 9
        Me.LinkLabel3.TabStop = True
        Me.LinkLabel3.Text = "LinkLabel3"
        Me.LinkLabel3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblError3
        '
        Me.lblError3.AutoSize = True
        Me.lblError3.BackColor = System.Drawing.Color.Transparent
        Me.lblError3.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblError3.Location = New System.Drawing.Point(10, 45)
        Me.lblError3.Name = "lblError3"
        Me.lblError3.Size = New System.Drawing.Size(52, 12)
        Me.lblError3.TabIndex = 7
        Me.lblError3.Text = "LabelError3"
        '
        'lblCaldaLor
        '
        Me.lblCaldaLor.AutoSize = True
        Me.lblCaldaLor.BackColor = System.Drawing.Color.Transparent
        Me.lblCaldaLor.Location = New System.Drawing.Point(6, 11)
        Me.lblCaldaLor.Name = "lblCaldaLor"
        Me.lblCaldaLor.Size = New System.Drawing.Size(103, 13)
        Me.lblCaldaLor.TabIndex = 4
        Me.lblCaldaLor.Text = "caldaLor"
        '
        'pboxStatus3
        '
        Me.pboxStatus3.BackColor = System.Drawing.Color.Transparent
        Me.pboxStatus3.Location = New System.Drawing.Point(310, 4)
        Me.pboxStatus3.Name = "pboxStatus3"
        Me.pboxStatus3.Size = New System.Drawing.Size(20, 20)
        Me.pboxStatus3.TabIndex = 5
        Me.pboxStatus3.TabStop = False
        '
        'btnCaldaLor
        '
        Me.btnCaldaLor.Location = New System.Drawing.Point(271, 40)
        Me.btnCaldaLor.Name = "btnCaldaLor"
        Me.btnCaldaLor.Size = New System.Drawing.Size(59, 23)
        Me.btnCaldaLor.TabIndex = 3
        Me.btnCaldaLor.Text = "Refresh"
        Me.btnCaldaLor.UseVisualStyleBackColor = True
        '
        'lblStatus3
        '
        Me.lblStatus3.AutoEllipsis = True
        Me.lblStatus3.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus3.ForeColor = System.Drawing.Color.Black
        Me.lblStatus3.Location = New System.Drawing.Point(117, 11)
        Me.lblStatus3.Name = "lblStatus3"
        Me.lblStatus3.Size = New System.Drawing.Size(189, 13)
        Me.lblStatus3.TabIndex = 4
        Me.lblStatus3.Text = "caldaLor Status"
        Me.lblStatus3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PanelIxvadorCRMMailIn
        '
        Me.PanelIxvadorCRMMailIn.Controls.Add(Me.LinkLabel5)
        Me.PanelIxvadorCRMMailIn.Controls.Add(Me.lblError5)
        Me.PanelIxvadorCRMMailIn.Controls.Add(Me.lblIxvadorCRMMailIn)
        Me.PanelIxvadorCRMMailIn.Controls.Add(Me.pboxStatus5)
        Me.PanelIxvadorCRMMailIn.Controls.Add(Me.btnIxvadorCRMMailIn)
        Me.PanelIxvadorCRMMailIn.Controls.Add(Me.lblStatus5)
        Me.PanelIxvadorCRMMailIn.Location = New System.Drawing.Point(3, 162)
        Me.PanelIxvadorCRMMailIn.Name = "PanelIxvadorCRMMailIn"
        Me.PanelIxvadorCRMMailIn.Size = New System.Drawing.Size(338, 38)
        Me.PanelIxvadorCRMMailIn.TabIndex = 11
        '
        'LinkLabel5
        '
        Me.LinkLabel5.AutoSize = True
        Me.LinkLabel5.BackColor = System.Drawing.Color.Transparent
        Me.LinkLabel5.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LinkLabel5.Location = New System.Drawing.Point(220, 45)
        Me.LinkLabel5.Name = "LinkLabel5"
        Me.LinkLabel5.Size = New System.Drawing.Size(49, 12)
        Me.LinkLabel5.TabIndex = 9
        Me.LinkLabel5.TabStop = True
        Me.LinkLabel5.Text = "LinkLabel4"
        Me.LinkLabel5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblError5
        '
        Me.lblError5.AutoSize = True
        Me.lblError5.BackColor = System.Drawing.Color.Transparent
        Me.lblError5.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblError5.Location = New System.Drawing.Point(10, 45)
        Me.lblError5.Name = "lblError5"
        Me.lblError5.Size = New System.Drawing.Size(52, 12)
        Me.lblError5.TabIndex = 7
        Me.lblError5.Text = "LabelError4"
        '
        'lblIxvadorCRMMailIn
        '
        Me.lblIxvadorCRMMailIn.AutoSize = True
        Me.lblIxvadorCRMMailIn.BackColor = System.Drawing.Color.Transparent
        Me.lblIxvadorCRMMailIn.Location = New System.Drawing.Point(6, 11)
        Me.lblIxvadorCRMMailIn.Name = "lblIxvadorCRMMailIn"
        Me.lblIxvadorCRMMailIn.Size = New System.Drawing.Size(85, 13)
        Me.lblIxvadorCRMMailIn.TabIndex = 4
        Me.lblIxvadorCRMMailIn.Text = "ixvadorCRMMailIn"
        '
        'pboxStatus5
        '
        Me.pboxStatus5.BackColor = System.Drawing.Color.Transparent
        Me.pboxStatus5.Location = New System.Drawing.Point(310, 4)
        Me.pboxStatus5.Name = "pboxStatus5"
        Me.pboxStatus5.Size = New System.Drawing.Size(20, 20)
        Me.pboxStatus5.TabIndex = 5
        Me.pboxStatus5.TabStop = False
        '
        'btnIxvadorCRMMailIn
        '
        Me.btnIxvadorCRMMailIn.Location = New System.Drawing.Point(271, 40)
        Me.btnIxvadorCRMMailIn.Name = "btnIxvadorCRMMailIn"
        Me.btnIxvadorCRMMailIn.Size = New System.Drawing.Size(59, 23)
        Me.btnIxvadorCRMMailIn.TabIndex = 3
        Me.btnIxvadorCRMMailIn.Text = "Refresh"
        Me.btnIxvadorCRMMailIn.UseVisualStyleBackColor = True
        '
        'lblStatus5
        '
        Me.lblStatus5.AutoEllipsis = True
        Me.lblStatus5.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus5.ForeColor = System.Drawing.Color.Black
        Me.lblStatus5.Location = New System.Drawing.Point(117, 11)
        Me.lblStatus5.Name = "lblStatus5"
        Me.lblStatus5.Size = New System.Drawing.Size(189, 13)
        Me.lblStatus5.TabIndex = 4
        Me.lblStatus5.Text = "ixvadorCRMMailIn Status"
        Me.lblStatus5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PanelIxvadorCRMMailOut
        '
        Me.PanelIxvadorCRMMailOut.Controls.Add(Me.LinkLabel6)
        Me.PanelIxvadorCRMMailOut.Controls.Add(Me.lblError6)
        Me.PanelIxvadorCRMMailOut.Controls.Add(Me.lblIxvadorCRMMailOut)
        Me.PanelIxvadorCRMMailOut.Controls.Add(Me.pboxStatus6)
        Me.PanelIxvadorCRMMailOut.Controls.Add(Me.btnIxvadorCRMMailOut)
        Me.PanelIxvadorCRMMailOut.Controls.Add(Me.lblStatus6)
        Me.PanelIxvadorCRMMailOut.Location = New System.Drawing.Point(3, 200)
        Me.PanelIxvadorCRMMailOut.Name = "PanelIxvadorCRMMailOut"
        Me.PanelIxvadorCRMMailOut.Size = New System.Drawing.Size(338, 38)
        Me.PanelIxvadorCRMMailOut.TabIndex = 12
        '
        'LinkLabel6
        '
        Me.LinkLabel6.AutoSize = True
        Me.LinkLabel6.BackColor = System.Drawing.Color.Transparent
        Me.LinkLabel6.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LinkLabel6.Location = New System.Drawing.Point(220, 45)
        Me.LinkLabel6.Name = "LinkLabel6"
        Me.LinkLabel6.Size = New System.Drawing.Size(49, 12)
        Me.LinkLabel6.TabIndex = 9
        Me.LinkLabel6.TabStop = True
        Me.LinkLabel6.Text = "LinkLabel5"
        Me.LinkLabel6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblError6
        '
        Me.lblError6.AutoSize = True
        Me.lblError6.BackColor = System.Drawing.Color.Transparent
        Me.lblError6.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblError6.Location = New System.Drawing.Point(10, 45)
        Me.lblError6.Name = "lblError6"
        Me.lblError6.Size = New System.Drawing.Size(52, 12)
        Me.lblError6.TabIndex = 7
        Me.lblError6.Text = "LabelError5"
        '
        'lblIxvadorCRMMailOut
        '
        Me.lblIxvadorCRMMailOut.AutoSize = True
        Me.lblIxvadorCRMMailOut.BackColor = System.Drawing.Color.Transparent
        Me.lblIxvadorCRMMailOut.Location = New System.Drawing.Point(6, 11)
        Me.lblIxvadorCRMMailOut.Name = "lblIxvadorCRMMailOut"
        Me.lblIxvadorCRMMailOut.Size = New System.Drawing.Size(93, 13)
        Me.lblIxvadorCRMMailOut.TabIndex = 4
        Me.lblIxvadorCRMMailOut.Text = "ixvadorCRMMailOut"
        '
        'pboxStatus6
        '
        Me.pboxStatus6.BackColor = System.Drawing.Color.Transparent
        Me.pboxStatus6.Location = New System.Drawing.Point(310, 4)
        Me.pboxStatus6.Name = "pboxStatus6"
        Me.pboxStatus6.Size = New System.Drawing.Size(20, 20)
        Me.pboxStatus6.TabIndex = 5
        Me.pboxStatus6.TabStop = False
        '
        'btnIxvadorCRMMailOut
        '
        Me.btnIxvadorCRMMailOut.Location = New System.Drawing.Point(271, 40)
        Me.btnIxvadorCRMMailOut.Name = "btnIxvadorCRMMailOut"
        Me.btnIxvadorCRMMailOut.Size = New System.Drawing.Size(59, 23)
        Me.btnIxvadorCRMMailOut.TabIndex = 3
        Me.btnIxvadorCRMMailOut.Text = "Refresh"
        Me.btnIxvadorCRMMailOut.UseVisualStyleBackColor = True
        '
        'lblStatus6
        '
        Me.lblStatus6.AutoEllipsis = True
        Me.lblStatus6.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus6.ForeColor = System.Drawing.Color.Black
        Me.lblStatus6.Location = New System.Drawing.Point(117, 11)
        Me.lblStatus6.Name = "lblStatus6"
        Me.lblStatus6.Size = New System.Drawing.Size(189, 13)
        Me.lblStatus6.TabIndex = 4
        Me.lblStatus6.Text = "ixvadorCRMMailOut Status"
        Me.lblStatus6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'pboxRefreshing
        '
        Me.pboxRefreshing.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pboxRefreshing.Image = My.Resources.Resources.loading_32
        Me.pboxRefreshing.Location = New System.Drawing.Point(0, 0)
        Me.pboxRefreshing.Name = "pboxRefreshing"
        Me.pboxRefreshing.Size = New System.Drawing.Size(354, 362)
        Me.pboxRefreshing.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pboxRefreshing.TabIndex = 14
        Me.pboxRefreshing.TabStop = False
        Me.pboxRefreshing.Visible = False
        '
        'Timer1
        '
        Me.Timer1.SynchronizingObject = Me
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.NotifyIcon1.BalloonTipText = "priroRel is now sleeping..."
        Me.NotifyIcon1.BalloonTipTitle = "AlreRen System Monitor"
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "priroRel"
        Me.NotifyIcon1.Visible = True
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Controls.Add(Me.lblFooterStatus)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel2.Location = New System.Drawing.Point(0, 392)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(354, 50)
        Me.Panel2.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(217, Byte), Integer), CType(CType(234, Byte), Integer))
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(354, 1)
        Me.Label1.TabIndex = 1
        '
        'lblFooterStatus
        '
        Me.lblFooterStatus.BackColor = System.Drawing.Color.FromArgb(CType(CType(241, Byte), Integer), CType(CType(245, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.lblFooterStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblFooterStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFooterStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(57, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(189, Byte), Integer))
        Me.lblFooterStatus.Location = New System.Drawing.Point(0, 0)
        Me.lblFooterStatus.Name = "lblFooterStatus"
        Me.lblFooterStatus.Padding = New System.Windows.Forms.Padding(6)
        Me.lblFooterStatus.Size = New System.Drawing.Size(354, 50)
        Me.lblFooterStatus.TabIndex = 0
        Me.lblFooterStatus.Text = "Footer Status"
        Me.lblFooterStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SystemMonitor
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(354, 442)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel4)
        Me.Controls.Add(Me.Panel2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(360, 470)
        Me.MinimumSize = New System.Drawing.Size(360, 470)
        Me.Name = "SystemMonitor"
        Me.Text = "AlreRen System Monitor"
        Me.Panel4.ResumeLayout(False)
        CType(Me.pboxConfig, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pboxRefresh, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel3.ResumeLayout(False)
        Me.PanelIxvadorAssetsAgent.ResumeLayout(False)
        Me.PanelIxvadorAssetsAgent.PerformLayout()
        CType(Me.pboxStatus7, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelIxvador3CXServer.ResumeLayout(False)
        Me.PanelIxvador3CXServer.PerformLayout()
        CType(Me.pboxStatus8, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelIxvadorSRS.ResumeLayout(False)
        Me.PanelIxvadorSRS.PerformLayout()
        CType(Me.pboxStatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelDalvaRia.ResumeLayout(False)
        Me.PanelDalvaRia.PerformLayout()
        CType(Me.pboxStatus1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelObnoTia.ResumeLayout(False)
        Me.PanelObnoTia.PerformLayout()
        CType(Me.pboxStatus2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelCaldaLor.ResumeLayout(False)
        Me.PanelCaldaLor.PerformLayout()
        CType(Me.pboxStatus3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelIxvadorCRMMailIn.ResumeLayout(False)
        Me.PanelIxvadorCRMMailIn.PerformLayout()
        CType(Me.pboxStatus5, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelIxvadorCRMMailOut.ResumeLayout(False)
        Me.PanelIxvadorCRMMailOut.PerformLayout()
        CType(Me.pboxStatus6, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pboxRefreshing, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
