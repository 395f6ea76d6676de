' Turns parts of an incoming email into record data: one path copies a braced {ActionUpdate} block
' from a message body into a TaskDetails object, and two parallel paths store an HTML message's
' embedded images and rewrite the body to point at them. Process_EmbeddedObjects handles
' EasyMail-parsed messages and Process_EWSEmbeddedObjects handles Exchange Web Services messages.
' Each writes at most one audit-log entry per message and keeps the returned action count. It
' passes that count, a per-call GUID and a sequence number to Add_EmbeddedAttachment, directly or
' through ExtractEmbeddedObjects. The same three values go into the rewritten image URLs, so
' stored rows and links must stay in step.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.IO
Imports Quiksoft.EasyMail.Parse
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Microsoft.Exchange.WebServices.Data
Imports AlreRen.belroLor.Library
Imports System.Xml

Partial Public Class dalvaRia

    ''' <summary>
    ''' Reads StatusID, PercentComplete, RiskID, Notes and Resolution from the first
    ''' {ActionUpdate}...{/ActionUpdate} span in the body and copies only the values found onto
    ''' oTaskDetails1. It returns False, leaving the task untouched, when either marker is missing
    ''' or the span fails to parse.
    ''' </summary>
    Public Function Process_TaskUpdateXML(ByVal strBody As String, ByRef oTaskDetails1 As TaskDetails) As Boolean
        Dim blnOK As Boolean = True
        Dim strXML As String = String.Empty
        Dim intStartIndex As Integer = 0
        Dim intEndIndex As Integer = 0
        Dim intStatusID As Integer = 0
        Dim intPercentComplete As Integer = 0
        Dim intRiskID As Integer = 0
        Dim strNotes As String = String.Empty
        Dim strResolution As String = String.Empty
        Dim OXML As New XmlDocument
        ' With no resolver, LoadXml does not fetch external DTDs or entities named in the mail
        ' text.
        OXML.XmlResolver = Nothing
        Dim DFT As New DateFormatTools(strConnect, Regions.USA)
        DFT.Region = intRegionID

        ' -99 marks "not supplied" for the numeric fields, so an element whose text is literally
        ' -99 is treated as absent.
        intStatusID = -99
        intPercentComplete = -99
        intRiskID = -99
        strNotes = ""
        strResolution = ""

        Try
            'Take the email body taging and convert it to XML for processing
            intStartIndex = InStr(strBody, "{ActionUpdate}", CompareMethod.Text)
            ' InStr is 1-based and case-insensitive, so 0 means not found; the end marker is
            ' searched from the start of the body, not after the start marker.
            intEndIndex = InStr(strBody, "{/ActionUpdate}", CompareMethod.Text)

            strXML = ""
            If intStartIndex <> 0 And intEndIndex <> 0 Then
                ' The length adds 15, the length of "{/ActionUpdate}", so the span ends on that
                ' tag's closing brace. With start 5 and end 40 the length is 50, covering
                ' positions 5 to 54. An end marker before the start gives a negative length, and
                ' Mid throws into the outer handler.
                strXML = Mid(strBody, intStartIndex, (intEndIndex + 15) - intStartIndex)
            End If

            If strXML <> "" Then
                ' Every brace in the span is converted, including braces inside the field text,
                ' which then become markup characters for the parser.
                strXML = Replace(strXML, "{", "<")
                strXML = Replace(strXML, "}", ">")

                OXML.LoadXml(strXML)

                Try
                    ' A missing element makes Item(0) return Nothing, and reading its text throws
                    ' into this Catch. Non-numeric text simply leaves -99. Numeric text outside
                    ' Integer range also throws here, and fractional text is rounded by CInt.
                    If IsNumeric(OXML.GetElementsByTagName("StatusID").Item(0).InnerText) Then
                        intStatusID = CInt(OXML.GetElementsByTagName("StatusID").Item(0).InnerText)
                    End If
                Catch
                    intStatusID = -99
                End Try

                Try
                    If IsNumeric(OXML.GetElementsByTagName("PercentComplete").Item(0).InnerText) Then
                        intPercentComplete = CInt(OXML.GetElementsByTagName("PercentComplete").Item(0).InnerText)
                    End If
                Catch
                    intPercentComplete = -99
                End Try

                Try
                    If IsNumeric(OXML.GetElementsByTagName("RiskID").Item(0).InnerText) Then
                        intRiskID = CInt(OXML.GetElementsByTagName("RiskID").Item(0).InnerText)
                    End If
                Catch
                    intRiskID = -99
                End Try

                Try
                    ' A missing Notes element yields "", which the update step below treats the
                    ' same as no notes.
                    strNotes = OXML.GetElementsByTagName("Notes").Item(0).InnerText
                Catch
                    strNotes = ""
                End Try

                Try
                    strResolution = OXML.GetElementsByTagName("Resolution").Item(0).InnerText
                Catch
                    strResolution = ""
                End Try
            Else
                ' No complete marker pair was found, so nothing is applied.
                blnOK = False
            End If
        Catch ex As Exception
            ' Reached when LoadXml rejects the converted span; the per-field Try blocks keep one
            ' bad field from failing the others.
            blnOK = False

            WriteToDebugLog(Now() & " >> Error Processing Task XML: " & ex.Source & " - " & ex.Message)
        End Try

        ' Each field is applied independently, so a message carrying only PercentComplete changes
        ' nothing else on the task.
        If blnOK = True Then
            If intStatusID <> -99 Then
                'Update StatusID
                oTaskDetails1.ActionStatusID = intStatusID
            End If

            If intPercentComplete <> -99 Then
                oTaskDetails1.PercentComplete = intPercentComplete
            End If

            If intRiskID <> -99 Then
                oTaskDetails1.RiskID = intRiskID
            End If

            If strNotes <> "" Then
                'OK but if append action is on then format and add to previous text
                If blnAppendAction = True Then
                    ' When blnAppendAction is True, the newest entry goes first: the timestamp, ":
                    ' ", the new text, a blank line, then the earlier notes.
                    oTaskDetails1.Notes = DFT.DisplayFormat(Now(), True) & ": " & strNotes & vbCrLf & vbCrLf & oTaskDetails1.Notes
                Else
                    oTaskDetails1.Notes = strNotes
                End If
            End If

            If strResolution <> "" Then
                'OK but if append action is on then format and add to previous text
                If blnAppendAction = True Then
                    oTaskDetails1.Resolution = DFT.DisplayFormat(Now(), True) & ": " & strResolution & vbCrLf & vbCrLf & oTaskDetails1.Resolution
                Else
                    oTaskDetails1.Resolution = strResolution
                End If
            End If
        End If

        ' True even when the block held no recognised fields, in which case oTaskDetails1 is
        ' unchanged.
        Return blnOK
    End Function

    ''' <summary>
    ''' Stores each embedded object of an HTML message and returns the HTML body with its stream
    ''' references replaced, either by links keyed on site, action count, record type, sequence
    ''' number and GUID, or by base64 data URIs when intInlineImage is non-zero. It returns "" when
    ''' any step inside the main Try throws.
    ''' </summary>
    Public Function Process_EmbeddedObjects(ByVal intSiteID As Integer, ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal msg As Quiksoft.EasyMail.Parse.EmailMessage) As String
        dim strBody As String = ""
        dim intNewActionCount As Integer = 0
        dim strUpdateGUID As String
        Dim UpdateGUID As Guid = Guid.NewGuid()

        ' The string is captured before UpdateGUID is reused for image-format GUIDs below, so that
        ' reuse does not change the GUID stored with the attachments.
        strUpdateGUID = UpdateGUID.ToString()

        Try
            ' Messages without an HTML part skip straight to the rtfimage step with an empty body,
            ' so they return "".
            If Not (msg.BodyParts.GetBodyPart(BodyPartFormat.HTML) Is Nothing) Then
                Dim strPath As String = String.Empty
                ' The view writes this prefix plus a stream index into its body; the replacement
                ' pass below searches for the same prefix, so the two strings must stay identical.
                Dim view As New HTMLStreamView(msg, strPath & "getstream.aspx?index=")
                Dim streams() As Stream = view.Streams
                WriteToDebugLog(Now() & " >> Processing embedded attachments (Total Count: " & streams.Length - 1 & ")...")

                ' Index 0 is not handled as an embedded object, so the audit entry and storage
                ' happen only when at least one stream follows it.
                If streams.Length > 1 Then
                    'Log to audit table that there's an embedded objects and put the ActionCount into the SeqNum field.
                    Select Case intRecordTypeID
                        Case RECORDTYPE.Call
                            ' The returned count becomes the ActionCount for every stored object
                            ' and link from this message; record types not matched here leave it
                            ' at 0.
                            intNewActionCount = oActionDetails.Update_AuditLog(intRecordID, 0, intSiteID, 81, 1, "Email Embeded Objects", "", "", "", "", "", "", "", 0, 0, 0, 1, "")
                        
                        Case RECORDTYPE.Task
                            Dim oTaskActionDetails As New TaskActionDetails()
                            oTaskActionDetails.ConnectionString = strConnect
                            intNewActionCount = oTaskActionDetails.Update_AuditLog(intRecordID, 0, 0, intSiteID, 81, 1, "Email Embeded Objects", "", "", "", "", "", "", "", 0, 0, 0, 1, "")
                        
                        Case RECORDTYPE.Problem
                            Dim oProblemActionDetails As New ProblemActionDetails()
                            oProblemActionDetails.ConnectionString = strConnect
                            intNewActionCount = oProblemActionDetails.Update_AuditLog(intRecordID, 0, intSiteID, 147, 1, "Email Embeded Objects", "", "", "", "", "", "", "", 0, 0, 0, 1, "")
                        
                        Case RECORDTYPE.ChangeRequest
                            Dim oChangeRequestActionDetails As New ChangeRequestActionDetails()
                            oChangeRequestActionDetails.ConnectionString = strConnect
                            intNewActionCount = oChangeRequestActionDetails.Update_AuditLog(intRecordID, 0, intSiteID, 256, 1, "Email Embeded Objects", "", "", "", "", "", "", "", 0, 0, 0, 1, "")

                        Case 3
                    End Select

                    Dim intStreamLoop As Integer

                    ' The loop index is used as the SeqNum when storing and as the seqnum in the
                    ' rewritten URL, so both passes must use the same numbering.
                    For intStreamLoop = 1 To streams.Length - 1 Step 1
                        Dim ms As New MemoryStream
                        ' Each stream must be a MemoryStream; any other type makes CType throw,
                        ' and the outer handler then returns an empty body.
                        ms = CType(streams(intStreamLoop), MemoryStream)

                        If Not IsNothing(ms) Then
                            ExtractEmbeddedObjects(intSiteID, intRecordID, intRecordTypeID, intNewActionCount, intStreamLoop, strUpdateGUID, ms)
                            'The streams are read again below when images are inlined
                            If intInlineImage = 0 Then
                                ' Only link mode disposes here, because link mode needs nothing
                                ' from the stream in the second pass.
                                ms.Dispose()
                            End If
                        End If
                    Next

                    ' The body is read after storage so it contains the index placeholders that
                    ' the next loop replaces.
                    strBody = view.Body

                    'Replace CID
                    For intStreamLoop = 1 To streams.Length - 1 Step 1
                        Dim strImageCID As String = strPath & "getstream.aspx?index=" & intStreamLoop.ToString()
                        Dim strNewImageURL As String = ""

                        If intInlineImage = 0 Then
                            ' These query values equal those written by ExtractEmbeddedObjects for
                            ' the same index, so the link identifies that stored row.
                            strNewImageURL = strPath & "getstream.aspx?siteid=" & intSiteID.ToString() & "&actioncount=" & intNewActionCount.ToString() & "&recordtypeid=" & intRecordTypeID.ToString() & "&seqnum=" & intStreamLoop.ToString() & "&updateguid=" & strUpdateGUID
                        Else
                            Dim strImageBase64Encode As String = String.Empty
                            Dim strContentType As String = String.Empty
                            Dim ms As New MemoryStream
                            ms = CType(streams(intStreamLoop), MemoryStream)

                            If Not IsNothing(ms) Then
                                Try
                                    Try
                                        Dim imgFormat As ImageFormat

                                        'Figure out the image format
                                        Using bmpImage As New Bitmap(ms)
                                            ' Decoding the bitmap only reads the format; streams
                                            ' that are not images throw and fall to the inner
                                            ' Catch, leaving the placeholder as it is.
                                            imgFormat = bmpImage.RawFormat
                                        End Using

                                        UpdateGUID = imgFormat.Guid

                                        If UpdateGUID = ImageFormat.Bmp.Guid Then
                                            'This image is a Bitmap.
                                            strContentType = "image/x-ms-bmp"
                                        ElseIf UpdateGUID = ImageFormat.Jpeg.Guid Then
                                            'This image is a JPEG.
                                            strContentType = "image/jpg"
                                        ElseIf UpdateGUID = ImageFormat.Gif.Guid Then
                                            'This image is a GIF.
                                            strContentType = "image/gif"
                                        ElseIf UpdateGUID = ImageFormat.Png.Guid Then
                                            strContentType = "image/png"

                                        ElseIf UpdateGUID = ImageFormat.Tiff.Guid Then
                                            'This image is a TIFF.
                                            strContentType = "image/tif"

                                        Else
                                            strContentType = ""
                                        End If

                                        ' Formats outside the list give no content type, so no URL
                                        ' is built and the placeholder stays in the body.
                                        If strContentType <> "" Then
                                            WriteToDebugLog("Converting Image to Base64 Encoding... ")
                                            ' ToArray copies all data regardless of the position
                                            ' left by the Bitmap read.
                                            strImageBase64Encode = Convert.ToBase64String(ms.ToArray())
                                            strNewImageURL = "data:" & strContentType & ";base64," & strImageBase64Encode
                                        End If
                                    Catch ex As System.Exception
                                        strNewImageURL = ""
                                        WriteToDebugLog("Cannot convert memory stream to Base64 Encoding... " & vbCrLf & "  Source:  " & ex.Source & vbCrLf & "  Error: " & ex.Message)
                                    End Try
                                Finally
                                    ms.Dispose()
                                End Try
                            End If
                        End If

                        If strNewImageURL <> "" Then
                            ' The lookahead stops index=1 from matching inside index=10 or
                            ' index=12. Each $ is doubled so Regex.Replace inserts it literally
                            ' instead of as a group reference.
                            strBody = Regex.Replace(strBody, Regex.Escape(strImageCID) & "(?![0-9])", strNewImageURL.Replace("$", "$$"))
                        End If

                    Next
                End If
            End If

            WriteToDebugLog(Now() & " >> Finished processing embedded attachments...")
        Catch ex As System.Exception
            ' Any failure while storing or rewriting discards the whole body, including failures
            ' raised by the database insert.
            strBody = ""
            WriteToDebugLog(Now() & " >> Error Processing Embedded Objects For Record # " & intRecordID.ToString() & " RecordTypeID = " & intRecordTypeID.ToString() & ": " & ex.Source & " - " & ex.Message)
        End Try

        Try
            If strBody <> "" Then
                ' Only the first rtfimage: occurrence is located, and the tag around it is
                ' replaced by a horizontal rule.
                If strBody.IndexOf("rtfimage:") <> -1 Then
                    Dim inIndex As Integer = strBody.IndexOf("rtfimage:")
                    Dim inStart As Integer = 0
                    Dim inEnd As Integer = 0
                    Dim strtoReplace As String

                    inStart = InStrRev(strBody, "<", inIndex, CompareMethod.Text)
                    ' IndexOf is 0-based while InStrRev, InStr and Mid are 1-based. For "ab<img
                    ' src=rtfimage:x>", inIndex is 11, inStart is 3, the ">" is found at 12 in the
                    ' substring, and inEnd is 23. Mid then takes 20 characters, exactly "<img
                    ' src=rtfimage:x>". The ">" must fall within 250 characters of that point.
                    inEnd = InStr(Mid(strBody, inIndex, 250), ">", CompareMethod.Text) + inIndex
                    strtoReplace = Mid(strBody, inStart, inEnd - inStart)

                    ' Every identical copy of that tag text is replaced, not just the first.
                    strBody = Replace(strBody, strtoReplace, "<hr />", , , CompareMethod.Text)

                End If
            End If
        Catch ex As System.Exception
            WriteToDebugLog(Now() & " >> Error Processing Embedded Rich Text Support For Record # " & intRecordID.ToString() & " RecordTypeID = " & intRecordTypeID.ToString() & ": " & ex.Source & " - " & ex.Message)
        End Try

        Return strBody
    End Function

    ''' <summary>
    ''' Does the same work as Process_EmbeddedObjects for an Exchange Web Services message, working
    ''' from its attachments and "cid:" references instead of indexed streams. A plain-text body
    ''' returns "".
    ''' </summary>
    Public Function Process_EWSEmbeddedObjects(ByVal intSiteID As Integer, ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByRef EWSEmailMessage As Microsoft.Exchange.WebServices.Data.EmailMessage) As String
        Dim intLoop As Integer = 0
        Dim strBody As String = String.Empty
        Dim intActionCount As Integer = 0
        Dim strUpdateGUID As String = Guid.NewGuid().ToString()
        Dim strImageExtension As String = String.Empty
        Dim strCurrentURL As String = String.Empty

        Dim strImageCID As String = String.Empty
        Dim strNewImageURL As String = String.Empty
        Dim intEmbeddedImageSeqNum As Integer = 0

        Dim blnProcess As Boolean = False


        Try
            If EWSEmailMessage.Body.BodyType = BodyType.HTML Then
                ' The logged count covers all attachments, including ones skipped below.
                WriteToDebugLog(Now() & " >> Processing embedded attachments (Total Count: " & EWSEmailMessage.Attachments.Count & ")...")

                strBody = EWSEmailMessage.Body.Text

                For intLoop = 0 To EWSEmailMessage.Attachments.Count - 1 Step 1
                    strImageExtension = ""
                    blnProcess = False

                    ' Only file attachments are considered; item attachments are ignored.
                    If TypeOf EWSEmailMessage.Attachments(intLoop) Is FileAttachment Then
                        Dim oAttachment As FileAttachment = CType(EWSEmailMessage.Attachments(intLoop), FileAttachment)


                        ' When intEWSExchangeVersion is 1 every file attachment is processed
                        ' whether or not it is flagged inline; otherwise only inline ones are.
                        If intEWSExchangeVersion = 1 Then
                            blnProcess = True
                        Else
                            If oAttachment.IsInline Then
                                blnProcess = True
                            End If
                        End If

                        If blnProcess = True Then

                            ' Types not listed give no extension, so the attachment is loaded but
                            ' neither stored nor substituted into the body.
                            Select Case oAttachment.ContentType.ToString

                                Case "image/png"
                                    strImageExtension = "png"

                                Case "image/gif"
                                    strImageExtension = "gif"

                                Case "image/jpg", "image/jpeg"
                                    strImageExtension = "jpg"

                                Case "image/swf"
                                    strImageExtension = "swf"
                                Case Else
                                    strImageExtension = ""
                            End Select

                            ' The number counts every processed attachment, including unsupported
                            ' types, so stored sequence numbers can skip. Inline png, pdf and gif
                            ' attachments get 1, 2 and 3, and only 1 and 3 are stored.
                            intEmbeddedImageSeqNum = intEmbeddedImageSeqNum + 1

                            ' The audit entry is written once, on the first processed attachment,
                            ' and its count is reused for the rest.
                            If intEmbeddedImageSeqNum = 1 Then
                                'Log to audit table that there's an embedded objects and put the ActionCount into the SeqNum field.
                                Select Case intRecordTypeID
                                    Case RECORDTYPE.Call
                                        intActionCount = oActionDetails.Update_AuditLog(intRecordID, 0, intSiteID, 81, 1, "Email Embeded Objects", "", "", "", "", "", "", "", 0, 0, 0, 1, "")

                                    Case RECORDTYPE.Task
                                        Dim oTaskActionDetails As New TaskActionDetails()
                                        oTaskActionDetails.ConnectionString = strConnect
                                        intActionCount = oTaskActionDetails.Update_AuditLog(intRecordID, 0, 0, intSiteID, 81, 1, "Email Embeded Objects", "", "", "", "", "", "", "", 0, 0, 0, 1, "")

                                    Case RECORDTYPE.Problem
                                        Dim oProblemActionDetails As New ProblemActionDetails()
                                        oProblemActionDetails.ConnectionString = strConnect
                                        intActionCount = oProblemActionDetails.Update_AuditLog(intRecordID, 0, intSiteID, 147, 1, "Email Embeded Objects", "", "", "", "", "", "", "", 0, 0, 0, 1, "")

                                    Case RECORDTYPE.ChangeRequest
                                        Dim oChangeRequestActionDetails As New ChangeRequestActionDetails()
                                        oChangeRequestActionDetails.ConnectionString = strConnect
                                        intActionCount = oChangeRequestActionDetails.Update_AuditLog(intRecordID, 0, intSiteID, 256, 1, "Email Embeded Objects", "", "", "", "", "", "", "", 0, 0, 0, 1, "")

                                    Case 3
                                        'Do nothing for now - eLearning does not have audit trail as of 453.
                                End Select

                            End If

                            Dim strFileName As String = String.Empty
                            Dim intFileLen As Integer = 0
                            Dim ms As New MemoryStream
                            ' Downloads the attachment content into the stream, which every later
                            ' step reads.
                            oAttachment.Load(ms)

                            ' Record ID, record type, action count and sequence number joined by
                            ' underscores, e.g. "1200_4_5_1.png" for record 1200, type 4, action
                            ' 5, first attachment.
                            strFileName = intRecordID.ToString & "_" & intRecordTypeID.ToString & "_" & intActionCount.ToString & "_" & intEmbeddedImageSeqNum.ToString


                            If strImageExtension <> "" Then
                                WriteToDebugLog(Now() & " >> Embedded Attachment Content Type:" & oAttachment.ContentType.ToString)
                                WriteToDebugLog(Now() & " >> Embedded Attachment Content ID:" & oAttachment.ContentId.ToString)
                                strFileName = strFileName & "." & strImageExtension


                                intFileLen = CType(ms.Length, Integer)

                                ' ToArray copies only the stream's data, and intFileLen carries
                                ' the same length.
                                Add_EmbeddedAttachment(intSiteID, strFileName, intFileLen, ms.ToArray(), intRecordID, intRecordTypeID, intActionCount, intEmbeddedImageSeqNum, strUpdateGUID)

                                ' HTML bodies reference inline parts by "cid:" plus the
                                ' Content-ID, so that text is what gets replaced.
                                strImageCID = "cid:" & oAttachment.ContentId.ToString

                                If intInlineImage = 0 Then
                                    strNewImageURL = strCurrentURL & "getstream.aspx?siteid=" & intSiteID.ToString() & "&actioncount=" & intActionCount.ToString() & "&recordtypeid=" & intRecordTypeID.ToString() & "&seqnum=" & intEmbeddedImageSeqNum.ToString() & "&updateguid=" & strUpdateGUID
                                Else
                                    WriteToDebugLog("Converting Image to Base64 Encoding... ")
                                    Dim strImageBase64Encode As String = String.Empty
                                    ' GetBuffer may be longer than the data, so only ms.Length
                                    ' bytes are encoded.
                                    strImageBase64Encode = Convert.ToBase64String(ms.GetBuffer(), 0, CType(ms.Length, Integer))
                                    strNewImageURL = "data:" & oAttachment.ContentType.ToString & ";base64," & oUtils.ConvertToSpecialChars(strImageBase64Encode)
                                End If

                                ' A case-insensitive Replace that rewrites every reference to this
                                ' Content-ID.
                                strBody = Replace(strBody, strImageCID, strNewImageURL, , , CompareMethod.Text)

                            End If


                            ms = Nothing
                            oAttachment = Nothing
                        End If
                    End If

                Next
            End If

            WriteToDebugLog(Now() & " >> Finished processing embedded attachments...")

        Catch ex As System.Exception
            ' As in the EasyMail path, any failure empties the returned body.
            strBody = ""
            WriteToDebugLog(Now() & " >> Error Processing EWS Embedded Objects For Record # " & intRecordID.ToString() & " RecordTypeID = " & intRecordTypeID.ToString() & ": " & ex.Source & " - " & ex.Message)
        End Try


        Try
            If strBody <> "" Then
                ' Same single-tag rtfimage replacement as in Process_EmbeddedObjects, with the
                ' same index arithmetic.
                If strBody.IndexOf("rtfimage:") <> -1 Then
                    Dim inIndex As Integer = strBody.IndexOf("rtfimage:")
                    Dim inStart As Integer = 0
                    Dim inEnd As Integer = 0
                    Dim strtoReplace As String

                    inStart = InStrRev(strBody, "<", inIndex, CompareMethod.Text)
                    inEnd = InStr(Mid(strBody, inIndex, 250), ">", CompareMethod.Text) + inIndex
                    strtoReplace = Mid(strBody, inStart, inEnd - inStart)

                    strBody = Replace(strBody, strtoReplace, "<hr />", , , CompareMethod.Text)

                End If
            End If
        Catch ex As System.Exception
            WriteToDebugLog(Now() & " >> Error Processing EWS Embedded Rich Text Support For Record # " & intRecordID.ToString() & " RecordTypeID = " & intRecordTypeID.ToString() & ": " & ex.Source & " - " & ex.Message)
        End Try


        Return strBody
    End Function

    ''' <summary>
    ''' Picks a file extension by comparing leading bytes of the stream's buffer with fixed values,
    ''' builds the same file name pattern as the EWS path, and stores the bytes. A null stream
    ''' stores nothing; the result is True either way.
    ''' </summary>
    Public Function ExtractEmbeddedObjects(ByVal intSiteID As Integer, ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intActionCount As Integer, ByVal intEmbeddedSeqNum As Integer, ByVal strUpdateGUID As String, ByVal ms As MemoryStream) As Boolean

        Dim strFileName As String = ""
        Dim strFileExt As String = ""
        Dim intFileLen As Integer = 0

        If Not ms Is Nothing Then
            'Save the file

            WriteToDebugLog(Now() & " >> Extracting embedded attachment (" & intEmbeddedSeqNum & ")")

            ' The checks run in order and the first match wins. The second check reads offsets 6
            ' to 8 rather than 0 to 2, so the buffer must be at least nine bytes long or the index
            ' throws to the caller.
            If ms.GetBuffer(0) = 70 And ms.GetBuffer(1) = 87 And ms.GetBuffer(2) = 83 Then
                'Filename extension is "swf"
                strFileExt = "swf"

            ElseIf ms.GetBuffer(6) = 74 And ms.GetBuffer(7) = 70 And ms.GetBuffer(8) = 73 Then

                'Filename extension is "jpg"
                strFileExt = "jpg"

            ElseIf ms.GetBuffer(0) = 71 And ms.GetBuffer(1) = 73 And ms.GetBuffer(2) = 70 Then

                'Filename extension is "gif"
                strFileExt = "gif"

            ElseIf ms.GetBuffer(0) = 66 And ms.GetBuffer(1) = 77 Then

                'Filename extension is "bmp"
                strFileExt = "bmp"
            Else
                'No known filename extension
                strFileExt = ""
            End If

            strFileName = intRecordID.ToString & "_" & intRecordTypeID.ToString & "_" & intActionCount.ToString & "_" & intEmbeddedSeqNum.ToString
            ' Unrecognised content is still stored, under a name with no extension.
            If strFileExt <> "" Then
                strFileName = strFileName & "." & strFileExt
            End If

            ' The conversion assumes the stream is no larger than Integer allows.
            intFileLen = CType(ms.Length, Integer)

            Add_EmbeddedAttachment(intSiteID, strFileName, intFileLen, ms.ToArray(), intRecordID, intRecordTypeID, intActionCount, intEmbeddedSeqNum, strUpdateGUID)  'UpdateGUID ties the attachment to its audit log entry

        End If

        Return True

    End Function

    ''' <summary>
    ''' Inserts one embedded object into the attachment table for the record type, with the record
    ''' ID in that type's ID column. It returns the rows affected. Record type 3 returns 0 without
    ''' touching the database.
    ''' </summary>
    Public Function Add_EmbeddedAttachment(ByVal intSiteID As Integer, ByVal strFilename As String, ByVal intFileLen As Integer, ByVal byteArray As Array, ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intActionCount As Integer, ByVal intSeqNum As Integer, ByVal strUpdateGUID As String) As Integer
        ' Audit log attachment
        ' Purpose: Adds email attachment
        WriteToDebugLog(Now() & " >> Add to database embedded attachment """ & strFilename & """")


        Dim intSysReplication As Integer = 0
        ' A single bit at the site's position: site 3 gives 8. CInt throws for site IDs of 31 or
        ' more, since the power no longer fits in an Integer.
        intSysReplication = CInt(Math.Pow(2, intSiteID))
        Dim db As SqlDatabase = New SqlDatabase(strConnect)

        Dim dbCmd As DbCommand

        Select Case intRecordTypeID
            Case RECORDTYPE.Call
                Dim strFieldList As String = "(CallID, ActionCount, SeqNum, FileName, FileSize, FileObject, UpdateGUID, SiteID, SysReplication)"
                Dim strValues As String = "(@CallID, @ActionCount, @SeqNum, @FileName, @FileSize, @FileObject, @UpdateGUID, @SiteID, @SysReplication)"

                ' strSQL is not declared in this method, so this shared field is overwritten on
                ' every call.
                strSQL = "INSERT INTO tbl_CallAuditAttach " + strFieldList + " VALUES " + strValues
            Case RECORDTYPE.Task
                Dim strFieldList As String = "(TaskID, ActionCount, SeqNum, FileName, FileSize, FileObject, UpdateGUID, SiteID, SysReplication)"
                Dim strValues As String = "(@TaskID, @ActionCount, @SeqNum, @FileName, @FileSize, @FileObject, @UpdateGUID, @SiteID, @SysReplication)"

                strSQL = "INSERT INTO tbl_ActionAuditAttach " + strFieldList + " VALUES " + strValues
            Case RECORDTYPE.Problem
                Dim strFieldList As String = "(ProblemID, ActionCount, SeqNum, FileName, FileSize, FileObject, UpdateGUID, SiteID, SysReplication)"
                Dim strValues As String = "(@ProblemID, @ActionCount, @SeqNum, @FileName, @FileSize, @FileObject, @UpdateGUID, @SiteID, @SysReplication)"

                strSQL = "INSERT INTO tbl_ProblemAuditAttach " + strFieldList + " VALUES " + strValues
            Case RECORDTYPE.ChangeRequest
                Dim strFieldList As String = "(ChangeRequestID, ActionCount, SeqNum, FileName, FileSize, FileObject, UpdateGUID, SiteID, SysReplication)"
                Dim strValues As String = "(@ChangeRequestID, @ActionCount, @SeqNum, @FileName, @FileSize, @FileObject, @UpdateGUID, @SiteID, @SysReplication)"

                strSQL = "INSERT INTO tbl_ChangeRequestAuditAttach " + strFieldList + " VALUES " + strValues
            Case 3
                'Right now there is no filestore for eLearning
                Return 0

        End Select

        ' All values below are bound as parameters, so file names from mail text are never spliced
        ' into the SQL.
        dbCmd = db.GetSqlStringCommand(strSQL)

        ' Only the ID parameter differs between tables; it must match the column named in the
        ' chosen statement.
        Select Case intRecordTypeID
            Case RECORDTYPE.Call
                db.AddInParameter(dbCmd, "@CallID", SqlDbType.Int, intRecordID)
            Case RECORDTYPE.Task
                db.AddInParameter(dbCmd, "@TaskID", SqlDbType.Int, intRecordID)
            Case RECORDTYPE.Problem
                db.AddInParameter(dbCmd, "@ProblemID", SqlDbType.Int, intRecordID)
            Case RECORDTYPE.ChangeRequest
                db.AddInParameter(dbCmd, "@ChangeRequestID", SqlDbType.Int, intRecordID)
            Case 3
                'Right now there is no filestore for eLearning
        End Select

        db.AddInParameter(dbCmd, "@ActionCount", SqlDbType.Int, intActionCount)
        db.AddInParameter(dbCmd, "@SeqNum", SqlDbType.Int, intSeqNum)
        db.AddInParameter(dbCmd, "@FileName", SqlDbType.NVarChar, strFilename)
        db.AddInParameter(dbCmd, "@FileSize", SqlDbType.Int, intFileLen)
        ' The bytes are sent as VarBinary; FileSize is passed separately and is not checked
        ' against the array length.
        db.AddInParameter(dbCmd, "@FileObject", SqlDbType.VarBinary, byteArray)
        db.AddInParameter(dbCmd, "@UpdateGUID", SqlDbType.NVarChar, strUpdateGUID)
        db.AddInParameter(dbCmd, "@SiteID", SqlDbType.Int, intSiteID)
        db.AddInParameter(dbCmd, "@SysReplication", SqlDbType.Int, intSysReplication)

        Dim rowsAffected As Integer
        ' Errors are not caught here, so a failed insert reaches the calling Try and empties the
        ' body that caller returns.
        rowsAffected = db.ExecuteNonQuery(dbCmd)

        ' release resources before exit
        dbCmd.Dispose()
        dbCmd = Nothing
        db = Nothing

        Return rowsAffected
    End Function

End Class
