Imports AlreRen.belroLor.Library

Partial Public Class dalvaRia
    ''' <summary>
    ''' Reads call data embedded in an email between {LogCall} and {/LogCall} markers into
    ''' oEmailCallDetails. It returns True once one of the two bodies yields a block that parses.
    ''' The plain-text body is tried first, and the HTML body only when that pass fails, so a
    ''' message carrying the block in both places is read from the text version. Fields absent from
    ''' the block keep whatever value the caller's object already had. Fields that are present are
    ''' converted, range-checked or truncated before they are stored.
    ''' </summary>
    Public Function Process_CallXML(ByVal strBody As String, ByVal strBodyPlainText As String, ByRef oEmailCallDetails As CallDetails) As Boolean
        'Local Variables
        Dim blnReturnStatus As Boolean = True
        ' Declared outside the pass loop, so a ContactLookup flag set during the text-body pass is
        ' still set if the HTML-body pass runs afterwards. It is only one of two conditions: the
        ' class-level blnContactLookup must also be True for the lookup to run.
        Dim blnContactLookupEnabled As Boolean = False
        ' Holds whichever body the current pass is searching; the not-detected branch also writes
        ' it to the log at the highest verbosity.
        Dim strContent As String = String.Empty
        ' Stays empty when either marker is missing, and that empty value is what routes the pass
        ' into the not-detected branch further down.
        Dim strCallXml As String = String.Empty
        Dim intCounter As Integer = 0
        Dim intStartTag As Integer = 0
        Dim intEndTag As Integer = 0
        ' One document object serves both passes. LoadXml discards whatever the previous pass
        ' loaded, so nothing from a failed text-body parse carries into the HTML-body parse.
        Dim xmlDocument As New System.Xml.XmlDocument
        Dim objDateTools As New DateFormatTools(strConnect, 1)
        'Configure The Date Format Tools Region
        objDateTools.Region = intRegionID

        'BODY LOOP - In some cases (Such as Apple Mail for iPhone) the text body is actually the HTML body. If we get a failed interpret on the
        'Plain Text body lets also check the main body. (It seems Apple removes the LogCall tags from the actual body content and moves the
        'call XML into the text version of the body, however we still need to keep the check for the HTML version as the process doesn't
        'seem to be universal.)
        For intCounter = 1 To 2
            ' Reset at the top of each pass because the failure paths set the flag to False and no
            ' success path sets it back. Without this reset, the HTML-body pass could never report
            ' success after the text-body pass had failed.
            blnReturnStatus = True
            Select Case intCounter
                Case 1
                    ' Each pass announces which body it is reading, so the log lines that follow
                    ' can be attributed to the right one.
                    WriteToDebugLog(Now & " >> Processing Call XML (Text Body)")
                Case 2
                    WriteToDebugLog(Now & " >> Processing Call XML (Standard Body)")
            End Select
            ' Any exception raised in the pass, whether from a malformed block, an unusable
            ' substring range, an integer overflow in CInt or the contact lookup, is caught below.
            ' It marks the pass failed and lets the loop try the next body. Values already written
            ' to oEmailCallDetails before the exception are not rolled back, so the second pass
            ' starts from a partly filled object.
            Try
                Select Case intCounter
                    Case 1
                        ' Pass 1 reads the plain-text body, which some mail clients use to carry
                        ' the block instead of the HTML body.
                        strContent = strBodyPlainText
                    Case 2
                        ' Pass 2 falls back to the full body, reached only when pass 1 found no
                        ' block or failed to parse it.
                        strContent = strBody
                End Select
                'Get Start And End Tag
                intStartTag = InStr(strContent, "{LogCall}", CompareMethod.Text)
                ' InStr is 1-based and returns 0 when a marker is absent. CompareMethod.Text makes
                ' the search case-insensitive, so {logcall} is found too. The XML parser is
                ' case-sensitive, however, so start and end markers that differ only in case are
                ' found here but then fail to load as matching elements, and the pass ends in the
                ' catch.
                intEndTag = InStr(strContent, "{/LogCall}", CompareMethod.Text)
                'If Both Tags Were Found
                strCallXml = ""
                ' Both markers must be present. A body with only one of them is treated exactly
                ' like a body with no block.
                If intStartTag <> 0 And intEndTag <> 0 Then
                    'Get XML String
                    strCallXml = Mid(strContent, intStartTag, (intEndTag + 10) - intStartTag)
                End If

                'LOAD XML DOCUMENT
                If strCallXml <> "" Then
                    'Replace Old Styled Tags With New
                    strCallXml = Replace(strCallXml, "{", "<")
                    ' Turning every brace into an angle bracket makes the markers and the
                    ' brace-delimited tags inside them into real XML. For example,
                    ' {LogCall}{CallData}{CallID}42{/CallID} becomes
                    ' <LogCall><CallData><CallID>42</CallID>. Every brace is replaced, including
                    ' any inside a field value, so a value cannot carry a literal brace without it
                    ' being read as markup.
                    strCallXml = Replace(strCallXml, "}", ">")
                    ' LoadXml throws on anything that is not well-formed XML, such as an unescaped
                    ' ampersand in a field or an unclosed element, and the pass then fails in the
                    ' catch.
                    xmlDocument.LoadXml(strCallXml)
                    'Get All Call Data Nodes
                    Dim nodes As System.Xml.XmlNodeList = xmlDocument.GetElementsByTagName("CallData")
                    'Loop Through Each Call Node (Usually Only One)
                    For Each parentNode As System.Xml.XmlNode In nodes
                        'Local Variables
                        Dim childNodes As System.Xml.XmlNodeList
                        ' GetElementsByTagName above finds CallData elements at any depth under
                        ' the root. When there are several, they are applied in document order,
                        ' and a field in a later one overwrites the same field set by an earlier
                        ' one.
                        Dim strName As String = String.Empty
                        Dim strValue As String = String.Empty
                        'Get Each Of The Child Nodes For This Parent
                        childNodes = parentNode.ChildNodes
                        'Loop Through Each Of The Child Nodes
                        For Each cNode As System.Xml.XmlNode In childNodes
                            'The Name And Value Of The Node
                            strName = cNode.Name
                            ' InnerText joins the text of all descendants, so a field that
                            ' contains nested elements is read as their concatenated text. Child
                            ' nodes that are not elements, such as text nodes, have names like
                            ' #text that match no case below and are skipped. Unrecognised element
                            ' names are skipped the same way.
                            strValue = cNode.InnerText
                            'Assign Values And Validate
                            Select Case strName
                                ' Numeric fields follow one pattern: IsNumeric guards CInt, and
                                ' anything non-numeric, including an empty element, stores a
                                ' default (here 0). CInt rounds fractional values to the nearest
                                ' integer, with halves going to the even neighbour, so "2.5"
                                ' stores 2. A number beyond the Integer range passes IsNumeric but
                                ' makes CInt throw, which fails the whole pass.
                                Case "CallID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.CallID = CInt(strValue)
                                    Else
                                        ' A CallID of 0 is what any non-numeric or empty value
                                        ' produces, so callers cannot tell an absent-but-present
                                        ' element from an explicit 0.
                                        oEmailCallDetails.CallID = 0
                                    End If
                                Case "CallPID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.CallPID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.CallPID = 0
                                    End If
                                ' Unlike most numeric fields, SiteID falls back to 1 rather than 0
                                ' when the value is not numeric.
                                Case "SiteID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.SiteID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.SiteID = 1
                                    End If
                                ' HDUserID also falls back to 1, not 0, for a non-numeric value.
                                Case "HDUserID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.HDUserID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.HDUserID = 1
                                    End If
                                Case "Closed"
                                    ' Date fields accept whatever IsDate recognises, which follows
                                    ' the culture settings of the running process. Anything else
                                    ' stores a midnight literal with no date part, the same value
                                    ' an unset Date holds.
                                    If IsDate(strValue) Then
                                        oEmailCallDetails.Closed = CDate(strValue)
                                    Else
                                        oEmailCallDetails.Closed = #12:00:00 AM#
                                    End If
                                Case "PerformedOn"
                                    ' PerformedOn follows the same date rule; an unparseable
                                    ' string does not fail the pass, it just stores the empty
                                    ' date.
                                    If IsDate(strValue) Then
                                        oEmailCallDetails.PerformedOn = CDate(strValue)
                                    Else
                                        oEmailCallDetails.PerformedOn = #12:00:00 AM#
                                    End If
                                Case "ResUserID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.ResUserID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.ResUserID = 0
                                    End If
                                Case "ClosureTypeID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.ClosureTypeID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.ClosureTypeID = 0
                                    End If
                                ' DateStarted uses the same date rule as Closed and PerformedOn.
                                Case "DateStarted"
                                    If IsDate(strValue) Then
                                        oEmailCallDetails.DateStarted = CDate(strValue)
                                    Else
                                        oEmailCallDetails.DateStarted = #12:00:00 AM#
                                    End If
                                ' ElapsedTime is stored as a whole Integer, so a fractional value
                                ' such as "1.5" is rounded by CInt (to 2 here) rather than kept.
                                Case "ElapsedTime"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.ElapsedTime = CInt(strValue)
                                    Else
                                        oEmailCallDetails.ElapsedTime = 0
                                    End If
                                ' The CallType element feeds CallTypeID, one of several places
                                ' where the element name differs from the property it sets.
                                Case "CallType"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.CallTypeID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.CallTypeID = 0
                                    End If
                                ' The ReceivedBy element sets ReceivedByID.
                                Case "ReceivedBy"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.ReceivedByID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.ReceivedByID = 0
                                    End If
                                Case "CallStatusID"
                                    If IsNumeric(strValue) Then
                                        ' CallStatusID is clamped to the range 1 to 8. Anything
                                        ' outside it, for example 0 or 9, and anything non-numeric
                                        ' becomes 1.
                                        If CInt(strValue) < 1 Or CInt(strValue) > 8 Then
                                            oEmailCallDetails.CallStatusID = 1
                                        Else
                                            oEmailCallDetails.CallStatusID = CInt(strValue)
                                        End If
                                    Else
                                        oEmailCallDetails.CallStatusID = 1
                                    End If
                                ' The Subject element is stored as the call's Problem, cut to its
                                ' first 255 characters. A 300-character subject keeps characters 1
                                ' to 255.
                                Case "Subject"
                                    If Len(strValue) > 255 Then
                                        strValue = Mid(strValue, 1, 255)
                                    End If
                                    oEmailCallDetails.Problem = strValue
                                Case "Description"
                                    ' Description is stored as read, with no length limit applied
                                    ' here.
                                    oEmailCallDetails.Description = strValue
                                Case "SolutionTypeID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.SolutionTypeID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.SolutionTypeID = 0
                                    End If
                                Case "Solution"
                                    ' Solution, like Description, is stored without truncation.
                                    oEmailCallDetails.Solution = strValue
                                Case "RiskID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.RiskID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.RiskID = 0
                                    End If
                                Case "UrgencyID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.UrgencyID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.UrgencyID = 0
                                    End If
                                Case "PriorityID"
                                    If IsNumeric(strValue) Then
                                        ' PriorityID uses two different fallbacks. A number
                                        ' outside 1 to 10, such as 0 or 11, becomes 1, while a
                                        ' non-numeric value such as "high" becomes 5.
                                        If CInt(strValue) < 1 Or CInt(strValue) > 10 Then
                                            oEmailCallDetails.PriorityID = 1
                                        Else
                                            oEmailCallDetails.PriorityID = CInt(strValue)
                                        End If
                                    Else
                                        oEmailCallDetails.PriorityID = 5
                                    End If
                                ' Key1, Key2 and Key3 share the plain numeric rule, with 0 for
                                ' anything non-numeric.
                                Case "Key1"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.Key1 = CInt(strValue)
                                    Else
                                        oEmailCallDetails.Key1 = 0
                                    End If
                                Case "Key2"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.Key2 = CInt(strValue)
                                    Else
                                        oEmailCallDetails.Key2 = 0
                                    End If
                                Case "Key3"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.Key3 = CInt(strValue)
                                    Else
                                        oEmailCallDetails.Key3 = 0
                                    End If
                                ' DueDate and EstSolDate below use the same date rule, falling
                                ' back to the midnight literal.
                                Case "DueDate"
                                    If IsDate(strValue) Then
                                        oEmailCallDetails.DueDate = CDate(strValue)
                                    Else
                                        oEmailCallDetails.DueDate = #12:00:00 AM#
                                    End If
                                Case "QueueID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.QueueID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.QueueID = 0
                                    End If
                                ' The GroupID element sets SkillGroupID.
                                Case "GroupID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.SkillGroupID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.SkillGroupID = 0
                                    End If
                                Case "UserID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.UserID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.UserID = 0
                                    End If
                                Case "EstSolDate"
                                    If IsDate(strValue) Then
                                        oEmailCallDetails.EstSolDate = CDate(strValue)
                                    Else
                                        oEmailCallDetails.EstSolDate = #12:00:00 AM#
                                    End If
                                Case "Notification"
                                    If IsNumeric(strValue) Then
                                        ' Notification is stored as the integer 1 or 0 rather than
                                        ' a Boolean. Only a value that CInt turns into exactly 1
                                        ' enables it: "2" and "yes" both give 0, while "1.4"
                                        ' rounds to 1 and enables it.
                                        If CInt(strValue) = 1 Then
                                            oEmailCallDetails.Notification = 1
                                        Else
                                            oEmailCallDetails.Notification = 0
                                        End If
                                    Else
                                        oEmailCallDetails.Notification = 0
                                    End If
                                Case "EmailNotification"
                                    ' This and the other Boolean flags below follow the same rule:
                                    ' only a numeric value equal to 1 after CInt gives True, and
                                    ' everything else gives False.
                                    If IsNumeric(strValue) Then
                                        If CInt(strValue) = 1 Then
                                            oEmailCallDetails.EmailNotification = True
                                        Else
                                            oEmailCallDetails.EmailNotification = False
                                        End If
                                    Else
                                        oEmailCallDetails.EmailNotification = False
                                    End If
                                Case "ClosedOnCall"
                                    If IsNumeric(strValue) Then
                                        If CInt(strValue) = 1 Then
                                            oEmailCallDetails.ClosedOnCall = True
                                        Else
                                            oEmailCallDetails.ClosedOnCall = False
                                        End If
                                    Else
                                        oEmailCallDetails.ClosedOnCall = False
                                    End If
                                Case "ServiceAreaID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.ServiceAreaID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.ServiceAreaID = 0
                                    End If
                                Case "ProductTypeID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.ProductTypeID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.ProductTypeID = 0
                                    End If
                                Case "ProductID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.ProductID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.ProductID = 0
                                    End If
                                Case "ImpactID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.ImpactID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.ImpactID = 0
                                    End If
                                Case "SymptomCodeID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.SymptomCodeID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.SymptomCodeID = 0
                                    End If
                                Case "CauseCodeID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.CauseCodeID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.CauseCodeID = 0
                                    End If
                                ' Text fields are cut with Mid to a fixed number of leading
                                ' characters. The limits differ by field: 200 here, 250 for
                                ' company names, and 100 for GUIDs, first and last names, email
                                ' and phone. Shorter values, including empty ones, are stored
                                ' unchanged.
                                Case "JobTitle"
                                    If Len(strValue) > 200 Then
                                        strValue = Mid(strValue, 1, 200)
                                    End If
                                    oEmailCallDetails.JobTitle = strValue
                                ' CompanyName allows 250 characters, the same limit applied to
                                ' CField1 when the contact lookup supplies it.
                                Case "CompanyName"
                                    If Len(strValue) > 250 Then
                                        strValue = Mid(strValue, 1, 250)
                                    End If
                                    oEmailCallDetails.CompanyName = strValue
                                Case "CompanyID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.CompanyID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.CompanyID = 0
                                    End If
                                Case "ContactID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.ContactID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.ContactID = 0
                                    End If
                                ' CompanyIDGUID and ContactIDGUID from the block are truncated to
                                ' 100 characters. When the contact lookup supplies these fields,
                                ' an over-long value is blanked instead.
                                Case "CompanyIDGUID"
                                    If Len(strValue) > 100 Then
                                        strValue = Mid(strValue, 1, 100)
                                    End If
                                    oEmailCallDetails.CompanyIDGUID = strValue
                                Case "ContactIDGUID"
                                    If Len(strValue) > 100 Then
                                        strValue = Mid(strValue, 1, 100)
                                    End If
                                    oEmailCallDetails.ContactIDGUID = strValue
                                Case "FirstName"
                                    If Len(strValue) > 100 Then
                                        strValue = Mid(strValue, 1, 100)
                                    End If
                                    oEmailCallDetails.FirstName = strValue
                                Case "LastName"
                                    If Len(strValue) > 100 Then
                                        strValue = Mid(strValue, 1, 100)
                                    End If
                                    oEmailCallDetails.LastName = strValue
                                ' Email, after truncation, is the value substituted into the
                                ' primary contact lookup query below.
                                Case "Email"
                                    If Len(strValue) > 100 Then
                                        strValue = Mid(strValue, 1, 100)
                                    End If
                                    oEmailCallDetails.Email = strValue
                                Case "Username"
                                    If Len(strValue) > 200 Then
                                        strValue = Mid(strValue, 1, 200)
                                    End If
                                    oEmailCallDetails.Username = strValue
                                Case "Phone"
                                    If Len(strValue) > 100 Then
                                        strValue = Mid(strValue, 1, 100)
                                    End If
                                    oEmailCallDetails.Phone = strValue
                                Case "Division"
                                    If Len(strValue) > 200 Then
                                        strValue = Mid(strValue, 1, 200)
                                    End If
                                    oEmailCallDetails.Division = strValue
                                Case "Department"
                                    If Len(strValue) > 200 Then
                                        strValue = Mid(strValue, 1, 200)
                                    End If
                                    oEmailCallDetails.Department = strValue
                                Case "Location"
                                    If Len(strValue) > 200 Then
                                        strValue = Mid(strValue, 1, 200)
                                    End If
                                    oEmailCallDetails.Location = strValue
                                Case "Computer"
                                    If Len(strValue) > 200 Then
                                        strValue = Mid(strValue, 1, 200)
                                    End If
                                    oEmailCallDetails.Computer = strValue
                                ' The Req-prefixed fields repeat the same set of details with the
                                ' same limits. They are the fields the secondary contact lookup
                                ' reads and overwrites.
                                Case "ReqJobTitle"
                                    If Len(strValue) > 200 Then
                                        strValue = Mid(strValue, 1, 200)
                                    End If
                                    oEmailCallDetails.ReqJobTitle = strValue
                                Case "ReqCompanyName"
                                    If Len(strValue) > 250 Then
                                        strValue = Mid(strValue, 1, 250)
                                    End If
                                    oEmailCallDetails.ReqCompanyName = strValue
                                Case "ReqCompanyID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.ReqCompanyID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.ReqCompanyID = 0
                                    End If
                                Case "ReqContactID"
                                    If IsNumeric(strValue) Then
                                        oEmailCallDetails.ReqContactID = CInt(strValue)
                                    Else
                                        oEmailCallDetails.ReqContactID = 0
                                    End If
                                Case "ReqCompanyIDGUID"
                                    If Len(strValue) > 100 Then
                                        strValue = Mid(strValue, 1, 100)
                                    End If
                                    oEmailCallDetails.ReqCompanyIDGUID = strValue
                                Case "ReqContactIDGUID"
                                    If Len(strValue) > 100 Then
                                        strValue = Mid(strValue, 1, 100)
                                    End If
                                    oEmailCallDetails.ReqContactIDGUID = strValue
                                Case "ReqFirstName"
                                    If Len(strValue) > 100 Then
                                        strValue = Mid(strValue, 1, 100)
                                    End If
                                    oEmailCallDetails.ReqFirstName = strValue
                                Case "ReqLastName"
                                    If Len(strValue) > 100 Then
                                        strValue = Mid(strValue, 1, 100)
                                    End If
                                    oEmailCallDetails.ReqLastName = strValue
                                ' ReqEmail, after truncation, is the value substituted into the
                                ' secondary contact lookup query.
                                Case "ReqEmail"
                                    If Len(strValue) > 100 Then
                                        strValue = Mid(strValue, 1, 100)
                                    End If
                                    oEmailCallDetails.ReqEmail = strValue
                                Case "ReqUsername"
                                    If Len(strValue) > 200 Then
                                        strValue = Mid(strValue, 1, 200)
                                    End If
                                    oEmailCallDetails.ReqUsername = strValue
                                Case "ReqPhone"
                                    If Len(strValue) > 100 Then
                                        strValue = Mid(strValue, 1, 100)
                                    End If
                                    oEmailCallDetails.ReqPhone = strValue
                                Case "ReqDivision"
                                    If Len(strValue) > 200 Then
                                        strValue = Mid(strValue, 1, 200)
                                    End If
                                    oEmailCallDetails.ReqDivision = strValue
                                Case "ReqDepartment"
                                    If Len(strValue) > 200 Then
                                        strValue = Mid(strValue, 1, 200)
                                    End If
                                    oEmailCallDetails.ReqDepartment = strValue
                                Case "ReqLocation"
                                    If Len(strValue) > 200 Then
                                        strValue = Mid(strValue, 1, 200)
                                    End If
                                    oEmailCallDetails.ReqLocation = strValue
                                Case "ReqComputer"
                                    If Len(strValue) > 200 Then
                                        strValue = Mid(strValue, 1, 200)
                                    End If
                                    oEmailCallDetails.ReqComputer = strValue
                                ' DueDateNotification, EstSolDateNotification and the two log-time
                                ' notification flags all use the exactly-1 rule.
                                Case "DueDateNotification"
                                    If IsNumeric(strValue) Then
                                        If CInt(strValue) = 1 Then
                                            oEmailCallDetails.DueDateNotification = True
                                        Else
                                            oEmailCallDetails.DueDateNotification = False
                                        End If
                                    Else
                                        oEmailCallDetails.DueDateNotification = False
                                    End If
                                Case "EstSolDateNotification"
                                    If IsNumeric(strValue) Then
                                        If CInt(strValue) = 1 Then
                                            oEmailCallDetails.EstSolDateNotification = True
                                        Else
                                            oEmailCallDetails.EstSolDateNotification = False
                                        End If
                                    Else
                                        oEmailCallDetails.EstSolDateNotification = False
                                    End If
                                Case "OpenNotificationOnLog"
                                    If IsNumeric(strValue) Then
                                        If CInt(strValue) = 1 Then
                                            oEmailCallDetails.OpenNotificationOnLog = True
                                        Else
                                            oEmailCallDetails.OpenNotificationOnLog = False
                                        End If
                                    Else
                                        oEmailCallDetails.OpenNotificationOnLog = False
                                    End If
                                Case "CloseNotificationOnLog"
                                    If IsNumeric(strValue) Then
                                        If CInt(strValue) = 1 Then
                                            oEmailCallDetails.CloseNotificationOnLog = True
                                        Else
                                            oEmailCallDetails.CloseNotificationOnLog = False
                                        End If
                                    Else
                                        oEmailCallDetails.CloseNotificationOnLog = False
                                    End If
                                ' ContactLookup can switch the lookup on, or switch it off with a
                                ' non-numeric value. A numeric value other than 1 leaves the flag
                                ' as it was, so a later "0" does not cancel an earlier "1".
                                Case "ContactLookup"
                                    If IsNumeric(strValue) Then
                                        If CInt(strValue) = 1 Then
                                            blnContactLookupEnabled = True
                                        End If
                                    Else
                                        blnContactLookupEnabled = False
                                    End If
                            End Select
                        Next
                    Next
                    ' The lookup runs only after every CallData element has been read, so it sees
                    ' the final Email and ReqEmail values. It runs only when both the block and
                    ' the class-level setting allow it.
                    If blnContactLookupEnabled And blnContactLookup Then
                        WriteToDebugLog(Now & " >> XML Logging Contact Lookup Enabled")
                        Dim objContactLookup As New ContactLookup
                        ' The lookup reads from the connection in strContactLookupDSN, separate
                        ' from the strConnect used for the date tools.
                        objContactLookup.ConnectionString = strContactLookupDSN
                        objContactLookup.ContactLookupQuery = strContactLookupQuery
                        ' The [EMAIL] placeholder in the configured query is replaced
                        ' case-insensitively, at every occurrence, by the parsed Email. Each
                        ' single quote in the address is doubled so it stays inside a quoted SQL
                        ' string; for example, a'b becomes a''b. This overwrites
                        ' ContactLookupQuery, which is why the query is reloaded from
                        ' strContactLookupQuery before the secondary lookup.
                        objContactLookup.ContactLookupQuery = Replace(objContactLookup.ContactLookupQuery, "[EMAIL]", Replace(oEmailCallDetails.Email, "'", "''"), 1, -1, CompareMethod.Text)
                        ' The log records the query after substitution, so the exact text sent to
                        ' the lookup can be checked.
                        WriteToDebugLog(Now & " >> Primary Contact Lookup Query: " & objContactLookup.ContactLookupQuery)
                        ' And does not short-circuit, so LookupContact runs the query before
                        ' NumRecords is checked. Contact details are applied only when it reports
                        ' success and exactly one row matched.
                        If objContactLookup.LookupContact And objContactLookup.NumRecords = 1 Then
                            WriteToDebugLog(Now & " >> Primary Contact Detected")
                            ' Looked-up values are cut before being copied: CField1 to 250
                            ' characters, CField2 through CField4 to 100, and CField5 through
                            ' CField11 to 200.
                            If objContactLookup.CField1.Length > 250 Then
                                objContactLookup.CField1 = Mid(objContactLookup.CField1, 1, 250)
                            End If
                            If objContactLookup.CField2.Length > 100 Then
                                objContactLookup.CField2 = Mid(objContactLookup.CField2, 1, 100)
                            End If
                            If objContactLookup.CField3.Length > 100 Then
                                objContactLookup.CField3 = Mid(objContactLookup.CField3, 1, 100)
                            End If
                            If objContactLookup.CField4.Length > 100 Then
                                objContactLookup.CField4 = Mid(objContactLookup.CField4, 1, 100)
                            End If
                            ' CField5 becomes the Phone field below and is kept to 200 characters
                            ' here, while a Phone value read from the block was cut to 100.
                            If objContactLookup.CField5.Length > 200 Then
                                objContactLookup.CField5 = Mid(objContactLookup.CField5, 1, 200)
                            End If
                            If objContactLookup.CField6.Length > 200 Then
                                objContactLookup.CField6 = Mid(objContactLookup.CField6, 1, 200)
                            End If
                            If objContactLookup.CField7.Length > 200 Then
                                objContactLookup.CField7 = Mid(objContactLookup.CField7, 1, 200)
                            End If
                            If objContactLookup.CField8.Length > 200 Then
                                objContactLookup.CField8 = Mid(objContactLookup.CField8, 1, 200)
                            End If
                            If objContactLookup.CField9.Length > 200 Then
                                objContactLookup.CField9 = Mid(objContactLookup.CField9, 1, 200)
                            End If
                            If objContactLookup.CField10.Length > 200 Then
                                objContactLookup.CField10 = Mid(objContactLookup.CField10, 1, 200)
                            End If
                            If objContactLookup.CField11.Length > 200 Then
                                objContactLookup.CField11 = Mid(objContactLookup.CField11, 1, 200)
                            End If
                            ' An over-long GUID from the lookup is blanked rather than cut, so a
                            ' shortened identifier is never copied onto the call.
                            If objContactLookup.CompanyIDGUID.Length > 100 Then
                                objContactLookup.CompanyIDGUID = ""
                            End If
                            If objContactLookup.ContactIDGUID.Length > 100 Then
                                objContactLookup.ContactIDGUID = ""
                            End If
                            ' An empty first or last name from the lookup is replaced with the
                            ' name parsed from the block, so the copy below does not erase names
                            ' the email supplied.
                            If objContactLookup.CField2 = "" Then
                                objContactLookup.CField2 = oEmailCallDetails.FirstName
                            End If
                            If objContactLookup.CField3 = "" Then
                                objContactLookup.CField3 = oEmailCallDetails.LastName
                            End If
                            ' Every other looked-up field is copied unconditionally, so an empty
                            ' column from the lookup replaces the block's value, Email included.
                            ' The mapping is: CField1 company name, CField2 and CField3 first and
                            ' last name, CField4 email, CField5 phone, CField6 to CField9
                            ' division, department, location and computer, CField10 username,
                            ' CField11 job title.
                            oEmailCallDetails.CompanyIDGUID = objContactLookup.CompanyIDGUID
                            oEmailCallDetails.ContactIDGUID = objContactLookup.ContactIDGUID
                            oEmailCallDetails.CompanyName = objContactLookup.CField1
                            oEmailCallDetails.FirstName = objContactLookup.CField2
                            oEmailCallDetails.LastName = objContactLookup.CField3
                            oEmailCallDetails.Email = objContactLookup.CField4
                            oEmailCallDetails.Phone = objContactLookup.CField5
                            oEmailCallDetails.Division = objContactLookup.CField6
                            oEmailCallDetails.Department = objContactLookup.CField7
                            oEmailCallDetails.Location = objContactLookup.CField8
                            oEmailCallDetails.Computer = objContactLookup.CField9
                            oEmailCallDetails.Username = objContactLookup.CField10
                            oEmailCallDetails.JobTitle = objContactLookup.CField11
                        ElseIf (objContactLookup.NumRecords > 1) Then
                            ' With more than one match, the primary fields are left exactly as
                            ' parsed from the block.
                            WriteToDebugLog(Now & " >> XML Logging Primary Contact Lookup Returned Multiple Records - Contact Details Will Not Be Applied")
                        Else
                            ' This branch also covers a lookup that returned False, since it is
                            ' reached whenever neither a successful single-row result nor a
                            ' multi-row result holds.
                            WriteToDebugLog(Now & " >> XML Logging Primary Contact Lookup - No Records Returned")
                        End If
                        ' The template is restored because the primary substitution replaced its
                        ' placeholder. Without this, the secondary lookup would rerun the primary
                        ' query.
                        objContactLookup.ContactLookupQuery = strContactLookupQuery
                        ' The secondary query substitutes ReqEmail, quoting it the same way as
                        ' Email. It runs even when the primary lookup matched nothing or several
                        ' rows.
                        objContactLookup.ContactLookupQuery = Replace(objContactLookup.ContactLookupQuery, "[EMAIL]", Replace(oEmailCallDetails.ReqEmail, "'", "''"), 1, -1, CompareMethod.Text)
                        WriteToDebugLog(Now & " >> Secondary Contact Lookup Query: " & objContactLookup.ContactLookupQuery)
                        ' The same ContactLookup object is reused, so its fields now come from
                        ' this second query. They are copied only when it too succeeds with
                        ' exactly one row.
                        If objContactLookup.LookupContact And objContactLookup.NumRecords = 1 Then
                            WriteToDebugLog(Now & " >> Secondary Contact Detected")
                            ' The same truncation limits as the primary block apply before the
                            ' Req-prefixed fields are overwritten.
                            If objContactLookup.CField1.Length > 250 Then
                                objContactLookup.CField1 = Mid(objContactLookup.CField1, 1, 250)
                            End If
                            If objContactLookup.CField2.Length > 100 Then
                                objContactLookup.CField2 = Mid(objContactLookup.CField2, 1, 100)
                            End If
                            If objContactLookup.CField3.Length > 100 Then
                                objContactLookup.CField3 = Mid(objContactLookup.CField3, 1, 100)
                            End If
                            If objContactLookup.CField4.Length > 100 Then
                                objContactLookup.CField4 = Mid(objContactLookup.CField4, 1, 100)
                            End If
                            If objContactLookup.CField5.Length > 200 Then
                                objContactLookup.CField5 = Mid(objContactLookup.CField5, 1, 200)
                            End If
                            If objContactLookup.CField6.Length > 200 Then
                                objContactLookup.CField6 = Mid(objContactLookup.CField6, 1, 200)
                            End If
                            If objContactLookup.CField7.Length > 200 Then
                                objContactLookup.CField7 = Mid(objContactLookup.CField7, 1, 200)
                            End If
                            If objContactLookup.CField8.Length > 200 Then
                                objContactLookup.CField8 = Mid(objContactLookup.CField8, 1, 200)
                            End If
                            If objContactLookup.CField9.Length > 200 Then
                                objContactLookup.CField9 = Mid(objContactLookup.CField9, 1, 200)
                            End If
                            If objContactLookup.CField10.Length > 200 Then
                                objContactLookup.CField10 = Mid(objContactLookup.CField10, 1, 200)
                            End If
                            If objContactLookup.CField11.Length > 200 Then
                                objContactLookup.CField11 = Mid(objContactLookup.CField11, 1, 200)
                            End If
                            ' As above, an over-long GUID is blanked rather than cut.
                            If objContactLookup.CompanyIDGUID.Length > 100 Then
                                objContactLookup.CompanyIDGUID = ""
                            End If
                            If objContactLookup.ContactIDGUID.Length > 100 Then
                                objContactLookup.ContactIDGUID = ""
                            End If
                            ' Blank looked-up names fall back to ReqFirstName and ReqLastName
                            ' parsed from the block.
                            If objContactLookup.CField2 = "" Then
                                objContactLookup.CField2 = oEmailCallDetails.ReqFirstName
                            End If
                            If objContactLookup.CField3 = "" Then
                                objContactLookup.CField3 = oEmailCallDetails.ReqLastName
                            End If
                            ' The copy follows the same column mapping as the primary block,
                            ' targeting the Req-prefixed fields instead.
                            oEmailCallDetails.ReqCompanyIDGUID = objContactLookup.CompanyIDGUID
                            oEmailCallDetails.ReqContactIDGUID = objContactLookup.ContactIDGUID
                            oEmailCallDetails.ReqCompanyName = objContactLookup.CField1
                            oEmailCallDetails.ReqFirstName = objContactLookup.CField2
                            oEmailCallDetails.ReqLastName = objContactLookup.CField3
                            oEmailCallDetails.ReqEmail = objContactLookup.CField4
                            oEmailCallDetails.ReqPhone = objContactLookup.CField5
                            oEmailCallDetails.ReqDivision = objContactLookup.CField6
                            oEmailCallDetails.ReqDepartment = objContactLookup.CField7
                            oEmailCallDetails.ReqLocation = objContactLookup.CField8
                            oEmailCallDetails.ReqComputer = objContactLookup.CField9
                            oEmailCallDetails.ReqUsername = objContactLookup.CField10
                            oEmailCallDetails.ReqJobTitle = objContactLookup.CField11
                        ElseIf (objContactLookup.NumRecords > 1) Then
                            ' A multiple match leaves the Req-prefixed fields as parsed from the
                            ' block.
                            WriteToDebugLog(Now & " >> XML Logging Secondary Contact Lookup Returned Multiple Records - Contact Details Will Not Be Applied")
                        Else
                            ' Like the primary case, this message also appears when the lookup
                            ' itself returned False.
                            WriteToDebugLog(Now & " >> XML Logging Secondary Contact Lookup - No Records Returned")
                        End If
                    End If
                Else
                    Select Case intCounter
                        Case 1
                            ' At verbose level 2, the whole text-body content that was searched is
                            ' appended to the message, so the log shows exactly where the markers
                            ' were missing.
                            If intVerboseLogging = 2 Then
                                WriteToDebugLog(Now & " >> Call XML was not detected (Text Body)" & vbNewLine & strContent)
                            Else
                                WriteToDebugLog(Now & " >> Call XML was not detected (Text Body)")
                            End If
                        Case 2
                            ' The same verbosity rule applies to the HTML body, which can be large
                            ' when written out in full.
                            If intVerboseLogging = 2 Then
                                WriteToDebugLog(Now & " >> Call XML was not detected (Standard Body)" & vbNewLine & strContent)
                            Else
                                WriteToDebugLog(Now & " >> Call XML was not detected (Standard Body)")
                            End If
                    End Select
                    ' A missing block counts as a failed pass. It sends the loop on to the HTML
                    ' body, or, on the second pass, makes the function return False.
                    blnReturnStatus = False
                End If
            Catch x_err As Exception
                'Return Status
                blnReturnStatus = False
                ' The log line records which body failed, along with the exception's Source and
                ' Message. The loop then continues with the next pass, if one remains.
                Select Case intCounter
                    Case 1
                        WriteToDebugLog(Now & " >> Error Processing Call XML (Text Body): " & x_err.Source & " - " & x_err.Message)
                    Case 2
                        WriteToDebugLog(Now & " >> Error Processing Call XML (Standard Body): " & x_err.Source & " - " & x_err.Message)
                End Select
            End Try
            'If The Return Status Is True We Stop Looping
            If blnReturnStatus = True Then
                ' Leaving the loop on the first successful pass means the HTML body is never
                ' examined when the text body already held a usable block.
                Exit For
            End If
        Next
        ' The result is the status of the last pass run: True from whichever pass succeeded, or
        ' False from the HTML-body pass when both failed.
        Process_CallXML = blnReturnStatus
    End Function

End Class
