Partial Class SystemMonitor
    Inherits System.Windows.Forms.Form

    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents Timer1 As System.Timers.Timer
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents lblHeadingStatus As System.Windows.Forms.Label
    Friend WithEvents PanelIxvadorSRS As System.Windows.Forms.Panel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblIxvadorSRS As System.Windows.Forms.Label
    Friend WithEvents pboxStatus As System.Windows.Forms.PictureBox
    Friend WithEvents PanelIxvadorCRMMailOut As System.Windows.Forms.Panel
    Friend WithEvents lblStatus6 As System.Windows.Forms.Label
    Friend WithEvents lblIxvadorCRMMailOut As System.Windows.Forms.Label
    Friend WithEvents pboxStatus6 As System.Windows.Forms.PictureBox
    Friend WithEvents btnIxvadorCRMMailOut As System.Windows.Forms.Button
    Friend WithEvents PanelIxvadorCRMMailIn As System.Windows.Forms.Panel
    Friend WithEvents lblStatus5 As System.Windows.Forms.Label
    Friend WithEvents lblIxvadorCRMMailIn As System.Windows.Forms.Label
    Friend WithEvents pboxStatus5 As System.Windows.Forms.PictureBox
    Friend WithEvents btnIxvadorCRMMailIn As System.Windows.Forms.Button
    Friend WithEvents PanelCaldaLor As System.Windows.Forms.Panel
    Friend WithEvents lblStatus3 As System.Windows.Forms.Label
    Friend WithEvents lblCaldaLor As System.Windows.Forms.Label
    Friend WithEvents pboxStatus3 As System.Windows.Forms.PictureBox
    Friend WithEvents btnCaldaLor As System.Windows.Forms.Button
    Friend WithEvents PanelObnoTia As System.Windows.Forms.Panel
    Friend WithEvents lblStatus2 As System.Windows.Forms.Label
    Friend WithEvents lblObnoTia As System.Windows.Forms.Label
    Friend WithEvents pboxStatus2 As System.Windows.Forms.PictureBox
    Friend WithEvents btnObnoTia As System.Windows.Forms.Button
    Friend WithEvents PanelDalvaRia As System.Windows.Forms.Panel
    Friend WithEvents lblStatus1 As System.Windows.Forms.Label
    Friend WithEvents lblDalvaRia As System.Windows.Forms.Label
    Friend WithEvents pboxStatus1 As System.Windows.Forms.PictureBox
    Friend WithEvents btnDalvaRia As System.Windows.Forms.Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents lblFooterStatus As System.Windows.Forms.Label
End Class
