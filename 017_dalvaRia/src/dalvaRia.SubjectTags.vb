' Reads numeric reference IDs for calls, tasks, problems and change requests out of email subject
' lines, detects a redirect tag, obtains the next call and action counter values through
' oSystemTools, and loads active queues and skill groups from SQL Server into DataSets. Every ID
' parser first removes spaces from the subject. It then finds a prefix case-insensitively, finds
' the next suffix and converts the text between them. Check_Subject and Check_SubjectForTask try
' up to three tag styles in turn: configured, built-in bracket form, and user-defined. They stop
' at the first nonzero result. All methods share class-level state: oGlobalSettings, strConnect,
' strSQL, blnEnableDefaultTags, the custom tag strings and blnCriticalError.
Imports System.Data.SqlClient
Imports MailBee
Imports MailBee.Mime
Imports MailBee.Global
Imports MailBee.ImapMail
Imports MailBee.Pop3Mail
Imports MailBee.SmtpMail
Imports MailBee.Security
Imports microsoft.exchange.webservices.data
Imports parse
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports AlreRen.belroLor.Library

Partial Public Class dalvaRia
    'Declarations

#Region "Functions"
    ''' <summary>
    ''' Returns the next call number from oSystemTools.Get_NewCall, passing the UseMasterCounters
    ''' setting through as given. The value is returned without any check for zero or negative
    ''' results.
    ''' </summary>
    Public Function New_CallID() As Integer
        Dim intCallID As Integer
        WriteToDebugLog(Now() & " >> Determining the next available CallID")

        ' The connection string is assigned on every call, just before the counter request. This
        ' way oSystemTools works against the current strConnect even if it changed since the
        ' previous call.
        oSystemTools.ConnectionString = strConnect
        intCallID = oSystemTools.Get_NewCall(oGlobalSettings.UseMasterCounters)

        WriteToDebugLog(Now() & " >> New Call Number: " & intCallID.ToString)

        Return intCallID

    End Function

    ''' <summary>
    ''' Same sequence as New_CallID, but it asks Get_NewActionCount for the next action counter.
    ''' </summary>
    Public Function New_ActionCount() As Integer
        Dim intActionCount As Integer
        WriteToDebugLog(Now() & " >> Determining the next available ActionCount")

        oSystemTools.ConnectionString = strConnect
        intActionCount = oSystemTools.Get_NewActionCount(oGlobalSettings.UseMasterCounters)

        WriteToDebugLog(Now() & " >> New ActionCount: " & intActionCount.ToString)

        Return intActionCount

    End Function

    ''' <summary>
    ''' Scans the subject character by character after the call tag prefix, collecting digits and
    ''' silently skipping any other character until the suffix begins. Example: with prefix
    ''' "[Ticket#" and suffix "]", the subject "[Ticket # 12a3]" becomes "[Ticket#12a3]", giving
    ''' "123" and 123. Unlike Check_Subject, the prefix and suffix are used as configured, with
    ''' their spaces kept.
    ''' </summary>
    Public Function Check_Subject_Orig(ByVal strSubject As String) As Integer
        WriteToDebugLog(Now() & " >> Checking The Subject Field Of The Message For Ticket #")

        Dim intTktStart As Integer
        Dim intTktEnd As Integer
        Dim i As Integer
        Dim x As Integer
        Dim intReturnCallID As Integer
        Dim strTktID As String
        Dim strEnd As String
        Dim strStart As String


        ' Removing spaces lets "Ticket # 12" and "Ticket#12" match the same tag. Only the space
        ' character is removed; tabs and other whitespace stay.
        strSubject = Replace(strSubject, " ", "", , , CompareMethod.Binary)

        strStart = oGlobalSettings.CallTagPrefix
        strEnd = oGlobalSettings.CallTagSuffix

        i = 0
        intReturnCallID = 0
        strTktID = ""

        ' CompareMethod.Text makes the prefix search case-insensitive. A result of 0 means no
        ' prefix was found, and the scan is skipped entirely.
        intTktStart = InStr(strSubject, strStart, CompareMethod.Text)

        Try
            If intTktStart <> 0 Then
                For i = (intTktStart + Len(strStart)) To Len(strSubject)
                    ' The text at each position is compared with the whole suffix, so the scan
                    ' stops where the suffix begins, whatever its length.
                    If Mid(strSubject, i, Len(strEnd)).ToUpper <> strEnd.ToUpper Then
                        If IsNumeric(Mid(strSubject, i, 1)) Then
                            strTktID = strTktID & Mid(strSubject, i, 1)
                        End If
                    Else
                        ' Reaching the suffix ends the scan either way, and the ID stays 0 if no
                        ' digits were collected. If the subject ends before any suffix appears,
                        ' the loop simply runs out and 0 is returned, even when digits were
                        ' gathered.
                        If IsNumeric(strTktID) Then
                            ' CInt throws OverflowException for digit strings beyond the Integer
                            ' range. The Catch below logs it and the method returns 0.
                            intReturnCallID = CInt(strTktID)
                            Exit For
                        Else
                            'Not Numeric
                            Exit For
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            WriteToDebugLog(Now() & " >> Check_Subject - Error when processing subject " & ex.Source & " - " & ex.Message)
        End Try

        ' Zero doubles as "not found", so a tag carrying the number 0 is reported as missing.
        If intReturnCallID <> 0 Then
            WriteToDebugLog(Now() & " >> The Call ID Is " & intReturnCallID.ToString)
        Else
            WriteToDebugLog(Now() & " >> A Ticket # Was Not Found")
        End If

        Return intReturnCallID

    End Function


    ''' <summary>
    ''' Tries three tag styles in order and returns the first nonzero number found. First comes the
    ''' configured CallTagPrefix/Suffix, then the built-in "[Ticket #n]" form when
    ''' blnEnableDefaultTags is set, then the user-defined strCustomCallTagPrefix/Suffix. Each stage
    ''' takes the text between the first prefix and the next suffix as a whole and accepts it only
    ''' if IsNumeric passes. It returns 0 when no stage produces a number.
    ''' </summary>
    Public Function Check_Subject(ByVal strSubject As String) As Integer
        WriteToDebugLog(Now() & " >> Checking The Subject Field Of The Message For Ticket #")

        Dim intStartPos As Integer = 0
        Dim intEndPos As Integer = 0
        Dim intStartTextPos As Integer = 0
        Dim intTextLength As Integer = 0
        Dim intReturnCallID As Integer = 0
        Dim strBetweenText As String = ""
        Dim strStart As String = ""
        Dim strEnd As String = ""

        ' The subject loses all spaces, so every tag below must also be compared without spaces.
        strSubject = Replace(strSubject, " ", "", , , CompareMethod.Binary)


        ' #1 Check For Number Between 
        ' Call Tag Prefix 
        ' And 
        ' Call Tag Suffix String

        strStart = Replace(oGlobalSettings.CallTagPrefix, " ", "", , , CompareMethod.Binary)
        ' The prefix and suffix have their spaces removed to match the space-free subject. A
        ' configured prefix "Ticket #" is therefore searched as "Ticket#".
        strEnd = Replace(oGlobalSettings.CallTagSuffix, " ", "", , , CompareMethod.Binary)

        intReturnCallID = 0
        strBetweenText = ""

        ' Both settings must be non-empty; otherwise this stage is skipped and intReturnCallID
        ' stays 0 for the later stages.
        If strStart <> "" And strEnd <> "" Then
            intStartPos = InStr(strSubject, strStart, CompareMethod.Text)

            Try
                If intStartPos <> 0 Then
                    ' The suffix search starts at the prefix's own position. Only a suffix at or
                    ' after the prefix counts, and the first one found ends the number.
                    intEndPos = InStr(intStartPos, strSubject, strEnd, CompareMethod.Text)

                    If intEndPos > intStartPos Then
                        intStartTextPos = intStartPos + strStart.Length
                        ' Worked example: "Re: Printer [Ticket # 1234] broken" becomes
                        ' "Re:Printer[Ticket#1234]broken". The prefix "[Ticket#" is found at 11
                        ' and "]" at 23, so the text starts at 11+8=19 with length 23-19=4. That
                        ' gives "1234".
                        intTextLength = intEndPos - intStartTextPos
                        strBetweenText = Mid(strSubject, intStartTextPos, intTextLength)
                        ' IsNumeric accepts more than plain digits. For example, "12.5" passes and
                        ' CInt rounds it to 12, while "12a" fails and leaves 0, letting the next
                        ' stage try.
                        If IsNumeric(strBetweenText) Then
                            intReturnCallID = CInt(strBetweenText)
                        End If
                    End If
                End If

            Catch ex As Exception
                WriteToDebugLog(Now() & " >> Check_Subject - Error when processing subject " & ex.Source & " - " & ex.Message)
            End Try
        End If


        ' #2 Check For Number Between 
        ' Default Ticket Tag Prefix 
        ' And 
        ' Default Ticket Tag Suffix String
        If intReturnCallID = 0 And blnEnableDefaultTags Then
            ' This stage runs only when stage 1 produced 0 and blnEnableDefaultTags is set. It
            ' searches for the fixed bracket form, whose prefix becomes "[Ticket#" once its space
            ' is removed, so "[ticket # 7]" also matches because the search ignores case.
            WriteToDebugLog(Now() & " >> Check For Default Ticket Syntax Enabled")

            strStart = Replace("[Ticket #", " ", "", , , CompareMethod.Binary)
            strEnd = Replace("]", " ", "", , , CompareMethod.Binary)

            intReturnCallID = 0
            strBetweenText = ""

            intStartTextPos = 0
            intTextLength = 0

            If strStart <> "" And strEnd <> "" Then
                intStartPos = InStr(strSubject, strStart, CompareMethod.Text)

                Try
                    If intStartPos <> 0 Then
                        intEndPos = InStr(intStartPos, strSubject, strEnd, CompareMethod.Text)

                        If intEndPos > intStartPos Then
                            intStartTextPos = intStartPos + strStart.Length
                            intTextLength = intEndPos - intStartTextPos
                            strBetweenText = Mid(strSubject, intStartTextPos, intTextLength)
                            If IsNumeric(strBetweenText) Then
                                intReturnCallID = CInt(strBetweenText)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    WriteToDebugLog(Now() & " >> Check_Subject - Error when processing subject " & ex.Source & " - " & ex.Message)
                End Try
            End If

        End If

        ' #3 Check For Number Between 
        ' Custom Call Tag Prefix (defined by user)
        ' And 
        ' Custom Call Tag Suffix String (defined by user)
        If intReturnCallID = 0 And strCustomCallTagPrefix <> "" And strCustomCallTagSuffix <> "" Then
            ' This stage runs only when the earlier stages produced 0 and both user-defined call
            ' tag strings are non-empty. It applies the same spaceless, case-insensitive,
            ' prefix-to-next-suffix extraction.
            WriteToDebugLog(Now() & " >> Check For Custom Call Tag Enabled")

            strStart = Replace(strCustomCallTagPrefix, " ", "", , , CompareMethod.Binary)
            strEnd = Replace(strCustomCallTagSuffix, " ", "", , , CompareMethod.Binary)

            intReturnCallID = 0
            strBetweenText = ""

            intStartPos = InStr(strSubject, strStart, CompareMethod.Text)

            Try
                If intStartPos <> 0 Then
                    intEndPos = InStr(intStartPos, strSubject, strEnd, CompareMethod.Text)

                    If intEndPos > intStartPos Then
                        intStartTextPos = intStartPos + strStart.Length
                        intTextLength = intEndPos - intStartTextPos
                        strBetweenText = Mid(strSubject, intStartTextPos, intTextLength)
                        If IsNumeric(strBetweenText) Then
                            intReturnCallID = CInt(strBetweenText)
                        End If
                    End If
                End If
            Catch ex As Exception
                WriteToDebugLog(Now() & " >> Check_Subject - Error when processing subject " & ex.Source & " - " & ex.Message)
            End Try
        End If

        ' A result of 0 from all three stages is logged as "not found"; there is no separate
        ' failure value.
        If intReturnCallID <> 0 Then
            WriteToDebugLog(Now() & " >> The Call ID Is " & intReturnCallID.ToString)
        Else
            WriteToDebugLog(Now() & " >> A Ticket # Was Not Found")
        End If

        Return intReturnCallID

    End Function

    ''' <summary>
    ''' Returns True when the redirect tag appears anywhere in the subject, ignoring case. Unlike
    ''' the ID parsers, neither the subject nor the tag has its spaces removed, so the tag must
    ''' appear with the same spacing. An empty tag returns False without searching.
    ''' </summary>
    Public Function Check_SubjectForRedirectTag(ByVal strSubject As String, ByVal strRedirectTag As String) As Boolean
        WriteToDebugLog(Now() & " >> Checking The Subject Field For Redirect Tag: " & strRedirectTag)

        Dim blnRedirectDetected As Boolean
        blnRedirectDetected = False

        If strRedirectTag <> "" Then
            Try
                If InStr(strSubject, strRedirectTag, CompareMethod.Text) <> 0 Then
                    blnRedirectDetected = True
                End If

            Catch ex As Exception
                WriteToDebugLog(Now() & " >> Check_SubjectForRedirectTag - Error when processing subject " & ex.Source & " - " & ex.Message)
            End Try
        End If

        If blnRedirectDetected = True Then
            WriteToDebugLog(Now() & " >> Redirect Tag Detected")
        Else
            WriteToDebugLog(Now() & " >> Redirect Tag Was Not Detected")
        End If

        Return blnRedirectDetected

    End Function

    ''' <summary>
    ''' Uses the same digit-skipping scan as Check_Subject_Orig, with TaskTagPrefix and
    ''' TaskTagSuffix. It returns -99 rather than 0 when nothing is found, so a tag reading 0 is
    ''' reported as task 0. Example: with prefix "[Action#" and suffix "]", the subject "[Action #
    ''' 4x5]" gives 45.
    ''' </summary>
    Public Function Check_SubjectForTask_Orig(ByVal strSubject As String) As Integer
        WriteToDebugLog(Now() & " >> Checking The Subject Field Of The Message For Task")

        Dim intTktStart As Integer = 0
        Dim i As Integer = 0
        Dim x As Integer = 0
        Dim intReturnActionID As Integer = 0
        Dim strTktID As String = String.Empty
        Dim strEnd As String = String.Empty
        Dim strStart As String = String.Empty


        strSubject = Replace(strSubject, " ", "", , , CompareMethod.Binary)

        strStart = oGlobalSettings.TaskTagPrefix
        strEnd = oGlobalSettings.TaskTagSuffix

        ' -99 is the "not found" marker for this method. It is returned unchanged when there is no
        ' prefix, no suffix after it, no digits, or an exception.
        intReturnActionID = -99
        strTktID = ""

        intTktStart = InStr(strSubject, strStart, CompareMethod.Text)

        Try
            If intTktStart <> 0 Then
                For i = (intTktStart + Len(strStart)) To Len(strSubject)
                    ' Same suffix rule as in Check_Subject_Orig.
                    If Mid(strSubject, i, Len(strEnd)).ToUpper <> strEnd.ToUpper Then
                        If IsNumeric(Mid(strSubject, i, 1)) Then
                            strTktID = strTktID & Mid(strSubject, i, 1)
                        End If
                    Else
                        If IsNumeric(strTktID) Then
                            intReturnActionID = CInt(strTktID)
                            Exit For
                        Else
                            'Not Numeric
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            WriteToDebugLog(Now() & " >> Check_SubjectForTask - Error when processing subject " & ex.Source & " - " & ex.Message)
        End Try

        ' The check is against -99, not 0, so 0 counts as a detected task here.
        If intReturnActionID <> -99 Then
            WriteToDebugLog(Now() & " >> The Task ID Is " & intReturnActionID)
        Else
            WriteToDebugLog(Now() & " >> Task Update Was Not Detected")
        End If

        Return intReturnActionID

    End Function

    ''' <summary>
    ''' Uses the same three-stage order as Check_Subject, with the task tags. First come
    ''' TaskTagPrefix/Suffix, then "[Action #n]" when blnEnableDefaultTags is set, then
    ''' strCustomTaskTagPrefix/Suffix. Each later stage runs only while the result is still 0. It
    ''' returns 0, not -99, when nothing matches.
    ''' </summary>
    Public Function Check_SubjectForTask(ByVal strSubject As String) As Integer
        WriteToDebugLog(Now() & " >> Checking The Subject Field Of The Message For Task")

        Dim intStartPos As Integer = 0
        Dim intEndPos As Integer = 0
        Dim intStartTextPos As Integer = 0
        Dim intTextLength As Integer = 0
        Dim intReturnActionID As Integer = 0
        Dim strBetweenText As String = ""
        Dim strStart As String = ""
        Dim strEnd As String = ""

        strSubject = Replace(strSubject, " ", "", , , CompareMethod.Binary)

        ' #1 Check For Number Between 
        ' Task Update Prefix
        ' And 
        ' Task Update Suffix String

        strStart = Replace(oGlobalSettings.TaskTagPrefix, " ", "", , , CompareMethod.Binary)
        ' The task prefix and suffix have their spaces removed, just as the subject did above.
        strEnd = Replace(oGlobalSettings.TaskTagSuffix, " ", "", , , CompareMethod.Binary)

        intReturnActionID = 0
        strBetweenText = ""

        If strStart <> "" And strEnd <> "" Then
            intStartPos = InStr(strSubject, strStart, CompareMethod.Text)

            Try
                If intStartPos <> 0 Then
                    ' The first suffix at or after the prefix position closes the number; any
                    ' later suffix is ignored.
                    intEndPos = InStr(intStartPos, strSubject, strEnd, CompareMethod.Text)

                    If intEndPos > intStartPos Then
                        intStartTextPos = intStartPos + strStart.Length
                        intTextLength = intEndPos - intStartTextPos
                        strBetweenText = Mid(strSubject, intStartTextPos, intTextLength)
                        If IsNumeric(strBetweenText) Then
                            intReturnActionID = CInt(strBetweenText)
                        End If
                    End If
                End If
            Catch ex As Exception
                WriteToDebugLog(Now() & " >> Check_SubjectForTask - Error when processing subject " & ex.Source & " - " & ex.Message)
            End Try
        End If

        ' #2 Check For Number Between 
        ' Default Action Tag Prefix 
        ' And 
        ' Default Action Tag Suffix String
        If intReturnActionID = 0 And blnEnableDefaultTags Then
            WriteToDebugLog(Now() & " >> Check For Default Action / Task Syntax Enabled")

            ' Once its space is removed, the default prefix becomes "[Action#". Example: "RE:
            ' [Action # 57] done" becomes "RE:[Action#57]done", and the text between position
            ' 4+8=12 and "]" at 14 is "57", which becomes 57.
            strStart = Replace("[Action #", " ", "", , , CompareMethod.Binary)
            strEnd = Replace("]", " ", "", , , CompareMethod.Binary)

            intReturnActionID = 0
            strBetweenText = ""

            intStartTextPos = 0
            intTextLength = 0

            If strStart <> "" And strEnd <> "" Then
                intStartPos = InStr(strSubject, strStart, CompareMethod.Text)

                Try
                    If intStartPos <> 0 Then
                        intEndPos = InStr(intStartPos, strSubject, strEnd, CompareMethod.Text)

                        If intEndPos > intStartPos Then
                            intStartTextPos = intStartPos + strStart.Length
                            intTextLength = intEndPos - intStartTextPos
                            strBetweenText = Mid(strSubject, intStartTextPos, intTextLength)
                            If IsNumeric(strBetweenText) Then
                                intReturnActionID = CInt(strBetweenText)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    WriteToDebugLog(Now() & " >> Check_SubjectForTask - Error when processing subject " & ex.Source & " - " & ex.Message)
                End Try
            End If
        End If

        ' #3 Check For Number Between 
        ' Custom Action / Task Tag Prefix (defined by user)
        ' And 
        ' Custom Action / Task Tag Suffix String (defined by user)
        If intReturnActionID = 0 And strCustomTaskTagPrefix <> "" And strCustomTaskTagSuffix <> "" Then
            ' This stage runs only when both user-defined task tag strings are set and nothing was
            ' found so far. The result variables are still 0 here, so they are not reset.
            WriteToDebugLog(Now() & " >> Check For Custom Action / Task Syntax Enabled")

            strStart = Replace(strCustomTaskTagPrefix, " ", "", , , CompareMethod.Binary)
            strEnd = Replace(strCustomTaskTagSuffix, " ", "", , , CompareMethod.Binary)

            intStartPos = InStr(strSubject, strStart, CompareMethod.Text)

            Try
                If intStartPos <> 0 Then
                    intEndPos = InStr(intStartPos, strSubject, strEnd, CompareMethod.Text)

                    If intEndPos > intStartPos Then
                        intStartTextPos = intStartPos + strStart.Length
                        intTextLength = intEndPos - intStartTextPos
                        strBetweenText = Mid(strSubject, intStartTextPos, intTextLength)
                        If IsNumeric(strBetweenText) Then
                            intReturnActionID = CInt(strBetweenText)
                        End If
                    End If
                End If
            Catch ex As Exception
                WriteToDebugLog(Now() & " >> Check_SubjectForTask - Error when processing subject " & ex.Source & " - " & ex.Message)
            End Try
        End If

        If intReturnActionID <> 0 Then
            WriteToDebugLog(Now() & " >> The Task ID Is " & intReturnActionID.ToString)
        Else
            WriteToDebugLog(Now() & " >> Task Update Was Not Detected")
        End If

        Return intReturnActionID

    End Function

    ''' <summary>
    ''' Uses a single stage with ProblemTagPrefix and ProblemTagSuffix; there is no default or
    ''' custom fallback. It returns 0 when either setting is empty, the tag is missing, or the text
    ''' between the tags is not numeric or overflows Integer.
    ''' </summary>
    Public Function Check_SubjectForProblem(ByVal strSubject As String) As Integer
        WriteToDebugLog(Now() & " >> Checking The Subject Field Of The Message For Problem #")

        Dim intStartPos As Integer = 0
        Dim intEndPos As Integer = 0
        Dim intStartTextPos As Integer = 0
        Dim intTextLength As Integer = 0
        Dim intReturnProblemID As Integer = 0
        Dim strBetweenText As String = ""
        Dim strStart As String = ""
        Dim strEnd As String = ""

        strSubject = Replace(strSubject, " ", "", , , CompareMethod.Binary)

        ' Check For Number Between 
        ' Problem Tag Prefix 
        ' And 
        ' Problem Tag Suffix String

        strStart = Replace(oGlobalSettings.ProblemTagPrefix, " ", "", , , CompareMethod.Binary)
        strEnd = Replace(oGlobalSettings.ProblemTagSuffix, " ", "", , , CompareMethod.Binary)

        intReturnProblemID = 0
        strBetweenText = ""

        ' An empty prefix or suffix skips the search, and the method returns 0.
        If strStart <> "" And strEnd <> "" Then
            intStartPos = InStr(strSubject, strStart, CompareMethod.Text)

            Try
                If intStartPos <> 0 Then
                    intEndPos = InStr(intStartPos, strSubject, strEnd, CompareMethod.Text)

                    If intEndPos > intStartPos Then
                        intStartTextPos = intStartPos + strStart.Length
                        intTextLength = intEndPos - intStartTextPos
                        strBetweenText = Mid(strSubject, intStartTextPos, intTextLength)
                        If IsNumeric(strBetweenText) Then
                            intReturnProblemID = CInt(strBetweenText)
                        End If
                    End If
                End If
            Catch ex As Exception
                WriteToDebugLog(Now() & " >> Check_SubjectForProblem - Error when processing subject " & ex.Source & " - " & ex.Message)
            End Try
        End If

        If intReturnProblemID <> 0 Then
            WriteToDebugLog(Now() & " >> The Problem ID Is " & intReturnProblemID.ToString)
        Else
            WriteToDebugLog(Now() & " >> A Problem # Was Not Found")
        End If

        Return intReturnProblemID

    End Function


    ''' <summary>
    ''' Uses the same single-stage extraction as Check_SubjectForProblem, but with
    ''' ChangeRequestTagPrefix and ChangeRequestTagSuffix. It returns 0 when nothing usable is
    ''' found.
    ''' </summary>
    Public Function Check_SubjectForRFC(ByVal strSubject As String) As Integer
        WriteToDebugLog(Now() & " >> Checking The Subject Field Of The Message For RFC #")

        Dim intStartPos As Integer = 0
        Dim intEndPos As Integer = 0
        Dim intStartTextPos As Integer = 0
        Dim intTextLength As Integer = 0
        Dim intReturnRFCID As Integer = 0
        Dim strBetweenText As String = ""
        Dim strStart As String = ""
        Dim strEnd As String = ""

        strSubject = Replace(strSubject, " ", "", , , CompareMethod.Binary)

        ' Check For Number Between 
        ' Change Request Tag Prefix 
        ' And 
        ' Change Request Tag Suffix String

        strStart = Replace(oGlobalSettings.ChangeRequestTagPrefix, " ", "", , , CompareMethod.Binary)
        strEnd = Replace(oGlobalSettings.ChangeRequestTagSuffix, " ", "", , , CompareMethod.Binary)

        intReturnRFCID = 0
        strBetweenText = ""

        ' Both change request settings must be non-empty before searching.
        If strStart <> "" And strEnd <> "" Then
            intStartPos = InStr(strSubject, strStart, CompareMethod.Text)

            Try
                If intStartPos <> 0 Then
                    intEndPos = InStr(intStartPos, strSubject, strEnd, CompareMethod.Text)

                    If intEndPos > intStartPos Then
                        intStartTextPos = intStartPos + strStart.Length
                        intTextLength = intEndPos - intStartTextPos
                        strBetweenText = Mid(strSubject, intStartTextPos, intTextLength)
                        If IsNumeric(strBetweenText) Then
                            intReturnRFCID = CInt(strBetweenText)
                        End If
                    End If
                End If
            Catch ex As Exception
                WriteToDebugLog(Now() & " >> Check_SubjectForRFC - Error when processing subject " & ex.Source & " - " & ex.Message)
            End Try
        End If

        If intReturnRFCID <> 0 Then
            WriteToDebugLog(Now() & " >> The RFC ID Is " & intReturnRFCID.ToString)
        Else
            WriteToDebugLog(Now() & " >> An RFC # Was Not Found")
        End If

        Return intReturnRFCID

    End Function

    ''' <summary>
    ''' Loads queues with QueueStatus 1, ordered by QueueID, into a DataSet. Its first table is
    ''' renamed "SysQueues" so callers can find it by name.
    ''' </summary>
    Public Function Get_SystemQueues() As DataSet
        ' Populate the System Queues dataset
        ' Queue Status == 1 means "Active"

        WriteToDebugLog(Now() & " >> Populating Active System Queues Dataset")

        Dim objSystemQueuesDS As New DataSet
        ' strSQL is not declared in this method, so the query text stays in that class-level
        ' variable after the call. Get_SkillGroup overwrites it.
        strSQL = "SELECT QueueID, QueueName, QueueDesc, PrimaryDisplayName, PrimaryAddress, SecondaryDisplayName, SecondaryAddress, QueueSignature, " & _
            "PriorityStart, DefaultGroupID, DefaultUserID, TimeShift, QueueStatus, OpenConfirmationOnAutoLog, DDAlert, ESDAlert FROM tbl_Queues " & _
            "WHERE QueueStatus = 1 ORDER BY QueueID"

        Try
            ' A new Enterprise Library SqlDatabase is built from strConnect on each call, and
            ' ExecuteDataSet runs the query as plain text.
            Dim db As Database = New SqlDatabase(strConnect)
            objSystemQueuesDS = db.ExecuteDataSet(System.Data.CommandType.Text, strSQL)
            objSystemQueuesDS.Tables(0).TableName = "SysQueues"
        Catch sqlEx As SqlException
            WriteToDebugLog(Now() & " >> Error connecting to SQL Server - " & sqlEx.Message)
            blnCriticalError = True
        Catch ex As Exception
            WriteToDebugLog(Now() & " >> Failed to Load System Queues DataSet - " & ex.Message)
        End Try

        Return objSystemQueuesDS

    End Function

    ''' <summary>
    ''' Loads every skill group regardless of GroupStatus, ordered by GroupID, into a table renamed
    ''' "SkillGroup". Errors are handled as in Get_SystemQueues, and an empty, table-less DataSet is
    ''' returned on failure.
    ''' </summary>
    Public Function Get_SkillGroup() As DataSet
        'Load system skill groups
        WriteToDebugLog(Now() & " >> Populating the Skill Group dataset")

        Dim objSkillGroupDS As New DataSet

        Try
            ' strSQL is assigned inside the Try here, but it is still the shared class-level
            ' variable that Get_SystemQueues also uses.
            strSQL = "SELECT GroupID, GroupName, GroupDesc, GroupStatus From tbl_Groups ORDER BY GroupID"

            Dim db As Database = New SqlDatabase(strConnect)
            objSkillGroupDS = db.ExecuteDataSet(System.Data.CommandType.Text, strSQL)
            objSkillGroupDS.Tables(0).TableName = "SkillGroup"

        Catch sqlEx As SqlException
            WriteToDebugLog(Now() & " >> Error connecting to SQL Server - " & sqlEx.Message)
            blnCriticalError = True
        Catch ex As Exception
            WriteToDebugLog(Now() & " >> Failed to load System Skill Group DataSet - " & ex.Message)
        End Try
        Return objSkillGroupDS
    End Function
#End Region

End Class
