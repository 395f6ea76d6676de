' Writes inline script blocks into a page's response to close a popup or dialog, optionally
' refreshing its opener, or to show an alert, and escapes script tags in text; write errors are
' silently swallowed.
Imports Microsoft.VisualBasic
Imports System.Web
Public Class ClientUtils
    Sub CloseThisWindow(ByVal tmpPage As System.Web.UI.Page)
        Try
            ' A window with an opener closes itself; otherwise the parent's modal dialog is
            ' hidden, and only if that returns undefined is versaWins or window.close used.
            tmpPage.Response.Write("<script>if (window.opener != null) { window.close(); } else { if (parent.versaModalDialog.HideModalDialog() == undefined) { if (top.versaWins == undefined) { window.close(); } else { top.versaWins.HideDialogWindow(''); }}}</script>")

        Catch
        End Try
    End Sub

    Sub CloseThisWindowRefreshParent(ByVal tmpPage As System.Object)
        Try
            ' The opener refresh has its own try, so a missing cmdRefresh doesn't stop the close.
            tmpPage.Response.Write("<script>try { window.opener.cmdRefresh(); } catch(err){} if (window.opener != null) { window.close(); } else { if (parent.versaModalDialog.HideModalDialog() == undefined) { if (top.versaWins == undefined) { window.close(); } else { top.versaWins.HideDialogWindow(''); }}};</script>")
        Catch
        End Try
    End Sub

    Sub AlertMessage(ByVal tmpPage As System.Web.UI.Page, ByVal message As String)
        Try
            tmpPage.Response.Write("<script>top.window.alert('" & HttpUtility.JavaScriptStringEncode(message) & "');</script>")
        Catch
        End Try
    End Sub

    Public Shared Function CheckForScript(ByVal InString As String) As String
        Dim result As String = String.Empty

        ' Case-insensitive, so "<SCRIPT>" becomes "&lt;SCRIPT>".
        Return Replace(Replace(InString, "<script", "&lt;script", , , CompareMethod.Text), "</script", "&lt;/script", , , CompareMethod.Text)
    End Function
End Class
