<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SQLConnect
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
        Me.UCSQLConnection1 = New priroRel.UCSQLConnection()
        Me.SuspendLayout()
        '
        'UCSQLConnection1
        '
        Me.UCSQLConnection1.Location = New System.Drawing.Point(0, 0)
        Me.UCSQLConnection1.MasterDatabaseOnly = False
        Me.UCSQLConnection1.Name = "UCSQLConnection1"
        Me.UCSQLConnection1.Size = New System.Drawing.Size(400, 275)
        Me.UCSQLConnection1.TabIndex = 0
        '
        'SQLConnect
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(400, 275)
        Me.Controls.Add(Me.UCSQLConnection1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SQLConnect"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "SQL Server Connection"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents UCSQLConnection1 As priroRel.UCSQLConnection
End Class
