Imports System.IO

Public Class Form2
    ''' <summary>
    ''' Stays 0 when No is clicked. 1001 means the script exited, and -1001 means the timed wait
    ''' check failed.
    ''' </summary>
    Private _intErrorCode As Integer = 0

    Public Property ErrorCode As Integer
        Get
            Return _intErrorCode
        End Get
        Set(value As Integer)
            _intErrorCode = value
        End Set
    End Property

    Private Sub InstallWindowsServices()
        Dim strPath As String = String.Empty
        Dim strServiceName As String
        Dim PsiProc As ProcessStartInfo

        ' Every "alroVex" in the install directory path is removed, and the script is looked up
        ' there.
        strPath = Replace(My.Application.Info.DirectoryPath, "alroVex", "")

        strServiceName = txtServiceName.Text
        'Quotes would break out of the quoted script argument
        strServiceName = Replace(strServiceName, """", "")

        If strServiceName = "" Then
            'No Service Name entered.  Shut off the Service Name checking
            PsiProc = New ProcessStartInfo(strPath & "install_services.cmd", "")
        Else
            PsiProc = New ProcessStartInfo(strPath & "install_services.cmd", """" & strServiceName & """")
        End If

        ' Start the process
        Dim processInstall As Process = Process.Start(PsiProc)

        ' wait for the process to exit, a set number of milliseconds at most
        If Not processInstall.WaitForExit(120000) Then
            _intErrorCode = -1001
            Exit Sub
        End If

        If processInstall.HasExited Then

            'Set ServiceName if Application defined as "vddefault" - Due to the NServiceBus file not setting the name when installing as ddefault
            If strServiceName = "" Then
                strServiceName = "vddefault"
            End If

            'Create file for Uninstall to read
            Dim sw As StreamWriter = New StreamWriter(My.Application.Info.DirectoryPath & "\uninstall.ini", True)
            ' Opened in append mode, so each run adds another ServiceName line.
            sw.WriteLine("ServiceName=" & strServiceName)
            sw.Close()

            _intErrorCode = 1001
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Both buttons are disabled before the blocking wait, so a second click cannot start
        ' another run.
        btnCancel.Enabled = False
        btnOK.Enabled = False

        InstallWindowsServices()

        Me.Close()
    End Sub
End Class
