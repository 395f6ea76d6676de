Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.ApplicationDirectoryDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.lblHome = New System.Windows.Forms.Label()
        Me.CustomButtonPanel = New System.Windows.Forms.Panel()
        Me.lblManualUpdate = New System.Windows.Forms.Label()
        Me.btnGoBack = New System.Windows.Forms.PictureBox()
        Me.lblNavTitle = New System.Windows.Forms.Label()
        Me.PictureBox8 = New System.Windows.Forms.PictureBox()
        Me.PictureBox7 = New System.Windows.Forms.PictureBox()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Panel11 = New System.Windows.Forms.Panel()
        Me.Panel12 = New System.Windows.Forms.Panel()
        Me.Panel9 = New System.Windows.Forms.Panel()
        Me.pboxMinMax = New System.Windows.Forms.PictureBox()
        Me.pboxMinimise = New System.Windows.Forms.PictureBox()
        Me.pboxClose = New System.Windows.Forms.PictureBox()
        Me.Panel13 = New System.Windows.Forms.Panel()
        Me.lblAbout = New System.Windows.Forms.Label()
        Me.lblSettings = New System.Windows.Forms.Label()
        Me.pboxWinIcon = New System.Windows.Forms.PictureBox()
        Me.lblWinTitle = New System.Windows.Forms.Label()
        Me.pboxCornerRight = New System.Windows.Forms.PictureBox()
        Me.pboxCornerLeft = New System.Windows.Forms.PictureBox()
        Me.FooterPanel = New System.Windows.Forms.Panel()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.StatusPanel = New System.Windows.Forms.Panel()
        Me.LabelUrl = New System.Windows.Forms.Label()
        Me.LabelVersion = New System.Windows.Forms.Label()
        Me.LabelDBName = New System.Windows.Forms.Label()
        Me.LabelAppTitle = New System.Windows.Forms.Label()
        Me.lblBaseURL = New System.Windows.Forms.LinkLabel()
        Me.lblDatabaseName = New System.Windows.Forms.Label()
        Me.lblAppName = New System.Windows.Forms.Label()
        Me.lblCurrentVersion = New System.Windows.Forms.Label()
        Me.CopyrightPanel = New System.Windows.Forms.Panel()
        Me.lblStatusBar = New System.Windows.Forms.Label()
        Me.lblCopyright = New System.Windows.Forms.Label()
        Me.pbCopyTop = New System.Windows.Forms.PictureBox()
        Me.pboxFooterLeftBorder = New System.Windows.Forms.PictureBox()
        Me.pbFooterRightBorder = New System.Windows.Forms.PictureBox()
        Me.pboxFooterBottomBorder = New System.Windows.Forms.PictureBox()
        Me.ConnectPanel = New System.Windows.Forms.Panel()
        Me.UpdatePanel = New System.Windows.Forms.Panel()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.txtStatus = New System.Windows.Forms.TextBox()
        Me.gvUpdateList = New System.Windows.Forms.DataGridView()
        Me.chkUpdate = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.chkDone = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnFolderBrowser = New System.Windows.Forms.Button()
        Me.txtApplicationDirectory = New System.Windows.Forms.TextBox()
        Me.btnCheckUpdate = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.NavPanel = New System.Windows.Forms.Panel()
        Me.Panel14 = New System.Windows.Forms.Panel()
        Me.btnGotoConnect = New System.Windows.Forms.Button()
        Me.btnGotoSupport = New System.Windows.Forms.Button()
        Me.btnGotoInternet = New System.Windows.Forms.Button()
        Me.btnGotoUpdate = New System.Windows.Forms.Button()
        Me.ConnectivityPanel = New System.Windows.Forms.Panel()
        Me.lblVDServerMsg = New System.Windows.Forms.Label()
        Me.lblInternetStatusMsg = New System.Windows.Forms.Label()
        Me.pboxVDServer = New System.Windows.Forms.PictureBox()
        Me.pboxInternetStatus = New System.Windows.Forms.PictureBox()
        Me.lblCheckInternet = New System.Windows.Forms.Label()
        Me.btnCheckConnection = New System.Windows.Forms.Button()
        Me.lblCheckServer = New System.Windows.Forms.Label()
        Me.SupportPanel = New System.Windows.Forms.Panel()
        Me.SupportURL = New System.Windows.Forms.WebBrowser()
        Me.SettingsPanel = New System.Windows.Forms.Panel()
        Me.txtLogText = New System.Windows.Forms.TextBox()
        Me.FileProgressPanel = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.AboutPanel = New System.Windows.Forms.Panel()
        Me.PictureBox12 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Panel10 = New System.Windows.Forms.Panel()
        Me.lblFooter = New System.Windows.Forms.Label()
        Me.lblDev = New System.Windows.Forms.Label()
        Me.PictureBox11 = New System.Windows.Forms.PictureBox()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.txtInfo = New System.Windows.Forms.TextBox()
        Me.PictureBox10 = New System.Windows.Forms.PictureBox()
        Me.PictureBox9 = New System.Windows.Forms.PictureBox()
        Me.CustomConnection1 = New soldeRa.CustomConnection()
        Me.Panel2.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.CustomButtonPanel.SuspendLayout()
        CType(Me.btnGoBack, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox8, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel3.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel11.SuspendLayout()
        Me.Panel12.SuspendLayout()
        Me.Panel9.SuspendLayout()
        CType(Me.pboxMinMax, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pboxMinimise, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pboxClose, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pboxWinIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pboxCornerRight, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pboxCornerLeft, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FooterPanel.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.StatusPanel.SuspendLayout()
        Me.CopyrightPanel.SuspendLayout()
        CType(Me.pbCopyTop, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pboxFooterLeftBorder, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbFooterRightBorder, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pboxFooterBottomBorder, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ConnectPanel.SuspendLayout()
        Me.UpdatePanel.SuspendLayout()
        Me.Panel6.SuspendLayout()
        CType(Me.gvUpdateList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.NavPanel.SuspendLayout()
        Me.Panel14.SuspendLayout()
        Me.ConnectivityPanel.SuspendLayout()
        CType(Me.pboxVDServer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pboxInternetStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SupportPanel.SuspendLayout()
        Me.SettingsPanel.SuspendLayout()
        Me.FileProgressPanel.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.AboutPanel.SuspendLayout()
        CType(Me.PictureBox12, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel10.SuspendLayout()
        CType(Me.PictureBox11, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox10, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox9, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ApplicationDirectoryDialog
        '
        Me.ApplicationDirectoryDialog.ShowNewFolderButton = False
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.Transparent
        Me.Panel2.Controls.Add(Me.Panel7)
        Me.Panel2.Controls.Add(Me.PictureBox8)
        Me.Panel2.Controls.Add(Me.PictureBox7)
        Me.Panel2.Controls.Add(Me.Panel3)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(860, 75)
        Me.Panel2.TabIndex = 29
        '
        'Panel7
        '
        Me.Panel7.BackColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(107, Byte), Integer))
        Me.Panel7.Controls.Add(Me.lblHome)
        Me.Panel7.Controls.Add(Me.CustomButtonPanel)
        Me.Panel7.Controls.Add(Me.btnGoBack)
        Me.Panel7.Controls.Add(Me.lblNavTitle)
        Me.Panel7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel7.Location = New System.Drawing.Point(1, 24)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(858, 51)
        Me.Panel7.TabIndex = 14
        '
        'lblHome
        '
        Me.lblHome.AutoSize = True
        Me.lblHome.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHome.ForeColor = System.Drawing.Color.White
        Me.lblHome.Location = New System.Drawing.Point(26, 15)
        Me.lblHome.Name = "lblHome"
        Me.lblHome.Size = New System.Drawing.Size(125, 13)
        Me.lblHome.TabIndex = 6
        Me.lblHome.Text = "Connect To Database..."
        '
        'CustomButtonPanel
        '
        Me.CustomButtonPanel.Controls.Add(Me.lblManualUpdate)
        Me.CustomButtonPanel.Dock = System.Windows.Forms.DockStyle.Right
        Me.CustomButtonPanel.Location = New System.Drawing.Point(746, 0)
        Me.CustomButtonPanel.Name = "CustomButtonPanel"
        Me.CustomButtonPanel.Size = New System.Drawing.Size(112, 51)
        Me.CustomButtonPanel.TabIndex = 10
        '
        'lblManualUpdate
        '
        Me.lblManualUpdate.AutoSize = True
        Me.lblManualUpdate.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblManualUpdate.ForeColor = System.Drawing.Color.White
        Me.lblManualUpdate.Location = New System.Drawing.Point(18, 15)
        Me.lblManualUpdate.Name = "lblManualUpdate"
        Me.lblManualUpdate.Size = New System.Drawing.Size(88, 13)
        Me.lblManualUpdate.TabIndex = 9
        Me.lblManualUpdate.Text = "Manual Update"
        Me.lblManualUpdate.Visible = False
        '
        'btnGoBack
        '
        Me.btnGoBack.Image = CType(resources.GetObject("btnGoBack.Image"), System.Drawing.Image)
        Me.btnGoBack.Location = New System.Drawing.Point(11, 6)
        Me.btnGoBack.Name = "btnGoBack"
        Me.btnGoBack.Size = New System.Drawing.Size(33, 31)
        Me.btnGoBack.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.btnGoBack.TabIndex = 8
        Me.btnGoBack.TabStop = False
        Me.btnGoBack.Visible = False
        '
        'lblNavTitle
        '
        Me.lblNavTitle.AutoSize = True
        Me.lblNavTitle.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNavTitle.ForeColor = System.Drawing.Color.White
        Me.lblNavTitle.Location = New System.Drawing.Point(61, 15)
        Me.lblNavTitle.Name = "lblNavTitle"
        Me.lblNavTitle.Size = New System.Drawing.Size(90, 13)
        Me.lblNavTitle.TabIndex = 7
        Me.lblNavTitle.Text = "Navigation Title"
        Me.lblNavTitle.Visible = False
        '
        'PictureBox8
        '
        Me.PictureBox8.BackColor = System.Drawing.Color.MidnightBlue
        Me.PictureBox8.Dock = System.Windows.Forms.DockStyle.Left
        Me.PictureBox8.Location = New System.Drawing.Point(0, 24)
        Me.PictureBox8.Name = "PictureBox8"
        Me.PictureBox8.Size = New System.Drawing.Size(1, 51)
        Me.PictureBox8.TabIndex = 13
        Me.PictureBox8.TabStop = False
        '
        'PictureBox7
        '
        Me.PictureBox7.BackColor = System.Drawing.Color.MidnightBlue
        Me.PictureBox7.Dock = System.Windows.Forms.DockStyle.Right
        Me.PictureBox7.Location = New System.Drawing.Point(859, 24)
        Me.PictureBox7.Name = "PictureBox7"
        Me.PictureBox7.Size = New System.Drawing.Size(1, 51)
        Me.PictureBox7.TabIndex = 12
        Me.PictureBox7.TabStop = False
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.Transparent
        Me.Panel3.Controls.Add(Me.Panel4)
        Me.Panel3.Controls.Add(Me.pboxCornerRight)
        Me.Panel3.Controls.Add(Me.pboxCornerLeft)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(0, 0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(860, 24)
        Me.Panel3.TabIndex = 11
        '
        'Panel4
        '
        Me.Panel4.BackColor = System.Drawing.Color.FromArgb(CType(CType(23, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(78, Byte), Integer))
        Me.Panel4.Controls.Add(Me.Panel11)
        Me.Panel4.Controls.Add(Me.pboxWinIcon)
        Me.Panel4.Controls.Add(Me.lblWinTitle)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel4.Location = New System.Drawing.Point(8, 0)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(844, 24)
        Me.Panel4.TabIndex = 5
        '
        'Panel11
        '
        Me.Panel11.Controls.Add(Me.Panel12)
        Me.Panel11.Controls.Add(Me.lblAbout)
        Me.Panel11.Controls.Add(Me.lblSettings)
        Me.Panel11.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel11.Location = New System.Drawing.Point(619, 0)
        Me.Panel11.Name = "Panel11"
        Me.Panel11.Size = New System.Drawing.Size(225, 24)
        Me.Panel11.TabIndex = 6
        '
        'Panel12
        '
        Me.Panel12.BackColor = System.Drawing.Color.MidnightBlue
        Me.Panel12.Controls.Add(Me.Panel9)
        Me.Panel12.Controls.Add(Me.Panel13)
        Me.Panel12.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel12.Location = New System.Drawing.Point(133, 0)
        Me.Panel12.Name = "Panel12"
        Me.Panel12.Size = New System.Drawing.Size(92, 24)
        Me.Panel12.TabIndex = 0
        '
        'Panel9
        '
        Me.Panel9.BackColor = System.Drawing.Color.FromArgb(CType(CType(23, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(78, Byte), Integer))
        Me.Panel9.Controls.Add(Me.pboxMinMax)
        Me.Panel9.Controls.Add(Me.pboxMinimise)
        Me.Panel9.Controls.Add(Me.pboxClose)
        Me.Panel9.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel9.Location = New System.Drawing.Point(0, 0)
        Me.Panel9.Name = "Panel9"
        Me.Panel9.Size = New System.Drawing.Size(92, 21)
        Me.Panel9.TabIndex = 6
        '
        'pboxMinMax
        '
        Me.pboxMinMax.BackColor = System.Drawing.Color.FromArgb(CType(CType(23, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(78, Byte), Integer))
        Me.pboxMinMax.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pboxMinMax.Image = CType(resources.GetObject("pboxMinMax.Image"), System.Drawing.Image)
        Me.pboxMinMax.Location = New System.Drawing.Point(26, 0)
        Me.pboxMinMax.Name = "pboxMinMax"
        Me.pboxMinMax.Size = New System.Drawing.Size(26, 21)
        Me.pboxMinMax.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pboxMinMax.TabIndex = 2
        Me.pboxMinMax.TabStop = False
        '
        'pboxMinimise
        '
        Me.pboxMinimise.BackColor = System.Drawing.Color.FromArgb(CType(CType(23, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(78, Byte), Integer))
        Me.pboxMinimise.Dock = System.Windows.Forms.DockStyle.Left
        Me.pboxMinimise.Image = CType(resources.GetObject("pboxMinimise.Image"), System.Drawing.Image)
        Me.pboxMinimise.Location = New System.Drawing.Point(0, 0)
        Me.pboxMinimise.Name = "pboxMinimise"
        Me.pboxMinimise.Size = New System.Drawing.Size(26, 21)
        Me.pboxMinimise.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pboxMinimise.TabIndex = 1
        Me.pboxMinimise.TabStop = False
        '
        'pboxClose
        '
        Me.pboxClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(23, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(78, Byte), Integer))
        Me.pboxClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.pboxClose.Image = My.Resources.Resources.close
        Me.pboxClose.Location = New System.Drawing.Point(52, 0)
        Me.pboxClose.Name = "pboxClose"
        Me.pboxClose.Size = New System.Drawing.Size(40, 21)
        Me.pboxClose.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pboxClose.TabIndex = 0
        Me.pboxClose.TabStop = False
        '
        'Panel13
        '
        Me.Panel13.BackColor = System.Drawing.Color.FromArgb(CType(CType(23, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(78, Byte), Integer))
        Me.Panel13.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel13.Location = New System.Drawing.Point(0, 21)
        Me.Panel13.Name = "Panel13"
        Me.Panel13.Size = New System.Drawing.Size(92, 3)
        Me.Panel13.TabIndex = 0
        '
        'lblAbout
        '
        Me.lblAbout.AutoSize = True
        Me.lblAbout.BackColor = System.Drawing.Color.Transparent
        Me.lblAbout.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAbout.ForeColor = System.Drawing.Color.White
        Me.lblAbout.Location = New System.Drawing.Point(60, 4)
        Me.lblAbout.Name = "lblAbout"
        Me.lblAbout.Size = New System.Drawing.Size(40, 13)
        Me.lblAbout.TabIndex = 1
        Me.lblAbout.Text = "About"
        '
        'lblSettings
        '
        Me.lblSettings.AutoSize = True
        Me.lblSettings.BackColor = System.Drawing.Color.Transparent
        Me.lblSettings.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSettings.ForeColor = System.Drawing.Color.White
        Me.lblSettings.Location = New System.Drawing.Point(5, 4)
        Me.lblSettings.Name = "lblSettings"
        Me.lblSettings.Size = New System.Drawing.Size(49, 13)
        Me.lblSettings.TabIndex = 3
        Me.lblSettings.Text = "Settings"
        '
        'pboxWinIcon
        '
        Me.pboxWinIcon.Image = CType(resources.GetObject("pboxWinIcon.Image"), System.Drawing.Image)
        Me.pboxWinIcon.Location = New System.Drawing.Point(-3, 2)
        Me.pboxWinIcon.Name = "pboxWinIcon"
        Me.pboxWinIcon.Padding = New System.Windows.Forms.Padding(2)
        Me.pboxWinIcon.Size = New System.Drawing.Size(24, 24)
        Me.pboxWinIcon.TabIndex = 5
        Me.pboxWinIcon.TabStop = False
        '
        'lblWinTitle
        '
        Me.lblWinTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblWinTitle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblWinTitle.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWinTitle.ForeColor = System.Drawing.Color.White
        Me.lblWinTitle.Location = New System.Drawing.Point(0, 0)
        Me.lblWinTitle.Name = "lblWinTitle"
        Me.lblWinTitle.Padding = New System.Windows.Forms.Padding(20, 6, 0, 0)
        Me.lblWinTitle.Size = New System.Drawing.Size(844, 24)
        Me.lblWinTitle.TabIndex = 4
        Me.lblWinTitle.Text = "AlreRen - soldeRa"
        '
        'pboxCornerRight
        '
        Me.pboxCornerRight.BackColor = System.Drawing.Color.Transparent
        Me.pboxCornerRight.Dock = System.Windows.Forms.DockStyle.Right
        Me.pboxCornerRight.Image = My.Resources.Resources.top_right
        Me.pboxCornerRight.Location = New System.Drawing.Point(852, 0)
        Me.pboxCornerRight.Margin = New System.Windows.Forms.Padding(0)
        Me.pboxCornerRight.Name = "pboxCornerRight"
        Me.pboxCornerRight.Size = New System.Drawing.Size(8, 24)
        Me.pboxCornerRight.TabIndex = 9
        Me.pboxCornerRight.TabStop = False
        '
        'pboxCornerLeft
        '
        Me.pboxCornerLeft.BackColor = System.Drawing.Color.Transparent
        Me.pboxCornerLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.pboxCornerLeft.Image = My.Resources.Resources.top_left
        Me.pboxCornerLeft.Location = New System.Drawing.Point(0, 0)
        Me.pboxCornerLeft.Name = "pboxCornerLeft"
        Me.pboxCornerLeft.Size = New System.Drawing.Size(8, 24)
        Me.pboxCornerLeft.TabIndex = 10
        Me.pboxCornerLeft.TabStop = False
        '
        'FooterPanel
        '
        Me.FooterPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(107, Byte), Integer))
        Me.FooterPanel.Controls.Add(Me.Panel5)
        Me.FooterPanel.Controls.Add(Me.pboxFooterBottomBorder)
        Me.FooterPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FooterPanel.Location = New System.Drawing.Point(0, 490)
        Me.FooterPanel.Name = "FooterPanel"
        Me.FooterPanel.Size = New System.Drawing.Size(860, 70)
        Me.FooterPanel.TabIndex = 30
        '
        'Panel5
        '
        Me.Panel5.BackColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(107, Byte), Integer))
        Me.Panel5.Controls.Add(Me.StatusPanel)
        Me.Panel5.Controls.Add(Me.CopyrightPanel)
        Me.Panel5.Controls.Add(Me.pboxFooterLeftBorder)
        Me.Panel5.Controls.Add(Me.pbFooterRightBorder)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel5.Location = New System.Drawing.Point(0, 0)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(860, 69)
        Me.Panel5.TabIndex = 3
        '
        'StatusPanel
        '
        Me.StatusPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(107, Byte), Integer))
        Me.StatusPanel.Controls.Add(Me.LabelUrl)
        Me.StatusPanel.Controls.Add(Me.LabelVersion)
        Me.StatusPanel.Controls.Add(Me.LabelDBName)
        Me.StatusPanel.Controls.Add(Me.LabelAppTitle)
        Me.StatusPanel.Controls.Add(Me.lblBaseURL)
        Me.StatusPanel.Controls.Add(Me.lblDatabaseName)
        Me.StatusPanel.Controls.Add(Me.lblAppName)
        Me.StatusPanel.Controls.Add(Me.lblCurrentVersion)
        Me.StatusPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StatusPanel.Location = New System.Drawing.Point(1, 0)
        Me.StatusPanel.Name = "StatusPanel"
        Me.StatusPanel.Size = New System.Drawing.Size(858, 44)
        Me.StatusPanel.TabIndex = 8
        '
        'LabelUrl
        '
        Me.LabelUrl.AutoSize = True
        Me.LabelUrl.BackColor = System.Drawing.Color.Transparent
        Me.LabelUrl.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelUrl.ForeColor = System.Drawing.Color.White
        Me.LabelUrl.Location = New System.Drawing.Point(374, 8)
        Me.LabelUrl.Name = "LabelUrl"
        Me.LabelUrl.Size = New System.Drawing.Size(40, 13)
        Me.LabelUrl.TabIndex = 10
        Me.LabelUrl.Text = "URL: "
        Me.LabelUrl.Visible = False
        '
        'LabelVersion
        '
        Me.LabelVersion.AutoSize = True
        Me.LabelVersion.BackColor = System.Drawing.Color.Transparent
        Me.LabelVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelVersion.ForeColor = System.Drawing.Color.White
        Me.LabelVersion.Location = New System.Drawing.Point(357, 25)
        Me.LabelVersion.Name = "LabelVersion"
        Me.LabelVersion.Size = New System.Drawing.Size(57, 13)
        Me.LabelVersion.TabIndex = 9
        Me.LabelVersion.Text = "Version: "
        Me.LabelVersion.Visible = False
        '
        'LabelDBName
        '
        Me.LabelDBName.AutoSize = True
        Me.LabelDBName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelDBName.ForeColor = System.Drawing.Color.White
        Me.LabelDBName.Location = New System.Drawing.Point(8, 9)
        Me.LabelDBName.Name = "LabelDBName"
        Me.LabelDBName.Size = New System.Drawing.Size(69, 13)
        Me.LabelDBName.TabIndex = 8
        Me.LabelDBName.Text = "Database: "
        '
        'LabelAppTitle
        '
        Me.LabelAppTitle.AutoSize = True
        Me.LabelAppTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelAppTitle.ForeColor = System.Drawing.Color.White
        Me.LabelAppTitle.Location = New System.Drawing.Point(11, 25)
        Me.LabelAppTitle.Name = "LabelAppTitle"
        Me.LabelAppTitle.Size = New System.Drawing.Size(66, 13)
        Me.LabelAppTitle.TabIndex = 7
        Me.LabelAppTitle.Text = "App Title: "
        Me.LabelAppTitle.Visible = False
        '
        'lblBaseURL
        '
        Me.lblBaseURL.ActiveLinkColor = System.Drawing.Color.White
        Me.lblBaseURL.AutoSize = True
        Me.lblBaseURL.LinkColor = System.Drawing.Color.White
        Me.lblBaseURL.Location = New System.Drawing.Point(412, 8)
        Me.lblBaseURL.Name = "lblBaseURL"
        Me.lblBaseURL.Size = New System.Drawing.Size(59, 13)
        Me.lblBaseURL.TabIndex = 6
        Me.lblBaseURL.TabStop = True
        Me.lblBaseURL.Text = "LinkLabel1"
        Me.lblBaseURL.Visible = False
        Me.lblBaseURL.VisitedLinkColor = System.Drawing.Color.White
        '
        'lblDatabaseName
        '
        Me.lblDatabaseName.AutoSize = True
        Me.lblDatabaseName.BackColor = System.Drawing.Color.Transparent
        Me.lblDatabaseName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDatabaseName.ForeColor = System.Drawing.Color.White
        Me.lblDatabaseName.Location = New System.Drawing.Point(80, 9)
        Me.lblDatabaseName.Name = "lblDatabaseName"
        Me.lblDatabaseName.Size = New System.Drawing.Size(79, 13)
        Me.lblDatabaseName.TabIndex = 2
        Me.lblDatabaseName.Text = "Not Connected"
        '
        'lblAppName
        '
        Me.lblAppName.AutoSize = True
        Me.lblAppName.BackColor = System.Drawing.Color.Transparent
        Me.lblAppName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAppName.ForeColor = System.Drawing.Color.White
        Me.lblAppName.Location = New System.Drawing.Point(80, 25)
        Me.lblAppName.Name = "lblAppName"
        Me.lblAppName.Size = New System.Drawing.Size(35, 13)
        Me.lblAppName.TabIndex = 3
        Me.lblAppName.Text = "Name"
        Me.lblAppName.Visible = False
        '
        'lblCurrentVersion
        '
        Me.lblCurrentVersion.AutoSize = True
        Me.lblCurrentVersion.BackColor = System.Drawing.Color.Transparent
        Me.lblCurrentVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCurrentVersion.ForeColor = System.Drawing.Color.White
        Me.lblCurrentVersion.Location = New System.Drawing.Point(412, 25)
        Me.lblCurrentVersion.Name = "lblCurrentVersion"
        Me.lblCurrentVersion.Size = New System.Drawing.Size(42, 13)
        Me.lblCurrentVersion.TabIndex = 4
        Me.lblCurrentVersion.Text = "Version"
        Me.lblCurrentVersion.Visible = False
        '
        'CopyrightPanel
        '
        Me.CopyrightPanel.Controls.Add(Me.lblStatusBar)
        Me.CopyrightPanel.Controls.Add(Me.lblCopyright)
        Me.CopyrightPanel.Controls.Add(Me.pbCopyTop)
        Me.CopyrightPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.CopyrightPanel.Location = New System.Drawing.Point(1, 44)
        Me.CopyrightPanel.Name = "CopyrightPanel"
        Me.CopyrightPanel.Size = New System.Drawing.Size(858, 25)
        Me.CopyrightPanel.TabIndex = 7
        '
        'lblStatusBar
        '
        Me.lblStatusBar.BackColor = System.Drawing.Color.FromArgb(CType(CType(23, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(78, Byte), Integer))
        Me.lblStatusBar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblStatusBar.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.25!)
        Me.lblStatusBar.ForeColor = System.Drawing.Color.White
        Me.lblStatusBar.Location = New System.Drawing.Point(246, 1)
        Me.lblStatusBar.Name = "lblStatusBar"
        Me.lblStatusBar.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.lblStatusBar.Size = New System.Drawing.Size(612, 24)
        Me.lblStatusBar.TabIndex = 11
        Me.lblStatusBar.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblCopyright
        '
        Me.lblCopyright.BackColor = System.Drawing.Color.FromArgb(CType(CType(23, Byte), Integer), CType(CType(35, Byte), Integer), CType(CType(78, Byte), Integer))
        Me.lblCopyright.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblCopyright.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCopyright.ForeColor = System.Drawing.Color.White
        Me.lblCopyright.Location = New System.Drawing.Point(0, 1)
        Me.lblCopyright.Name = "lblCopyright"
        Me.lblCopyright.Padding = New System.Windows.Forms.Padding(8, 4, 0, 0)
        Me.lblCopyright.Size = New System.Drawing.Size(246, 24)
        Me.lblCopyright.TabIndex = 10
        Me.lblCopyright.Text = "Copyright"
        '
        'pbCopyTop
        '
        Me.pbCopyTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(17, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(107, Byte), Integer))
        Me.pbCopyTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pbCopyTop.Location = New System.Drawing.Point(0, 0)
        Me.pbCopyTop.Name = "pbCopyTop"
        Me.pbCopyTop.Size = New System.Drawing.Size(858, 1)
        Me.pbCopyTop.TabIndex = 9
        Me.pbCopyTop.TabStop = False
        '
        'pboxFooterLeftBorder
        '
        Me.pboxFooterLeftBorder.BackColor = System.Drawing.Color.MidnightBlue
        Me.pboxFooterLeftBorder.Dock = System.Windows.Forms.DockStyle.Left
        Me.pboxFooterLeftBorder.Location = New System.Drawing.Point(0, 0)
        Me.pboxFooterLeftBorder.Name = "pboxFooterLeftBorder"
        Me.pboxFooterLeftBorder.Size = New System.Drawing.Size(1, 69)
        Me.pboxFooterLeftBorder.TabIndex = 0
        Me.pboxFooterLeftBorder.TabStop = False
        '
        'pbFooterRightBorder
        '
        Me.pbFooterRightBorder.BackColor = System.Drawing.Color.MidnightBlue
        Me.pbFooterRightBorder.Dock = System.Windows.Forms.DockStyle.Right
        Me.pbFooterRightBorder.Location = New System.Drawing.Point(859, 0)
        Me.pbFooterRightBorder.Name = "pbFooterRightBorder"
        Me.pbFooterRightBorder.Size = New System.Drawing.Size(1, 69)
        Me.pbFooterRightBorder.TabIndex = 1
        Me.pbFooterRightBorder.TabStop = False
        '
        'pboxFooterBottomBorder
        '
        Me.pboxFooterBottomBorder.BackColor = System.Drawing.Color.MidnightBlue
        Me.pboxFooterBottomBorder.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pboxFooterBottomBorder.Location = New System.Drawing.Point(0, 69)
        Me.pboxFooterBottomBorder.Name = "pboxFooterBottomBorder"
        Me.pboxFooterBottomBorder.Size = New System.Drawing.Size(860, 1)
        Me.pboxFooterBottomBorder.TabIndex = 2
        Me.pboxFooterBottomBorder.TabStop = False
        '
        'ConnectPanel
        '
        Me.ConnectPanel.BackColor = System.Drawing.Color.White
        Me.ConnectPanel.Controls.Add(Me.CustomConnection1)
        Me.ConnectPanel.Location = New System.Drawing.Point(16, 6)
        Me.ConnectPanel.Name = "ConnectPanel"
        Me.ConnectPanel.Size = New System.Drawing.Size(354, 136)
        Me.ConnectPanel.TabIndex = 31
        '
        'UpdatePanel
        '
        Me.UpdatePanel.BackColor = System.Drawing.Color.White
        Me.UpdatePanel.Controls.Add(Me.Panel6)
        Me.UpdatePanel.Controls.Add(Me.Panel1)
        Me.UpdatePanel.Location = New System.Drawing.Point(29, 9)
        Me.UpdatePanel.Name = "UpdatePanel"
        Me.UpdatePanel.Size = New System.Drawing.Size(678, 327)
        Me.UpdatePanel.TabIndex = 32
        Me.UpdatePanel.Visible = False
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.txtStatus)
        Me.Panel6.Controls.Add(Me.gvUpdateList)
        Me.Panel6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel6.Location = New System.Drawing.Point(0, 65)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(678, 262)
        Me.Panel6.TabIndex = 29
        '
        'txtStatus
        '
        Me.txtStatus.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.txtStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtStatus.Location = New System.Drawing.Point(0, 0)
        Me.txtStatus.Margin = New System.Windows.Forms.Padding(2)
        Me.txtStatus.Multiline = True
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.ReadOnly = True
        Me.txtStatus.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtStatus.Size = New System.Drawing.Size(678, 262)
        Me.txtStatus.TabIndex = 27
        '
        'gvUpdateList
        '
        Me.gvUpdateList.AllowUserToAddRows = False
        Me.gvUpdateList.AllowUserToDeleteRows = False
        Me.gvUpdateList.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.gvUpdateList.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.gvUpdateList.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.gvUpdateList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.gvUpdateList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.chkUpdate, Me.chkDone})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.gvUpdateList.DefaultCellStyle = DataGridViewCellStyle2
        Me.gvUpdateList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gvUpdateList.GridColor = System.Drawing.Color.LightGray
        Me.gvUpdateList.Location = New System.Drawing.Point(0, 0)
        Me.gvUpdateList.Margin = New System.Windows.Forms.Padding(2)
        Me.gvUpdateList.Name = "gvUpdateList"
        Me.gvUpdateList.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.gvUpdateList.RowTemplate.DefaultCellStyle.Padding = New System.Windows.Forms.Padding(2)
        Me.gvUpdateList.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.White
        Me.gvUpdateList.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.SystemColors.ControlText
        Me.gvUpdateList.RowTemplate.Height = 50
        Me.gvUpdateList.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.gvUpdateList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.gvUpdateList.ShowEditingIcon = False
        Me.gvUpdateList.Size = New System.Drawing.Size(678, 262)
        Me.gvUpdateList.TabIndex = 28
        '
        'chkUpdate
        '
        Me.chkUpdate.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.TopCenter
        DataGridViewCellStyle3.NullValue = False
        DataGridViewCellStyle3.Padding = New System.Windows.Forms.Padding(3)
        Me.chkUpdate.DefaultCellStyle = DataGridViewCellStyle3
        Me.chkUpdate.FillWeight = 27.2287!
        Me.chkUpdate.HeaderText = ""
        Me.chkUpdate.Name = "chkUpdate"
        Me.chkUpdate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.chkUpdate.Width = 30
        '
        'chkDone
        '
        Me.chkDone.FalseValue = "False"
        Me.chkDone.HeaderText = "Done"
        Me.chkDone.Name = "chkDone"
        Me.chkDone.ReadOnly = True
        Me.chkDone.Visible = False
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.btnFolderBrowser)
        Me.Panel1.Controls.Add(Me.txtApplicationDirectory)
        Me.Panel1.Controls.Add(Me.btnCheckUpdate)
        Me.Panel1.Controls.Add(Me.Label6)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(2)
        Me.Panel1.Size = New System.Drawing.Size(678, 65)
        Me.Panel1.TabIndex = 26
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(5, 38)
        Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(340, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "Default application directory is (C:\Program Files\AlreRen\ixvadorSRS)"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(5, 13)
        Me.Label2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(104, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Application Directory"
        '
        'btnFolderBrowser
        '
        Me.btnFolderBrowser.Location = New System.Drawing.Point(540, 9)
        Me.btnFolderBrowser.Margin = New System.Windows.Forms.Padding(2)
        Me.btnFolderBrowser.Name = "btnFolderBrowser"
        Me.btnFolderBrowser.Size = New System.Drawing.Size(111, 22)
        Me.btnFolderBrowser.TabIndex = 21
        Me.btnFolderBrowser.Text = "Browse..."
        Me.btnFolderBrowser.UseVisualStyleBackColor = True
        '
        'txtApplicationDirectory
        '
        Me.txtApplicationDirectory.Location = New System.Drawing.Point(118, 10)
        Me.txtApplicationDirectory.Margin = New System.Windows.Forms.Padding(2)
        Me.txtApplicationDirectory.Name = "txtApplicationDirectory"
        Me.txtApplicationDirectory.Size = New System.Drawing.Size(418, 20)
        Me.txtApplicationDirectory.TabIndex = 3
        Me.txtApplicationDirectory.Text = "C:\Program Files (x86)\AlreRen\ixvadorSRS"
        '
        'btnCheckUpdate
        '
        Me.btnCheckUpdate.Location = New System.Drawing.Point(540, 33)
        Me.btnCheckUpdate.Margin = New System.Windows.Forms.Padding(2)
        Me.btnCheckUpdate.Name = "btnCheckUpdate"
        Me.btnCheckUpdate.Size = New System.Drawing.Size(111, 22)
        Me.btnCheckUpdate.TabIndex = 9
        Me.btnCheckUpdate.Text = "Check for Updates"
        Me.btnCheckUpdate.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 58)
        Me.Label6.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(0, 13)
        Me.Label6.TabIndex = 13
        '
        'NavPanel
        '
        Me.NavPanel.BackColor = System.Drawing.Color.White
        Me.NavPanel.Controls.Add(Me.Panel14)
        Me.NavPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.NavPanel.Location = New System.Drawing.Point(6, 6)
        Me.NavPanel.Name = "NavPanel"
        Me.NavPanel.Size = New System.Drawing.Size(846, 403)
        Me.NavPanel.TabIndex = 33
        Me.NavPanel.Visible = False
        '
        'Panel14
        '
        Me.Panel14.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Panel14.Controls.Add(Me.btnGotoConnect)
        Me.Panel14.Controls.Add(Me.btnGotoSupport)
        Me.Panel14.Controls.Add(Me.btnGotoInternet)
        Me.Panel14.Controls.Add(Me.btnGotoUpdate)
        Me.Panel14.Location = New System.Drawing.Point(164, 75)
        Me.Panel14.Name = "Panel14"
        Me.Panel14.Size = New System.Drawing.Size(519, 250)
        Me.Panel14.TabIndex = 4
        '
        'btnGotoConnect
        '
        Me.btnGotoConnect.Font = New System.Drawing.Font("Segoe UI", 9.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGotoConnect.Image = CType(resources.GetObject("btnGotoConnect.Image"), System.Drawing.Image)
        Me.btnGotoConnect.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnGotoConnect.Location = New System.Drawing.Point(11, 7)
        Me.btnGotoConnect.Name = "btnGotoConnect"
        Me.btnGotoConnect.Size = New System.Drawing.Size(235, 105)
        Me.btnGotoConnect.TabIndex = 0
        Me.btnGotoConnect.Text = "Database" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Connection"
        Me.btnGotoConnect.UseVisualStyleBackColor = True
        '
        'btnGotoSupport
        '
        Me.btnGotoSupport.Font = New System.Drawing.Font("Segoe UI", 9.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGotoSupport.Image = CType(resources.GetObject("btnGotoSupport.Image"), System.Drawing.Image)
        Me.btnGotoSupport.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnGotoSupport.Location = New System.Drawing.Point(269, 139)
        Me.btnGotoSupport.Name = "btnGotoSupport"
        Me.btnGotoSupport.Size = New System.Drawing.Size(241, 100)
        Me.btnGotoSupport.TabIndex = 2
        Me.btnGotoSupport.Text = "Contact Technical" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Support"
        Me.btnGotoSupport.UseVisualStyleBackColor = True
        '
        'btnGotoInternet
        '
        Me.btnGotoInternet.Font = New System.Drawing.Font("Segoe UI", 9.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGotoInternet.Image = CType(resources.GetObject("btnGotoInternet.Image"), System.Drawing.Image)
        Me.btnGotoInternet.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnGotoInternet.Location = New System.Drawing.Point(11, 139)
        Me.btnGotoInternet.Name = "btnGotoInternet"
        Me.btnGotoInternet.Size = New System.Drawing.Size(235, 100)
        Me.btnGotoInternet.TabIndex = 3
        Me.btnGotoInternet.Text = "Check Internet " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Connectivitiy"
        Me.btnGotoInternet.UseVisualStyleBackColor = True
        '
        'btnGotoUpdate
        '
        Me.btnGotoUpdate.Font = New System.Drawing.Font("Segoe UI", 9.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGotoUpdate.Image = CType(resources.GetObject("btnGotoUpdate.Image"), System.Drawing.Image)
        Me.btnGotoUpdate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnGotoUpdate.Location = New System.Drawing.Point(269, 7)
        Me.btnGotoUpdate.Name = "btnGotoUpdate"
        Me.btnGotoUpdate.Padding = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.btnGotoUpdate.Size = New System.Drawing.Size(241, 105)
        Me.btnGotoUpdate.TabIndex = 1
        Me.btnGotoUpdate.Text = "Updates and " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Upgrades"
        Me.btnGotoUpdate.UseVisualStyleBackColor = True
        '
        'ConnectivityPanel
        '
        Me.ConnectivityPanel.BackColor = System.Drawing.Color.White
        Me.ConnectivityPanel.Controls.Add(Me.lblVDServerMsg)
        Me.ConnectivityPanel.Controls.Add(Me.lblInternetStatusMsg)
        Me.ConnectivityPanel.Controls.Add(Me.pboxVDServer)
        Me.ConnectivityPanel.Controls.Add(Me.pboxInternetStatus)
        Me.ConnectivityPanel.Controls.Add(Me.lblCheckInternet)
        Me.ConnectivityPanel.Controls.Add(Me.btnCheckConnection)
        Me.ConnectivityPanel.Controls.Add(Me.lblCheckServer)
        Me.ConnectivityPanel.Location = New System.Drawing.Point(6, 219)
        Me.ConnectivityPanel.Name = "ConnectivityPanel"
        Me.ConnectivityPanel.Size = New System.Drawing.Size(400, 119)
        Me.ConnectivityPanel.TabIndex = 34
        Me.ConnectivityPanel.Visible = False
        '
        'lblVDServerMsg
        '
        Me.lblVDServerMsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblVDServerMsg.ForeColor = System.Drawing.Color.Red
        Me.lblVDServerMsg.Location = New System.Drawing.Point(59, 223)
        Me.lblVDServerMsg.Name = "lblVDServerMsg"
        Me.lblVDServerMsg.Size = New System.Drawing.Size(501, 61)
        Me.lblVDServerMsg.TabIndex = 6
        '
        'lblInternetStatusMsg
        '
        Me.lblInternetStatusMsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblInternetStatusMsg.ForeColor = System.Drawing.Color.Red
        Me.lblInternetStatusMsg.Location = New System.Drawing.Point(59, 105)
        Me.lblInternetStatusMsg.Name = "lblInternetStatusMsg"
        Me.lblInternetStatusMsg.Size = New System.Drawing.Size(501, 61)
        Me.lblInternetStatusMsg.TabIndex = 5
        '
        'pboxVDServer
        '
        Me.pboxVDServer.ErrorImage = Nothing
        Me.pboxVDServer.Location = New System.Drawing.Point(528, 186)
        Me.pboxVDServer.Name = "pboxVDServer"
        Me.pboxVDServer.Size = New System.Drawing.Size(32, 32)
        Me.pboxVDServer.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pboxVDServer.TabIndex = 4
        Me.pboxVDServer.TabStop = False
        '
        'pboxInternetStatus
        '
        Me.pboxInternetStatus.ErrorImage = Nothing
        Me.pboxInternetStatus.Location = New System.Drawing.Point(528, 64)
        Me.pboxInternetStatus.Name = "pboxInternetStatus"
        Me.pboxInternetStatus.Size = New System.Drawing.Size(32, 32)
        Me.pboxInternetStatus.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.pboxInternetStatus.TabIndex = 3
        Me.pboxInternetStatus.TabStop = False
        '
        'lblCheckInternet
        '
        Me.lblCheckInternet.AutoSize = True
        Me.lblCheckInternet.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCheckInternet.Location = New System.Drawing.Point(58, 82)
        Me.lblCheckInternet.Name = "lblCheckInternet"
        Me.lblCheckInternet.Size = New System.Drawing.Size(102, 18)
        Me.lblCheckInternet.TabIndex = 2
        Me.lblCheckInternet.Text = "Internet Status"
        '
        'btnCheckConnection
        '
        Me.btnCheckConnection.Location = New System.Drawing.Point(58, 26)
        Me.btnCheckConnection.Name = "btnCheckConnection"
        Me.btnCheckConnection.Size = New System.Drawing.Size(115, 23)
        Me.btnCheckConnection.TabIndex = 1
        Me.btnCheckConnection.Text = "Check Connectivitiy"
        Me.btnCheckConnection.UseVisualStyleBackColor = True
        '
        'lblCheckServer
        '
        Me.lblCheckServer.AutoSize = True
        Me.lblCheckServer.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCheckServer.Location = New System.Drawing.Point(58, 200)
        Me.lblCheckServer.Name = "lblCheckServer"
        Me.lblCheckServer.Size = New System.Drawing.Size(174, 18)
        Me.lblCheckServer.TabIndex = 0
        Me.lblCheckServer.Text = "Check AlreRen Servers"
        '
        'SupportPanel
        '
        Me.SupportPanel.BackColor = System.Drawing.Color.White
        Me.SupportPanel.Controls.Add(Me.SupportURL)
        Me.SupportPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SupportPanel.Location = New System.Drawing.Point(6, 6)
        Me.SupportPanel.Name = "SupportPanel"
        Me.SupportPanel.Size = New System.Drawing.Size(846, 403)
        Me.SupportPanel.TabIndex = 35
        Me.SupportPanel.Visible = False
        '
        'SupportURL
        '
        Me.SupportURL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SupportURL.Location = New System.Drawing.Point(0, 0)
        Me.SupportURL.MinimumSize = New System.Drawing.Size(20, 20)
        Me.SupportURL.Name = "SupportURL"
        Me.SupportURL.Size = New System.Drawing.Size(846, 403)
        Me.SupportURL.TabIndex = 0
        Me.SupportURL.Url = New System.Uri("", System.UriKind.Relative)
        '
        'SettingsPanel
        '
        Me.SettingsPanel.BackColor = System.Drawing.Color.White
        Me.SettingsPanel.Controls.Add(Me.txtLogText)
        Me.SettingsPanel.Controls.Add(Me.FileProgressPanel)
        Me.SettingsPanel.Location = New System.Drawing.Point(101, 50)
        Me.SettingsPanel.Name = "SettingsPanel"
        Me.SettingsPanel.Size = New System.Drawing.Size(545, 327)
        Me.SettingsPanel.TabIndex = 35
        Me.SettingsPanel.Visible = False
        '
        'txtLogText
        '
        Me.txtLogText.BackColor = System.Drawing.Color.White
        Me.txtLogText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtLogText.Location = New System.Drawing.Point(0, 60)
        Me.txtLogText.Multiline = True
        Me.txtLogText.Name = "txtLogText"
        Me.txtLogText.ReadOnly = True
        Me.txtLogText.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLogText.Size = New System.Drawing.Size(545, 267)
        Me.txtLogText.TabIndex = 1
        Me.txtLogText.Visible = False
        '
        'FileProgressPanel
        '
        Me.FileProgressPanel.Controls.Add(Me.Label3)
        Me.FileProgressPanel.Controls.Add(Me.ProgressBar1)
        Me.FileProgressPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.FileProgressPanel.Location = New System.Drawing.Point(0, 0)
        Me.FileProgressPanel.Name = "FileProgressPanel"
        Me.FileProgressPanel.Padding = New System.Windows.Forms.Padding(8)
        Me.FileProgressPanel.Size = New System.Drawing.Size(545, 60)
        Me.FileProgressPanel.TabIndex = 0
        Me.FileProgressPanel.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(8, 38)
        Me.Label3.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(126, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Reading File... Please wait"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Dock = System.Windows.Forms.DockStyle.Top
        Me.ProgressBar1.Location = New System.Drawing.Point(8, 8)
        Me.ProgressBar1.MarqueeAnimationSpeed = 50
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(529, 23)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ProgressBar1.TabIndex = 1
        Me.ProgressBar1.Value = 10
        '
        'Panel8
        '
        Me.Panel8.BackColor = System.Drawing.Color.White
        Me.Panel8.Controls.Add(Me.NavPanel)
        Me.Panel8.Controls.Add(Me.SupportPanel)
        Me.Panel8.Controls.Add(Me.ConnectPanel)
        Me.Panel8.Controls.Add(Me.ConnectivityPanel)
        Me.Panel8.Controls.Add(Me.AboutPanel)
        Me.Panel8.Controls.Add(Me.UpdatePanel)
        Me.Panel8.Controls.Add(Me.SettingsPanel)
        Me.Panel8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel8.Location = New System.Drawing.Point(1, 75)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Padding = New System.Windows.Forms.Padding(6)
        Me.Panel8.Size = New System.Drawing.Size(858, 415)
        Me.Panel8.TabIndex = 38
        '
        'AboutPanel
        '
        Me.AboutPanel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.AboutPanel.Controls.Add(Me.PictureBox12)
        Me.AboutPanel.Controls.Add(Me.PictureBox1)
        Me.AboutPanel.Controls.Add(Me.Panel10)
        Me.AboutPanel.Controls.Add(Me.lblDev)
        Me.AboutPanel.Controls.Add(Me.PictureBox11)
        Me.AboutPanel.Controls.Add(Me.lblVersion)
        Me.AboutPanel.Controls.Add(Me.lblTitle)
        Me.AboutPanel.Controls.Add(Me.txtInfo)
        Me.AboutPanel.Location = New System.Drawing.Point(174, 50)
        Me.AboutPanel.MaximumSize = New System.Drawing.Size(522, 330)
        Me.AboutPanel.MinimumSize = New System.Drawing.Size(522, 330)
        Me.AboutPanel.Name = "AboutPanel"
        Me.AboutPanel.Size = New System.Drawing.Size(522, 330)
        Me.AboutPanel.TabIndex = 36
        Me.AboutPanel.Visible = False
        '
        'PictureBox12
        '
        Me.PictureBox12.BackColor = System.Drawing.Color.FromArgb(CType(CType(19, Byte), Integer), CType(CType(43, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.PictureBox12.Dock = System.Windows.Forms.DockStyle.Top
        Me.PictureBox12.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox12.Name = "PictureBox12"
        Me.PictureBox12.Size = New System.Drawing.Size(521, 1)
        Me.PictureBox12.TabIndex = 19
        Me.PictureBox12.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(19, Byte), Integer), CType(CType(43, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Right
        Me.PictureBox1.Location = New System.Drawing.Point(521, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(1, 304)
        Me.PictureBox1.TabIndex = 18
        Me.PictureBox1.TabStop = False
        '
        'Panel10
        '
        Me.Panel10.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(115, Byte), Integer))
        Me.Panel10.Controls.Add(Me.lblFooter)
        Me.Panel10.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel10.Location = New System.Drawing.Point(0, 304)
        Me.Panel10.Name = "Panel10"
        Me.Panel10.Size = New System.Drawing.Size(522, 26)
        Me.Panel10.TabIndex = 16
        '
        'lblFooter
        '
        Me.lblFooter.BackColor = System.Drawing.Color.FromArgb(CType(CType(19, Byte), Integer), CType(CType(43, Byte), Integer), CType(CType(79, Byte), Integer))
        Me.lblFooter.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.7!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFooter.ForeColor = System.Drawing.SystemColors.Window
        Me.lblFooter.Location = New System.Drawing.Point(0, 0)
        Me.lblFooter.Name = "lblFooter"
        Me.lblFooter.Padding = New System.Windows.Forms.Padding(5, 7, 0, 0)
        Me.lblFooter.Size = New System.Drawing.Size(522, 26)
        Me.lblFooter.TabIndex = 3
        '
        'lblDev
        '
        Me.lblDev.AutoSize = True
        Me.lblDev.Location = New System.Drawing.Point(162, 89)
        Me.lblDev.Name = "lblDev"
        Me.lblDev.Size = New System.Drawing.Size(205, 13)
        Me.lblDev.TabIndex = 15
        Me.lblDev.Text = "This product was developed by AlreRen"
        '
        'PictureBox11
        '
        Me.PictureBox11.Image = CType(resources.GetObject("PictureBox11.Image"), System.Drawing.Image)
        Me.PictureBox11.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox11.Name = "PictureBox11"
        Me.PictureBox11.Size = New System.Drawing.Size(131, 304)
        Me.PictureBox11.TabIndex = 12
        Me.PictureBox11.TabStop = False
        '
        'lblVersion
        '
        Me.lblVersion.Location = New System.Drawing.Point(163, 56)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(264, 16)
        Me.lblVersion.TabIndex = 14
        Me.lblVersion.Text = "version"
        '
        'lblTitle
        '
        Me.lblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(115, Byte), Integer))
        Me.lblTitle.Location = New System.Drawing.Point(161, 26)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(264, 21)
        Me.lblTitle.TabIndex = 13
        Me.lblTitle.Text = "Product Name"
        '
        'txtInfo
        '
        Me.txtInfo.BackColor = System.Drawing.SystemColors.Window
        Me.txtInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtInfo.Location = New System.Drawing.Point(165, 117)
        Me.txtInfo.Multiline = True
        Me.txtInfo.Name = "txtInfo"
        Me.txtInfo.ReadOnly = True
        Me.txtInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtInfo.Size = New System.Drawing.Size(325, 128)
        Me.txtInfo.TabIndex = 17
        Me.txtInfo.Text = resources.GetString("txtInfo.Text")
        '
        'PictureBox10
        '
        Me.PictureBox10.BackColor = System.Drawing.Color.MidnightBlue
        Me.PictureBox10.Dock = System.Windows.Forms.DockStyle.Right
        Me.PictureBox10.Location = New System.Drawing.Point(859, 75)
        Me.PictureBox10.Name = "PictureBox10"
        Me.PictureBox10.Size = New System.Drawing.Size(1, 415)
        Me.PictureBox10.TabIndex = 37
        Me.PictureBox10.TabStop = False
        '
        'PictureBox9
        '
        Me.PictureBox9.BackColor = System.Drawing.Color.MidnightBlue
        Me.PictureBox9.Dock = System.Windows.Forms.DockStyle.Left
        Me.PictureBox9.Location = New System.Drawing.Point(0, 75)
        Me.PictureBox9.Name = "PictureBox9"
        Me.PictureBox9.Size = New System.Drawing.Size(1, 415)
        Me.PictureBox9.TabIndex = 36
        Me.PictureBox9.TabStop = False
        '
        'CustomConnection1
        '
        Me.CustomConnection1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CustomConnection1.Location = New System.Drawing.Point(0, 0)
        Me.CustomConnection1.Margin = New System.Windows.Forms.Padding(2)
        Me.CustomConnection1.Name = "CustomConnection1"
        Me.CustomConnection1.Size = New System.Drawing.Size(354, 136)
        Me.CustomConnection1.TabIndex = 0
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.Navy
        Me.ClientSize = New System.Drawing.Size(860, 560)
        Me.Controls.Add(Me.Panel8)
        Me.Controls.Add(Me.PictureBox10)
        Me.Controls.Add(Me.PictureBox9)
        Me.Controls.Add(Me.FooterPanel)
        Me.Controls.Add(Me.Panel2)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(860, 560)
        Me.Name = "frmMain"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TransparencyKey = System.Drawing.Color.Navy
        Me.Panel2.ResumeLayout(False)
        Me.Panel7.ResumeLayout(False)
        Me.Panel7.PerformLayout()
        Me.CustomButtonPanel.ResumeLayout(False)
        Me.CustomButtonPanel.PerformLayout()
        CType(Me.btnGoBack, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox8, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel3.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.Panel11.ResumeLayout(False)
        Me.Panel11.PerformLayout()
        Me.Panel12.ResumeLayout(False)
        Me.Panel9.ResumeLayout(False)
        CType(Me.pboxMinMax, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pboxMinimise, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pboxClose, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pboxWinIcon, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pboxCornerRight, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pboxCornerLeft, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FooterPanel.ResumeLayout(False)
        Me.Panel5.ResumeLayout(False)
        Me.StatusPanel.ResumeLayout(False)
        Me.StatusPanel.PerformLayout()
        Me.CopyrightPanel.ResumeLayout(False)
        CType(Me.pbCopyTop, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pboxFooterLeftBorder, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbFooterRightBorder, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pboxFooterBottomBorder, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ConnectPanel.ResumeLayout(False)
        Me.UpdatePanel.ResumeLayout(False)
        Me.Panel6.ResumeLayout(False)
        Me.Panel6.PerformLayout()
        CType(Me.gvUpdateList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.NavPanel.ResumeLayout(False)
        Me.Panel14.ResumeLayout(False)
        Me.ConnectivityPanel.ResumeLayout(False)
        Me.ConnectivityPanel.PerformLayout()
        CType(Me.pboxVDServer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pboxInternetStatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SupportPanel.ResumeLayout(False)
        Me.SettingsPanel.ResumeLayout(False)
        Me.SettingsPanel.PerformLayout()
        Me.FileProgressPanel.ResumeLayout(False)
        Me.FileProgressPanel.PerformLayout()
        Me.Panel8.ResumeLayout(False)
        Me.AboutPanel.ResumeLayout(False)
        Me.AboutPanel.PerformLayout()
        CType(Me.PictureBox12, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel10.ResumeLayout(False)
        CType(Me.PictureBox11, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox10, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox9, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
