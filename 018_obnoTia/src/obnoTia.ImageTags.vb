' Rewrites an outgoing HTML message body so that each image it references is carried as an inline
' attachment, and also swaps a base-URL token and updates a record's priority in the database.
' ReplaceImageTag makes three passes in a fixed order: getstream.aspx links loaded through
' GetAuditLogImage, then getimagestream.aspx links loaded through GetSystemImage, then inline
' data:image base64 URIs decoded in place. Each image found is attached to whichever message
' object the caller passed, and every place it appeared in the body is replaced by a "cid:"
' reference to that attachment's Content-ID. The code relies on class-level state it shares with
' the rest of the service: blnExtendedLogging, blnCriticalError, strVersaSRSBaseURL and
' strConnect.
Imports System
Imports System.IO
Imports System.Net.Dns
Imports System.Environment
Imports System.Runtime.InteropServices
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Imports Quiksoft.EasyMail.SMTP
Imports AlreRen.belroLor.Library.AppLogging

Partial Public Class obnoTia
    Inherits System.ServiceProcess.ServiceBase

#Region "--- Replace Embedded Images ---"

	''' <summary>
	''' Only one message object is used: if oEmailMsg is given, the EasyMail branch runs and
	''' oEWSEmailMsg is ignored. If neither is given, the body comes back unchanged. Matches are
	''' collected from strMsg, a snapshot of the body, while replacements go into strMessageBody. So
	''' the first two passes always scan the original text, and the third pass scans the text the
	''' first two produced.
	''' </summary>
	Function ReplaceImageTag(ByVal strMessageBody As String, Optional ByRef oEmailMsg As EmailMessage = Nothing, Optional ByRef oEWSEmailMsg As Microsoft.Exchange.WebServices.Data.EmailMessage = Nothing) As String
		WriteToDebugLog(Now() & ">> Replace Embedded Images in HTML Body...")

		Try

			' One Random serves all three passes; its only job is to pick the numeric suffix that
			' keeps Content-IDs apart.
			Dim r As System.Random = New System.Random
			Dim baseImage64() As Byte
			Dim arValues() As String
			Dim intImgSiteID As Integer = 0
			Dim intActionCount As Integer = 0
			Dim intRecordTypeID As Integer = 0
			Dim intSeqNum As Integer = 0
			Dim strUpdateGuid As String = String.Empty
			Dim strActionTag As String = String.Empty
			Dim strMsg As String = strMessageBody
			Dim strKey As String = String.Empty
			Dim strFullKey As String = String.Empty
			Dim strExtension As String = String.Empty
			Dim intIteration As Integer = 0
			Dim intAttCount As Integer = 0

			' Parameter values found here are not reset between matches. A link that lacks, say,
			' seqnum= is looked up with the seqnum from the previous link in the same pass.
			Dim TagRegex = New Regex("(getstream.aspx\?)")

			If Not IsNothing(oEmailMsg) Then

				'For each "tagged" image, find it's embedded URL and swap it out with a temp key
				' "cid:imageN" where N is the iteration order
				intAttCount = 1

				' Attachments are numbered in match order starting at 1. The number advances even
				' when no image came back, so numbering follows the position of each link, not the
				' count of attachments.
				For Each Match As Match In TagRegex.Matches(strMsg)

					strExtension = ""
					strKey = ""
					strFullKey = ""

					' Match.Index is 0-based and Mid is 1-based, so this reads the character just
					' before "getstream.aspx?". A "$" or a double quote there is treated as the
					' closing delimiter. Any other character leaves strKey running to the end of
					' the message.
					strActionTag = Mid(strMsg, Match.Index, 1)
					strKey = Mid(strMsg, Match.Index + 1, Len(strMsg) - Match.Index)
					If strActionTag = "$" Then
						strKey = Mid(strKey, 1, InStr(strKey, "$", vbTextCompare) - 1)
					ElseIf strActionTag = """" Then
						strKey = Mid(strKey, 1, InStr(strKey, """", vbTextCompare) - 1)
					End If

					' Removing the matched text leaves only the query string, which splits on "&".
					' For example, "getstream.aspx?siteid=2&seqnum=7" gives "siteid=2" and
					' "seqnum=7". Each key test is case-sensitive, but the prefix removal is not.
					' CInt throws on a non-numeric value, which ends the whole method in the
					' Catch.
					arValues = Split(Replace(strKey, Match.Value, "", 1, -1, vbTextCompare), "&")

					For intIteration = 0 To arValues.Length - 1
						If arValues(intIteration).IndexOf("siteid=") <> -1 Then
							intImgSiteID = CInt(Replace(arValues(intIteration), "siteid=", "", 1, 1, vbTextCompare))
						End If
						If arValues(intIteration).IndexOf("actioncount=") <> -1 Then
							intActionCount = CInt(Replace(arValues(intIteration), "actioncount=", "", 1, 1, vbTextCompare))
						End If
						If arValues(intIteration).IndexOf("recordtypeid=") <> -1 Then
							intRecordTypeID = CInt(Replace(arValues(intIteration), "recordtypeid=", "", 1, 1, vbTextCompare))
						End If
						If arValues(intIteration).IndexOf("seqnum=") <> -1 Then
							intSeqNum = CInt(Replace(arValues(intIteration), "seqnum=", "", 1, 1, vbTextCompare))
						End If
						If arValues(intIteration).IndexOf("updateguid=") <> -1 Then
							strUpdateGuid = Replace(arValues(intIteration), "updateguid=", "", 1, 1, vbTextCompare)
						End If
					Next

					' Whatever strExtension holds after this call becomes part of both the
					' Content-ID and the attachment file name.
					baseImage64 = GetAuditLogImage(intImgSiteID, intActionCount, intRecordTypeID, intSeqNum, strUpdateGuid, strExtension)

					' And evaluates both sides, so baseImage64 must not be Nothing here; a Nothing
					' value raises an exception and goes to the Catch.
					If baseImage64.Length > 0 And strKey <> "" Then
						Dim myImage As New MemoryStream(baseImage64, 0, baseImage64.Length)
						' Next's upper bound is exclusive, so the suffix is always seven digits,
						' from 1000000 to 9999998. The loop below checks it only against the
						' original body, not against keys already issued.
						Dim intImg As Integer = r.Next(1000000, 9999999)
						Dim strImg As String
						strImg = intImg.ToString

						'make sure the temp key does not already appear in the message
						While strMsg.IndexOf(strImg) > -1
							intImg = r.Next(1000000, 9999999)
							strImg = intImg.ToString
						End While

						strFullKey = "image" & intAttCount.ToString("D3") & strExtension & "@" & strImg

						Dim Attachment As New Attachment
						Attachment.Stream = myImage
						Attachment.Filename = strFullKey & strExtension
						' The EasyMail attachment is marked inline through raw headers, and its
						' Content-ID is the same key that the body's "cid:" reference uses.
						Attachment.CustomHeaders.Add("Content-Disposition", "inline")
						Attachment.CustomHeaders.Add("Content-ID", strFullKey)

						oEmailMsg.Attachments.Add(Attachment)

						' Every occurrence of the link is replaced, case-insensitively, so a link
						' repeated in the body resolves to this one attachment. Later matches of
						' that same link are extracted from the unchanged snapshot and still
						' produce their own attachments.
						strMessageBody = Replace(strMessageBody, strKey, "cid:" & strFullKey, 1, -1, vbTextCompare)

					End If

					intAttCount += 1

				Next

			ElseIf Not IsNothing(oEWSEmailMsg) Then

				'For each "tagged" image, find it's embedded URL and swap it out with a temp key
				' "cid:imageN" where N is the iteration order
				intAttCount = 1

				For Each Match As Match In TagRegex.Matches(strMsg)

					strExtension = ""
					strKey = ""
					strFullKey = ""

					strActionTag = Mid(strMsg, Match.Index, 1)
					strKey = Mid(strMsg, Match.Index + 1, Len(strMsg) - Match.Index)
					If strActionTag = "$" Then
						strKey = Mid(strKey, 1, InStr(strKey, "$", vbTextCompare) - 1)
					ElseIf strActionTag = """" Then
						strKey = Mid(strKey, 1, InStr(strKey, """", vbTextCompare) - 1)
					End If

					arValues = Split(Replace(strKey, Match.Value, "", 1, -1, vbTextCompare), "&")

					For intIteration = 0 To arValues.Length - 1
						' Unlike the EasyMail branch, these tests look for the bare name without
						' "=". Any fragment that merely contains the name still goes through CInt.
						If arValues(intIteration).IndexOf("siteid") <> -1 Then
							intImgSiteID = CInt(Replace(arValues(intIteration), "siteid=", "", 1, 1, vbTextCompare))
						End If
						If arValues(intIteration).IndexOf("actioncount") <> -1 Then
							intActionCount = CInt(Replace(arValues(intIteration), "actioncount=", "", 1, 1, vbTextCompare))
						End If
						If arValues(intIteration).IndexOf("recordtypeid") <> -1 Then
							intRecordTypeID = CInt(Replace(arValues(intIteration), "recordtypeid=", "", 1, 1, vbTextCompare))
						End If
						If arValues(intIteration).IndexOf("seqnum") <> -1 Then
							intSeqNum = CInt(Replace(arValues(intIteration), "seqnum=", "", 1, 1, vbTextCompare))
						End If
						If arValues(intIteration).IndexOf("updateguid") <> -1 Then
							strUpdateGuid = Replace(arValues(intIteration), "updateguid=", "", 1, 1, vbTextCompare)
						End If
					Next

					baseImage64 = GetAuditLogImage(intImgSiteID, intActionCount, intRecordTypeID, intSeqNum, strUpdateGuid, strExtension)

					If baseImage64.Length > 0 And strKey <> "" Then
						Dim myImage As New MemoryStream(baseImage64, 0, baseImage64.Length)
						Dim intImg As Integer = r.Next(1000000, 9999999)
						Dim strImg As String
						strImg = intImg.ToString

						'make sure the temp key does not already appear in the message
						While strMsg.IndexOf(strImg) > -1
							intImg = r.Next(1000000, 9999999)
							strImg = intImg.ToString
						End While

						strFullKey = "image" & intAttCount.ToString("D3") & strExtension & "@" & strImg

						' AddFileAttachment appends to the end of the collection, so the item at
						' Count - 1 is the one just added. That is why the inline flag and
						' Content-ID are set there.
						oEWSEmailMsg.Attachments.AddFileAttachment(strFullKey & strExtension, myImage)
						oEWSEmailMsg.Attachments(oEWSEmailMsg.Attachments.Count - 1).IsInline = True
						oEWSEmailMsg.Attachments(oEWSEmailMsg.Attachments.Count - 1).ContentId = strFullKey

						strMessageBody = Replace(strMessageBody, strKey, "cid:" & strFullKey, 1, -1, vbTextCompare)

					End If

					intAttCount += 1

				Next

			End If

			'Now do the link to getimagestream.aspx...
			TagRegex = New Regex("(getimagestream.aspx\?)")
			' intRecordID, like the other parameter values, carries over from one match to the
			' next if a link has no imageid.
			Dim intRecordID As Integer = 0

			'Get a stream object for each "tagged" image, find it's embedded URL and
			'swap it out with a temp key
			' "cid:imageN" where N is the iteration order
			If Not IsNothing(oEmailMsg) Then
				intAttCount = 1

				For Each Match As Match In TagRegex.Matches(strMsg)

					strExtension = ""
					strKey = ""
					strFullKey = ""
					' Here the delimiter is the character after the nearest "=" before the match,
					' usually the opening quote of src=". This means the key covers the whole URL,
					' including any host prefix, and not just the part starting at the match.
					strActionTag = Mid(strMsg, InStrRev(strMsg, "=", Match.Index, vbBinaryCompare) + 1, 1)

					strKey = Mid(strMsg, InStrRev(strMsg, "=", Match.Index, vbBinaryCompare) + 2, InStr(InStrRev(strMsg, "=", Match.Index, vbBinaryCompare) + 2, strMsg, strActionTag, vbBinaryCompare) - (InStrRev(strMsg, "=", Match.Index, vbBinaryCompare) + 1))

					If strActionTag = "$" Then
						strKey = Mid(strKey, 1, InStr(strKey, "$", vbTextCompare) - 1)
					ElseIf strActionTag = """" Then
						strKey = Mid(strKey, 1, InStr(strKey, """", vbTextCompare) - 1)
					End If

					arValues = Split(Replace(strKey, Match.Value, "", 1, -1, vbTextCompare), "&")

					For intIteration = 0 To arValues.Length - 1
						If arValues(intIteration).ToLower.IndexOf("imageid=") <> -1 Then
							intRecordID = CInt(Mid(arValues(intIteration).ToLower, arValues(intIteration).ToLower.IndexOf("imageid=") + 9, Len(arValues(intIteration))))
						End If
					Next

					' The counter restarts at 1 for this pass, so numbers repeat those of the
					' first pass; the random suffix is what keeps the keys distinct.
					baseImage64 = GetSystemImage(intRecordID, strExtension)

					If baseImage64.Length > 0 And strKey <> "" Then
						Dim myImage As New MemoryStream(baseImage64, 0, baseImage64.Length)
						Dim intImg As Integer = r.Next(1000000, 9999999)
						Dim strImg As String
						strImg = intImg.ToString

						'make sure the temp key does not already appear in the message
						While strMsg.IndexOf(strImg) > -1
							intImg = r.Next(1000000, 9999999)
							strImg = intImg.ToString
						End While

						strFullKey = "image" & intAttCount.ToString("D3") & strExtension & "@" & strImg

						Dim Attachment As New Attachment
						Attachment.Stream = myImage
						Attachment.Filename = strFullKey & strExtension
						Attachment.CustomHeaders.Add("Content-Disposition", "inline")
						Attachment.CustomHeaders.Add("Content-ID", strFullKey)

						oEmailMsg.Attachments.Add(Attachment)

						strMessageBody = Replace(strMessageBody, strKey, "cid:" & strFullKey, 1, -1, vbTextCompare)

					End If

					intAttCount += 1

				Next
			ElseIf Not IsNothing(oEWSEmailMsg) Then
				intAttCount = 1

				For Each Match As Match In TagRegex.Matches(strMsg)

					strExtension = ""
					strKey = ""
					strFullKey = ""
					strActionTag = Mid(strMsg, InStrRev(strMsg, "=", Match.Index, vbBinaryCompare) + 1, 1)

					strKey = Mid(strMsg, InStrRev(strMsg, "=", Match.Index, vbBinaryCompare) + 2, InStr(InStrRev(strMsg, "=", Match.Index, vbBinaryCompare) + 2, strMsg, strActionTag, vbBinaryCompare) - (InStrRev(strMsg, "=", Match.Index, vbBinaryCompare) + 1))

					If strActionTag = "$" Then
						strKey = Mid(strKey, 1, InStr(strKey, "$", vbTextCompare) - 1)
					ElseIf strActionTag = """" Then
						strKey = Mid(strKey, 1, InStr(strKey, """", vbTextCompare) - 1)
					End If

					arValues = Split(Replace(strKey, Match.Value, "", 1, -1, vbTextCompare), "&")

					For intIteration = 0 To arValues.Length - 1
						If arValues(intIteration).ToLower.IndexOf("imageid") <> -1 Then
							' The EWS branch again tests for the bare name but computes the offset
							' from "imageid=", so a fragment without "=" is parsed from the wrong
							' position.
							intRecordID = CInt(Mid(arValues(intIteration).ToLower, arValues(intIteration).ToLower.IndexOf("imageid=") + 9, Len(arValues(intIteration))))
						End If
					Next

					baseImage64 = GetSystemImage(intRecordID, strExtension)

					If baseImage64.Length > 0 And strKey <> "" Then
						Dim myImage As New MemoryStream(baseImage64, 0, baseImage64.Length)
						Dim intImg As Integer = r.Next(1000000, 9999999)
						Dim strImg As String
						strImg = intImg.ToString

						'make sure the temp key does not already appear in the message
						While strMsg.IndexOf(strImg) > -1
							intImg = r.Next(1000000, 9999999)
							strImg = intImg.ToString
						End While

						strFullKey = "image" & intAttCount.ToString("D3") & strExtension & "@" & strImg

						oEWSEmailMsg.Attachments.AddFileAttachment(strFullKey & strExtension, myImage)
						oEWSEmailMsg.Attachments(oEWSEmailMsg.Attachments.Count - 1).IsInline = True
						oEWSEmailMsg.Attachments(oEWSEmailMsg.Attachments.Count - 1).ContentId = strFullKey

						strMessageBody = Replace(strMessageBody, strKey, "cid:" & strFullKey, 1, -1, vbTextCompare)

					End If

					intAttCount += 1

				Next

			End If

			'Do the final pass for Message Body Base64 Images...
			TagRegex = New Regex("(data:image/png;base64,|data:image/jpg;base64,|data:image/gif;base64,|data:image/bmp;base64,|data:image/tif;base64,)")
			Dim temp As String = String.Empty
			' The snapshot is refreshed here, so base64 images are found in the body after the URL
			' passes. This also means the suffix check below runs against the updated text.
			strMsg = strMessageBody

			If Not IsNothing(oEmailMsg) Then
				' This pass advances intIteration, while the keys below use intAttCount, which
				' stays at the value the previous pass left.
				intIteration = 1

				For Each Match As Match In TagRegex.Matches(strMsg)

					strExtension = ""
					strKey = ""
					strFullKey = ""

					strActionTag = Mid(strMsg, Match.Index, 1)
					strKey = Mid(strMsg, Match.Index + 1, Len(strMsg) - Match.Index)
					If strActionTag = "$" Then
						strKey = Mid(strKey, 1, InStr(strKey, "$", vbTextCompare) - 1)
					ElseIf strActionTag = """" Then
						strKey = Mid(strKey, 1, InStr(strKey, """", vbTextCompare) - 1)
					End If

					' The payload is everything after "data:image/...;base64," up to the
					' delimiter. Convert.FromBase64String throws FormatException on malformed
					' data, which stops all remaining work in the Catch.
					baseImage64 = Convert.FromBase64String(Replace(strKey, Match.Value, "", 1, -1, vbTextCompare))

					If baseImage64.Length > 0 And strKey <> "" Then
						Dim myImage As New MemoryStream(baseImage64, 0, baseImage64.Length)
						Dim intImg As Integer = r.Next(1000000, 9999999)
						Dim strImg As String
						strImg = intImg.ToString

						'make sure the temp key does not already appear in the message
						While strMsg.IndexOf(strImg) > -1
							intImg = r.Next(1000000, 9999999)
							strImg = intImg.ToString
						End While

						' The extension comes from the matched prefix, so "data:image/gif;base64,"
						' gives ".gif". Only the five subtypes in the regex are converted; any
						' other data URI stays in the body as is.
						strExtension = "." & Replace(Replace(Match.Value, "data:image/", "", 1, -1, vbTextCompare), ";base64,", "", 1, -1, vbTextCompare)

						strFullKey = "image" & intAttCount.ToString("D3") & strExtension & "@" & strImg

						Dim Attachment As New Attachment
						Attachment.Stream = myImage
						Attachment.Filename = strFullKey & strExtension
						Attachment.CustomHeaders.Add("Content-Disposition", "inline")
						Attachment.CustomHeaders.Add("Content-ID", strFullKey)

						oEmailMsg.Attachments.Add(Attachment)

						strMessageBody = Replace(strMessageBody, strKey, "cid:" & strFullKey, 1, -1, vbTextCompare)

					End If

					intIteration += 1

				Next
			ElseIf Not IsNothing(oEWSEmailMsg) Then
				intIteration = 1

				For Each Match As Match In TagRegex.Matches(strMsg)

					strExtension = ""
					strKey = ""
					strFullKey = ""

					strActionTag = Mid(strMsg, Match.Index, 1)
					strKey = Mid(strMsg, Match.Index + 1, Len(strMsg) - Match.Index)
					If strActionTag = "$" Then
						strKey = Mid(strKey, 1, InStr(strKey, "$", vbTextCompare) - 1)
					ElseIf strActionTag = """" Then
						strKey = Mid(strKey, 1, InStr(strKey, """", vbTextCompare) - 1)
					End If

					baseImage64 = Convert.FromBase64String(Replace(strKey, Match.Value, "", 1, -1, vbTextCompare))

					If baseImage64.Length > 0 And strKey <> "" Then
						Dim myImage As New MemoryStream(baseImage64, 0, baseImage64.Length)
						Dim intImg As Integer = r.Next(1000000, 9999999)
						Dim strImg As String
						strImg = intImg.ToString

						'make sure the temp key does not already appear in the message
						While strMsg.IndexOf(strImg) > -1
							intImg = r.Next(1000000, 9999999)
							strImg = intImg.ToString
						End While

						strExtension = "." & Replace(Replace(Match.Value, "data:image/", "", 1, -1, vbTextCompare), ";base64,", "", 1, -1, vbTextCompare)

						strFullKey = "image" & intAttCount.ToString("D3") & strExtension & "@" & strImg

						oEWSEmailMsg.Attachments.AddFileAttachment(strFullKey & strExtension, myImage)
						oEWSEmailMsg.Attachments(oEWSEmailMsg.Attachments.Count - 1).IsInline = True
						oEWSEmailMsg.Attachments(oEWSEmailMsg.Attachments.Count - 1).ContentId = strFullKey

						strMessageBody = Replace(strMessageBody, strKey, "cid:" & strFullKey, 1, -1, vbTextCompare)

					End If

					intIteration += 1

				Next
			End If

		Catch ex As Exception
			' The stack trace is written only when extended logging is on.
			If blnExtendedLogging Then
				WriteToDebugLog(Now() & ">> Image Tag Replacement Failed: " & ex.Source & " - " & ex.Message & vbCrLf & ex.StackTrace)
			Else
				WriteToDebugLog(Now() & ">> Image Tag Replacement Failed: " & ex.Source & " - " & ex.Message)
			End If
			' Attachments already added and replacements already made are kept. The caller gets a
			' partly converted body, and the failure is signalled only through this shared flag.
			blnCriticalError = True
		End Try

		' Links that produced no image are left as they were in the returned body.
		Return strMessageBody

	End Function

	''' <summary>
	''' The token is matched case-insensitively, so "[baseurl]" is replaced too; the log line is
	''' written only when the token is present.
	''' </summary>
	Function ReplaceBaseURL(ByVal strMessage As String) As String

        If InStr(strMessage, "[BASEURL]", vbTextCompare) > 0 Then
            WriteToDebugLog(Now() & ">> Replace tag [BASEURL] with """ & strVersaSRSBaseURL & """")
            strMessage = Replace(strMessage, "[BASEURL]", strVersaSRSBaseURL, 1, -1, vbTextCompare)
        End If

        Return strMessage

    End Function

    Function Update_RecordPriority(intRecordID As Integer, intRecordTypeID As Integer, intSiteID As Integer, intPriorityID As Integer) As Boolean

        WriteToDebugLog(Now() & ">> Update the Record Priority")
        Dim ReturnValue As Boolean = False
        Dim intSysRep As Integer = 0
        Dim strSQL As String = String.Empty
        Dim intUpdated As Integer = 0

        ' The ^ operator yields a Double that is converted to Integer, giving one bit per site:
        ' site 3 gives 8. A site number of 31 or more does not fit, and the conversion throws
        ' before the Try is reached.
        intSysRep = 2 ^ intSiteID

        ' Only record types 1, 4 and 8 map to a table. Any other type leaves strSQL empty, so no
        ' row can be updated and the function returns False.
        Select Case intRecordTypeID
            Case 1 'incident
                strSQL = "UPDATE tbl_Calls SET PriorityID = " & intPriorityID.ToString & ", SysReplication = " & intSysRep.ToString & ", LastUpdated = '" & AlreRen.belroLor.Library.DBTools.DBDateWriteFormat(Now) & "' WHERE CallID = " & intRecordID.ToString
            Case 4 'problem
                strSQL = "UPDATE tbl_Problems SET PriorityID = " & intPriorityID.ToString & ", SysReplication = " & intSysRep.ToString & ", LastUpdated = '" & AlreRen.belroLor.Library.DBTools.DBDateWriteFormat(Now) & "' WHERE ProblemID = " & intRecordID.ToString
            Case 8 'change request
                strSQL = "UPDATE tbl_ChangeRequests SET PriorityID = " & intPriorityID.ToString & ", SysReplication = " & intSysRep.ToString & ", LastUpdated = '" & AlreRen.belroLor.Library.DBTools.DBDateWriteFormat(Now) & "' WHERE ChangeRequestID = " & intRecordID.ToString
        End Select

        Try
            ' A new Database object is built from strConnect on every call. Connection or SQL
            ' errors are logged and swallowed rather than rethrown.
            Dim objDB As Database = New SqlDatabase(strConnect)

            intUpdated = objDB.ExecuteNonQuery(CommandType.Text, strSQL)
        Catch ex As Exception
            WriteToDebugLog(Now() & ">> Update_RecordPriority Failed: " & ex.Source & " - " & ex.Message)
        End Try

        ' True means at least one row matched the record ID. A missing record and a failed command
        ' both return False.
        If intUpdated > 0 Then ReturnValue = True

        Return ReturnValue

    End Function

#End Region


End Class
