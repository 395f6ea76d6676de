<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.PanelHeader = New System.Windows.Forms.Panel()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PanelUninstall = New System.Windows.Forms.Panel()
        Me.lblUninstallText = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PanelInstall = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSitePort = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtHostName = New System.Windows.Forms.TextBox()
        Me.txtSiteName = New System.Windows.Forms.TextBox()
        Me.cbWebsite = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.PanelFooter = New System.Windows.Forms.Panel()
        Me.lblSetupText = New System.Windows.Forms.Label()
        Me.pbInstall = New System.Windows.Forms.PictureBox()
        Me.FooterBorder = New System.Windows.Forms.Panel()
        Me.PanelHeader.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelUninstall.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelInstall.SuspendLayout()
        Me.PanelFooter.SuspendLayout()
        CType(Me.pbInstall, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanelHeader
        '
        Me.PanelHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(15, Byte), Integer), CType(CType(34, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.PanelHeader.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.PanelHeader.Controls.Add(Me.lblTitle)
        Me.PanelHeader.Controls.Add(Me.PictureBox1)
        Me.PanelHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelHeader.Location = New System.Drawing.Point(0, 0)
        Me.PanelHeader.Name = "PanelHeader"
        Me.PanelHeader.Size = New System.Drawing.Size(564, 50)
        Me.PanelHeader.TabIndex = 2
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.Color.White
        Me.lblTitle.Location = New System.Drawing.Point(12, 9)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(193, 13)
        Me.lblTitle.TabIndex = 1
        Me.lblTitle.Text = "Setup ixvadorSRS Application Site"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImage = CType(resources.GetObject("PictureBox1.BackgroundImage"), System.Drawing.Image)
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Right
        Me.PictureBox1.Location = New System.Drawing.Point(-193, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(757, 50)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'PanelUninstall
        '
        Me.PanelUninstall.Controls.Add(Me.lblUninstallText)
        Me.PanelUninstall.Controls.Add(Me.PictureBox2)
        Me.PanelUninstall.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelUninstall.Location = New System.Drawing.Point(0, 50)
        Me.PanelUninstall.Name = "PanelUninstall"
        Me.PanelUninstall.Size = New System.Drawing.Size(564, 142)
        Me.PanelUninstall.TabIndex = 12
        Me.PanelUninstall.Visible = False
        '
        'lblUninstallText
        '
        Me.lblUninstallText.AutoSize = True
        Me.lblUninstallText.Location = New System.Drawing.Point(230, 56)
        Me.lblUninstallText.Name = "lblUninstallText"
        Me.lblUninstallText.Size = New System.Drawing.Size(183, 13)
        Me.lblUninstallText.TabIndex = 0
        Me.lblUninstallText.Text = "Uninstall ixvadorSRS Application Site..."
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(175, 40)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(49, 50)
        Me.PictureBox2.TabIndex = 1
        Me.PictureBox2.TabStop = False
        '
        'PanelInstall
        '
        Me.PanelInstall.Controls.Add(Me.FooterBorder)
        Me.PanelInstall.Controls.Add(Me.Label1)
        Me.PanelInstall.Controls.Add(Me.txtSitePort)
        Me.PanelInstall.Controls.Add(Me.Label4)
        Me.PanelInstall.Controls.Add(Me.Label5)
        Me.PanelInstall.Controls.Add(Me.txtHostName)
        Me.PanelInstall.Controls.Add(Me.txtSiteName)
        Me.PanelInstall.Controls.Add(Me.cbWebsite)
        Me.PanelInstall.Controls.Add(Me.Label3)
        Me.PanelInstall.Controls.Add(Me.Label2)
        Me.PanelInstall.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelInstall.Location = New System.Drawing.Point(0, 50)
        Me.PanelInstall.Name = "PanelInstall"
        Me.PanelInstall.Size = New System.Drawing.Size(564, 142)
        Me.PanelInstall.TabIndex = 13
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(42, 40)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(46, 13)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Website"
        '
        'txtSitePort
        '
        Me.txtSitePort.Location = New System.Drawing.Point(468, 64)
        Me.txtSitePort.Name = "txtSitePort"
        Me.txtSitePort.Size = New System.Drawing.Size(84, 20)
        Me.txtSitePort.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(436, 67)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(26, 13)
        Me.Label4.TabIndex = 18
        Me.Label4.Text = "Port"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(42, 93)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(60, 13)
        Me.Label5.TabIndex = 16
        Me.Label5.Text = "Host Name"
        '
        'txtHostName
        '
        Me.txtHostName.Location = New System.Drawing.Point(110, 90)
        Me.txtHostName.Name = "txtHostName"
        Me.txtHostName.Size = New System.Drawing.Size(442, 20)
        Me.txtHostName.TabIndex = 4
        '
        'txtSiteName
        '
        Me.txtSiteName.Location = New System.Drawing.Point(110, 64)
        Me.txtSiteName.Name = "txtSiteName"
        Me.txtSiteName.Size = New System.Drawing.Size(320, 20)
        Me.txtSiteName.TabIndex = 2
        '
        'cbWebsite
        '
        Me.cbWebsite.FormattingEnabled = True
        Me.cbWebsite.Location = New System.Drawing.Point(110, 37)
        Me.cbWebsite.Name = "cbWebsite"
        Me.cbWebsite.Size = New System.Drawing.Size(442, 21)
        Me.cbWebsite.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(11, 15)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(431, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Choose available web site to install application under or create a new one."
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(42, 67)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 13)
        Me.Label2.TabIndex = 13
        Me.Label2.Text = "Site Name"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(396, 13)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(477, 13)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'PanelFooter
        '
        Me.PanelFooter.Controls.Add(Me.lblSetupText)
        Me.PanelFooter.Controls.Add(Me.pbInstall)
        Me.PanelFooter.Controls.Add(Me.btnCancel)
        Me.PanelFooter.Controls.Add(Me.btnOK)
        Me.PanelFooter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelFooter.Location = New System.Drawing.Point(0, 192)
        Me.PanelFooter.Name = "PanelFooter"
        Me.PanelFooter.Size = New System.Drawing.Size(564, 51)
        Me.PanelFooter.TabIndex = 14
        '
        'lblSetupText
        '
        Me.lblSetupText.AutoSize = True
        Me.lblSetupText.Location = New System.Drawing.Point(117, 15)
        Me.lblSetupText.Name = "lblSetupText"
        Me.lblSetupText.Size = New System.Drawing.Size(191, 13)
        Me.lblSetupText.TabIndex = 8
        Me.lblSetupText.Text = "Setting up ixvadorSRS Application Site..."
        Me.lblSetupText.Visible = False
        '
        'pbInstall
        '
        Me.pbInstall.Image = CType(resources.GetObject("pbInstall.Image"), System.Drawing.Image)
        Me.pbInstall.Location = New System.Drawing.Point(63, 7)
        Me.pbInstall.Name = "pbInstall"
        Me.pbInstall.Size = New System.Drawing.Size(37, 38)
        Me.pbInstall.TabIndex = 7
        Me.pbInstall.TabStop = False
        Me.pbInstall.Visible = False
        '
        'FooterBorder
        '
        Me.FooterBorder.BackColor = System.Drawing.Color.FromArgb(CType(CType(15, Byte), Integer), CType(CType(34, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.FooterBorder.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FooterBorder.Location = New System.Drawing.Point(0, 141)
        Me.FooterBorder.Name = "FooterBorder"
        Me.FooterBorder.Size = New System.Drawing.Size(564, 1)
        Me.FooterBorder.TabIndex = 19
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(564, 243)
        Me.Controls.Add(Me.PanelInstall)
        Me.Controls.Add(Me.PanelUninstall)
        Me.Controls.Add(Me.PanelFooter)
        Me.Controls.Add(Me.PanelHeader)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(580, 450)
        Me.MinimumSize = New System.Drawing.Size(580, 250)
        Me.Name = "Form1"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "alroVex"
        Me.PanelHeader.ResumeLayout(False)
        Me.PanelHeader.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelUninstall.ResumeLayout(False)
        Me.PanelUninstall.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelInstall.ResumeLayout(False)
        Me.PanelInstall.PerformLayout()
        Me.PanelFooter.ResumeLayout(False)
        Me.PanelFooter.PerformLayout()
        CType(Me.pbInstall, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelHeader As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents PanelUninstall As System.Windows.Forms.Panel
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents lblUninstallText As System.Windows.Forms.Label
    Friend WithEvents PanelInstall As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents txtSitePort As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtHostName As System.Windows.Forms.TextBox
    Friend WithEvents txtSiteName As System.Windows.Forms.TextBox
    Friend WithEvents cbWebsite As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PanelFooter As System.Windows.Forms.Panel
    Friend WithEvents lblSetupText As System.Windows.Forms.Label
    Friend WithEvents pbInstall As System.Windows.Forms.PictureBox
    Friend WithEvents FooterBorder As System.Windows.Forms.Panel

End Class
