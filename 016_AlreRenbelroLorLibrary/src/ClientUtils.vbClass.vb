''' <summary>
''' Writes script into the response of a late-bound page object that closes the top browser window;
''' one variant first calls cmdRefresh on the opener. Any error is swallowed.
''' </summary>
Public Class ClientUtils
    Public Sub CloseThisWindow(tmpPage As System.Object)
        Try
            tmpPage.Response.Write("<script>top.window.close();</script>")

        Catch Exception As Exception
        End Try
    End Sub

    Public Sub CloseThisWindowRefreshParent(tmpPage As System.Object)
        Try
            tmpPage.Response.Write("<script>try { window.opener.cmdRefresh(); } catch(err){} top.window.close();</script>")

        Catch Exception As Exception
        End Try
    End Sub

End Class
