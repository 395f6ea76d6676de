' Reads lookup tables and active mailbox settings from SQL Server into DataSets. It also works out
' a record's due date from its queue's business hours and per-priority response minutes, and
' stores each attachment of an incoming mail through Add_Attachment. The Get_ functions share the
' class fields strSQL and strConnect. On failure they return the DataSet created before the query,
' which then holds no tables. Get_DueDate builds a date string with MinsToTime and parses it back,
' falling back to the current time plus any shift. Process_Attachments reads either the parsed
' MIME message or the EWS message, chosen by the intMailProtocol field, and tags every attachment
' stored in one call with the same GUID.
Imports System.IO
Imports System.Security
Imports IMAP4.Net
Imports MailBee
Imports MailBee.Mime
Imports MailBee.ImapMail
Imports POP3.Net
Imports SSL.Net
Imports AlreRen.belroLor.Library
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports Parse.Net
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports System.Net.Security
Imports Quiksoft.EasyMail.Parse

Partial Public Class dalvaRia

    ''' <summary>
    ''' Returns every tbl_ReceivedBy row ordered by ID, in a table renamed "ReceivedBy" so callers
    ''' can look it up by name instead of index.
    ''' </summary>
    Public Function Get_ReceivedBy() As DataSet

        WriteToDebugLog(Now & " >> Populating the Received By dataset")

        Dim dsBy As New DataSet

        Try

            strSQL = "SELECT ReceivedByID, ReceivedByTitle From tbl_ReceivedBy ORDER BY ReceivedByID"

            dsBy = New SqlDatabase(strConnect).ExecuteDataSet(CommandType.Text, strSQL)

            dsBy.Tables(0).TableName = "ReceivedBy"

        Catch ex As SqlException
            ' Only a SqlException raises blnCriticalError; any other failure is logged and the
            ' caller still gets a DataSet back.
            WriteToDebugLog(Now & " >> Error connecting to SQL Server - " & ex.Message)
            blnCriticalError = True
        Catch ex As Exception
            WriteToDebugLog(Now & " >> Failed to load Received By DataSet - " & ex.Message)
        End Try

        ' If ExecuteDataSet threw, this is still the empty DataSet created above, so callers
        ' should check its table count before using Tables(0).
        Return dsBy

    End Function

    ''' <summary>
    ''' Same pattern as Get_ReceivedBy for tbl_CallType: ordered by ID, table renamed "CallType",
    ''' empty DataSet and possibly blnCriticalError on failure.
    ''' </summary>
    Public Function Get_CallType() As DataSet

        WriteToDebugLog(Now & " >> Populating the Call Type dataset")

        Dim dsCall As New DataSet

        Try

            strSQL = "SELECT CallTypeID, CallTypeTitle From tbl_CallType ORDER BY CallTypeID"

            dsCall = New SqlDatabase(strConnect).ExecuteDataSet(CommandType.Text, strSQL)

            dsCall.Tables(0).TableName = "CallType"

        Catch ex As SqlException
            WriteToDebugLog(Now & " >> Error connecting to SQL Server - " & ex.Message)
            blnCriticalError = True
        Catch ex As Exception
            WriteToDebugLog(Now & " >> Failed to load CallTypes DataSet - " & ex.Message)
        End Try

        Return dsCall

    End Function

    ''' <summary>
    ''' Loads connection settings for mail accounts, one row per mailbox, ordered by MailboxID, in a
    ''' table named "MailAccounts".
    ''' </summary>
    Public Function Get_MailAccounts() As DataSet

        Dim dsMails As New DataSet

        WriteToDebugLog(Now & " >> Populating the Mail Accounts dataset")

        Try

            ' Only rows with Status = 1 are returned, so disabled mailboxes never reach the
            ' caller.
            strSQL = "SELECT MailboxID, MailServer, MailServerTimeout, MailboxProfile, MailboxPassword, MailboxPort, MailboxSSL, " & _
                "MailboxAuthMode, MailboxQueueID, MailProtocol " & _
               "FROM tbl_MailBoxes " & _
               "WHERE Status = 1 " & _
               "ORDER BY MailboxID"

            dsMails = New SqlDatabase(strConnect).ExecuteDataSet(CommandType.Text, strSQL)

            dsMails.Tables(0).TableName = "MailAccounts"

        Catch ex As SqlException
            WriteToDebugLog(Now & " >> Error connecting to SQL Server - " & ex.Message)
            blnCriticalError = True
        Catch ex As Exception
            WriteToDebugLog(Now & " >> Failed to load Mail Accounts DataSet - " & ex.Message)
        End Try

        Return dsMails

    End Function

    ''' <summary>
    ''' Two modes, chosen by the AbsoluteMins flag of the queue/priority row. Business mode spends
    ''' the response minutes only inside the queue's daily Start–End window on Monday–Friday.
    ''' Absolute mode adds them to the call time directly. When the queue or priority data is
    ''' missing, or NumMins is not positive in business mode, the result is the current time plus
    ''' intTimeShift. Database errors are not caught here and reach the caller.
    ''' </summary>
    Public Function Get_DueDate(ByVal intQueueID As Integer, _
                                ByVal intPriority As Integer, _
                                ByVal intTimeShift As Integer, _
                                ByVal datCallDate As DateTime) As DateTime

        WriteToDebugLog(Now & " >> Determining the due date of the record")

        Dim intMinsLeftInBuss As Integer = 0
        Dim intStartTimeInMins As Integer = 0
        Dim intEndTimeInMins As Integer = 0
        Dim intBussTimeWindowInMins As Integer = 0
        Dim intCurrentWeekDay As Integer = 0
        Dim intCallHour As Integer = 0
        Dim intCallMinute As Integer = 0
        Dim intNumMins As Integer = 0
        Dim intCallTimeInMins As Integer = 0
        Dim intDueDateInMins As Integer = 0
        Dim intResponseMinsLeft As Integer = 0
        Dim intDaysLate As Integer = 0

        Dim strDue As String = ""
        Dim blnBuss As Boolean = False

        Dim strTemp As String
        Dim intStartHour As Integer
        Dim intStartMin As Integer
        Dim intEndHour As Integer
        Dim intEndMin As Integer
        Dim blnOnlyWeekdays As Boolean
        Dim intPriorityMins As Integer
        Dim blnAbsoluteMins As Boolean

        ' This value is only the fallback result: every computed due date below is built from
        ' datCallDate, so the time shift affects only the case where no due date can be worked
        ' out.
        Dim objNewDate As DateTime = Now

        '0. Handle any time shift preferences
        If intTimeShift <> 0 Then
            WriteToDebugLog(Now & " >> Time Shift Applied: " & intTimeShift & " min")
            objNewDate = DateAdd(DateInterval.Minute, intTimeShift, objNewDate)
        Else
            WriteToDebugLog(Now & " >> No Time Shift")
        End If

        'Extract queue timezone data
        WriteToDebugLog(Now & " >> Determine the queue settings")

        ' -1 marks a field as not loaded; a missing queue row or any NULL hour/minute column
        ' leaves a -1 behind and skips the whole calculation.
        intStartHour = -1
        intStartMin = -1
        intEndHour = -1
        intEndMin = -1
        blnOnlyWeekdays = False

        strTemp = "SELECT StartHour, StartMin, EndHour, EndMin, OnlyWeekdays " & _
                  "FROM tbl_Queues WHERE QueueID = " & intQueueID.ToString

        Dim objData As New SqlDatabase(strConnect)
        ' The reader is closed before the same SqlDatabase object opens the second reader below.
        Dim dr As SqlDataReader = objData.ExecuteReader(CommandType.Text, strTemp)

        If dr.Read Then

            If Not IsDBNull(dr.Item("StartHour")) Then
                intStartHour = dr.Item("StartHour")
            End If
            If Not IsDBNull(dr.Item("StartMin")) Then
                intStartMin = dr.Item("StartMin")
            End If
            If Not IsDBNull(dr.Item("EndHour")) Then
                intEndHour = dr.Item("EndHour")
            End If
            If Not IsDBNull(dr.Item("EndMin")) Then
                intEndMin = dr.Item("EndMin")
            End If
            If Not IsDBNull(dr.Item("OnlyWeekdays")) Then
                blnOnlyWeekdays = dr.Item("OnlyWeekdays")
            End If

        End If
        dr.Close()

        ' All four window values are required; OnlyWeekdays alone may still be NULL, in which case
        ' it stays False.
        If intStartHour <> -1 And intStartMin <> -1 And intEndHour <> -1 And intEndMin <> -1 Then

            ' Find the system priority number
            WriteToDebugLog(Now & " >> Determine the queue's response times for system priorities")
            strTemp = "SELECT NumMins, AbsoluteMins FROM tbl_QueueDueDates " & _
                "WHERE PriorityID = " & intPriority.ToString & _
                " AND QueueID = " & intQueueID.ToString

            ' -1 again means no matching QueueID/PriorityID row or a NULL NumMins, which leaves
            ' strDue empty and returns the fallback.
            intPriorityMins = -1
            blnAbsoluteMins = False

            dr = objData.ExecuteReader(CommandType.Text, strTemp)

            If dr.Read Then

                If Not IsDBNull(dr.Item("NumMins")) Then
                    intPriorityMins = dr.Item("NumMins")
                End If

                If Not IsDBNull(dr.Item("AbsoluteMins")) Then
                    ' A NULL AbsoluteMins counts as False, so the row is treated as business-hours
                    ' minutes.
                    blnAbsoluteMins = CBool(dr.Item("AbsoluteMins"))
                End If

            End If
            dr.Close()

            If intPriorityMins <> -1 Then

                WriteToDebugLog(Now & " >> Queue data available to calculate due date based on priority")

                ' In business mode below, blnOnlyWeekdays is not consulted: Saturday and Sunday
                ' are always skipped.
                intNumMins = intPriorityMins

                If blnAbsoluteMins = False Then

                    WriteToDebugLog(Now & " >> Not an absolute response time")

                    'Business response times
                    WriteToDebugLog(Now & " >> Convert time to minutes past midnight")
                    ' Start times in an integer
                    intStartTimeInMins = (intStartHour * 60) + intStartMin

                    ' The end time in an integer
                    intEndTimeInMins = (intEndHour * 60) + intEndMin

                    ' The buss operation minutes
                    intBussTimeWindowInMins = intEndTimeInMins - intStartTimeInMins

                    ' Extract call day of week
                    intCurrentWeekDay = Weekday(datCallDate, vbSunday)

                    ' Zero or negative NumMins leaves strDue empty, so the method returns the
                    ' fallback time.
                    If intNumMins > 0 Then

                        WriteToDebugLog(Now & " >> Determines minutes left in a working day")

                        ' Weekday with vbSunday numbers Sunday as 1 through Saturday as 7, so 2 to
                        ' 6 means Monday to Friday. On a weekend the minutes left stay 0, and the
                        ' whole response time rolls into the next business days.
                        intMinsLeftInBuss = 0

                        ' IS it a weekday
                        If intCurrentWeekDay >= 2 And intCurrentWeekDay <= 6 Then

                            ' Extract hour/minutes
                            intCallHour = Hour(datCallDate)
                            intCallMinute = Minute(datCallDate)

                            ' Convert the call time to minutes past midnight
                            WriteToDebugLog(Now & " >> Convert call time to number of minutes past midnight")
                            intCallTimeInMins = 0
                            ' Subtracting 12 and adding 720 gives the same total as hour*60: 14:30
                            ' becomes 2*60+30+720 = 870 minutes past midnight.
                            If intCallHour > 12 Then
                                intCallHour = intCallHour - 12
                                intCallTimeInMins = 720
                            End If
                            intCallTimeInMins = intCallTimeInMins + (intCallHour * 60) + intCallMinute

                            ' The call is during a work time
                            ' How many mins left of working day
                            If intCallTimeInMins >= intStartTimeInMins And intCallTimeInMins <= intEndTimeInMins Then
                                ' A call after the end time on a weekday matches neither case and
                                ' keeps 0 minutes left, pushing the response into the next
                                ' business day.
                                intMinsLeftInBuss = intEndTimeInMins - intCallTimeInMins
                            End If

                            ' The call is before work
                            ' Will take all day with this one
                            If intCallTimeInMins < intStartTimeInMins Then
                                ' Before opening, the whole window is available and the clock is
                                ' moved to the start time, so the due time is counted from
                                ' opening.
                                intMinsLeftInBuss = intEndTimeInMins - intStartTimeInMins
                                intCallTimeInMins = intStartTimeInMins
                            End If

                        End If

                        ' Adjust the response time
                        WriteToDebugLog(Now & " >> Calculate adjusted response time")
                        ' A result of zero or less means the response fits in what remains of the
                        ' call's own day.
                        intResponseMinsLeft = intNumMins - intMinsLeftInBuss

                        ' If the response time is <= minutes left then add on to the call time
                        WriteToDebugLog(Now & " >> Calculate the due date and time")
                        If intResponseMinsLeft <= 0 Then

                            ' Example with a 09:00–17:00 window (540–1020): a call at 10:00 (600)
                            ' with 120 minutes leaves 420 in the day, so the due time is 720,
                            ' which MinsToTime turns into "12:00:00 PM" on the call date.
                            intDueDateInMins = intCallTimeInMins + intNumMins

                            strDue = Year(datCallDate) & "-" & _
                               Month(datCallDate).ToString("00") & "-" & _
                               Day(datCallDate).ToString("00") & " " & _
                               MinsToTime(intDueDateInMins)

                        End If

                        ' Extend into the next buss day until the response time has elapsed...
                        If intResponseMinsLeft > 0 Then

                            ' Walks forward day by day, counting calendar days in intDaysLate, and
                            ' spends one full window on each Monday–Friday. Weekend days count
                            ' toward the date but use no minutes.
                            blnBuss = False
                            intDaysLate = 0

                            ' Keep looping until its a buss
                            Do

                                ' Advance day
                                intCurrentWeekDay = intCurrentWeekDay + 1
                                ' Advance days late count
                                intDaysLate = intDaysLate + 1

                                ' Wraps Saturday (7) to Sunday (1) so the weekday check keeps
                                ' working across weeks.
                                If intCurrentWeekDay = 8 Then
                                    intCurrentWeekDay = 1
                                End If

                                ' IS it buss?
                                If intCurrentWeekDay >= 2 And intCurrentWeekDay <= 6 Then

                                    ' Subtract the days worth of time
                                    intResponseMinsLeft = intResponseMinsLeft - intBussTimeWindowInMins

                                    ' Do we go over
                                    If intResponseMinsLeft <= 0 Then
                                        ' Undoes the last subtraction so intResponseMinsLeft holds
                                        ' the minutes needed into this final day. Example: Friday
                                        ' 16:00 call, 240 minutes, 09:00–17:00 window: 60 used
                                        ' Friday, 180 left, Saturday and Sunday skipped, Monday
                                        ' 180-480 = -300 becomes 180, so the due time is 540+180 =
                                        ' 12:00 Monday with intDaysLate = 3.
                                        intResponseMinsLeft = intResponseMinsLeft + intBussTimeWindowInMins
                                        blnBuss = True
                                    End If
                                End If
                            Loop Until blnBuss = True

                            ' Calc the due time
                            intDueDateInMins = intStartTimeInMins + intResponseMinsLeft
                            ' Only the year, month and day of this date are used; the time of day
                            ' comes from intDueDateInMins.
                            objNewDate = DateAdd("d", intDaysLate, datCallDate)

                            ' Convert the numbers into a real date-time
                            strDue = Year(objNewDate) & "-" & _
                                                        Month(objNewDate).ToString("00") & "-" & _
                                                        Day(objNewDate).ToString("00") & " " & _
                                                        MinsToTime(intDueDateInMins)
                        End If

                    End If

                Else

                    ' Absolute minutes run around the clock and ignore the business window.
                    WriteToDebugLog(Now & " >> An absolute response time")
                    'Absolute response times
                    objNewDate = DateAdd(DateInterval.Minute, intNumMins, datCallDate)

                    If blnOnlyWeekdays = True Then

                        blnBuss = False
                        ' we need to make sure this time is a weekday
                        ' if not keep moving it up one day until it lands on a weekday
                        Do

                            ' Moves a weekend due date forward one day at a time and keeps its
                            ' time of day: a Saturday 14:00 result becomes Monday 14:00.
                            intCurrentWeekDay = Weekday(objNewDate, vbSunday)

                            If intCurrentWeekDay >= 2 And intCurrentWeekDay <= 6 Then
                                blnBuss = True
                            Else
                                ' move out due date to next day
                                objNewDate = DateAdd("d", 1, objNewDate)
                            End If

                        Loop Until blnBuss = True

                    End If

                    ' convert the numbers into a real datetime
                    strDue = Format(objNewDate, "yyyy-MM-dd HH:mm:ss")

                End If

            End If
        End If

        dr = Nothing
        objData = Nothing

        ' The string is rebuilt into a DateTime here. If it is empty or cannot be parsed, for
        ' example after a format change in MinsToTime, the Now-plus-shift fallback is returned
        ' instead.
        If IsDate(strDue) Then
            objNewDate = CDate(strDue)
        End If

        Return objNewDate

    End Function

    ''' <summary>
    ''' Turns minutes past midnight into the time part of the due-date string that Get_DueDate
    ''' parses.
    ''' </summary>
    Public Function MinsToTime(ByVal intNumMins As Integer) As String

        WriteToDebugLog(Now & " >> Converting number of minutes past midnight to actual time")

        ' Take the number of mins after midnight, create the time and AM/PM and return it as a string

        Dim intHours As Integer = 0
        Dim intMins As Integer = 0
        Dim strAmPm As String = ""
        Dim strTime As String

        ' The hours come from integer division and the minutes from the remainder: 870 gives 14
        ' hours and 30 minutes.
        intHours = 0
        intMins = 0

        ' Get number of hours
        intHours = Int(intNumMins / 60)

        ' Get leftover mins
        intMins = intNumMins - (intHours * 60)

        ' am/pm?
        If intRegionID >= 0 Then
            ' With intRegionID zero or above, a 12-hour clock is used: 870 becomes "02:30:00 PM",
            ' 720 stays "12:00:00 PM", and hour 0 gives "00:..AM".
            If intHours >= 12 Then
                strAmPm = "PM"
                If intHours > 12 Then
                    intHours = intHours - 12
                End If
            Else
                strAmPm = "AM"
            End If
        End If

        ' With a negative intRegionID, no AM/PM is added and the hour stays 24-hour, leaving a
        ' trailing space after the seconds, e.g. "14:30:00 ".
        strTime = intHours.ToString("00") & ":" & _
                  intMins.ToString("00") & ":00 " & _
                  strAmPm

        Return strTime

    End Function

    ''' <summary>
    ''' Stores each attachment of one mail, using the EasyMail parsed message for POP3 and IMAP4 and
    ''' the EWS message for EWS. It returns the position of the last attachment attempted, which
    ''' includes ones whose storage failed, or 0 when there are none or the protocol matches neither
    ''' case.
    ''' </summary>
    Public Function Process_Attachments(ByVal objMail As Quiksoft.EasyMail.Parse.EmailMessage, _
                                  ByRef EWSEmailMessage As Microsoft.Exchange.WebServices.Data.EmailMessage, _
                                  ByVal intSiteID As Integer, _
                                  ByVal intRecordID As Integer, _
                                  ByVal intRecordTypeID As Integer, _
                                  ByVal intActionCount As Integer, _
                                  ByVal strTempAttFolder As String) As Integer

        WriteToDebugLog(Now & " >> Checking for email attachments")

        '### Not all mail servers support the Attachments property
        '### To accomodate this, DO NOT simply check objMail.Attachments.Count
        '### You HAVE to do the following:
        '###             If objMail.Attachments.Count > 0 Then
        '### This will use Parse.Net to scan the entire mail object for ATTACHMENT content type parts

        Dim NumAtts As Integer = 0
        Dim Att As Quiksoft.EasyMail.Parse.Attachment
        Dim counter As Integer = 0
        Dim strTempExt As String = String.Empty
        Dim strAttGUID As String

        ' One GUID per call, passed to every Add_Attachment, groups all attachments of this mail.
        strAttGUID = System.Guid.NewGuid().ToString()
        counter = 0

        Select Case intMailProtocol

            Case MAILINPROTOCOL.POP3, MAILINPROTOCOL.IMAP4

                If objMail.Attachments.Count > 0 Then

                    ' Attachments is zero-based, so the one-based counter is shifted by one when
                    ' indexing; the counter itself is the attachment number stored in the
                    ' database.
                    For counter = 1 To objMail.Attachments.Count

                        WriteToDebugLog(Now & " >> Process attachment number " & counter.ToString & " of " & objMail.Attachments.Count.ToString)

                        ' NumAtts is set before the try, so a failed attachment still counts
                        ' toward the returned value.
                        NumAtts = counter

                        Att = objMail.Attachments.Item(counter - 1)

                        Dim strAttName As String = String.Empty
                        Dim strContentId As String = String.Empty
                        Dim longContentSize As Long = 0
                        Dim strContentType As String = String.Empty
                        Dim sizAttachmentFileSize As Long = 0

                        Try

                            'Handle Attachment name translation
                            If intAttMode = AttachmentMode.Generic Then
                                ' Both naming sources go through Correct_Filename; Generic mode
                                ' takes the raw Filename, any other mode takes the library's
                                ' valid-file-name form.
                                strAttName = Correct_Filename(Att.Filename)
                            Else
                                strAttName = Correct_Filename(Att.GetValidFileName)        ' Do not change here to Att.GetFilenameFromContentType() - breaks valid names
                            End If

                            ' An empty name is replaced by a generated one such as
                            ' "Msg_42_Att_3.txt" for record 42, attachment 3.
                            If strAttName = "" Then
                                strAttName = "Msg_" & intRecordID.ToString & "_Att_" & counter.ToString & ".txt"
                            End If

                            WriteToDebugLog(Now & " >> Attachment: " & strAttName)

                            strContentType = Att.EmailMessagePart.ContentType
                            sizAttachmentFileSize = Att.EmailMessagePart.Length

                            WriteToDebugLog(Now & " >> Content Type: " & strContentType)
                            WriteToDebugLog(Now & " >> Content Id: " & Att.EmailMessagePart.ContentID)
                            WriteToDebugLog(Now & " >> Content Size: " & sizAttachmentFileSize)

                            'determine the mime type
                            strTempExt = ".tmp"

                            Try
                                If strAttName.Length > 0 Then
                                    ' The extension is taken from the last dot to the end, dot
                                    ' included, so "report.final.pdf" gives ".pdf". A name without
                                    ' a dot keeps ".tmp". The value is only logged here.
                                    If InStrRev(strAttName, ".", , CompareMethod.Text) > 0 Then
                                        strTempExt = Mid(strAttName, InStrRev(strAttName, ".", , CompareMethod.Text), strAttName.Length - InStrRev(strAttName, ".", , CompareMethod.Text) + 1)
                                    End If
                                End If
                            Catch ex As Exception
                                'do nothing more
                            End Try

                            WriteToDebugLog(Now & " >> Extension: " & strTempExt)

                            ' Create a stream to accept the content...
                            Dim objStream As System.IO.MemoryStream = New MemoryStream()

                            'To get the content of the file into Stream we use save function
                            Att.Save(objStream)
                            ' The stored size is the length of the saved bytes, not the part
                            ' Length logged above.
                            longContentSize = objStream.Length

                            ' The attachment bytes are copied out with ToArray, so the stream can
                            ' be disposed right after.
                            Add_Attachment(intSiteID, strAttName, _
                                            longContentSize, objStream.ToArray, _
                                            intRecordID, intRecordTypeID, intActionCount, _
                                            NumAtts, strAttGUID)

                            objStream.Dispose()

                            WriteToDebugLog(Now & " >> Attachment added to database successfully")

                        Catch ex As Exception
                            ' The per-attachment try keeps one failed attachment from stopping the
                            ' rest of the loop.
                            WriteToDebugLog(Now & " >> Process_Attachments Failed: " & ex.Source & " - " & ex.Message)
                        End Try
                    Next

                End If

            Case MAILINPROTOCOL.EWS

                ' For EWS the HasAttachments flag decides, and items are again read zero-based
                ' with a one-based counter.
                If EWSEmailMessage.HasAttachments Then

                    For counter = 1 To EWSEmailMessage.Attachments.Count

                        WriteToDebugLog(Now & " >> Process attachment number " & counter.ToString)

                        NumAtts = counter
                        Dim EWSAtt As Microsoft.Exchange.WebServices.Data.Attachment
                        EWSAtt = EWSEmailMessage.Attachments.Item(counter - 1)

                        Dim strAttName As String = String.Empty
                        Dim strContentId As String = String.Empty
                        Dim longContentSize As Long = 0
                        Dim sizAttachmentFileSize As Integer = 0

                        Try

                            'Handle Attachment name translation
                            If intAttMode = AttachmentMode.Generic Then
                                ' Both attachment modes use the same EWS Name here.
                                strAttName = Correct_Filename(EWSAtt.Name)
                            Else
                                strAttName = Correct_Filename(EWSAtt.Name)
                            End If

                            If strAttName = "" Then
                                strAttName = "Msg_" & intRecordID.ToString & "_Att_" & counter.ToString & ".txt"
                            End If

                            strTempExt = ".tmp"

                            ' ****************************************
                            ' EWSEmailMessage object only gets loaded with actual MimeContent the first time...

                            Dim IAtt As Microsoft.Exchange.WebServices.Data.ItemAttachment
                            Dim FAtt As Microsoft.Exchange.WebServices.Data.FileAttachment
                            Dim objStream As System.IO.MemoryStream = Nothing

                            ' A file attachment is loaded from the server and its Content bytes
                            ' are wrapped directly in the stream.
                            If TypeOf EWSAtt Is Microsoft.Exchange.WebServices.Data.FileAttachment Then

                                FAtt = DirectCast(EWSAtt, Microsoft.Exchange.WebServices.Data.FileAttachment)
                                FAtt.Load()
                                objStream = New System.IO.MemoryStream(FAtt.Content)

                                WriteToDebugLog(Now & " >> Processing FileAttachment: " & FAtt.Name)

                            ElseIf TypeOf EWSAtt Is Microsoft.Exchange.WebServices.Data.ItemAttachment Then

                                Try

                                    ' An item attachment needs its own Load, and the parent
                                    ' message is also loaded with the MimeContent property.
                                    ' Because EWSEmailMessage is ByRef, the caller sees that
                                    ' loaded property set.
                                    IAtt = DirectCast(EWSAtt, Microsoft.Exchange.WebServices.Data.ItemAttachment)
                                    IAtt.Load()
                                    EWSEmailMessage.Load(New Microsoft.Exchange.WebServices.Data.PropertySet _
                                        (Microsoft.Exchange.WebServices.Data.ItemSchema.MimeContent))

                                    'OVERRIDE the filename with the content type based filename
                                    strAttName = Correct_Filename(IAtt.Name)

                                    WriteToDebugLog(Now & " >> Processing ItemAttachment: " & strAttName)

                                    'determine the mime type
                                    strTempExt = CheckMimeType(IAtt.ContentType)
                                    ' The size is taken from the item attachment only for logging;
                                    ' the stored size is the stream length further down.
                                    sizAttachmentFileSize = IAtt.Size

                                    WriteToDebugLog("           Extension: " & strTempExt)
                                    WriteToDebugLog("           ContentType: " & IAtt.ContentType)
                                    WriteToDebugLog("           ContentId: " & IAtt.ContentId)
                                    WriteToDebugLog("           Content Size: " & sizAttachmentFileSize)

                                    If TypeOf IAtt.Item Is Microsoft.Exchange.WebServices.Data.EmailMessage Then
                                        WriteToDebugLog(Now & " >> Email message detected...")
                                        ' Email, contact and appointment items always get the
                                        ' CheckMimeType result appended after a dot, even when the
                                        ' name already has an extension.
                                        strAttName = strAttName & "." & strTempExt
                                    ElseIf TypeOf IAtt.Item Is Microsoft.Exchange.WebServices.Data.Contact Then
                                        WriteToDebugLog(Now & " >> Email Contact detected...")
                                        strAttName = strAttName & "." & strTempExt
                                    ElseIf TypeOf IAtt.Item Is Microsoft.Exchange.WebServices.Data.Appointment Then
                                        WriteToDebugLog(Now & " >> Email Appointment detected...")
                                        strAttName = strAttName & "." & strTempExt
                                    Else
                                        ' Other item types only get an extension when the name has
                                        ' no dot: the mapped one, or ".txt" when CheckMimeType
                                        ' returns an empty string.
                                        If strAttName.LastIndexOf(".") = -1 Then
                                            Try

                                                WriteToDebugLog(Now & " >> Filename Has No Extension - ContentType: " & IAtt.ContentType)
                                                If strTempExt <> "" Then
                                                    strAttName = strAttName & "." & strTempExt
                                                Else
                                                    strAttName = strAttName + ".txt"
                                                    WriteToDebugLog(Now & " >> Processing Unknown / Unsupported ItemAttachment")
                                                    WriteToDebugLog(Now & " >> ContentType: " & IAtt.ContentType)
                                                    WriteToDebugLog(Now & " >> Temp FileName: " & strAttName)
                                                End If
                                            Catch ex As Exception
                                                'Good enough to catch any other file types we don't know about (shiny.png)
                                                strAttName = strAttName & ".eml"
                                                ' If anything in the naming step throws, ".eml" is
                                                ' appended instead.
                                                WriteToDebugLog(Now & " >> Cannot Determine ItemAttachment Content Type. Error Message: " & ex.Message)
                                                WriteToDebugLog(Now & " >> Default to EML")
                                            End Try
                                        Else
                                            WriteToDebugLog(Now & " >> ContentType: " & IAtt.ContentType)
                                        End If
                                    End If

                                    Try
                                        ' The stored bytes are the MimeContent of EWSEmailMessage
                                        ' itself, loaded above. A failure here is only logged, and
                                        ' whatever stream exists at that point is used below.
                                        Dim mContent As Microsoft.Exchange.WebServices.Data.MimeContent = EWSEmailMessage.MimeContent
                                        objStream = New System.IO.MemoryStream()
                                        objStream.Write(mContent.Content, 0, mContent.Content.Length)
                                    Catch ex As Exception
                                        WriteToDebugLog(Now & " >> Error saving content to file: " & ex.Source & " - " & ex.Message)
                                    End Try


                                Catch ex As Exception
                                    ' If loading fails, the name gets ".unk" when it has no dot.
                                    ' The stream may still be Nothing, and then the Length read
                                    ' below throws, which the outer catch logs as a failed
                                    ' attachment.
                                    WriteToDebugLog(Now & " >> Cannot Load Content Type. Error Message: " & ex.Source & " - " & ex.Message)

                                    If strAttName.LastIndexOf(".") = -1 Then
                                        strAttName = strAttName + ".unk"
                                        WriteToDebugLog(Now & " >> Default to UNK (Unknown Extension)")
                                    End If

                                End Try

                            End If

                            ' The stream is also Nothing for an attachment that is neither a file
                            ' nor an item, so that attachment ends in the same logged failure.
                            longContentSize = objStream.Length

                            Add_Attachment(intSiteID, strAttName, _
                                            longContentSize, objStream.ToArray, _
                                            intRecordID, intRecordTypeID, intActionCount, _
                                            NumAtts, strAttGUID)

                            objStream.Dispose()

                            IAtt = Nothing
                            FAtt = Nothing

                            WriteToDebugLog(Now & " >> Attachment added to database successfully")

                        Catch ex As Exception
                            ' As in the POP3/IMAP4 branch, a failure skips only this attachment.
                            WriteToDebugLog(Now & " >> Process_Attachments Failed: " & ex.Source & " - " & ex.Message)
                        End Try
                    Next

                End If

        End Select

        WriteToDebugLog(Now & " >> Finished checking attachments")

        ' This is the last counter value reached, not a count of attachments that were actually
        ' stored.
        Return NumAtts
    End Function

End Class
