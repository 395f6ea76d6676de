<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CustomConnection
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkRemConnection = New System.Windows.Forms.CheckBox()
        Me.txtDatabase = New System.Windows.Forms.TextBox()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.radUserpass = New System.Windows.Forms.RadioButton()
        Me.radWinNT = New System.Windows.Forms.RadioButton()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtServerName = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.lblConnectStatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'chkRemConnection
        '
        Me.chkRemConnection.Location = New System.Drawing.Point(40, 208)
        Me.chkRemConnection.Name = "chkRemConnection"
        Me.chkRemConnection.Size = New System.Drawing.Size(168, 24)
        Me.chkRemConnection.TabIndex = 7
        Me.chkRemConnection.Text = "Remember My Connection"
        '
        'txtDatabase
        '
        Me.txtDatabase.Location = New System.Drawing.Point(40, 176)
        Me.txtDatabase.Name = "txtDatabase"
        Me.txtDatabase.Size = New System.Drawing.Size(344, 20)
        Me.txtDatabase.TabIndex = 6
        Me.txtDatabase.Text = "versasrs"
        '
        'btnConnect
        '
        Me.btnConnect.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnConnect.Location = New System.Drawing.Point(280, 208)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(104, 22)
        Me.btnConnect.TabIndex = 8
        Me.btnConnect.Text = "Connect"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(24, 160)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(280, 16)
        Me.Label6.TabIndex = 71
        Me.Label6.Text = "3. Enter database you wish to connect to:"
        '
        'txtPassword
        '
        Me.txtPassword.Enabled = False
        Me.txtPassword.Location = New System.Drawing.Point(112, 136)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = "*"c
        Me.txtPassword.Size = New System.Drawing.Size(272, 20)
        Me.txtPassword.TabIndex = 5
        '
        'txtUsername
        '
        Me.txtUsername.Enabled = False
        Me.txtUsername.Location = New System.Drawing.Point(112, 112)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(272, 20)
        Me.txtUsername.TabIndex = 4
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(56, 136)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(56, 16)
        Me.Label5.TabIndex = 68
        Me.Label5.Text = "Password:"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(56, 112)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(56, 16)
        Me.Label4.TabIndex = 67
        Me.Label4.Text = "Username:"
        '
        'radUserpass
        '
        Me.radUserpass.Location = New System.Drawing.Point(40, 96)
        Me.radUserpass.Name = "radUserpass"
        Me.radUserpass.Size = New System.Drawing.Size(240, 16)
        Me.radUserpass.TabIndex = 3
        Me.radUserpass.Text = "Use a specific username and password:"
        '
        'radWinNT
        '
        Me.radWinNT.Checked = True
        Me.radWinNT.Location = New System.Drawing.Point(40, 80)
        Me.radWinNT.Name = "radWinNT"
        Me.radWinNT.Size = New System.Drawing.Size(240, 16)
        Me.radWinNT.TabIndex = 2
        Me.radWinNT.TabStop = True
        Me.radWinNT.Text = "Use Windows NT Integrated Security"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(24, 64)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(280, 16)
        Me.Label7.TabIndex = 64
        Me.Label7.Text = "2. Enter information to log on to the server:"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(24, 24)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(280, 16)
        Me.Label9.TabIndex = 63
        Me.Label9.Text = "1. Enter server name:"
        '
        'txtServerName
        '
        Me.txtServerName.Location = New System.Drawing.Point(40, 40)
        Me.txtServerName.Name = "txtServerName"
        Me.txtServerName.Size = New System.Drawing.Size(344, 20)
        Me.txtServerName.TabIndex = 1
        Me.txtServerName.Text = "(localhost)"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(8, 8)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(280, 16)
        Me.Label10.TabIndex = 61
        Me.Label10.Text = "Specify the following to connect to SQL Server data:"
        '
        'lblConnectStatus
        '
        Me.lblConnectStatus.AutoSize = True
        Me.lblConnectStatus.Location = New System.Drawing.Point(40, 251)
        Me.lblConnectStatus.Name = "lblConnectStatus"
        Me.lblConnectStatus.Size = New System.Drawing.Size(0, 13)
        Me.lblConnectStatus.TabIndex = 72
        '
        'CustomConnection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.lblConnectStatus)
        Me.Controls.Add(Me.chkRemConnection)
        Me.Controls.Add(Me.txtDatabase)
        Me.Controls.Add(Me.btnConnect)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUsername)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.radUserpass)
        Me.Controls.Add(Me.radWinNT)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.txtServerName)
        Me.Controls.Add(Me.Label10)
        Me.Name = "CustomConnection"
        Me.Size = New System.Drawing.Size(400, 290)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkRemConnection As System.Windows.Forms.CheckBox
    Friend WithEvents txtDatabase As System.Windows.Forms.TextBox
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents radUserpass As System.Windows.Forms.RadioButton
    Friend WithEvents radWinNT As System.Windows.Forms.RadioButton
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtServerName As System.Windows.Forms.TextBox
    Friend WithEvents lblConnectStatus As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
End Class
