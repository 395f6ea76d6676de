''' <summary>
''' Shown modally when soldeRa starts, before any update work.
''' </summary>
Public Class Disclaimer

    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
