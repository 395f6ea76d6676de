''' <summary>
''' Holds one loaded record of each kind (call, problem, change request, task, queue) between calls.
''' The matching Get…Details call has to come before its Parse…MailText call, because the parse
''' methods read these fields to know which record to use. ConnectionString has to be set before
''' either. Because the state lives in fields, one instance serves one record of each kind at a
''' time.
''' </summary>
Public Class MailUtil

    ''' <summary>
    ''' Set only through the ConnectionString property. It is copied onto each helper object just
    ''' before that object is used, and nothing in this class checks it for Nothing or an empty
    ''' value.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' Created once with the instance and reused by every GetCallDetails call. ParseMailText reads
    ''' whatever call was loaded last, so two calls cannot be prepared side by side on one instance.
    ''' </summary>
    Private oCallDetails As New CallDetails
    ''' <summary>
    ''' Filled by GetProblemDetails and read by ParseProblemMailText. A new load points this same
    ''' object at a new ProblemID, which changes what the next problem mail shows.
    ''' </summary>
    Private oProblemDetails As New ProblemDetails
    ''' <summary>
    ''' Filled by GetChangeRequestDetails and read by ParseChangeRequestMailText, in the same way as
    ''' the call and problem fields.
    ''' </summary>
    Private oChangeRequestDetails As New ChangeRequestDetails
    ''' <summary>
    ''' Filled by GetTaskDetails and read through ParseTaskMailText. ParseActionMailText takes its
    ''' task as an argument instead, so that method never reads this field.
    ''' </summary>
    Private oTaskDetails As New TaskDetails
    ''' <summary>
    ''' Shared by GetQueueDetails and the call, problem and change request parse methods. Each of
    ''' those methods reloads it from its own record's QueueID before it fills the queue tags.
    ''' </summary>
    Private oQueueDetails As New QueueDetails

    ''' <summary>
    ''' Read at each Get or Parse call and handed to every details, settings and billing object
    ''' created there, so a change takes effect on the next call.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            ' Returns the stored value exactly as it was set, with no default supplied.
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            ' No validation is done. The new value reaches helper objects only when the next Get
            ' or Parse call copies it across, so objects loaded earlier keep the value they were
            ' given.
            strConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' ParseMailText does not check this result, so the caller has to act on a False return.
    ''' </summary>
    Public Function GetCallDetails(ByVal intCallID As Integer) As Boolean
        ' The connection string is copied on every call, not once at construction, so a
        ' ConnectionString change made between loads is picked up here.
        oCallDetails.ConnectionString = strConnectionString
        ' CallID is set before the load, because it tells the details object which call
        ' GetCallDetails should read.
        oCallDetails.CallID = intCallID
        ' The loaded values stay on oCallDetails after this returns. ParseMailText reads them
        ' later, so another GetCallDetails in between changes the call that the mail describes.
        Return oCallDetails.GetCallDetails()
    End Function

    ''' <summary>
    ''' Loads the problem that ParseProblemMailText reads. As with calls, the parse method does not
    ''' check whether this load succeeded, so a False return has to be acted on by the caller.
    ''' </summary>
    Public Function GetProblemDetails(ByVal intProblemID As Integer) As Boolean
        oProblemDetails.ConnectionString = strConnectionString
        ' ProblemID is set after the connection string and before the load, in the same order as
        ' every other loader here.
        oProblemDetails.ProblemID = intProblemID
        Return oProblemDetails.GetProblemDetails()
    End Function

    ''' <summary>
    ''' Loads the change request that ParseChangeRequestMailText reads. The Boolean result is passed
    ''' straight back, and the caller has to act on False.
    ''' </summary>
    Public Function GetChangeRequestDetails(ByVal intChangeRequestID As Integer) As Boolean
        oChangeRequestDetails.ConnectionString = strConnectionString
        ' ChangeRequestID chooses the record, and later ParseChangeRequestMailText also uses it as
        ' the key for change request billing.
        oChangeRequestDetails.ChangeRequestID = intChangeRequestID
        Return oChangeRequestDetails.GetChangeRequestDetails()
    End Function

    ''' <summary>
    ''' Loads the task that ParseTaskMailText reads.
    ''' </summary>
    Public Function GetTaskDetails(ByVal intTaskID As Integer) As Boolean

        ' The connection string goes first, then the ID, then the load, matching the other
        ' loaders.
        oTaskDetails.ConnectionString = strConnectionString
        oTaskDetails.TaskID = intTaskID
        ' The Boolean from TaskDetails is returned unchanged. ParseTaskMailText does not check it.
        Return oTaskDetails.GetTaskDetails()

    End Function

    ''' <summary>
    ''' Each Parse method also calls this with the record's QueueID. That replaces any queue the
    ''' caller loaded earlier.
    ''' </summary>
    Public Function GetQueueDetails(ByVal intQueueID As Integer) As Boolean

        ' This also runs inside the parse methods, and there too it uses the current
        ' ConnectionString.
        oQueueDetails.ConnectionString = strConnectionString
        oQueueDetails.QueueID = intQueueID
        ' A False return from this load is what makes the parse methods blank [QUEUEEMAIL] and
        ' [QUEUESIGNATURE] instead of filling them.
        Return oQueueDetails.GetQueueDetails()

    End Function

    ''' <summary>
    ''' Fills the call tags in strMailText from the call loaded by GetCallDetails, then the queue
    ''' and billing tags. With blnHTML True, plain field values are HTML-encoded and rich fields go
    ''' in as markup. With False, rich fields are converted to plain text and nothing is encoded.
    ''' Tags are matched without regard to case. Tags this method does not handle stay in the text
    ''' unchanged.
    ''' </summary>
    Public Function ParseMailText(ByVal strMailText As String, ByVal intRegionID As Integer, Optional ByVal blnHTML As Boolean = True) As String

        ' Built fresh on every parse with the current connection string. Its Region is set below,
        ' before any date is formatted.
        Dim oDateFormatTools As New DateFormatTools(strConnectionString, 1)
        ' Used only to convert rich fields to plain text when blnHTML is False.
        Dim oUtils As New utils1
        ' Loaded again on every parse. It supplies the record-type title label and the base URL
        ' used in [MANAGERECORDURL] and [BASEURL].
        Dim oGlobalSettings As New GlobalSettings

        ' The connection string has to be in place before LoadGlobalSettings runs on the next
        ' line.
        oGlobalSettings.ConnectionString = strConnectionString
        ' Runs before any SysLabels or versaSRSURL read below, so the title and the links come
        ' from loaded settings.
        oGlobalSettings.LoadGlobalSettings()

        ' Set before the first DisplayFormat call, so every date below uses this region.
        oDateFormatTools.Region = intRegionID

        ' Replacements run one after another on the text as it grows. A record value that contains
        ' a tag handled further down gets that tag filled as well. Tags handled earlier stay
        ' literal inside inserted values.
        strMailText = Replace(strMailText, "[RECORDTYPETITLE]", oGlobalSettings.SysLabels("SysLabel1"), , , CompareMethod.Text)
        ' [RECORDTYPETITLE] above reads the label stored under the key "SysLabel1". Each parse
        ' method reads its own key, so the title follows the record kind.
        strMailText = Replace(strMailText, "[RECORDTYPEID]", "1", , , CompareMethod.Text) '1 = Call
        ' [RECORDID] and [CALLID] further down both carry the same CallID. An integer's ToString
        ' holds only digits and a possible sign, so HtmlText is not needed for it.
        strMailText = Replace(strMailText, "[RECORDID]", oCallDetails.CallID.ToString, , , CompareMethod.Text)
        ' [RECORDSTATUS] and [CALLSTATUS] both carry the call status. Both go through HtmlText, so
        ' both are encoded in HTML mail.
        strMailText = Replace(strMailText, "[RECORDSTATUS]", HtmlText(oCallDetails.CallStatus, blnHTML), , , CompareMethod.Text)
        ' The link joins the base URL, a fixed page path and the call ID. It is inserted without
        ' HtmlText in either mode.
        strMailText = Replace(strMailText, "[MANAGERECORDURL]", oGlobalSettings.versaSRSURL & "/ntautologon1.aspx?requrl=manage_call_rich.aspx?mode=1&callid=" & oCallDetails.CallID.ToString, , , CompareMethod.Text)

        ' [BASEURL] is the base URL from global settings with nothing added to it.
        strMailText = Replace(strMailText, "[BASEURL]", oGlobalSettings.versaSRSURL, , , CompareMethod.Text)

        ' DisplayFormat uses the region set above, so the same stored date can read differently
        ' for another intRegionID.
        strMailText = Replace(strMailText, "[DATEENTERED]", oDateFormatTools.DisplayFormat(oCallDetails.DateEntered, True), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[CALLID]", oCallDetails.CallID.ToString, , , CompareMethod.Text)
        ' HDUserFirstName and HDUserLastName are plain fields. In HTML mail a value such as "A&B"
        ' arrives as "A&amp;B".
        strMailText = Replace(strMailText, "[HDUSERFIRSTNAME]", HtmlText(oCallDetails.HDUserFirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[HDUSERLASTNAME]", HtmlText(oCallDetails.HDUserLastName, blnHTML), , , CompareMethod.Text)
        ' Type, received-by and status are plain fields and follow the same encoding rule as the
        ' names.
        strMailText = Replace(strMailText, "[CALLTYPE]", HtmlText(oCallDetails.CallType, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RECEIVEDBY]", HtmlText(oCallDetails.ReceivedBy, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[CALLSTATUS]", HtmlText(oCallDetails.CallStatus, blnHTML), , , CompareMethod.Text)
        ' [SUBJECT] and [PROBLEM] both carry the call's Problem text.
        strMailText = Replace(strMailText, "[SUBJECT]", HtmlText(oCallDetails.Problem, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PROBLEM]", HtmlText(oCallDetails.Problem, blnHTML), , , CompareMethod.Text)
        ' Description is treated as markup. It is inserted unencoded in HTML mail and converted by
        ' HTMLToPlainText for plain text. Encoding it here would show its tags as visible text.
        If Not blnHTML Then
            ' HTMLToPlainText runs only in plain-text mode. Its result is inserted as it is, since
            ' plain-text mail gets no encoding.
            strMailText = Replace(strMailText, "[DETAILS]", oUtils.HTMLToPlainText(oCallDetails.Description), , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[DETAILS]", oCallDetails.Description, , , CompareMethod.Text)
        End If
        ' [SOLUTION] follows the same markup rule as [DETAILS]: raw markup in HTML mail, converted
        ' text otherwise.
        If Not blnHTML Then
            strMailText = Replace(strMailText, "[SOLUTION]", oUtils.HTMLToPlainText(oCallDetails.Solution), , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[SOLUTION]", oCallDetails.Solution, , , CompareMethod.Text)
        End If

        ' [INITSOLUTIONTYPE] is a plain field, so it is encoded in HTML mode rather than treated
        ' as markup.
        strMailText = Replace(strMailText, "[INITSOLUTIONTYPE]", HtmlText(oCallDetails.SolutionType, blnHTML), , , CompareMethod.Text)
        ' [QUEUE] is the queue name stored on the call itself. The queue's address and signature
        ' come later from a separate lookup into oQueueDetails.
        strMailText = Replace(strMailText, "[QUEUE]", HtmlText(oCallDetails.QueueName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SKILLGROUP]", HtmlText(oCallDetails.SkillGroupName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[USERFIRSTNAME]", HtmlText(oCallDetails.UserFirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[USERLASTNAME]", HtmlText(oCallDetails.UserLastName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RISK]", HtmlText(oCallDetails.Risk, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[URGENCY]", HtmlText(oCallDetails.Urgency, blnHTML), , , CompareMethod.Text)
        ' PriorityID is written as its number through ToString, without encoding.
        strMailText = Replace(strMailText, "[PRIORITYID]", oCallDetails.PriorityID.ToString, , , CompareMethod.Text)
        ' The three key texts are plain fields. Each is encoded in HTML mode.
        strMailText = Replace(strMailText, "[KEY1]", HtmlText(oCallDetails.Key1Text, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[KEY2]", HtmlText(oCallDetails.Key2Text, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[KEY3]", HtmlText(oCallDetails.Key3Text, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRODUCTTYPE]", HtmlText(oCallDetails.ProductType, blnHTML), , , CompareMethod.Text)
        ' Every tag ends with "]", so "[PRODUCT]" does not match inside "[PRODUCTTYPE]", and the
        ' order of these two lines does not matter for tags in the template.
        strMailText = Replace(strMailText, "[PRODUCT]", HtmlText(oCallDetails.Product, blnHTML), , , CompareMethod.Text)
        ' Impact, service area, symptom code and cause code are all plain fields filled from the
        ' call.
        strMailText = Replace(strMailText, "[IMPACT]", HtmlText(oCallDetails.Impact, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SERVICEAREA]", HtmlText(oCallDetails.ServiceArea, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SYMPTOMCODE]", HtmlText(oCallDetails.SymptomCode, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[CAUSECODE]", HtmlText(oCallDetails.CauseCode, blnHTML), , , CompareMethod.Text)
        ' An unset Date equals #12:00:00 AM#, that is midnight on 1 January 0001. In that case the
        ' tag is blanked instead of showing that date. [DATEENTERED] above gets no such check.
        If oCallDetails.DueDate = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[DUEDATE]", "", , , CompareMethod.Text)
        Else
            ' A set due date is formatted with the same region and the same second argument as
            ' [DATEENTERED].
            strMailText = Replace(strMailText, "[DUEDATE]", oDateFormatTools.DisplayFormat(oCallDetails.DueDate, True), , , CompareMethod.Text)
        End If
        If oCallDetails.EstSolDate = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ESTSOLDATE]", "", , , CompareMethod.Text)
        Else
            ' The estimated solution date follows the same blank-when-unset rule as the due date.
            strMailText = Replace(strMailText, "[ESTSOLDATE]", oDateFormatTools.DisplayFormat(oCallDetails.EstSolDate, True), , , CompareMethod.Text)
        End If
        ' The [PR…] group is filled from the call's own contact fields, CompanyName through Email,
        ' each encoded in HTML mode.
        strMailText = Replace(strMailText, "[PRCOMPANY]", HtmlText(oCallDetails.CompanyName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRJOBTITLE]", HtmlText(oCallDetails.JobTitle, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRFIRSTNAME]", HtmlText(oCallDetails.FirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRLASTNAME]", HtmlText(oCallDetails.LastName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRPHONE]", HtmlText(oCallDetails.Phone, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRDIVISION]", HtmlText(oCallDetails.Division, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRDEPARTMENT]", HtmlText(oCallDetails.Department, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRLOCATION]", HtmlText(oCallDetails.Location, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRCOMPUTER]", HtmlText(oCallDetails.Computer, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRUSERNAME]", HtmlText(oCallDetails.Username, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PREMAIL]", HtmlText(oCallDetails.Email, blnHTML), , , CompareMethod.Text)
        ' The [SR…] group mirrors the [PR…] group but reads the Req-prefixed fields of the call.
        strMailText = Replace(strMailText, "[SRCOMPANY]", HtmlText(oCallDetails.ReqCompanyName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRJOBTITLE]", HtmlText(oCallDetails.ReqJobTitle, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRFIRSTNAME]", HtmlText(oCallDetails.ReqFirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRLASTNAME]", HtmlText(oCallDetails.ReqLastName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRPHONE]", HtmlText(oCallDetails.ReqPhone, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRDIVISION]", HtmlText(oCallDetails.ReqDivision, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRDEPARTMENT]", HtmlText(oCallDetails.ReqDepartment, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRLOCATION]", HtmlText(oCallDetails.ReqLocation, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRCOMPUTER]", HtmlText(oCallDetails.ReqComputer, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRUSERNAME]", HtmlText(oCallDetails.ReqUsername, blnHTML), , , CompareMethod.Text)
        ' After this line every call-level plain tag has been handled. Queue and billing tags
        ' depend on further lookups that can fail.
        strMailText = Replace(strMailText, "[SREMAIL]", HtmlText(oCallDetails.ReqEmail, blnHTML), , , CompareMethod.Text)

        ' If the queue lookup fails, both queue tags become empty rather than staying in the mail.
        If GetQueueDetails(oCallDetails.QueueID) Then
            ' PrimaryAddress is treated as plain text and encoded in HTML mode, unlike the
            ' signature that follows.
            strMailText = Replace(strMailText, "[QUEUEEMAIL]", HtmlText(oQueueDetails.PrimaryAddress, blnHTML), , , CompareMethod.Text)
            ' The queue signature is handled as markup, like the description.
            If Not blnHTML Then
                strMailText = Replace(strMailText, "[QUEUESIGNATURE]", oUtils.HTMLToPlainText(oQueueDetails.QueueSignature), , , CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[QUEUESIGNATURE]", oQueueDetails.QueueSignature, , , CompareMethod.Text)
            End If
        Else
            ' Blanking here keeps the raw queue tags out of the mail when the queue does not load.
            strMailText = Replace(strMailText, "[QUEUEEMAIL]", "", , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[QUEUESIGNATURE]", "", , , CompareMethod.Text)
        End If

        '*** Billing Information ***
        Dim oBilling As New BillingDetails1
        ' A new billing object is made on every parse. It is keyed by the loaded call's ID, not by
        ' any argument of this method.
        oBilling.ConnectionString = strConnectionString
        ' Because the key comes from oCallDetails, billing always matches the call that
        ' GetCallDetails loaded last.
        oBilling.CallID = oCallDetails.CallID
        ' When GetBillingDetails returns False, every billing tag is left in the text untouched.
        If oBilling.GetBillingDetails() Then

            ' These locals exist only inside the success branch, so no time string is built when
            ' billing does not load.
            Dim intHours As Integer = 0
            Dim intMinutes As Integer = 0
            Dim intSeconds As Integer = 0
            Dim strEstimateBilling As String = String.Empty
            Dim strCumulativeBilling As String = String.Empty
            Dim strAuditLogCumulativeBilling As Object = String.Empty
            Dim intEstimatedTime As Integer
            Dim intCumulativeTime As Integer
            Dim intAuditLogCumulative As Integer

            ' EstimatedTime is handled as a whole count of seconds and split into hours, minutes
            ' and seconds on the lines below.
            intEstimatedTime = oBilling.EstimatedTime
            ' Splits a count of seconds. Int floors the Double quotient. 3725 gives HH 1, MM 2, SS
            ' 5. 90000 gives HH 25, since hours are not wrapped at 24. A negative count floors
            ' downward: -30 gives HH -1, MM 59, SS 30.
            intHours = Int(intEstimatedTime / 3600)
            intMinutes = Int((intEstimatedTime - (intHours * 3600)) / 60)
            intSeconds = intEstimatedTime - (intHours * 3600) - (intMinutes * 60)
            strEstimateBilling = "HH:    " & intHours.ToString & " MM: " & intMinutes.ToString & " SS: " & intSeconds.ToString

            ' The same split is used for CumulativeTime. 59 gives HH 0, MM 0, SS 59, and 3600
            ' gives HH 1, MM 0, SS 0.
            intCumulativeTime = oBilling.CumulativeTime
            intHours = Int(intCumulativeTime / 3600)
            intMinutes = Int((intCumulativeTime - (intHours * 3600)) / 60)
            intSeconds = intCumulativeTime - (intHours * 3600) - (intMinutes * 60)
            strCumulativeBilling = "HH: " & intHours.ToString & " MM: " & intMinutes.ToString & " SS: " & intSeconds.ToString

            ' The third split is for the audit-log total. intHours, intMinutes and intSeconds are
            ' overwritten on every split, so each string has to be built before the next split
            ' starts.
            intAuditLogCumulative = oBilling.CumulativeAuditTime
            intHours = Int(intAuditLogCumulative / 3600)
            intMinutes = Int((intAuditLogCumulative - (intHours * 3600)) / 60)
            intSeconds = intAuditLogCumulative - (intHours * 3600) - (intMinutes * 60)
            strAuditLogCumulativeBilling = "HH: " & intHours.ToString & " MM: " & intMinutes.ToString & " SS: " & intSeconds.ToString

            ' Company and SLA are plain fields and go through HtmlText.
            strMailText = Replace(strMailText, "[BILLINGCOMPANY]", HtmlText(oBilling.ChargeCompany, blnHTML), , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGSLA]", HtmlText(oBilling.SLA, blnHTML), , , CompareMethod.Text)
            ' Only ChargeType 1 renders "False". Any other value, 0 included, renders "True".
            If oBilling.ChargeType = 1 Then
                strMailText = Replace(strMailText, "[BILLINGNOCHARGE]", "False", , , CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[BILLINGNOCHARGE]", "True", , , CompareMethod.Text)
            End If
            ' NumTransactions is written as its number with no encoding.
            strMailText = Replace(strMailText, "[BILLINGNUMTRANS]", oBilling.NumTransactions.ToString, , , CompareMethod.Text)
            ' The three time strings hold only digits, letters, spaces, colons and a possible
            ' minus sign, so they are inserted without HtmlText.
            strMailText = Replace(strMailText, "[BILLINGESTIMATE]", strEstimateBilling, , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGCUMULATIVE]", strCumulativeBilling, , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGAUDITLOGCUMULATIVE]", strAuditLogCumulativeBilling, , , CompareMethod.Text)
            ' "##,##0.00" always shows two decimals and at least one integer digit, grouped by
            ' thousands. For example, 1234.5 gives "1,234.50" and 0 gives "0.00". The separators
            ' follow the current culture.
            strMailText = Replace(strMailText, "[BILLINGCHARGE]", Format(oBilling.Charge, "##,##0.00"), , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGQUOTE]", Format(oBilling.Quote, "##,##0.00"), , , CompareMethod.Text)
            ' RefNum and Notes are handled as plain fields here. They are encoded in HTML mode and
            ' never passed through HTMLToPlainText, unlike [DETAILS].
            strMailText = Replace(strMailText, "[BILLINGREFNUM]", HtmlText(oBilling.RefNum, blnHTML), , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGNOTES]", HtmlText(oBilling.Notes, blnHTML), , , CompareMethod.Text)

        End If
        ' The local references are dropped before returning. The filled text is the method's only
        ' result.
        oBilling = Nothing
        oGlobalSettings = Nothing

        ' Tags this method does not know stay in the returned text, and so do all billing tags
        ' when billing did not load.
        Return strMailText

    End Function

    ''' <summary>
    ''' Works like ParseMailText for the problem loaded by GetProblemDetails. Billing comes from
    ''' ProblemBillingDetails.
    ''' </summary>
    Public Function ParseProblemMailText(ByVal strMailText As String, ByVal intRegionID As Integer, Optional ByVal blnHTML As Boolean = True) As String

        ' The helper objects are the same kind as in ParseMailText and are built afresh for every
        ' problem parse.
        Dim oDateFormatTools As New DateFormatTools(strConnectionString, 1)
        Dim oUtils As New utils1
        Dim oGlobalSettings As New GlobalSettings

        oGlobalSettings.ConnectionString = strConnectionString
        oGlobalSettings.LoadGlobalSettings()


        ' The region is set before the first DisplayFormat call below, so every problem date uses
        ' it.
        oDateFormatTools.Region = intRegionID

        ' The title label key here is "SysLabel33". The next line writes "4" into [RECORDTYPEID].
        strMailText = Replace(strMailText, "[RECORDTYPETITLE]", oGlobalSettings.SysLabels("SysLabel33"), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RECORDTYPEID]", "4", , , CompareMethod.Text) '4 = Problem
        ' [RECORDID] and [PROBLEMID] both carry the ProblemID.
        strMailText = Replace(strMailText, "[RECORDID]", oProblemDetails.ProblemID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RECORDSTATUS]", HtmlText(oProblemDetails.ProblemStatus, blnHTML), , , CompareMethod.Text)
        ' The link has the same shape as the call link, but points at the problem page and carries
        ' the problem ID.
        strMailText = Replace(strMailText, "[MANAGERECORDURL]", oGlobalSettings.versaSRSURL & "/ntautologon1.aspx?requrl=manage_problem_rich.aspx?mode=1&problemid=" & oProblemDetails.ProblemID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[BASEURL]", oGlobalSettings.versaSRSURL, , , CompareMethod.Text)

        strMailText = Replace(strMailText, "[DATEENTERED]", oDateFormatTools.DisplayFormat(oProblemDetails.DateEntered, True), , , CompareMethod.Text)
        ' This method has no [CALLID] or [SUBJECT] replace, so those tags stay in a problem mail
        ' unchanged.
        strMailText = Replace(strMailText, "[PROBLEMID]", oProblemDetails.ProblemID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[HDUSERFIRSTNAME]", HtmlText(oProblemDetails.HDUserFirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[HDUSERLASTNAME]", HtmlText(oProblemDetails.HDUserLastName, blnHTML), , , CompareMethod.Text)
        ' [PROBLEMTYPE] and [PROBLEMSTATUS] take the place of [CALLTYPE] and [CALLSTATUS].
        ' Call-only tags in a problem template are left as they are.
        strMailText = Replace(strMailText, "[PROBLEMTYPE]", HtmlText(oProblemDetails.ProblemType, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RECEIVEDBY]", HtmlText(oProblemDetails.ReceivedBy, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PROBLEMSTATUS]", HtmlText(oProblemDetails.ProblemStatus, blnHTML), , , CompareMethod.Text)
        ' [PROBLEM] is the problem's short text, encoded like any plain field.
        strMailText = Replace(strMailText, "[PROBLEM]", HtmlText(oProblemDetails.Problem, blnHTML), , , CompareMethod.Text)
        ' Description and Solution keep the markup rule from ParseMailText: raw in HTML mail,
        ' converted to plain text otherwise.
        If Not blnHTML Then
            strMailText = Replace(strMailText, "[DETAILS]", oUtils.HTMLToPlainText(oProblemDetails.Description), , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[DETAILS]", oProblemDetails.Description, , , CompareMethod.Text)
        End If

        If Not blnHTML Then
            strMailText = Replace(strMailText, "[SOLUTION]", oUtils.HTMLToPlainText(oProblemDetails.Solution), , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[SOLUTION]", oProblemDetails.Solution, , , CompareMethod.Text)
        End If

        strMailText = Replace(strMailText, "[INITSOLUTIONTYPE]", HtmlText(oProblemDetails.SolutionType, blnHTML), , , CompareMethod.Text)
        ' [QUEUE] comes from the problem's own QueueName, independent of the queue lookup below.
        strMailText = Replace(strMailText, "[QUEUE]", HtmlText(oProblemDetails.QueueName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SKILLGROUP]", HtmlText(oProblemDetails.SkillGroupName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[USERFIRSTNAME]", HtmlText(oProblemDetails.UserFirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[USERLASTNAME]", HtmlText(oProblemDetails.UserLastName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RISK]", HtmlText(oProblemDetails.Risk, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[URGENCY]", HtmlText(oProblemDetails.Urgency, blnHTML), , , CompareMethod.Text)
        ' PriorityID is written as its number without encoding, as for calls.
        strMailText = Replace(strMailText, "[PRIORITYID]", oProblemDetails.PriorityID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[KEY1]", HtmlText(oProblemDetails.Key1Text, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[KEY2]", HtmlText(oProblemDetails.Key2Text, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[KEY3]", HtmlText(oProblemDetails.Key3Text, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRODUCTTYPE]", HtmlText(oProblemDetails.ProductType, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRODUCT]", HtmlText(oProblemDetails.Product, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[IMPACT]", HtmlText(oProblemDetails.Impact, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SERVICEAREA]", HtmlText(oProblemDetails.ServiceArea, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SYMPTOMCODE]", HtmlText(oProblemDetails.SymptomCode, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[CAUSECODE]", HtmlText(oProblemDetails.CauseCode, blnHTML), , , CompareMethod.Text)
        ' Unset due and estimated solution dates are blanked, in the same way as for calls.
        If oProblemDetails.DueDate = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[DUEDATE]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[DUEDATE]", oDateFormatTools.DisplayFormat(oProblemDetails.DueDate, True), , , CompareMethod.Text)
        End If
        If oProblemDetails.EstSolDate = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ESTSOLDATE]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ESTSOLDATE]", oDateFormatTools.DisplayFormat(oProblemDetails.EstSolDate, True), , , CompareMethod.Text)
        End If
        ' The [PR…] and [SR…] groups read the same field names as in ParseMailText, here from the
        ' problem.
        strMailText = Replace(strMailText, "[PRCOMPANY]", HtmlText(oProblemDetails.CompanyName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRJOBTITLE]", HtmlText(oProblemDetails.JobTitle, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRFIRSTNAME]", HtmlText(oProblemDetails.FirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRLASTNAME]", HtmlText(oProblemDetails.LastName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRPHONE]", HtmlText(oProblemDetails.Phone, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRDIVISION]", HtmlText(oProblemDetails.Division, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRDEPARTMENT]", HtmlText(oProblemDetails.Department, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRLOCATION]", HtmlText(oProblemDetails.Location, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRCOMPUTER]", HtmlText(oProblemDetails.Computer, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRUSERNAME]", HtmlText(oProblemDetails.Username, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PREMAIL]", HtmlText(oProblemDetails.Email, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRCOMPANY]", HtmlText(oProblemDetails.ReqCompanyName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRJOBTITLE]", HtmlText(oProblemDetails.ReqJobTitle, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRFIRSTNAME]", HtmlText(oProblemDetails.ReqFirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRLASTNAME]", HtmlText(oProblemDetails.ReqLastName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRPHONE]", HtmlText(oProblemDetails.ReqPhone, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRDIVISION]", HtmlText(oProblemDetails.ReqDivision, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRDEPARTMENT]", HtmlText(oProblemDetails.ReqDepartment, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRLOCATION]", HtmlText(oProblemDetails.ReqLocation, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRCOMPUTER]", HtmlText(oProblemDetails.ReqComputer, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRUSERNAME]", HtmlText(oProblemDetails.ReqUsername, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SREMAIL]", HtmlText(oProblemDetails.ReqEmail, blnHTML), , , CompareMethod.Text)


        ' The problem's QueueID is loaded into the shared queue field. A failed load blanks both
        ' queue tags in the Else branch.
        If GetQueueDetails(oProblemDetails.QueueID) Then
            strMailText = Replace(strMailText, "[QUEUEEMAIL]", HtmlText(oQueueDetails.PrimaryAddress, blnHTML), , , CompareMethod.Text)
            If Not blnHTML Then
                strMailText = Replace(strMailText, "[QUEUESIGNATURE]", oUtils.HTMLToPlainText(oQueueDetails.QueueSignature), , , CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[QUEUESIGNATURE]", oQueueDetails.QueueSignature, , , CompareMethod.Text)
            End If
        Else
            strMailText = Replace(strMailText, "[QUEUEEMAIL]", "", , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[QUEUESIGNATURE]", "", , , CompareMethod.Text)
        End If

        '*** Billing Information ***
        Dim oBilling As New ProblemBillingDetails
        ' Problem billing uses ProblemBillingDetails. It fills the same [BILLING…] tag names in
        ' the same formats as call billing.
        oBilling.ConnectionString = strConnectionString
        oBilling.ProblemID = oProblemDetails.ProblemID
        ' If this returns False, every [BILLING…] tag stays in the text unchanged.
        If oBilling.GetBillingDetails() Then

            Dim intHours As Integer = 0
            Dim intMinutes As Integer = 0
            Dim intSeconds As Integer = 0
            Dim strEstimateBilling As String = String.Empty
            Dim strCumulativeBilling As String = String.Empty
            Dim strAuditLogCumulativeBilling As Object = String.Empty
            Dim intEstimatedTime As Integer
            Dim intCumulativeTime As Integer
            Dim intAuditLogCumulative As Integer

            intEstimatedTime = oBilling.EstimatedTime
            ' This is the same hour, minute and second split. 7384 gives HH 2, MM 3, SS 4.
            intHours = Int(intEstimatedTime / 3600)
            intMinutes = Int((intEstimatedTime - (intHours * 3600)) / 60)
            intSeconds = intEstimatedTime - (intHours * 3600) - (intMinutes * 60)
            strEstimateBilling = "HH: " & intHours.ToString & " MM: " & intMinutes.ToString & " SS: " & intSeconds.ToString

            intCumulativeTime = oBilling.CumulativeTime
            intHours = Int(intCumulativeTime / 3600)
            intMinutes = Int((intCumulativeTime - (intHours * 3600)) / 60)
            intSeconds = intCumulativeTime - (intHours * 3600) - (intMinutes * 60)
            strCumulativeBilling = "HH: " & intHours.ToString & " MM: " & intMinutes.ToString & " SS: " & intSeconds.ToString

            intAuditLogCumulative = oBilling.CumulativeAuditTime
            intHours = Int(intAuditLogCumulative / 3600)
            intMinutes = Int((intAuditLogCumulative - (intHours * 3600)) / 60)
            intSeconds = intAuditLogCumulative - (intHours * 3600) - (intMinutes * 60)
            strAuditLogCumulativeBilling = "HH: " & intHours.ToString & " MM: " & intMinutes.ToString & " SS: " & intSeconds.ToString

            ' Company and SLA are encoded in HTML mode, matching the call billing block.
            strMailText = Replace(strMailText, "[BILLINGCOMPANY]", HtmlText(oBilling.ChargeCompany, blnHTML), , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGSLA]", HtmlText(oBilling.SLA, blnHTML), , , CompareMethod.Text)
            If oBilling.ChargeType = 1 Then
                strMailText = Replace(strMailText, "[BILLINGNOCHARGE]", "False", , , CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[BILLINGNOCHARGE]", "True", , , CompareMethod.Text)
            End If
            strMailText = Replace(strMailText, "[BILLINGNUMTRANS]", oBilling.NumTransactions.ToString, , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGESTIMATE]", strEstimateBilling, , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGCUMULATIVE]", strCumulativeBilling, , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGAUDITLOGCUMULATIVE]", strAuditLogCumulativeBilling, , , CompareMethod.Text)
            ' Charge and Quote use the "##,##0.00" pattern, so 0.5 gives "0.50".
            strMailText = Replace(strMailText, "[BILLINGCHARGE]", Format(oBilling.Charge, "##,##0.00"), , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGQUOTE]", Format(oBilling.Quote, "##,##0.00"), , , CompareMethod.Text)
            ' RefNum and Notes are plain fields here too, encoded in HTML mode.
            strMailText = Replace(strMailText, "[BILLINGREFNUM]", HtmlText(oBilling.RefNum, blnHTML), , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGNOTES]", HtmlText(oBilling.Notes, blnHTML), , , CompareMethod.Text)

        End If
        oBilling = Nothing
        oGlobalSettings = Nothing

        ' The text comes back with every tag this method does not handle left in place.
        Return strMailText

    End Function

    ''' <summary>
    ''' Works like ParseMailText for the change request loaded by GetChangeRequestDetails. It adds
    ''' plan and actual dates, estimated and actual times, and costs. The hour, minute and second
    ''' variables are method-level and are reused by every split below.
    ''' </summary>
    Public Function ParseChangeRequestMailText(ByVal strMailText As String, ByVal intRegionID As Integer, Optional ByVal blnHTML As Boolean = True) As String

        ' The helper setup matches the other parse methods and is rebuilt for every change request
        ' parse.
        Dim oDateFormatTools As New DateFormatTools(strConnectionString, 1)
        Dim oUtils As New utils1
        Dim oGlobalSettings As New GlobalSettings

        oGlobalSettings.ConnectionString = strConnectionString
        oGlobalSettings.LoadGlobalSettings()

        ' intTotSeconds is used only in the billing block. The change request's own times go
        ' through intEstimatedTime, declared further down.
        Dim intTotSeconds As Integer = 0
        Dim intHours As Integer = 0
        Dim intMinutes As Integer = 0
        Dim intSeconds As Integer = 0

        ' The region is set before any plan, actual, due or entered date is formatted.
        oDateFormatTools.Region = intRegionID

        ' The title label key here is "SysLabel41", and [RECORDTYPEID] becomes "8" on the next
        ' line.
        strMailText = Replace(strMailText, "[RECORDTYPETITLE]", oGlobalSettings.SysLabels("SysLabel41"), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RECORDTYPEID]", "8", , , CompareMethod.Text) '8 = Change Request
        ' [RECORDID] and [CHANGEREQUESTID] both get the ChangeRequestID.
        strMailText = Replace(strMailText, "[RECORDID]", oChangeRequestDetails.ChangeRequestID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RECORDSTATUS]", HtmlText(oChangeRequestDetails.ChangeRequestStatus, blnHTML), , , CompareMethod.Text)
        ' The link points at the change request page and carries the change request ID.
        strMailText = Replace(strMailText, "[MANAGERECORDURL]", oGlobalSettings.versaSRSURL & "/ntautologon1.aspx?requrl=manage_changerequest_rich.aspx?mode=1&changerequestid=" & oChangeRequestDetails.ChangeRequestID.ToString, , , CompareMethod.Text)

        strMailText = Replace(strMailText, "[BASEURL]", oGlobalSettings.versaSRSURL, , , CompareMethod.Text)

        strMailText = Replace(strMailText, "[DATEENTERED]", oDateFormatTools.DisplayFormat(oChangeRequestDetails.DateEntered, True), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[CHANGEREQUESTID]", oChangeRequestDetails.ChangeRequestID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[HDUSERFIRSTNAME]", HtmlText(oChangeRequestDetails.HDUserFirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[HDUSERLASTNAME]", HtmlText(oChangeRequestDetails.HDUserLastName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[CHANGEREQUESTTYPE]", HtmlText(oChangeRequestDetails.ChangeRequestType, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RECEIVEDBY]", HtmlText(oChangeRequestDetails.ReceivedBy, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[CHANGEREQUESTSTATUS]", HtmlText(oChangeRequestDetails.ChangeRequestStatus, blnHTML), , , CompareMethod.Text)
        ' Stage and ApprovalStatus have their own tags. [RECORDSTATUS] above uses
        ' ChangeRequestStatus, not either of these.
        strMailText = Replace(strMailText, "[CHANGEREQUESTSTAGE]", HtmlText(oChangeRequestDetails.Stage, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[CHANGEREQUESTAPPROVALSTATUS]", HtmlText(oChangeRequestDetails.ApprovalStatus, blnHTML), , , CompareMethod.Text)
        ' [CHANGEREQUEST] ends with "]", so it does not match inside [CHANGEREQUESTID],
        ' [CHANGEREQUESTTYPE] or the other longer tags that share its start.
        strMailText = Replace(strMailText, "[CHANGEREQUEST]", HtmlText(oChangeRequestDetails.ChangeRequest, blnHTML), , , CompareMethod.Text)
        ' [DETAILS] is the only markup field here. There is no [SOLUTION] or [INITSOLUTIONTYPE]
        ' replace, so those tags stay in a change request mail.
        If Not blnHTML Then
            strMailText = Replace(strMailText, "[DETAILS]", oUtils.HTMLToPlainText(oChangeRequestDetails.Description), , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[DETAILS]", oChangeRequestDetails.Description, , , CompareMethod.Text)
        End If
        ' [QUEUE] comes from the change request's QueueName.
        strMailText = Replace(strMailText, "[QUEUE]", HtmlText(oChangeRequestDetails.QueueName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SKILLGROUP]", HtmlText(oChangeRequestDetails.SkillGroupName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[USERFIRSTNAME]", HtmlText(oChangeRequestDetails.UserFirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[USERLASTNAME]", HtmlText(oChangeRequestDetails.UserLastName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RISK]", HtmlText(oChangeRequestDetails.Risk, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[URGENCY]", HtmlText(oChangeRequestDetails.Urgency, blnHTML), , , CompareMethod.Text)
        ' PriorityID is written as its number, as in the other parse methods.
        strMailText = Replace(strMailText, "[PRIORITYID]", oChangeRequestDetails.PriorityID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[KEY1]", HtmlText(oChangeRequestDetails.Key1Text, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[KEY2]", HtmlText(oChangeRequestDetails.Key2Text, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[KEY3]", HtmlText(oChangeRequestDetails.Key3Text, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRODUCTTYPE]", HtmlText(oChangeRequestDetails.ProductType, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRODUCT]", HtmlText(oChangeRequestDetails.Product, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[IMPACT]", HtmlText(oChangeRequestDetails.Impact, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SERVICEAREA]", HtmlText(oChangeRequestDetails.ServiceArea, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SYMPTOMCODE]", HtmlText(oChangeRequestDetails.SymptomCode, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[CAUSECODE]", HtmlText(oChangeRequestDetails.CauseCode, blnHTML), , , CompareMethod.Text)
        ' Due and estimated solution dates are blanked when unset.
        If oChangeRequestDetails.DueDate = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[DUEDATE]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[DUEDATE]", oDateFormatTools.DisplayFormat(oChangeRequestDetails.DueDate, True), , , CompareMethod.Text)
        End If
        If oChangeRequestDetails.EstSolDate = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ESTSOLDATE]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ESTSOLDATE]", oDateFormatTools.DisplayFormat(oChangeRequestDetails.EstSolDate, True), , , CompareMethod.Text)
        End If
        ' Each plan and actual date is blanked when unset, in the same way as the due date.
        If oChangeRequestDetails.PlanStart = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[PLANSTART]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[PLANSTART]", oDateFormatTools.DisplayFormat(oChangeRequestDetails.PlanStart, True), , , CompareMethod.Text)
        End If
        If oChangeRequestDetails.PlanEnd = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[PLANEND]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[PLANEND]", oDateFormatTools.DisplayFormat(oChangeRequestDetails.PlanEnd, True), , , CompareMethod.Text)
        End If
        If oChangeRequestDetails.ActualStart = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ACTUALSTART]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTUALSTART]", oDateFormatTools.DisplayFormat(oChangeRequestDetails.ActualStart, True), , , CompareMethod.Text)
        End If
        If oChangeRequestDetails.ActualEnd = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ACTUALEND]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTUALEND]", oDateFormatTools.DisplayFormat(oChangeRequestDetails.ActualEnd, True), , , CompareMethod.Text)
        End If

        ' intEstimatedTime and strEstimatedTime are reused for the actual time below, so each tag
        ' has to be filled before the next value overwrites them.
        Dim intEstimatedTime As Integer = 0
        Dim strEstimatedTime As String = String.Empty
        ' Split in the same way as the billing times: 7200 gives HH 2, MM 0, SS 0.
        intEstimatedTime = oChangeRequestDetails.EstimatedTime
        intHours = Int(intEstimatedTime / 3600)
        intMinutes = Int((intEstimatedTime - (intHours * 3600)) / 60)
        intSeconds = intEstimatedTime - (intHours * 3600) - (intMinutes * 60)
        strEstimatedTime = "HH: " & intHours.ToString & " MM: " & intMinutes.ToString & " SS: " & intSeconds.ToString
        ' The time string is inserted without HtmlText. It holds only digits, letters, spaces,
        ' colons and a possible minus sign.
        strMailText = Replace(strMailText, "[ESTIMATEDTIME]", strEstimatedTime, , , CompareMethod.Text)

        ' ActualTime goes through the same variables. 61 gives HH 0, MM 1, SS 1.
        intEstimatedTime = oChangeRequestDetails.ActualTime
        intHours = Int(intEstimatedTime / 3600)
        intMinutes = Int((intEstimatedTime - (intHours * 3600)) / 60)
        intSeconds = intEstimatedTime - (intHours * 3600) - (intMinutes * 60)
        strEstimatedTime = "HH: " & intHours.ToString & " MM: " & intMinutes.ToString & " SS: " & intSeconds.ToString
        strMailText = Replace(strMailText, "[ACTUALTIME]", strEstimatedTime, , , CompareMethod.Text)

        ' The costs use the billing number pattern. 1000000 gives "1,000,000.00" and -5 gives
        ' "-5.00". They are not encoded, since the result holds only digits, separators and a
        ' sign.
        strMailText = Replace(strMailText, "[ESTIMATEDCOST]", Format(oChangeRequestDetails.EstimatedCost, "##,##0.00"), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTUALCOST]", Format(oChangeRequestDetails.ActualCost, "##,##0.00"), , , CompareMethod.Text)

        ' The [PR…] and [SR…] groups follow the same field mapping as for calls and problems.
        strMailText = Replace(strMailText, "[PRCOMPANY]", HtmlText(oChangeRequestDetails.CompanyName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRJOBTITLE]", HtmlText(oChangeRequestDetails.JobTitle, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRFIRSTNAME]", HtmlText(oChangeRequestDetails.FirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRLASTNAME]", HtmlText(oChangeRequestDetails.LastName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRPHONE]", HtmlText(oChangeRequestDetails.Phone, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRDIVISION]", HtmlText(oChangeRequestDetails.Division, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRDEPARTMENT]", HtmlText(oChangeRequestDetails.Department, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRLOCATION]", HtmlText(oChangeRequestDetails.Location, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRCOMPUTER]", HtmlText(oChangeRequestDetails.Computer, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PRUSERNAME]", HtmlText(oChangeRequestDetails.Username, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PREMAIL]", HtmlText(oChangeRequestDetails.Email, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRCOMPANY]", HtmlText(oChangeRequestDetails.ReqCompanyName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRJOBTITLE]", HtmlText(oChangeRequestDetails.ReqJobTitle, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRFIRSTNAME]", HtmlText(oChangeRequestDetails.ReqFirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRLASTNAME]", HtmlText(oChangeRequestDetails.ReqLastName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRPHONE]", HtmlText(oChangeRequestDetails.ReqPhone, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRDIVISION]", HtmlText(oChangeRequestDetails.ReqDivision, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRDEPARTMENT]", HtmlText(oChangeRequestDetails.ReqDepartment, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRLOCATION]", HtmlText(oChangeRequestDetails.ReqLocation, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRCOMPUTER]", HtmlText(oChangeRequestDetails.ReqComputer, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SRUSERNAME]", HtmlText(oChangeRequestDetails.ReqUsername, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[SREMAIL]", HtmlText(oChangeRequestDetails.ReqEmail, blnHTML), , , CompareMethod.Text)

        ' The change request's QueueID loads the shared queue field, and a failed load blanks both
        ' queue tags.
        If GetQueueDetails(oChangeRequestDetails.QueueID) Then
            strMailText = Replace(strMailText, "[QUEUEEMAIL]", HtmlText(oQueueDetails.PrimaryAddress, blnHTML), , , CompareMethod.Text)
            If Not blnHTML Then
                strMailText = Replace(strMailText, "[QUEUESIGNATURE]", oUtils.HTMLToPlainText(oQueueDetails.QueueSignature), , , CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[QUEUESIGNATURE]", oQueueDetails.QueueSignature, , , CompareMethod.Text)
            End If
        Else
            strMailText = Replace(strMailText, "[QUEUEEMAIL]", "", , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[QUEUESIGNATURE]", "", , , CompareMethod.Text)
        End If

        '*** Billing Information ***
        Dim oBilling As New ChangeRequestBillingDetails
        ' Change request billing uses ChangeRequestBillingDetails, keyed by the loaded change
        ' request's ID.
        oBilling.ConnectionString = strConnectionString
        oBilling.ChangeRequestID = oChangeRequestDetails.ChangeRequestID
        If oBilling.GetBillingDetails() Then

            ' Only the strings are declared here. The numeric parts reuse the method-level
            ' variables declared at the top.
            Dim strEstimateBilling As String = String.Empty
            Dim strCumulativeBilling As String = String.Empty
            Dim strAuditLogCumulativeBilling As Object = String.Empty

            ' intTotSeconds holds each billing time in turn. 3661 gives HH 1, MM 1, SS 1.
            intTotSeconds = oBilling.EstimatedTime
            intHours = Int(intTotSeconds / 3600)
            intMinutes = Int((intTotSeconds - (intHours * 3600)) / 60)
            intSeconds = intTotSeconds - (intHours * 3600) - (intMinutes * 60)
            strEstimateBilling = "HH: " & intHours.ToString & " MM: " & intMinutes.ToString & " SS: " & intSeconds.ToString

            ' The cumulative time overwrites intTotSeconds and the three parts after the estimate
            ' string is built.
            intTotSeconds = oBilling.CumulativeTime
            intHours = Int(intTotSeconds / 3600)
            intMinutes = Int((intTotSeconds - (intHours * 3600)) / 60)
            intSeconds = intTotSeconds - (intHours * 3600) - (intMinutes * 60)
            strCumulativeBilling = "HH: " & intHours.ToString & " MM: " & intMinutes.ToString & " SS: " & intSeconds.ToString

            ' The audit-log total is split last. Its string is held in an Object variable and
            ' passed to Replace like the others.
            intTotSeconds = oBilling.CumulativeAuditTime
            intHours = Int(intTotSeconds / 3600)
            intMinutes = Int((intTotSeconds - (intHours * 3600)) / 60)
            intSeconds = intTotSeconds - (intHours * 3600) - (intMinutes * 60)
            strAuditLogCumulativeBilling = "HH: " & intHours.ToString & " MM: " & intMinutes.ToString & " SS: " & intSeconds.ToString

            strMailText = Replace(strMailText, "[BILLINGCOMPANY]", HtmlText(oBilling.ChargeCompany, blnHTML), , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGSLA]", HtmlText(oBilling.SLA, blnHTML), , , CompareMethod.Text)
            ' A ChargeType of 1 gives "False" for [BILLINGNOCHARGE], and any other value gives
            ' "True", as in the other billing blocks.
            If oBilling.ChargeType = 1 Then
                strMailText = Replace(strMailText, "[BILLINGNOCHARGE]", "False", , , CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[BILLINGNOCHARGE]", "True", , , CompareMethod.Text)
            End If
            strMailText = Replace(strMailText, "[BILLINGNUMTRANS]", oBilling.NumTransactions.ToString, , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGESTIMATE]", strEstimateBilling, , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGCUMULATIVE]", strCumulativeBilling, , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGAUDITLOGCUMULATIVE]", strAuditLogCumulativeBilling, , , CompareMethod.Text)
            ' Charge and Quote are formatted with "##,##0.00", so 12 gives "12.00".
            strMailText = Replace(strMailText, "[BILLINGCHARGE]", Format(oBilling.Charge, "##,##0.00"), , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGQUOTE]", Format(oBilling.Quote, "##,##0.00"), , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGREFNUM]", HtmlText(oBilling.RefNum, blnHTML), , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[BILLINGNOTES]", HtmlText(oBilling.Notes, blnHTML), , , CompareMethod.Text)

        End If
        oBilling = Nothing
        oGlobalSettings = Nothing

        ' Tags left unfilled, including billing tags when billing did not load, are returned as
        ' they were.
        Return strMailText

    End Function

    ''' <summary>
    ''' Uses the task loaded by GetTaskDetails with escalation level 0, so both escalation tags come
    ''' out empty.
    ''' </summary>
    Public Function ParseTaskMailText(ByVal strMailText As String, ByVal intRegionID As Integer, Optional ByVal blnHTML As Boolean = True) As String
        ' ParseTaskMailText adds no tags of its own. Any change to task tags belongs in
        ' ParseActionMailText.
        Return ParseActionMailText(oTaskDetails, strMailText, intRegionID, 0, blnHTML)
    End Function

    ''' <summary>
    ''' Fills task tags from the oTaskDetails argument. This argument hides the field of the same
    ''' name, so any loaded TaskDetails can be passed in. Every task value is written under both an
    ''' [ACTION…] tag and a [TASK…] tag. Unlike the other parse methods there are no queue tags
    ''' here. Billing comes from TaskBillingDetails and fills [TASKBILLING…] tags only.
    ''' </summary>
    Public Function ParseActionMailText(ByVal oTaskDetails As TaskDetails, ByVal strMailText As String, ByVal intRegionID As Integer, ByVal intEscalationLevel As Integer, Optional ByVal blnHTML As Boolean = True) As String

        ' The region is set right after construction, before any DisplayFormat call.
        Dim oDateFormatTools As New DateFormatTools(strConnectionString, 1)
        oDateFormatTools.Region = intRegionID
        Dim oUtils As New utils1
        ' Global settings supply the title label and the base URL for the task link.
        Dim oGlobalSettings As New GlobalSettings

        oGlobalSettings.ConnectionString = strConnectionString
        oGlobalSettings.LoadGlobalSettings()

        ' The title label key for tasks is "SysLabel32". The next line writes "2" into
        ' [RECORDTYPEID].
        strMailText = Replace(strMailText, "[RECORDTYPETITLE]", oGlobalSettings.SysLabels("SysLabel32"), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RECORDTYPEID]", "2", , , CompareMethod.Text) '2 = Task
        ' At this point [RECORDID] gets the TaskID, the same value [TASKID] receives further down.
        strMailText = Replace(strMailText, "[RECORDID]", oTaskDetails.TaskID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RECORDSTATUS]", HtmlText(oTaskDetails.ActionStatus, blnHTML), , , CompareMethod.Text)
        ' The link carries the parent's RecordTypeID and RecordID as well as the TaskID, so all
        ' three must be loaded on the TaskDetails passed in.
        strMailText = Replace(strMailText, "[MANAGERECORDURL]", oGlobalSettings.versaSRSURL & "/ntautologon1.aspx?requrl=manage_action_rich.aspx?recordtypeid=" & oTaskDetails.RecordTypeID.ToString & "&recordid=" & oTaskDetails.RecordID.ToString & "&taskid=" & oTaskDetails.TaskID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[BASEURL]", oGlobalSettings.versaSRSURL, , , CompareMethod.Text)
        ' [DATEENTERED] is formatted without the unset-date check that [ACTIONDATEENTERED] and
        ' [TASKDATEENTERED] get below.
        strMailText = Replace(strMailText, "[DATEENTERED]", oDateFormatTools.DisplayFormat(oTaskDetails.DateEntered, True), , , CompareMethod.Text)

        ' [CALLACTIONID] is the TaskID.
        strMailText = Replace(strMailText, "[CALLACTIONID]", oTaskDetails.TaskID.ToString, , , CompareMethod.Text)
        ' [CALLID] and [PROBLEMID] both receive the parent RecordID, and RecordTypeID is not
        ' checked.
        strMailText = Replace(strMailText, "[CALLID]", oTaskDetails.RecordID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[PROBLEMID]", oTaskDetails.RecordID.ToString, , , CompareMethod.Text)
        ' The title is a plain field and is encoded. Description, notes and resolution below are
        ' handled as markup.
        strMailText = Replace(strMailText, "[ACTIONTITLE]", HtmlText(oTaskDetails.ActionTitle, blnHTML), , , CompareMethod.Text)
        If Not blnHTML Then
            ' In plain-text mode each markup field is converted with HTMLToPlainText. In HTML mode
            ' it goes in raw.
            strMailText = Replace(strMailText, "[ACTIONDETAILS]", oUtils.HTMLToPlainText(oTaskDetails.ActionDescription), , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTIONDETAILS]", oTaskDetails.ActionDescription, , , CompareMethod.Text)
        End If
        If Not blnHTML Then
            strMailText = Replace(strMailText, "[ACTIONNOTES]", oUtils.HTMLToPlainText(oTaskDetails.Notes), , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTIONNOTES]", oTaskDetails.Notes, , , CompareMethod.Text)
        End If
        If Not blnHTML Then
            strMailText = Replace(strMailText, "[ACTIONRESOLUTION]", oUtils.HTMLToPlainText(oTaskDetails.Resolution), , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTIONRESOLUTION]", oTaskDetails.Resolution, , , CompareMethod.Text)
        End If
        ' Each name tag goes through HtmlText. The ID tag beside it gets the raw ID value passed
        ' straight to Replace.
        strMailText = Replace(strMailText, "[ACTIONTYPE]", HtmlText(oTaskDetails.ActionType, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONTYPEID]", oTaskDetails.ActionTypeID, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONSTATUS]", HtmlText(oTaskDetails.ActionStatus, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONSTATUSID]", oTaskDetails.ActionStatusID, , , CompareMethod.Text)
        ' PercentComplete is written as its number through ToString.
        strMailText = Replace(strMailText, "[ACTIONPERCENTCOMPLETE]", oTaskDetails.PercentComplete.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONRISK]", HtmlText(oTaskDetails.Risk, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONRISKID]", oTaskDetails.RiskID, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONCUSTOM1]", HtmlText(oTaskDetails.ActionCustom1, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONCUSTOM1ID]", oTaskDetails.ActionCustom1ID, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONCUSTOM2]", HtmlText(oTaskDetails.ActionCustom2, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONCUSTOM2ID]", oTaskDetails.ActionCustom2ID, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONCUSTOM3]", HtmlText(oTaskDetails.ActionCustom3, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONCUSTOM3ID]", oTaskDetails.ActionCustom3ID, , , CompareMethod.Text)
        ' Each task date in this group is blanked when unset. That includes DateEntered, which
        ' [DATEENTERED] above prints in every case.
        If oTaskDetails.DateEntered = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ACTIONDATEENTERED]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTIONDATEENTERED]", oDateFormatTools.DisplayFormat(oTaskDetails.DateEntered, True), , , CompareMethod.Text)
        End If
        If oTaskDetails.LastUpdated = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ACTIONLASTUPDATED]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTIONLASTUPDATED]", oDateFormatTools.DisplayFormat(oTaskDetails.LastUpdated, True), , , CompareMethod.Text)
        End If
        ' The due date and completion date follow the same blank-when-unset rule.
        If oTaskDetails.DueDate = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ACTIONDUEDATE]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTIONDUEDATE]", oDateFormatTools.DisplayFormat(oTaskDetails.DueDate, True), , , CompareMethod.Text)
        End If
        If oTaskDetails.DateCompleted = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ACTIONDATECOMPLETED]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTIONDATECOMPLETED]", oDateFormatTools.DisplayFormat(oTaskDetails.DateCompleted, True), , , CompareMethod.Text)
        End If
        ' The [ACTIONASSIGNEDTO…] group reads the AssignedTo-prefixed fields and encodes each one
        ' in HTML mode.
        strMailText = Replace(strMailText, "[ACTIONASSIGNEDTODISTRIBUTIONGROUP]", HtmlText(oTaskDetails.AssignedToDistributionGroup, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOCOMPANY]", HtmlText(oTaskDetails.AssignedToCompanyName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOJOBTITLE]", HtmlText(oTaskDetails.AssignedToJobTitle, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOFIRSTNAME]", HtmlText(oTaskDetails.AssignedToFirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOLASTNAME]", HtmlText(oTaskDetails.AssignedToLastName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOPHONE]", HtmlText(oTaskDetails.AssignedToPhone, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONASSIGNEDTODIVISION]", HtmlText(oTaskDetails.AssignedToDivision, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONASSIGNEDTODEPARTMENT]", HtmlText(oTaskDetails.AssignedToDepartment, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOLOCATION]", HtmlText(oTaskDetails.AssignedToLocation, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOCOMPUTER]", HtmlText(oTaskDetails.AssignedToComputer, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOUSERNAME]", HtmlText(oTaskDetails.AssignedToUsername, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOEMAIL]", HtmlText(oTaskDetails.AssignedToEmail, blnHTML), , , CompareMethod.Text)
        ' There are five trigger dates. Each is blanked when unset and otherwise formatted for the
        ' region.
        If oTaskDetails.Trigger1 = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ACTIONTRIGGER1]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTIONTRIGGER1]", oDateFormatTools.DisplayFormat(oTaskDetails.Trigger1, True), , , CompareMethod.Text)
        End If
        If oTaskDetails.Trigger2 = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ACTIONTRIGGER2]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTIONTRIGGER2]", oDateFormatTools.DisplayFormat(oTaskDetails.Trigger2, True), , , CompareMethod.Text)
        End If
        If oTaskDetails.Trigger3 = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ACTIONTRIGGER3]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTIONTRIGGER3]", oDateFormatTools.DisplayFormat(oTaskDetails.Trigger3, True), , , CompareMethod.Text)
        End If
        If oTaskDetails.Trigger4 = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ACTIONTRIGGER4]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTIONTRIGGER4]", oDateFormatTools.DisplayFormat(oTaskDetails.Trigger4, True), , , CompareMethod.Text)
        End If
        If oTaskDetails.Trigger5 = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[ACTIONTRIGGER5]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTIONTRIGGER5]", oDateFormatTools.DisplayFormat(oTaskDetails.Trigger5, True), , , CompareMethod.Text)
        End If
        ' The five recipient fields are plain text and are encoded in HTML mode.
        strMailText = Replace(strMailText, "[ACTIONTRIGGERRECIPIENTS1]", HtmlText(oTaskDetails.Recipients1, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONTRIGGERRECIPIENTS2]", HtmlText(oTaskDetails.Recipients2, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONTRIGGERRECIPIENTS3]", HtmlText(oTaskDetails.Recipients3, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONTRIGGERRECIPIENTS4]", HtmlText(oTaskDetails.Recipients4, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[ACTIONTRIGGERRECIPIENTS5]", HtmlText(oTaskDetails.Recipients5, blnHTML), , , CompareMethod.Text)
        ' Level 0 means no escalation and gives an empty tag. Any other value, negatives included,
        ' is printed as a number.
        If intEscalationLevel = 0 Then
            strMailText = Replace(strMailText, "[ACTIONESCALATIONLEVEL]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[ACTIONESCALATIONLEVEL]", intEscalationLevel.ToString, , , CompareMethod.Text)
        End If

        ' The [TASK…] tags from here on take the same fields and follow the same rules as the
        ' [ACTION…] tags above.
        strMailText = Replace(strMailText, "[TASKID]", oTaskDetails.TaskID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RECORDID]", oTaskDetails.RecordID.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[RECORDTYPEID]", oTaskDetails.RecordTypeID.ToString, , , CompareMethod.Text)
        ' [TASKTITLE] is ActionTitle again, encoded in HTML mode.
        strMailText = Replace(strMailText, "[TASKTITLE]", HtmlText(oTaskDetails.ActionTitle, blnHTML), , , CompareMethod.Text)
        ' The task description, notes and resolution use the same markup rule as their [ACTION…]
        ' twins.
        If Not blnHTML Then
            strMailText = Replace(strMailText, "[TASKDETAILS]", oUtils.HTMLToPlainText(oTaskDetails.ActionDescription), , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[TASKDETAILS]", oTaskDetails.ActionDescription, , , CompareMethod.Text)
        End If
        If Not blnHTML Then
            strMailText = Replace(strMailText, "[TASKNOTES]", oUtils.HTMLToPlainText(oTaskDetails.Notes), , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[TASKNOTES]", oTaskDetails.Notes, , , CompareMethod.Text)
        End If
        If Not blnHTML Then
            strMailText = Replace(strMailText, "[TASKRESOLUTION]", oUtils.HTMLToPlainText(oTaskDetails.Resolution), , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[TASKRESOLUTION]", oTaskDetails.Resolution, , , CompareMethod.Text)
        End If
        ' Name tags are encoded, and the ID tags next to them get the raw ID values.
        strMailText = Replace(strMailText, "[TASKTYPE]", HtmlText(oTaskDetails.ActionType, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKTYPEID]", oTaskDetails.ActionTypeID, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKSTATUS]", HtmlText(oTaskDetails.ActionStatus, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKSTATUSID]", oTaskDetails.ActionStatusID, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKPERCENTCOMPLETE]", oTaskDetails.PercentComplete.ToString, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKRISK]", HtmlText(oTaskDetails.Risk, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKRISKID]", oTaskDetails.RiskID, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKCUSTOM1]", HtmlText(oTaskDetails.ActionCustom1, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKCUSTOM1ID]", oTaskDetails.ActionCustom1ID, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKCUSTOM2]", HtmlText(oTaskDetails.ActionCustom2, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKCUSTOM2ID]", oTaskDetails.ActionCustom2ID, , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKCUSTOM3]", HtmlText(oTaskDetails.ActionCustom3, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKCUSTOM3ID]", oTaskDetails.ActionCustom3ID, , , CompareMethod.Text)
        ' The task dates are blanked when unset, mirroring the [ACTION…] dates.
        If oTaskDetails.DateEntered = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[TASKDATEENTERED]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[TASKDATEENTERED]", oDateFormatTools.DisplayFormat(oTaskDetails.DateEntered, True), , , CompareMethod.Text)
        End If
        If oTaskDetails.LastUpdated = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[TASKLASTUPDATED]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[TASKLASTUPDATED]", oDateFormatTools.DisplayFormat(oTaskDetails.LastUpdated, True), , , CompareMethod.Text)
        End If
        If oTaskDetails.DueDate = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[TASKDUEDATE]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[TASKDUEDATE]", oDateFormatTools.DisplayFormat(oTaskDetails.DueDate, True), , , CompareMethod.Text)
        End If
        If oTaskDetails.DateCompleted = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[TASKDATECOMPLETED]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[TASKDATECOMPLETED]", oDateFormatTools.DisplayFormat(oTaskDetails.DateCompleted, True), , , CompareMethod.Text)
        End If
        ' The assigned-to group repeats the [ACTIONASSIGNEDTO…] mapping under [TASKASSIGNEDTO…]
        ' names.
        strMailText = Replace(strMailText, "[TASKASSIGNEDTODISTRIBUTIONGROUP]", HtmlText(oTaskDetails.AssignedToDistributionGroup, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKASSIGNEDTOCOMPANY]", HtmlText(oTaskDetails.AssignedToCompanyName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKASSIGNEDTOJOBTITLE]", HtmlText(oTaskDetails.AssignedToJobTitle, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKASSIGNEDTOFIRSTNAME]", HtmlText(oTaskDetails.AssignedToFirstName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKASSIGNEDTOLASTNAME]", HtmlText(oTaskDetails.AssignedToLastName, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKASSIGNEDTOPHONE]", HtmlText(oTaskDetails.AssignedToPhone, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKASSIGNEDTODIVISION]", HtmlText(oTaskDetails.AssignedToDivision, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKASSIGNEDTODEPARTMENT]", HtmlText(oTaskDetails.AssignedToDepartment, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKASSIGNEDTOLOCATION]", HtmlText(oTaskDetails.AssignedToLocation, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKASSIGNEDTOCOMPUTER]", HtmlText(oTaskDetails.AssignedToComputer, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKASSIGNEDTOUSERNAME]", HtmlText(oTaskDetails.AssignedToUsername, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKASSIGNEDTOEMAIL]", HtmlText(oTaskDetails.AssignedToEmail, blnHTML), , , CompareMethod.Text)
        ' The trigger dates are repeated under [TASKTRIGGER…] names, with the same unset check.
        If oTaskDetails.Trigger1 = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[TASKTRIGGER1]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[TASKTRIGGER1]", oDateFormatTools.DisplayFormat(oTaskDetails.Trigger1, True), , , CompareMethod.Text)
        End If
        If oTaskDetails.Trigger2 = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[TASKTRIGGER2]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[TASKTRIGGER2]", oDateFormatTools.DisplayFormat(oTaskDetails.Trigger2, True), , , CompareMethod.Text)
        End If
        If oTaskDetails.Trigger3 = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[TASKTRIGGER3]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[TASKTRIGGER3]", oDateFormatTools.DisplayFormat(oTaskDetails.Trigger3, True), , , CompareMethod.Text)
        End If
        If oTaskDetails.Trigger4 = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[TASKTRIGGER4]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[TASKTRIGGER4]", oDateFormatTools.DisplayFormat(oTaskDetails.Trigger4, True), , , CompareMethod.Text)
        End If
        If oTaskDetails.Trigger5 = #12:00:00 AM# Then
            strMailText = Replace(strMailText, "[TASKTRIGGER5]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[TASKTRIGGER5]", oDateFormatTools.DisplayFormat(oTaskDetails.Trigger5, True), , , CompareMethod.Text)
        End If
        ' The recipients are repeated under [TASKTRIGGERRECIPIENTS…] names and encoded in HTML
        ' mode.
        strMailText = Replace(strMailText, "[TASKTRIGGERRECIPIENTS1]", HtmlText(oTaskDetails.Recipients1, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKTRIGGERRECIPIENTS2]", HtmlText(oTaskDetails.Recipients2, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKTRIGGERRECIPIENTS3]", HtmlText(oTaskDetails.Recipients3, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKTRIGGERRECIPIENTS4]", HtmlText(oTaskDetails.Recipients4, blnHTML), , , CompareMethod.Text)
        strMailText = Replace(strMailText, "[TASKTRIGGERRECIPIENTS5]", HtmlText(oTaskDetails.Recipients5, blnHTML), , , CompareMethod.Text)
        ' [TASKESCALATIONLEVEL] uses the same rule, where 0 gives an empty tag.
        If intEscalationLevel = 0 Then
            strMailText = Replace(strMailText, "[TASKESCALATIONLEVEL]", "", , , CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[TASKESCALATIONLEVEL]", intEscalationLevel.ToString, , , CompareMethod.Text)
        End If

        ' *** Task Billing Information ***
        Dim oTaskBilling As New TaskBillingDetails
        ' TaskBillingDetails is keyed by the TaskID of the task passed in, not by the oTaskDetails
        ' field.
        oTaskBilling.ConnectionString = strConnectionString
        oTaskBilling.TaskID = oTaskDetails.TaskID
        ' False leaves every [TASKBILLING…] tag unchanged. The record-level [BILLING…] tags are
        ' never filled by this method.
        If oTaskBilling.GetBillingDetails() Then

            Dim intHours As Integer = 0
            Dim intMinutes As Integer = 0
            Dim intSeconds As Integer = 0
            Dim strEstimateBilling As String = String.Empty
            Dim strCumulativeBilling As String = String.Empty
            ' Tasks have only estimated and cumulative times here. There is no audit-log total.
            Dim intEstimatedTime As Integer
            Dim intCumulativeTime As Integer

            ' This is the same split as the other billing blocks. 5400 gives HH 1, MM 30, SS 0.
            intEstimatedTime = oTaskBilling.EstimatedTime
            intHours = Int(intEstimatedTime / 3600)
            intMinutes = Int((intEstimatedTime - (intHours * 3600)) / 60)
            intSeconds = intEstimatedTime - (intHours * 3600) - (intMinutes * 60)
            strEstimateBilling = "HH: " & intHours.ToString & " MM: " & intMinutes.ToString & " SS: " & intSeconds.ToString

            intCumulativeTime = oTaskBilling.CumulativeTime
            intHours = Int(intCumulativeTime / 3600)
            intMinutes = Int((intCumulativeTime - (intHours * 3600)) / 60)
            intSeconds = intCumulativeTime - (intHours * 3600) - (intMinutes * 60)
            strCumulativeBilling = "HH: " & intHours.ToString & " MM: " & intMinutes.ToString & " SS: " & intSeconds.ToString

            strMailText = Replace(strMailText, "[TASKBILLINGCOMPANY]", HtmlText(oTaskBilling.ChargeCompany, blnHTML), , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[TASKBILLINGSLA]", HtmlText(oTaskBilling.SLA, blnHTML), , , CompareMethod.Text)
            ' A ChargeType of 1 gives "False" for [TASKBILLINGNOCHARGE], and any other value gives
            ' "True".
            If oTaskBilling.ChargeType = 1 Then
                strMailText = Replace(strMailText, "[TASKBILLINGNOCHARGE]", "False", , , CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[TASKBILLINGNOCHARGE]", "True", , , CompareMethod.Text)
            End If
            strMailText = Replace(strMailText, "[TASKBILLINGNUMTRANS]", oTaskBilling.NumTransactions.ToString, , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[TASKBILLINGESTIMATE]", strEstimateBilling, , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[TASKBILLINGCUMULATIVE]", strCumulativeBilling, , , CompareMethod.Text)
            ' Task charge and quote use "##,##0.00", so 1234.5 gives "1,234.50".
            strMailText = Replace(strMailText, "[TASKBILLINGCHARGE]", Format(oTaskBilling.Charge, "##,##0.00"), , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[TASKBILLINGQUOTE]", Format(oTaskBilling.Quote, "##,##0.00"), , , CompareMethod.Text)
            ' RefNum and Notes are plain fields, encoded in HTML mode.
            strMailText = Replace(strMailText, "[TASKBILLINGREFNUM]", HtmlText(oTaskBilling.RefNum, blnHTML), , , CompareMethod.Text)
            strMailText = Replace(strMailText, "[TASKBILLINGNOTES]", HtmlText(oTaskBilling.Notes, blnHTML), , , CompareMethod.Text)

        End If
        oTaskBilling = Nothing
        oGlobalSettings = Nothing

        ' Tags outside the task, [ACTION…] and [TASKBILLING…] sets, including queue tags, stay in
        ' the text.
        Return strMailText

    End Function

    ''' <summary>
    ''' Inserts strTextToAppend just before the first "&lt;/BODY&gt;", else before the first
    ''' "&lt;/HTML&gt;", else at the very end. Tags are found without regard to case, but the
    ''' matched tag is written back in upper case. On any exception, including a Nothing body, the
    ''' body is returned as it came in.
    ''' </summary>
    Public Function AppendToHTML(ByVal strBodyText As String, ByVal strTextToAppend As String) As String

        '*** Find the </BODY> tags and place information before ***
        Dim pointer1 As Integer = 0
        Dim pointer2 As Integer = 0
        Dim intLength As Integer = 0

        Try
            ' ToUpper makes the search ignore case. The index found in the upper-cased copy is
            ' then used to cut the original text.
            pointer1 = strBodyText.ToUpper.IndexOf("</BODY>")
            ' pointer2 is the index just past "</BODY>". For "<p>Hi</p></body>", pointer1 is 9 and
            ' pointer2 is 16.
            pointer2 = strBodyText.ToUpper.IndexOf("</BODY>") + "</BODY>".Length
            ' intLength is the count of characters after the tag, 0 in that example, so
            ' Substring(pointer2, intLength) takes the rest of the text.
            intLength = strBodyText.Length - pointer2
            If pointer1 <> -1 Then
                ' pointer2 and intLength only hold usable values when the tag was found. When it
                ' was not, pointer2 is -1 plus the tag length and goes unused.
                strBodyText = strBodyText.Substring(0, pointer1) + strTextToAppend + "</BODY>" + strBodyText.Substring(pointer2, intLength)
                ' With "<html><body>Hi</body></html>" and "X", the result is
                ' "<html><body>HiX</BODY></html>".
                Return strBodyText
            End If

            ' Reached only when there is no "</BODY>". The same cut is then made around "</HTML>".
            pointer1 = strBodyText.ToUpper.IndexOf("</HTML>")
            pointer2 = strBodyText.ToUpper.IndexOf("</HTML>") + "</HTML>".Length
            intLength = strBodyText.Length - pointer2
            If pointer1 <> -1 Then
                ' With "<html>Hi</html>" and "X", this gives "<html>HiX</HTML>".
                strBodyText = strBodyText.Substring(0, pointer1) + strTextToAppend + "</HTML>" + strBodyText.Substring(pointer2, intLength)
                Return strBodyText
            End If

            ' With neither closing tag present, the text is added at the very end.
            strBodyText = strBodyText + strTextToAppend
        Catch ex As Exception

        End Try

        Return strBodyText
    End Function

    ''' <summary>
    ''' Inserts strTextToPrefix right after the first "&lt;BODY&gt;", else after the first
    ''' "&lt;HTML&gt;", else at the very start. Only a bare tag matches: "&lt;body class=x&gt;" is
    ''' not found, and the text then goes after "&lt;HTML&gt;". The matched tag is written back in
    ''' upper case. On any exception the body is returned as it came in.
    ''' </summary>
    Public Function PrefixToHTML(ByVal strBodyText As String, ByVal strTextToPrefix As String) As String

        '*** Find the <BODY> tags and place information after ***
        Dim pointer1 As Integer = 0
        Dim pointer2 As Integer = 0
        Dim intLength As Integer = 0

        Try
            ' The search ignores case through ToUpper, as in AppendToHTML.
            pointer1 = strBodyText.ToUpper.IndexOf("<BODY>")
            ' pointer2 is just past "<BODY>", which is where the new text goes.
            pointer2 = strBodyText.ToUpper.IndexOf("<BODY>") + "<BODY>".Length
            intLength = strBodyText.Length - pointer2
            If pointer1 <> -1 Then
                ' With "<html><body>Hi</body></html>" and "X", this gives
                ' "<html><BODY>XHi</body></html>".
                strBodyText = strBodyText.Substring(0, pointer1) + "<BODY>" + strTextToPrefix + strBodyText.Substring(pointer2, intLength)
                Return strBodyText
            End If

            ' Reached only when no bare "<BODY>" is present.
            pointer1 = strBodyText.ToUpper.IndexOf("<HTML>")
            pointer2 = strBodyText.ToUpper.IndexOf("<HTML>") + "<HTML>".Length
            intLength = strBodyText.Length - pointer2
            If pointer1 <> -1 Then
                ' With "<html>Hi</html>" and "X", this gives "<HTML>XHi</html>".
                strBodyText = strBodyText.Substring(0, pointer1) + "<HTML>" + strTextToPrefix + strBodyText.Substring(pointer2, intLength)
                Return strBodyText
            End If

            ' With neither opening tag present, the text goes at the very start.
            strBodyText = strTextToPrefix + strBodyText
        Catch ex As Exception

        End Try

        Return strBodyText
    End Function

    ''' <summary>
    ''' Fills each [CHECKSUM] tag that follows strBaseSurveyURL with a checksum. The checksum is
    ''' built from the form ID and instance ID read out of that link, and from intCallID. Tags are
    ''' handled one at a time, always the first one left, until none remain or one cannot be filled.
    ''' </summary>
    Public Function ApplySurveyCheckSum(ByVal strSource As String, ByVal strBaseSurveyURL As String, ByVal intCallID As Integer) As String

        ' Holds the text gathered backward from the current tag. It always ends with "[CHECKSUM]".
        Dim strLeftOfCheckSumTag As String
        ' Reused for several positions: first the tag's position in strSource, later the positions
        ' of "formid=" and "instanceid=" inside the gathered link.
        Dim pointer1 As Integer
        Dim i As Integer
        ' Set only when the backward walk reaches the base URL.
        Dim blnBaseSurveyURLFound As Boolean
        Dim strURL As String

        ' Each pass either fills the first [CHECKSUM] left in the text or leaves the loop. The two
        ' Exit While statements below cover the cases where that tag cannot be filled. Processing
        ' stops there, so that tag and every later one stay in the text unfilled.
        While InStr(strSource, "[CHECKSUM]", CompareMethod.Text) <> 0

            ' The flags are reset on every pass, so a result from the previous tag cannot carry
            ' over.
            blnBaseSurveyURLFound = False
            i = 0
            pointer1 = 0

            '*****************************************************
            '*** Find the checksum tags and backfill to URL     ***
            '*****************************************************
            pointer1 = InStr(strSource, "[CHECKSUM]", CompareMethod.Text)
            ' InStr is 1-based, so pointer1 - 1 characters come before the tag. The loop below
            ' prepends them one at a time, nearest first.
            strLeftOfCheckSumTag = "[CHECKSUM]"
            ' Cleared on every pass and set only after the base URL is found.
            strURL = ""
            ' The collected text grows until it first contains the base URL, which is exactly when
            ' it starts with it. With a base URL of "survey.aspx" and the text
            ' "survey.aspx?formid=7&instanceid=3&cs=[CHECKSUM]", the result is that whole string.
            For i = 1 To pointer1 - 1
                ' Mid is 1-based. At i = 1 it takes the character just before the tag, and at i =
                ' pointer1 - 1 the first character of strSource.
                strLeftOfCheckSumTag = Mid(strSource, pointer1 - i, 1) & strLeftOfCheckSumTag
                '*** Leave loop once the Survey URL iis found ***
                If InStr(strLeftOfCheckSumTag, strBaseSurveyURL, CompareMethod.Text) Then
                    blnBaseSurveyURLFound = True
                    Exit For
                End If
            Next i

            ' These are declared inside the loop with initial values, so each pass starts from an
            ' empty string and zeros.
            Dim lstrCheckSum As String = String.Empty
            Dim lstrFormID As String = String.Empty
            Dim lintFormID As Integer = 0
            Dim lintCallID As Integer = 0
            Dim lintInstanceID As Integer = 0

            ' A tag with no base URL in front of it cannot be tied to a survey link. Leaving the
            ' loop here is what stops the next pass from finding the same first tag again forever.
            If blnBaseSurveyURLFound = False Then
                ' A tag at the very start of strSource, where pointer1 is 1, skips the walk
                ' entirely and leaves through this exit.
                Exit While
            End If

            ' strURL keeps the unfilled text, from the base URL through [CHECKSUM], as the search
            ' key for the final replace.
            strURL = strLeftOfCheckSumTag
            ' lstrFormID gathers the form ID digits as text before they are converted.
            lstrFormID = ""
            '*** Load Form ID ***
            If InStr(strLeftOfCheckSumTag, "formid=", CompareMethod.Text) <> 0 Then
                ' pointer1 now counts within the gathered link, not within strSource.
                pointer1 = InStr(strLeftOfCheckSumTag, "formid=", CompareMethod.Text)
                ' Adding 7 skips "formid=". Characters up to the next "&", or to the end of the
                ' link text, are scanned. Only those that IsNumeric accepts one at a time are
                ' kept, so "formid=1a2&" yields "12". Only the first "formid=" in the link is
                ' read.
                For i = (pointer1 + 7) To strLeftOfCheckSumTag.Length
                    ' The scan stops at the first "&". If formid is the last parameter, the scan
                    ' runs into "[CHECKSUM]", whose characters are not digits, so
                    ' "formid=7[CHECKSUM]" still yields "7".
                    If Mid(strLeftOfCheckSumTag, i, 1) = "&" Then
                        Exit For
                    ElseIf IsNumeric(Mid(strLeftOfCheckSumTag, i, 1)) Then
                        lstrFormID = lstrFormID & Mid(strLeftOfCheckSumTag, i, 1)
                    End If
                Next i
            End If

            ' An absent or empty form ID leaves lintFormID at 0. A digit string beyond Integer
            ' range makes CType throw OverflowException, which this method does not catch.
            If IsNumeric(lstrFormID) Then
                ' A digit string such as "12" becomes 12 here.
                lintFormID = CType(lstrFormID, Integer)
            End If

            '*** Load Instance ID ***
            lstrFormID = ""
            ' lstrFormID was cleared just above and is reused here for the instance digits.
            ' Without that reset the form ID digits would run in front of them. Adding 11 skips
            ' "instanceid=".
            If InStr(strLeftOfCheckSumTag, "instanceid=", CompareMethod.Text) <> 0 Then
                ' This is the same scan as for the form ID, starting 11 characters after
                ' "instanceid=".
                pointer1 = InStr(strLeftOfCheckSumTag, "instanceid=", CompareMethod.Text)
                For i = (pointer1 + 11) To strLeftOfCheckSumTag.Length
                    If Mid(strLeftOfCheckSumTag, i, 1) = "&" Then
                        Exit For
                    ElseIf IsNumeric(Mid(strLeftOfCheckSumTag, i, 1)) Then
                        lstrFormID = lstrFormID & Mid(strLeftOfCheckSumTag, i, 1)
                    End If
                Next i
            End If

            ' A missing instance ID stays 0 and is passed on as 0.
            If IsNumeric(lstrFormID) Then
                ' For "instanceid=3&", this gives 3.
                lintInstanceID = CType(lstrFormID, Integer)
            End If

            ' A link with no usable form ID cannot get a checksum. As with a missing base URL, the
            ' loop ends and the remaining tags are left as they are.
            If lintFormID = 0 Then Exit While

            '*** Apply check sum ***
            Dim SurveyFormSecurity1 As New SurveyFormSecurity
            ' The caller's call ID is copied into the local passed to the checksum generator.
            lintCallID = intCallID
            ' intCallID is used for every link in the text, whatever link it is.
            lstrCheckSum = SurveyFormSecurity1.GenerateCheckSumGUID(lintFormID, lintCallID, lintInstanceID)
            ' The gathered link holds exactly one tag, at its end, because the walk started from
            ' the first tag in strSource.
            strLeftOfCheckSumTag = Replace(strLeftOfCheckSumTag, "[CHECKSUM]", lstrCheckSum, , , CompareMethod.Text)
            ' Replace swaps every occurrence of strURL, ignoring case. Identical links elsewhere
            ' in the text are therefore all filled in this pass with the same checksum.
            strSource = Replace(strSource, strURL, strLeftOfCheckSumTag, , , CompareMethod.Text)
        End While

        ' When strSource had no [CHECKSUM] at all, the loop never runs and the input comes back
        ' unchanged.
        Return strSource

    End Function

    ''' <summary>
    ''' HTML-encodes strValue when blnHTML is True, so characters such as "&lt;" and "&amp;" in
    ''' record data show as text in HTML mail. Plain-text mail gets the value unchanged.
    ''' </summary>
    Private Function HtmlText(ByVal strValue As String, ByVal blnHTML As Boolean) As String
        ' In HTML mode, "A & B <x>" becomes "A &amp; B &lt;x&gt;". Quotes are encoded as well.
        If blnHTML Then
            Return System.Net.WebUtility.HtmlEncode(strValue)
        End If
        ' In plain-text mode the value is returned untouched. Rich fields never pass through here,
        ' because the parse methods convert them with HTMLToPlainText instead.
        Return strValue
    End Function

End Class
