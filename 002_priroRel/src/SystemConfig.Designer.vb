<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SystemConfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SystemConfig))
        Me.PanelHeader = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PanelConfig = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.cboxRestartFailedService = New System.Windows.Forms.ComboBox()
        Me.cboxLogMemory = New System.Windows.Forms.ComboBox()
        Me.txtMailFrom = New System.Windows.Forms.TextBox()
        Me.txtDalvaRia = New System.Windows.Forms.TextBox()
        Me.txtObnoTia = New System.Windows.Forms.TextBox()
        Me.txtCaldaLor = New System.Windows.Forms.TextBox()
        Me.txtIxvadorCRMMailIn = New System.Windows.Forms.TextBox()
        Me.txtIxvadorCRMMailOut = New System.Windows.Forms.TextBox()
        Me.numErrorThreshold = New System.Windows.Forms.NumericUpDown()
        Me.numErrorThresholdReset = New System.Windows.Forms.NumericUpDown()
        Me.numServiceThreshold = New System.Windows.Forms.NumericUpDown()
        Me.numRefreshRate = New System.Windows.Forms.NumericUpDown()
        Me.txtSQLConnectionString = New System.Windows.Forms.TextBox()
        Me.lnkConnect = New System.Windows.Forms.LinkLabel()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.PanelFooter = New System.Windows.Forms.Panel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.txtServiceMonitor = New System.Windows.Forms.TextBox()
        Me.PanelHeader.SuspendLayout()
        Me.PanelConfig.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.numErrorThreshold, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numErrorThresholdReset, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numServiceThreshold, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numRefreshRate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelFooter.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelHeader
        '
        Me.PanelHeader.BackColor = System.Drawing.Color.White
        Me.PanelHeader.Controls.Add(Me.Label2)
        Me.PanelHeader.Controls.Add(Me.Label1)
        Me.PanelHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelHeader.Location = New System.Drawing.Point(0, 0)
        Me.PanelHeader.Name = "PanelHeader"
        Me.PanelHeader.Size = New System.Drawing.Size(454, 32)
        Me.PanelHeader.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(0, 30)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(453, 1)
        Me.Label2.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(13, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(53, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Settings"
        '
        'PanelConfig
        '
        Me.PanelConfig.BackColor = System.Drawing.Color.White
        Me.PanelConfig.Controls.Add(Me.TableLayoutPanel1)
        Me.PanelConfig.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelConfig.Location = New System.Drawing.Point(0, 32)
        Me.PanelConfig.Name = "PanelConfig"
        Me.PanelConfig.Padding = New System.Windows.Forms.Padding(8)
        Me.PanelConfig.Size = New System.Drawing.Size(454, 454)
        Me.PanelConfig.TabIndex = 2
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 69.02985!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30.97015!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 136.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Label3, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label4, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Label5, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Label6, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.Label7, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.Label8, 0, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.Label9, 0, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.Label10, 0, 8)
        Me.TableLayoutPanel1.Controls.Add(Me.Label11, 0, 9)
        Me.TableLayoutPanel1.Controls.Add(Me.Label12, 0, 10)
        Me.TableLayoutPanel1.Controls.Add(Me.Label13, 0, 11)
        Me.TableLayoutPanel1.Controls.Add(Me.Label14, 0, 12)
        Me.TableLayoutPanel1.Controls.Add(Me.Label15, 0, 13)
        Me.TableLayoutPanel1.Controls.Add(Me.cboxRestartFailedService, 1, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.cboxLogMemory, 1, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.txtMailFrom, 1, 8)
        Me.TableLayoutPanel1.Controls.Add(Me.txtDalvaRia, 1, 9)
        Me.TableLayoutPanel1.Controls.Add(Me.txtObnoTia, 1, 10)
        Me.TableLayoutPanel1.Controls.Add(Me.txtCaldaLor, 1, 11)
        Me.TableLayoutPanel1.Controls.Add(Me.txtIxvadorCRMMailIn, 1, 12)
        Me.TableLayoutPanel1.Controls.Add(Me.txtIxvadorCRMMailOut, 1, 13)
        Me.TableLayoutPanel1.Controls.Add(Me.numErrorThreshold, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.numErrorThresholdReset, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.numServiceThreshold, 1, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.numRefreshRate, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.txtSQLConnectionString, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lnkConnect, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label17, 2, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.Label16, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.txtServiceMonitor, 1, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(8, 8)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 15
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(438, 438)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label3.Location = New System.Drawing.Point(3, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(180, 30)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Database Connection String"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label4.Location = New System.Drawing.Point(3, 60)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(180, 30)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Refresh Rate"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label5.Location = New System.Drawing.Point(3, 90)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(180, 30)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Maximum Restart Tries"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label6.Location = New System.Drawing.Point(3, 120)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(180, 30)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Error Threshold Reset"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label7.Location = New System.Drawing.Point(3, 150)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(180, 30)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Service Timeout"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label8.Location = New System.Drawing.Point(3, 180)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(180, 30)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = "Restart Failed Service"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label9.Location = New System.Drawing.Point(3, 210)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(180, 30)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Log Memory Usage"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label10.Location = New System.Drawing.Point(3, 240)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(180, 30)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Email From Address"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label11.Location = New System.Drawing.Point(3, 270)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(180, 30)
        Me.Label11.TabIndex = 0
        Me.Label11.Text = "ixvadorSRS MailIn Service Name"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label12.Location = New System.Drawing.Point(3, 300)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(180, 30)
        Me.Label12.TabIndex = 0
        Me.Label12.Text = "ixvadorSRS MailOut Service Name"
        Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label13.Location = New System.Drawing.Point(3, 330)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(180, 30)
        Me.Label13.TabIndex = 0
        Me.Label13.Text = "ixvadorSRS Scheduler Service Name"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label14.Location = New System.Drawing.Point(3, 360)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(180, 30)
        Me.Label14.TabIndex = 0
        Me.Label14.Text = "ixvadorCRM MailIn Service Name"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label15.Location = New System.Drawing.Point(3, 390)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(180, 30)
        Me.Label15.TabIndex = 0
        Me.Label15.Text = "ixvadorCRM MailOut Service Name"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label16.Location = New System.Drawing.Point(3, 30)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(180, 30)
        Me.Label16.TabIndex = 0
        Me.Label16.Text = "ixvadorSRS Service Monitor"
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label16.Visible = False
        '
        'cboxRestartFailedService
        '
        Me.cboxRestartFailedService.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cboxRestartFailedService.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboxRestartFailedService.FormattingEnabled = True
        Me.cboxRestartFailedService.Items.AddRange(New Object() {"True", "False"})
        Me.cboxRestartFailedService.Location = New System.Drawing.Point(189, 183)
        Me.cboxRestartFailedService.Name = "cboxRestartFailedService"
        Me.cboxRestartFailedService.Size = New System.Drawing.Size(77, 21)
        Me.cboxRestartFailedService.TabIndex = 2
        '
        'cboxLogMemory
        '
        Me.cboxLogMemory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cboxLogMemory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboxLogMemory.FormattingEnabled = True
        Me.cboxLogMemory.Items.AddRange(New Object() {"True", "False"})
        Me.cboxLogMemory.Location = New System.Drawing.Point(189, 213)
        Me.cboxLogMemory.Name = "cboxLogMemory"
        Me.cboxLogMemory.Size = New System.Drawing.Size(77, 21)
        Me.cboxLogMemory.TabIndex = 2
        '
        'txtMailFrom
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.txtMailFrom, 3)
        Me.txtMailFrom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMailFrom.Location = New System.Drawing.Point(189, 243)
        Me.txtMailFrom.Name = "txtMailFrom"
        Me.txtMailFrom.Size = New System.Drawing.Size(246, 20)
        Me.txtMailFrom.TabIndex = 1
        Me.txtMailFrom.Text = "yourname@yourdomain.com"
        '
        'txtDalvaRia
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.txtDalvaRia, 3)
        Me.txtDalvaRia.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtDalvaRia.Location = New System.Drawing.Point(189, 273)
        Me.txtDalvaRia.Name = "txtDalvaRia"
        Me.txtDalvaRia.Size = New System.Drawing.Size(246, 20)
        Me.txtDalvaRia.TabIndex = 1
        Me.txtDalvaRia.Text = "dalvaRia"
        '
        'txtObnoTia
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.txtObnoTia, 3)
        Me.txtObnoTia.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtObnoTia.Location = New System.Drawing.Point(189, 303)
        Me.txtObnoTia.Name = "txtObnoTia"
        Me.txtObnoTia.Size = New System.Drawing.Size(246, 20)
        Me.txtObnoTia.TabIndex = 1
        Me.txtObnoTia.Text = "obnoTia"
        '
        'txtCaldaLor
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.txtCaldaLor, 3)
        Me.txtCaldaLor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtCaldaLor.Location = New System.Drawing.Point(189, 333)
        Me.txtCaldaLor.Name = "txtCaldaLor"
        Me.txtCaldaLor.Size = New System.Drawing.Size(246, 20)
        Me.txtCaldaLor.TabIndex = 1
        Me.txtCaldaLor.Text = "caldaLor"
        '
        'txtIxvadorCRMMailIn
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.txtIxvadorCRMMailIn, 3)
        Me.txtIxvadorCRMMailIn.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtIxvadorCRMMailIn.Location = New System.Drawing.Point(189, 363)
        Me.txtIxvadorCRMMailIn.Name = "txtIxvadorCRMMailIn"
        Me.txtIxvadorCRMMailIn.Size = New System.Drawing.Size(246, 20)
        Me.txtIxvadorCRMMailIn.TabIndex = 1
        Me.txtIxvadorCRMMailIn.Text = "ixvadorCRMMailIn"
        '
        'txtIxvadorCRMMailOut
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.txtIxvadorCRMMailOut, 3)
        Me.txtIxvadorCRMMailOut.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtIxvadorCRMMailOut.Location = New System.Drawing.Point(189, 393)
        Me.txtIxvadorCRMMailOut.Name = "txtIxvadorCRMMailOut"
        Me.txtIxvadorCRMMailOut.Size = New System.Drawing.Size(246, 20)
        Me.txtIxvadorCRMMailOut.TabIndex = 1
        Me.txtIxvadorCRMMailOut.Text = "ixvadorCRMMailOut"
        '
        'numErrorThreshold
        '
        Me.numErrorThreshold.AutoSize = True
        Me.numErrorThreshold.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numErrorThreshold.Location = New System.Drawing.Point(189, 93)
        Me.numErrorThreshold.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numErrorThreshold.Name = "numErrorThreshold"
        Me.numErrorThreshold.Size = New System.Drawing.Size(77, 20)
        Me.numErrorThreshold.TabIndex = 3
        Me.numErrorThreshold.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numErrorThreshold.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'numErrorThresholdReset
        '
        Me.numErrorThresholdReset.AutoSize = True
        Me.numErrorThresholdReset.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numErrorThresholdReset.Location = New System.Drawing.Point(189, 123)
        Me.numErrorThresholdReset.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numErrorThresholdReset.Name = "numErrorThresholdReset"
        Me.numErrorThresholdReset.Size = New System.Drawing.Size(77, 20)
        Me.numErrorThresholdReset.TabIndex = 3
        Me.numErrorThresholdReset.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numErrorThresholdReset.Value = New Decimal(New Integer() {4, 0, 0, 0})
        '
        'numServiceThreshold
        '
        Me.numServiceThreshold.AutoSize = True
        Me.numServiceThreshold.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numServiceThreshold.Increment = New Decimal(New Integer() {30, 0, 0, 0})
        Me.numServiceThreshold.Location = New System.Drawing.Point(189, 153)
        Me.numServiceThreshold.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.numServiceThreshold.Name = "numServiceThreshold"
        Me.numServiceThreshold.Size = New System.Drawing.Size(77, 20)
        Me.numServiceThreshold.TabIndex = 3
        Me.numServiceThreshold.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numServiceThreshold.ThousandsSeparator = True
        Me.numServiceThreshold.Value = New Decimal(New Integer() {600, 0, 0, 0})
        '
        'numRefreshRate
        '
        Me.numRefreshRate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numRefreshRate.Increment = New Decimal(New Integer() {30, 0, 0, 0})
        Me.numRefreshRate.Location = New System.Drawing.Point(189, 63)
        Me.numRefreshRate.Maximum = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.numRefreshRate.Name = "numRefreshRate"
        Me.numRefreshRate.Size = New System.Drawing.Size(77, 20)
        Me.numRefreshRate.TabIndex = 3
        Me.numRefreshRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numRefreshRate.ThousandsSeparator = True
        Me.numRefreshRate.Value = New Decimal(New Integer() {120, 0, 0, 0})
        '
        'txtSQLConnectionString
        '
        Me.txtSQLConnectionString.Location = New System.Drawing.Point(408, 3)
        Me.txtSQLConnectionString.Name = "txtSQLConnectionString"
        Me.txtSQLConnectionString.Size = New System.Drawing.Size(27, 20)
        Me.txtSQLConnectionString.TabIndex = 1
        Me.txtSQLConnectionString.Visible = False
        '
        'lnkConnect
        '
        Me.lnkConnect.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.lnkConnect, 2)
        Me.lnkConnect.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lnkConnect.Location = New System.Drawing.Point(189, 0)
        Me.lnkConnect.Name = "lnkConnect"
        Me.lnkConnect.Size = New System.Drawing.Size(213, 30)
        Me.lnkConnect.TabIndex = 4
        Me.lnkConnect.TabStop = True
        Me.lnkConnect.Text = "Set Connection String"
        Me.lnkConnect.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label17.Location = New System.Drawing.Point(272, 150)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(130, 30)
        Me.Label17.TabIndex = 5
        Me.Label17.Text = " (in seconds)"
        Me.Label17.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PanelFooter
        '
        Me.PanelFooter.BackColor = System.Drawing.Color.Transparent
        Me.PanelFooter.BackgroundImage = My.Resources.Resources.footer_fill
        Me.PanelFooter.Controls.Add(Me.btnCancel)
        Me.PanelFooter.Controls.Add(Me.btnOK)
        Me.PanelFooter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelFooter.Location = New System.Drawing.Point(0, 486)
        Me.PanelFooter.Name = "PanelFooter"
        Me.PanelFooter.Size = New System.Drawing.Size(454, 45)
        Me.PanelFooter.TabIndex = 1
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(367, 10)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(283, 10)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'txtServiceMonitor
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.txtServiceMonitor, 3)
        Me.txtServiceMonitor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtServiceMonitor.Location = New System.Drawing.Point(189, 33)
        Me.txtServiceMonitor.Name = "txtServiceMonitor"
        Me.txtServiceMonitor.Size = New System.Drawing.Size(246, 20)
        Me.txtServiceMonitor.TabIndex = 6
        Me.txtServiceMonitor.Text = "ixvadorSRSServiceMonitor"
        '
        'SystemConfig
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(454, 531)
        Me.Controls.Add(Me.PanelConfig)
        Me.Controls.Add(Me.PanelFooter)
        Me.Controls.Add(Me.PanelHeader)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(470, 570)
        Me.Name = "SystemConfig"
        Me.Text = "System Configuration"
        Me.PanelHeader.ResumeLayout(False)
        Me.PanelHeader.PerformLayout()
        Me.PanelConfig.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        CType(Me.numErrorThreshold, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numErrorThresholdReset, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numServiceThreshold, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numRefreshRate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelFooter.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelHeader As System.Windows.Forms.Panel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PanelFooter As System.Windows.Forms.Panel
    Friend WithEvents PanelConfig As System.Windows.Forms.Panel
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents txtSQLConnectionString As System.Windows.Forms.TextBox
    Friend WithEvents cboxRestartFailedService As System.Windows.Forms.ComboBox
    Friend WithEvents cboxLogMemory As System.Windows.Forms.ComboBox
    Friend WithEvents txtMailFrom As System.Windows.Forms.TextBox
    Friend WithEvents txtDalvaRia As System.Windows.Forms.TextBox
    Friend WithEvents txtObnoTia As System.Windows.Forms.TextBox
    Friend WithEvents txtCaldaLor As System.Windows.Forms.TextBox
    Friend WithEvents txtIxvadorCRMMailIn As System.Windows.Forms.TextBox
    Friend WithEvents txtIxvadorCRMMailOut As System.Windows.Forms.TextBox
    Friend WithEvents numRefreshRate As System.Windows.Forms.NumericUpDown
    Friend WithEvents numErrorThreshold As System.Windows.Forms.NumericUpDown
    Friend WithEvents numErrorThresholdReset As System.Windows.Forms.NumericUpDown
    Friend WithEvents numServiceThreshold As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents lnkConnect As System.Windows.Forms.LinkLabel
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents txtServiceMonitor As TextBox
End Class
