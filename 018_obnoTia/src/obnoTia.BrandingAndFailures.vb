' Helpers for an outgoing-mail process. One adds an optional HTML branding block to a mail body.
' Another records a failed delivery in the audit log of the affected record and may move that
' record to status 7. Others switch the thread culture, write process memory figures to the debug
' log, and read a SQL Server connection string from an XML file. Most methods catch exceptions and
' report them through WriteToDebugLog, so callers get a fallback value (the unchanged body, True,
' or an empty string) instead of an error. The failure logger depends on class-level strConnect,
' intSiteID and oGlobalSettings being set before it runs.
Imports System.Xml
Imports AlreRen.belroLor.Library

Partial Public Class obnoTia

#Region "Variables"

#End Region

    ''' <summary>
    ''' Returns the mail body with a linked inline image appended when blnBranding is True. When it
    ''' is False, or when building or appending fails, the body comes back exactly as passed in.
    ''' </summary>
    Public Function Branding(ByVal strMailBody As String, ByVal blnBranding As Boolean) As String
        Dim strExtra As String
        Try
            If blnBranding = True Then

                strExtra = ""
                ' The image is embedded as a base64 data URI, so the mail needs no attachment or
                ' external image fetch. Chr(34) supplies each double quote around the attribute
                ' values.
                strExtra = "<br />" & _
                "<a href=" & Chr(34) & "http://www.servicedesk.example" & Chr(34) & " target=" & Chr(34) & "_blank" & Chr(34) & " title=" & Chr(34) & "versaSRS" & Chr(34) & ">" & _
                "<img alt=" & Chr(34) & "versaSRS" & Chr(34) & " title=" & Chr(34) & "versaSRS" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & _
                " hspace=" & Chr(34) & "0" & Chr(34) & " vspace=" & Chr(34) & "0" & Chr(34) & _
                " src=" & Chr(34) & "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAANEAAABECAYAAAAfkdAfAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAADsMAAA7DAcdvqGQAABI6SURBVHhe7ZxpkFTVFcf5nA+xEiMwwzZqSFJq3BgYmEFcK0IFiFusVNyjSRVqgNmHkUEwahSZcokLBo1oXCKimEIp3AiCRkuIirhhQkRlZxiZYRQXhpP7v90Hzjtz3useuk21w/1VHfq9u5x7+73zf3eZ1/SiQCCQE0FEgUCO9BgRXVg1J30UZeqsx2n1mvXps0Ag/wQRBQI5EkQUCORIREQIRARdr5KLvQ2qqE7npJB5sKeXrPLpqCcDFeU4D8hAhk+uP/uhf/g0INvGJzjpVzfsLctpjMxD3Uwi4rIwbhc+NFZaIJBEREQIMBmsCDYOKqTrQIUgEKAQjBQE6kg/XA/pUlxIZ3FZdaRP5HFd7QfltOAZ1MP3kqAs91n6QV9kHwKBbIiIiAUjYQFoAQEEIAcd5yMQEZzyHGWsAJVpWgRWe0iLC3SrPEBZKRQgfch67D8Q6A5dpnMaTrPyZDCyAHHO6fITgSynVGxWMKO8VRZleATRWP0D3L6E+wVkvTgfgUASeRuJeGrE5xzsXA+BawU/o/2zH40UgMTqO0BZ9EUihcjH3P9AoLt0WRPJQEcAcsDKYwbl+SmPTwhBltHnCHQuz/C5FhHOdVBzWV7TMGgjaU2k89BvCdrS7QcC2dJlOgeT0yeJzINpQWiRoLwWAgJa+uB83RaAP1lWClymQyhWfYA8tCHL636jjPQdCHSHjGuiA4G4qWAgkA0HvIgwSmEkCgT2lwNaRJhaxq2lAoFsiYgoEAh0nyCiQCBHgogCgRwJIgoEciSIKBDIkSCiQCBHgogCgRyJiGjPnt3un07qpN3uGIed/hO07uigJxavpMnTH6CTz51Jg0ddRUWlVTShcS592tZBtdc+SPfNX04btnyaqkB7fH1K+9jj/tnjfFMnPtNOA4EeQHQkcjGOQHdhvzfQOzp20V0PPEflZ15DRUMnU9/Sauo3vJ4GVkyhQeX19MNRdfT2mk+o4aZ5dNBRl9OxY5ro+lufpK0tO3x978aLaJ+Qgoi+OTa6h9jMuxfR+Mtu7fKeIs7xihPe0Hj476+ma0SR5ZMMvtBGtu8c5tqvQiYiok762llqtAAQx7hLZ1GfIVXUv6yOBo2cQiUQz0gc17vjRurtRqPa6/9Ga9dtpSNObaT+w+qo95BKGnn2tbTstfe9H4xw3rxIw0j0TYEgPOinEyIBmmQou3zFB+naKaxymewY9+DUL/VK8tGvQkZN5xDgqePlK/9Nx49uor5Dq2ngyIa0aBqoJP05yKc10IAR9XSUE8/WlnaaNOOvrnylF1rRsHr68Ql1NG9h6snip4pBRN8YeGXLCshMpt+yt8pkYxCSRb76VcgoEbkod6x+/2M6bvQ0Ki6rdUOtG3n86JMWjjuGSEoq6r2wMEpdfcsC2rD5UzrVDcn9htc6oaVE129EDR1eUUPPLH3L+8VQFESUf/CktwIxG8uXiGB6apfPfhUy0TWRY+fOz2ncJbOoyK199okH0zcYRFTvxdV3SA0dfPREOm/ibGpt+5wunHS3Wy9VeYHtFZyz/mU1VDq+iT7a0OL9W2uiuR9/Sb2e3BGxsa92pHOjvNPemVVZlLvsjc/piBfa6TsL2/aW/cGiNhr24k5q/s8X6ZJdkb5h5674zKdPe2+Xr8vp2gfO0Re0KeujfaTBD76rhPt50kuperKvuu7iLV+na0XRawwYAlhPiRCYWJdg1OBymUSkfyaCtQ3WLdb0DG1K8tmvQqaLiO6Y+6xb01T5Kdy+9Q8E0eg3FPoPr6YxFzdT06z5dOf9z9PmbW30+NOvUPGw36dGrhMwQu0TEXwcUlpJVTMeTDUQs7GA4JbBg3OLSW/tipSD6cBEGR2MlkEQCGKNLgdhSPGwsYjgw8qPMyk+HFtl4gzfTSODFIbgzQSCFEHbXREx1iijRaTzc+lXIRMR0fbWdhp+xgy3nqmhPm5tU+ymZgPdugYCwoZB2dgmWvDMSvriq31PRMgB58tWrKHTzpvp6roRTIgIYhxYXk8/OrGO3lnzcaqOISI8jXXAaHEAHaxabJbIkswaxaxylrEY9MiTyXIREUzWBzpYYdgF25+dLu0nTkQTpz/UpWwmEcH2t1+FTEREjy1MDdPHnN5ETTcvoLN+dxv1dqMIduaGjp1Kb32wwZdzqxrq9Gub6Bpn49ZPacyFN1GRm8JhTTSootF/YjTqO6SSbrjjKV8OdTWYquhg0QFuTeUgPsbyAdHxNAifmDbpMlqsOj/OEMyY4ul0tCGnXiiHNB4dtYiQju8KX3JkRL8wjbP8S+Q0yDLkY4GPNUvSLhrQdbWIUN8ahWB69MhnvwqZiIiuvXW+D/T1G1vpk43bqaW1g2que5iKj7+S5i96zZdh0VgGVqxeR4NPbqAB2Hjw08HUVnixG93G/+Zm2v31bleq6xQK6Cd6NqOMDFYtkLgpoZ7qabHKPBj6pQOcsYIcZS3QV/jSI0kmSp6NXhf4kODJbgVpnCF440YDq3w2Zo1Y+exXIRMRUXvHLlq5ai1NaPwLHT6qjq5onEstOzromaWrqG1nKjAs8bC5f3yZy+rmUl9M67AlnhYTtsKPHX0VbW6xAxtkWu/oqRzOJXpdxRsCGi1WHZQyDxbnB1jTUIgUgkYeBGOJzwJl0Ra+F/qkvw+b7i+IGx2SzPols1UukyH4seFgka9+FTIREW3Z3kbDxs2gfiNSr/qkRqQGJ6YG/wdU/KZo8fK36IsvEZBCCO5w5eoPafwlzVQ0tCq9mdBA/f0OX42bEtb53x29+e5HqeIZRASSdqukIDT5WKjr/GxElK1BbLL/Sd8zzvIlImsrWZexRASsNxZg6A/Id78KmYiIwC1/Xkx9hkxy81ns0GFtlFoj4dWf4rJ6Kh42iZ5dtorWfbyV5rg1T/M9T9H5k2fT4FG11G9YrSuXEtA+q6febnSb2PSA92+9gGoRt+PFu3VJYL2k10dJpv/epPPzJSL0Xb8dgfOkviJPC02KCNMhaz2RZJhe4YVPC102TkTAahe+sT7Kd78KmS4iam3voNHnzXLTsWovIP93nvSWN15MrfzDQ27EaqcxFzTTwcdNoj6l1W70qfVb2FHxpKx4eD0d5y7mfz/C35qw95CdiPC0loHDZi28LTAlwqgEgSB4pQ8EJgIRAtBBDWRZWJKIAHxgigafWhBoG2s19CUO1EcZXRd9x3WAX5kuRcQgaPmXo1bwIg15mCbF/WEU6HpJIsL6xlofoS0mX/0qZCIiQoCD199ZR0efNsUJAD/Ia3Q2xU3JqujsCX+ibds76PLG+5x43GiVFor/sZ4frerTlkrvP8Ktq8qraeHzr3u/nf4XrunNiECghxARkd8oSP80fMnL73kh4fUdiKhvaSXNnL2Y3l+7gUrKK/3/r3BoOaZu9S4f5oTjRixsi2NXD1O/wyqq6YEnXvL+vHD8H2uzG4kCgW8LhojcZyf+JkS08u0P6WfnX0+9j6+kIrfeGf6Lq/2Q++uJd/oduEH+ZxL8Yz0nKGcDnLgOcaNU6bhptHjpm94Pjz7SAoGeghJReqTAiJEWEv5A2jxnEZX+/Gr63pET6M77n6Olr77rpncYjRpoYAV+Bl7v1kXV1HfIJDrSjV5Tb3yM1m/a7utr8bAFAj0FQ0TpNwqwPMJxeit767YdNHfei3TNrfOpbefndM7lt1PJiCn0k1OmUsVZ19FFk++gux58ntZ+stWXd5Xd7O1r52vfb46kBQI9hYiILHS48zl+GrFh8w7asq2dPtsV93cblA6CCfRsMoooEAgkE0QUCORIEFEgkCNBRIFAjmQU0dg5q9NHPYffPrqGlq2N/hAv8O2jUF5U7SIiLZpvs4hk36cvXrf3vNBEhPfLvk0/h94f8B3z/f8mZCsiWQ5vlye9D7g/HDAikoSR6P9PoYjomyAioqJp/6Rek5d64wDEJ4zT732Vf5iXgtNhFiiPoJXAHwcx8ri+LIcyGD1k+pDmf3VpS9bndPiWafCDfuAToI4UkfzeSeLiN4/lk0z+bkam461kmEzXT0DU5cCSNxoBxz5hDPuDJQUG8mAox7/vwUjHdeGf0W2hP1xHt4F09IFBWVmPkdeE/fE5jP1L5HeTbfD3gOnRmvuH8ton53FdGPqixSy/A0wCHzJf9kuScSTiIGQQcIw8RvAhyC20Tz6HXy0cFimOZT0WQhKWPyZOROizFpSFDiiAG6KFwzcIx/qm801k5Dn7x7k1tUOQyD6gbtxNRZ+4HwDnsl3pXwcOzjkg9XdGOrcpvytA2bh6AO3L8hqrDsrLOvAhrzfXQV/iRATksewH6ul25bXBsWzfui8go4i0MDhfBiUjA1gig1bW020B9oE8KRocx/mXSJ/y2BIRTPtEGSkqBhdT3yikyeAE8gbJGwB0IFk32vIJ9M0G2j8jb7ZuE6BvSLeCT6bpNpGOfJDUHz3iAqsfEqtOXBt8fTjf+h6yrjyW/bD8S1+6T7JtSbfXRHyOoOQpkDQLGazSn5yesVnlGOShjBQXkPVlPXkcJyJZl80SEcBFlU9uXFQe6tn4wls3FvCNkwEJOD0u0JCv27KCAMh03HRdD4Z0tK+DQvZb+5d95mshTfYd5zIIZfBacD9lm1Z52WcuK/vMSD/6erBfyz/8xH1/lNfXC+QkIh3MSXA96U+PAhLdrgTi47YR9BJZTx7HiYjTugNuNkgKCuvGAk7XN4jPdTqT1JZGBw0Hvsbqo0zTQYN09pVNf1CehSSDNwn4T7oWsk+cL/vFyLr6enA/LP/y++t8fT2Y/RYRiFs/WCBYEbxSeJxmodvV9XAOEcj6qCPryWNLRECvieLgCwv44uKCyqetRN4MDW6GvkF8LgMP8E1DunXTLXQ5+LNuPtDzfDwguN/4DjLwUZaDVedJrGsFkvpv1YF/2Ya+NlxO3wekx7WLsuwT30Hnyesh8wDqWdexi4gQaHi6cwDqYNbnchqUSVRWPgJa+uBA1+0g0LmMXKehnKwr63Eei84SEUC/2AfMAhccAQbTN5bTYXzhUV4GhgRldJ68YbIteVNlOkz2Q6JvPoAfWZfR/df9RnDKPBiD9nVdgPY5zfJlXRfZjgxU6UsLXn5P2Rf0w8rDpxQR0N9Boq8j19d0EVHgwEaLKJCZIKJAhCCi7hNEFIgQRNR9gogCgRwJIgoEciSIKBDICaL/AeWneJo+rb01AAAAAElFTkSuQmCC" & Chr(34) & _
                " /></a><br />"
                strExtra = Replace(strExtra, "`", Chr(34))

                Dim MailUtil As New MailUtil
                ' strMailBody is reassigned only after AppendToHTML returns. An exception thrown
                ' before or inside that call therefore leaves the caller's original body intact
                ' for the Return below.
                strMailBody = MailUtil.AppendToHTML(strMailBody, strExtra)
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so a branding failure never stops the mail from
            ' being sent.
            WriteToDebugLog(Now & ">> Failed to apply Branding: " & ex.Source & " - " & ex.Message)
        End Try
        Return strMailBody
    End Function

    ''' <summary>
    ''' Writes a "Mail Delivery Error" audit entry against the record identified by intRecordTypeID
    ''' and intRecordID. For record types 1, 4 and 8 it can also change the record's status to 7 and
    ''' log a second entry describing that change. strActionCount is used only in the debug
    ''' messages. The function returns True whether or not the logging succeeded, so callers cannot
    ''' use the result to detect a failure here.
    ''' </summary>
    Public Function LogMailDeliveryFailure(ByVal strActionCount As String, ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intLinkID As Integer, ByVal strEmailTo As String, ByVal strEmailCC As String, ByVal strEmailBCC As String, ByVal strSubject As String, ByVal strBodyText As String, ByVal strMailError As String) As Boolean

        Dim intAudID As Integer = 0

        WriteToDebugLog(Now & ">> About To Log Mail Delivery Failure For Action Count: " & strActionCount.ToString & " Record Type: " & intRecordTypeID.ToString)

        Try

            Dim MailUtil As New MailUtil
            Dim strTitle As String = ""

            strTitle = "Mail Delivery Error"
            ' The error text and a horizontal rule are placed ahead of the original body. The
            ' stored body then shows why delivery failed before the message content.
            strBodyText = MailUtil.PrefixToHTML(strBodyText, strMailError & "<br><hr><br>")

            ' Each record type uses its own details and audit classes with its own audit action
            ' code. Types 1, 4 and 8 follow the same steps: load the record, write the failure
            ' entry, then optionally change the status.
            Select Case intRecordTypeID
                Case 1
                    Dim objCallDetails As New CallDetails
                    objCallDetails.ConnectionString = strConnect
                    objCallDetails.CallID = intRecordID
                    ' The record is loaded before any update so that CallStatus and CallStatusID
                    ' still hold the status from before this failure. The title built below
                    ' depends on that old value.
                    objCallDetails.GetCallDetails()
                    Dim objActionDetails As New ActionDetails
                    objActionDetails.ConnectionString = strConnect
                    ' intLinkID ties the failure entry to the action that sent the mail. The later
                    ' status-change entry passes 0 for the link instead.
                    intAudID = objActionDetails.Update_AuditLog(intRecordID, intLinkID, intSiteID, 19, 1, strTitle, "", strEmailTo, strEmailCC, strEmailBCC, strSubject, strBodyText, "", 0, 0, 0, 1, "")

                    'Update the Status
                    Dim blnUpdateStatus As Boolean = False
                    ' For example, a call with status ID 3 passes this test and is moved to status
                    ' 7. A call with status ID 1 or 2 keeps its status and only gets the failure
                    ' entry.
                    If objCallDetails.CallStatusID > 2 Then 'not New or Open 
                        blnUpdateStatus = True
                    End If
                    If blnUpdateStatus = True Then
                        'Status changed
                        Update_RecordStatus(intRecordID, intRecordTypeID, intSiteID, 7)
                        WriteToDebugLog(Now & ">> Updated the Record Status to Re-Opened")
                        ' The title combines the record-type label from the global settings, the
                        ' previous status name and the display name of status 7. It reuses
                        ' strTitle, so it must be built only after the failure entry above has
                        ' been written.
                        strTitle = oGlobalSettings.SysLabels("SysLabel1") & " Status changed from " & objCallDetails.CallStatus & " to " & Get_RecordStatus(7, intRecordTypeID) & " Due to Mail Delivery Failure"
                        intAudID = objActionDetails.Update_AuditLog(intRecordID, 0, intSiteID, 17, 1, strTitle, "", "", "", "", "", "", "", 0, 0, 0, 1, "")
                    End If

                    objActionDetails = Nothing
                    objCallDetails = Nothing
                Case 2
                    Dim objTaskActionDetails As New TaskActionDetails
                    objTaskActionDetails.ConnectionString = strConnect
                    ' Task records get the failure entry only. No status is read or changed for
                    ' them.
                    intAudID = objTaskActionDetails.Update_AuditLog(intRecordID, 0, 0, intSiteID, 241, 1, strTitle, "", strEmailTo, strEmailCC, strEmailBCC, strSubject, strBodyText, "", 0, 0, 0, 1, "")

                Case 4
                    Dim objProblemDetails As New ProblemDetails
                    objProblemDetails.ConnectionString = strConnect
                    objProblemDetails.ProblemID = intRecordID
                    objProblemDetails.GetProblemDetails()
                    Dim objProblemActionDetails As New ProblemActionDetails
                    objProblemActionDetails.ConnectionString = strConnect
                    intAudID = objProblemActionDetails.Update_AuditLog(intRecordID, intLinkID, intSiteID, 132, 1, strTitle, "", strEmailTo, strEmailCC, strEmailBCC, strSubject, strBodyText, "", 0, 0, 0, 1, "")

                    'Update the Status
                    Dim blnUpdateStatus As Boolean = False
                    If objProblemDetails.ProblemStatusID > 2 Then 'not New or Open 
                        blnUpdateStatus = True
                    End If
                    If blnUpdateStatus = True Then
                        'Status changed
                        Update_RecordStatus(intRecordID, intRecordTypeID, intSiteID, 7)
                        WriteToDebugLog(Now & ">> Updated the Record Status to Re-Opened")
                        strTitle = oGlobalSettings.SysLabels("SysLabel33") & " Status changed from " & objProblemDetails.ProblemStatus & " to " & Get_RecordStatus(7, intRecordTypeID) & " Due to Mail Delivery Failure"
                        intAudID = objProblemActionDetails.Update_AuditLog(intRecordID, 0, intSiteID, 130, 1, strTitle, "", "", "", "", "", "", "", 0, 0, 0, 1, "")
                    End If

                    objProblemActionDetails = Nothing
                    objProblemDetails = Nothing

                Case 8
                    Dim objChangeRequestDetails As New ChangeRequestDetails
                    objChangeRequestDetails.ConnectionString = strConnect
                    objChangeRequestDetails.ChangeRequestID = intRecordID
                    objChangeRequestDetails.GetChangeRequestDetails()
                    Dim objChangeRequestActionDetails As New ChangeRequestActionDetails
                    objChangeRequestActionDetails.ConnectionString = strConnect
                    intAudID = objChangeRequestActionDetails.Update_AuditLog(intRecordID, intLinkID, intSiteID, 241, 1, strTitle, "", strEmailTo, strEmailCC, strEmailBCC, strSubject, strBodyText, "", 0, 0, 0, 1, "")

                    'Update the Status
                    Dim blnUpdateStatus As Boolean = False
                    If objChangeRequestDetails.ChangeRequestStatusID > 2 Then 'not New or Open 
                        blnUpdateStatus = True
                    End If
                    If blnUpdateStatus = True Then
                        'Status changed
                        Update_RecordStatus(intRecordID, intRecordTypeID, intSiteID, 7)
                        WriteToDebugLog(Now & ">> Updated the Record Status to Re-Opened")
                        strTitle = oGlobalSettings.SysLabels("SysLabel41") & " Status changed from " & objChangeRequestDetails.ChangeRequestStatus & " to " & Get_RecordStatus(7, intRecordTypeID) & " Due to Mail Delivery Failure"
                        intAudID = objChangeRequestActionDetails.Update_AuditLog(intRecordID, 0, intSiteID, 239, 1, strTitle, "", "", "", "", "", "", "", 0, 0, 0, 1, "")
                    End If

                    objChangeRequestActionDetails = Nothing
                    objChangeRequestDetails = Nothing

                ' Record type 3, and any type not listed, writes no audit entry, so intAudID stays
                ' 0 in the log line below.
                Case 3
            End Select

            strTitle = Nothing

            ' intAudID holds the value returned by the last Update_AuditLog call made, or 0 if
            ' none ran.
            WriteToDebugLog(Now & ">> Mail Delivery Failure Audit Log Created, Action Count: " & intAudID.ToString & " RecordTypeID: " & intRecordTypeID.ToString)

        Catch ex As Exception
            WriteToDebugLog(Now & ">> Failed To Log Mail Delivery Failure: " & ex.Source & " - " & ex.Message)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Sets both the formatting culture and the UI culture of the current thread to strCulture. An
    ''' empty string leaves both unchanged and also leaves any earlier strCultureError in place.
    ''' </summary>
    Public Function ChangeCulture(ByVal strCulture As String) As Boolean

        If strCulture <> "" Then

            ' The error text is cleared only when a change is attempted. A non-empty
            ' strCultureError after the call therefore means this attempt failed.
            strCultureError = ""

            'Change the default culture to the selected one
            Try
                ' Passing False for useUserOverride makes the culture use its default settings
                ' rather than any user overrides on the machine. This keeps formatting consistent
                ' whichever account the process runs under.
                System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(strCulture, False)
                System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(strCulture, False)
            Catch ex As Exception
                ' If the name is not a valid culture, the constructor throws and the exception is
                ' stored here instead of being raised. The thread keeps whatever culture it had
                ' before the failing assignment.
                strCultureError = ex.Source & " - " & ex.Message & " - " & ex.StackTrace
            End Try

        End If

        ' The result is True even when the culture change fails, so callers must check
        ' strCultureError to learn the outcome.
        Return True

    End Function

    ''' <summary>
    ''' Writes five memory figures to the debug log for every running process whose name matches
    ''' ProcessName, or writes an error line when none is found.
    ''' </summary>
    Private Sub ShowProcessStats(ByVal ProcessName As String)

        Dim i As Integer = 0

        Try

            ' GetProcessesByName returns an empty array rather than failing when no process
            ' matches, and that case is handled by the Length check below.
            Dim proc As Process() = System.Diagnostics.Process.GetProcessesByName(ProcessName)

            If proc Is Nothing OrElse proc.Length = 0 Then
                WriteToDebugLog(Now & ">> ERROR: " & ProcessName & " is not running")
            Else
                For i = 0 To proc.Length - 1
                    ' The byte counts are divided by 1000 and formatted with thousands separators
                    ' and no decimals. For example, 2,048,000 bytes is written as "2,048 Kb".
                    WriteToDebugLog(Now & ">> Virtual Memory Size: " & Format((proc(i).VirtualMemorySize64 / 1000), "#,##0") & " Kb")
                    WriteToDebugLog(Now & ">> Private Memory Size: " & Format((proc(i).PrivateMemorySize64 / 1000), "#,##0") & " Kb")
                    WriteToDebugLog(Now & ">> Non Paged System Memory Size: " & Format((proc(i).NonpagedSystemMemorySize64 / 1000), "#,##0") & " Kb")
                    WriteToDebugLog(Now & ">> Paged Memory Size: " & Format((proc(i).PagedMemorySize64 / 1000), "#,##0") & " Kb")
                    WriteToDebugLog(Now & ">> Paged System Memory Size: " & Format((proc(i).PagedSystemMemorySize64 / 1000), "#,##0") & " Kb")
                Next
            End If

        Catch ex As Exception
            WriteToDebugLog(Now & ">> ShowProcessStats Error: " & ex.Source & " - " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Returns the connectionString attribute of the entry named "sqlserverconnectionstring" (in
    ''' any letter case) inside the first connectionStrings element of the given XML file. It
    ''' returns an empty string if the file cannot be loaded or no entry matches.
    ''' </summary>
    Public Function GetXMLConnectionString(ByVal strCSXMLFile As String) As String

        Dim strCSValue As String = String.Empty

        ' Add File Path
        If InStr(strCSXMLFile, "\", CompareMethod.Text) = 0 Then ' File Path Information missing
            ' A name with no backslash is treated as a bare file name and resolved against the
            ' application's base directory. For example, "cs.xml" with a base of "C:\App" becomes
            ' "C:\App\cs.xml".
            Dim strBaseDir As String = AppDomain.CurrentDomain.BaseDirectory
            If Len(strBaseDir) <> 0 Then
                ' A backslash is added only when it is missing, so a base directory that already
                ' ends in "\" does not produce a doubled separator.
                If Mid(strBaseDir, Len(strBaseDir), 1) <> "\" Then
                    strBaseDir = strBaseDir & "\"
                End If
            End If
            ' If the base directory is empty, the name stays relative and Load resolves it against
            ' the current working directory.
            strCSXMLFile = strBaseDir & strCSXMLFile
        End If

        Dim objXMLDoc As New XmlDocument

        Try
            ' Load XML File
            objXMLDoc.Load(strCSXMLFile)

            ' Reading XML Values
            Dim objNodeList As XmlNodeList = objXMLDoc.GetElementsByTagName("connectionStrings").Item(0).ChildNodes
            Dim objXMLNode As XmlNode
            Dim objColXMLAttributes As XmlAttributeCollection
            Dim objXMLAttribute As XmlAttribute
            Dim strCSItemType As String = String.Empty
            Dim strCSItemValue As String = String.Empty
            ' Each child entry is scanned independently. Its two attribute values are reset first
            ' so that values from the previous entry cannot carry over.
            For Each objXMLNode In objNodeList
                strCSItemType = String.Empty
                strCSItemValue = String.Empty
                objColXMLAttributes = objXMLNode.Attributes
                For Each objXMLAttribute In objColXMLAttributes
                    ' Attribute names are matched case-sensitively here, while the value of the
                    ' name attribute is compared case-insensitively below.
                    If String.Compare(objXMLAttribute.Name, "name") = 0 Then
                        strCSItemType = objXMLAttribute.Value
                    End If
                    If String.Compare(objXMLAttribute.Name, "connectionString") = 0 Then
                        strCSItemValue = objXMLAttribute.Value
                    End If
                Next
                ' If several entries carry the matching name, the last one wins, because later
                ' matches overwrite strCSValue.
                If strCSItemType.ToLower = "sqlserverconnectionstring" Then
                    ' A matching entry without a connectionString attribute sets the result to an
                    ' empty string.
                    strCSValue = strCSItemValue
                End If
            Next
        Catch ex As Exception
        End Try

        objXMLDoc = Nothing

        Return strCSValue

    End Function

End Class
