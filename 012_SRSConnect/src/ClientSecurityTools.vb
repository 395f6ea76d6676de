Imports Microsoft.VisualBasic
Imports System.Web.UI

Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common

Imports AlreRen.belroLor.Library

''' <summary>
''' Decides who a portal client is and what they may see or change, and runs as a Page subclass so
''' it can reach Session and the current request. Sign-in goes through CheckUser (the validation
''' query row, then password and domain checks, then a tbl_Users lookup for the system user ID),
''' optionally GetAliasEmail, and then SetUserSession. SetUserSession stores a ClientDetails under
''' Session("SYSTEM_USER") and can write a protected remember-me cookie that CheckForRememberMe
''' reads back later; RunCheck restores the profile from that session entry on later requests. The
''' call, task, change-request, template and audit methods read the database named by
''' ConnectionString, which must be set before they run, while the client-validation methods take
''' their own connection string and SQL text as arguments. ErrorCode and ErrorMessage are shared
''' state that only some methods write and only PasswordReminder resets, so read them straight after
''' the call they describe.
''' </summary>
Public Class ClientSecurityTools
    Inherits Page

    ''' <summary>
    ''' Database used for call, task, change-request, template and audit work; the client-validation
    ''' methods use the connection string passed to them instead, including CheckUser's tbl_Users
    ''' lookup.
    ''' </summary>
    Private _strConnectionString As String
    ''' <summary>
    ''' Last message written by PasswordReminder, CheckUser, IsPortalAccount or
    ''' IsPortalRestrictionPass; the other methods leave it untouched.
    ''' </summary>
    Private _strErrorMessage As String
    ''' <summary>
    ''' Status code paired with _strErrorMessage; 0 is set only at the start of PasswordReminder,
    ''' and the other writers set it only on failure, so an earlier value can survive a later
    ''' successful call.
    ''' </summary>
    Private _intErrorCode As Integer
    ''' <summary>
    ''' Profile exposed through ClientDetails; RunCheck replaces it with the session's profile when
    ''' one exists.
    ''' </summary>
    Private _objClientDetails As ClientDetails

    ''' <summary>Client Security Tools</summary>
    ''' <remarks>Center of Client Authentication</remarks>
    ''' 
    Sub New()
        ' Gives the ClientDetails property a fresh instance rather than Nothing, so pages that
        ' read it before or without a successful RunCheck still get an object.
        _objClientDetails = New ClientDetails
    End Sub

    ''' <summary>SQL Connection String</summary>
    ''' <remarks>Connection to the SRS Database</remarks>
    ''' 
    Public Property ConnectionString() As String
        Get
            Return (_strConnectionString)
        End Get
        Set(ByVal value As String)
            _strConnectionString = value
        End Set
    End Property

    ''' <summary>Client Details</summary>
    ''' <remarks>The profile of the logged in User</remarks>
    ''' 
    Public Property ClientDetails() As ClientDetails
        Get
            Return _objClientDetails
        End Get
        Set(ByVal value As ClientDetails)
            _objClientDetails = value
        End Set
    End Property

    ''' <summary>Error code</summary>
    ''' <remarks>Output of the class process</remarks>
    ''' 
    Public ReadOnly Property ErrorCode() As Integer
        Get
            Return _intErrorCode
        End Get
    End Property

    ''' <summary>Error message</summary>
    ''' <remarks>Output message of the class process</remarks>
    ''' 
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _strErrorMessage
        End Get
    End Property

    ''' <summary>Run authentication check</summary>
    ''' <remarks>Check if valid User session exists. Set User profile if valid.</remarks>
    ''' 
    Public Function RunCheck() As Boolean
        Dim blnOK As Boolean = False

        ' Both tests must pass: a missing entry or one with an empty Username counts as signed out
        ' and leaves the constructor's instance in place. The cast assumes the entry was stored as
        ' a ClientDetails, as SetUserSession does; an entry of another type would make CType
        ' throw.
        If Not IsNothing(Session("SYSTEM_USER")) Then
            If CType(Session("SYSTEM_USER"), ClientDetails).Username <> "" Then
                _objClientDetails = CType(Session("SYSTEM_USER"), ClientDetails)
                blnOK = True
            End If
        End If

        Return (blnOK)
    End Function

    ''' <summary>Primary or Secondary</summary>
    ''' <remarks>Checks if User is the created User or listed as requestor email</remarks>
    ''' 
    Public Function IsPrimaryOrSecondary(intCallID As Integer, strEmailList As String) As Integer
        Dim intIsPrimary As Integer = 0
        Dim strEmail As String = String.Empty
        Dim arrEmails() As String = strEmailList.Split(","c)

        Dim intLoop As Integer = 0

        For intLoop = 0 To UBound(arrEmails)
            strEmail = arrEmails(intLoop)

            If strEmail IsNot String.Empty Then
                ' A new CallDetails is loaded for every non-empty entry, so the same call is read
                ' from the database once per address in the list.
                Dim objCallDetails As New CallDetails
                With objCallDetails
                    .ConnectionString = _strConnectionString
                    .CallID = intCallID
                    ' If the call cannot be loaded, this address adds nothing and the running
                    ' result stays as it was.
                    If .GetCallDetails Then
                        If .Email.ToLower.Trim = strEmail.ToLower.Trim Then
                            intIsPrimary = 1
                        End If
                        ' The requestor match counts only while no address has matched the call's
                        ' own Email. So a list with one address equal to Email and another equal
                        ' to ReqEmail returns 1 in either order, and 2 can still be raised to 1 by
                        ' a later address.
                        If .ReqEmail.ToLower.Trim = strEmail.ToLower.Trim AndAlso intIsPrimary <> 1 Then
                            intIsPrimary = 2
                        End If
                    End If
                End With
                objCallDetails = Nothing
            End If
        Next intLoop

        Return intIsPrimary
    End Function

    ''' <summary>Can User update Call?</summary>
    ''' <remarks>Check relationship between the User and the Call</remarks>
    ''' 
    Public Function UserCanUpdateCall(intCallID As Integer, intUserID As Integer, ByRef strLockedBy As String) As Integer
        ' Returns 1 when the call exists, the user belongs to its queue and the call is unlocked;
        ' -1 when the same holds but the call is locked; and 0 when the call is missing or the
        ' user is not in its queue. strLockedBy is rewritten whenever the call row is found and
        ' left as passed in when it is not.
        Dim objDB As Database
        Dim strSQL As String = String.Empty

        Dim blnCallExists As Boolean = False
        Dim blnInQueue As Boolean = False
        Dim blnIsLocked As Boolean = False
        Dim intQueueID As Integer = 0
        Dim intGroupID As Integer = 0
        Dim intCallStatusID As Integer = 0
        Dim intIsLocked As Integer = 0
        Dim intCanUpdate As Integer = 0

        Dim drResults As SqlDataReader

        objDB = New SqlDatabase(_strConnectionString)

        blnCallExists = False
        blnInQueue = False
        blnIsLocked = False

        '''''' Get Call Details
        strSQL = "SELECT QueueID, GroupID, CallStatusID, CallLocked, tbl_Users.FirstName, tbl_Users.LastName FROM tbl_Calls WITH (NOLOCK) " &
            "LEFT OUTER JOIN tbl_Users ON tbl_Users.UserID = tbl_Calls.CallLocked " &
            "WHERE CallID = " & intCallID.ToString
        drResults = objDB.ExecuteReader(CommandType.Text, strSQL)
        If drResults.Read Then
            blnCallExists = True

            intQueueID = drResults("QueueID")
            If Not IsDBNull(drResults("GroupID")) Then
                intGroupID = drResults("GroupID")
            End If
            If Not IsDBNull(drResults("CallStatusID")) Then
                intCallStatusID = drResults("CallStatusID")
            End If

            '''''' Check Call Lock
            If Not IsDBNull(drResults("CallLocked")) Then
                intIsLocked = drResults("CallLocked")
                If intIsLocked > 0 Then
                    blnIsLocked = True
                Else
                    blnIsLocked = False
                End If
            End If

            ' Builds "First Last": FirstName "Ann" and LastName "Lee" give "Ann Lee", a null
            ' FirstName with LastName "Lee" gives " Lee", and both null give "". An unlocked call
            ' therefore normally gives "".
            If Not IsDBNull(drResults("FirstName")) Then
                strLockedBy = drResults("FirstName")
            Else
                strLockedBy = ""
            End If
            If Not IsDBNull(drResults("LastName")) Then
                strLockedBy = strLockedBy & " " & drResults("LastName")
            End If
        End If
        drResults.Close()

        ' The membership query needs the call's QueueID, so it runs only when the call row was
        ' read.
        If blnCallExists Then
            '''''' Check Queue for User
            strSQL = "SELECT QueueID, UserID FROM tbl_QueueUsers WITH (NOLOCK) WHERE QueueID = " & intQueueID.ToString & " AND UserID = " & intUserID.ToString
            drResults = objDB.ExecuteReader(CommandType.Text, strSQL)
            If drResults.Read Then
                blnInQueue = True

                intQueueID = drResults("QueueID")
                intUserID = drResults("UserID")
            End If
            drResults.Close()
        End If

        drResults = Nothing
        objDB = Nothing

        '''''' Check returns on if Call exists and if Call is visibile for User
        If blnCallExists Then
            If blnInQueue Then
                If blnIsLocked Then
                    intCanUpdate = -1
                Else
                    intCanUpdate = 1
                End If
            Else
                intCanUpdate = 0
            End If
        Else
            intCanUpdate = 0
        End If

        Return (intCanUpdate)
    End Function

    ''' <summary>Can User view Call?</summary>
    ''' <remarks>Check if Call is visibile to User</remarks>
    ''' 
    Public Function UserCanViewCall(intCallID As Integer, intUserID As Integer) As Boolean
        ' Same existence and queue-membership test as UserCanUpdateCall, without the lock state:
        ' True only when the call row exists and the user has a tbl_QueueUsers row for its
        ' QueueID.
        Dim objDB As Database
        Dim strSQL As String = String.Empty

        Dim blnCallExists As Boolean = False
        Dim blnInQueue As Boolean = False
        Dim intQueueID As Integer = 0

        Dim drResults As SqlDataReader

        objDB = New SqlDatabase(_strConnectionString)

        blnCallExists = False
        blnInQueue = False

        '''''' Get Call Details
        strSQL = "SELECT QueueID FROM tbl_Calls WITH (NOLOCK) " &
            "LEFT OUTER JOIN tbl_Users ON tbl_Users.UserID = tbl_Calls.CallLocked " &
            "WHERE CallID = " & intCallID.ToString
        drResults = objDB.ExecuteReader(CommandType.Text, strSQL)
        ' Only the first row is read; the joined tbl_Users columns are not selected and play no
        ' part in the result.
        If drResults.Read Then
            blnCallExists = True

            intQueueID = drResults("QueueID")
        End If
        drResults.Close()

        If blnCallExists Then
            '''''' Check Queue for User
            strSQL = "SELECT QueueID, UserID FROM tbl_QueueUsers WITH (NOLOCK) WHERE QueueID = " & intQueueID.ToString & " AND UserID = " & intUserID.ToString
            drResults = objDB.ExecuteReader(CommandType.Text, strSQL)
            If drResults.Read Then
                blnInQueue = True
            End If
            drResults.Close()
        End If

        drResults = Nothing
        objDB = Nothing

        '''''' Check returns on if Call exists and if Call is visibile for User
        If blnCallExists Then
            If blnInQueue Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>Can Client update Call?</summary>
    ''' <remarks>Check Client Email matches Call User Email, Call Requestor Email, Call CC Email</remarks>
    ''' 
    Public Function ClientCanUpdateCall(intCallID As Integer, strPrimaryEmail As String, strAliasEmail As String, blnAllowSecondaryRequestor As Boolean) As Boolean
        Dim blnOK As Boolean = False
        Dim intCanUpdate As Integer = 0

        ' The primary address is tried first, and the alias text is consulted only when the
        ' primary did not already grant access.
        If strPrimaryEmail IsNot String.Empty Then
            intCanUpdate = IsPrimaryOrSecondary(intCallID, strPrimaryEmail)
            ' A result of 1 (the call's own Email) always grants access. A result of 2 (the
            ' requestor email) grants only when blnAllowSecondaryRequestor is True, so a ReqEmail
            ' match with the flag False leaves blnOK False.
            If intCanUpdate > 0 Then
                If intCanUpdate = 1 Then
                    blnOK = True
                Else
                    If blnAllowSecondaryRequestor And intCanUpdate = 2 Then
                        blnOK = True
                    End If
                End If
            Else
                blnOK = False
            End If
        End If

        ' strAliasEmail may hold several comma-separated addresses because IsPrimaryOrSecondary
        ' splits it; any one of them can grant access under the same 1/2 rule as the primary.
        If Not blnOK AndAlso strAliasEmail IsNot String.Empty Then
            intCanUpdate = IsPrimaryOrSecondary(intCallID, strAliasEmail)
            If intCanUpdate > 0 Then
                If intCanUpdate = 1 Then
                    blnOK = True
                Else
                    If blnAllowSecondaryRequestor And intCanUpdate = 2 Then
                        blnOK = True
                    End If
                End If
            Else
                blnOK = False
            End If
        End If

        Return blnOK
    End Function

    ''' <summary>Can Client update Task?</summary>
    ''' <remarks>Check Client Email exists in Task</remarks>
    ''' 
    Public Function ClientCanUpdateTask(intTaskID As Integer, strPrimaryEmail As String, strAliasEmailList As String) As Boolean
        ' Access is granted by the first of three tests that succeeds: AssignedToEmail equals the
        ' primary address, AssignedToEmail equals any alias in the comma-separated list, or the
        ' primary address belongs to an active member of the task's distribution group.
        Dim blnOK As Boolean = False

        Dim strEmail As String = String.Empty

        If strPrimaryEmail IsNot String.Empty Then
            Dim objTaskDetails As New TaskDetails
            With objTaskDetails
                .ConnectionString = _strConnectionString
                .TaskID = intTaskID
                ' When the task cannot be loaded, all three tests are skipped and the result is
                ' False.
                If .GetTaskDetails Then
                    '''''' Check Primary email
                    If .AssignedToEmail.ToLower.Trim = strPrimaryEmail.ToLower.Trim Then
                        blnOK = True
                    End If

                    '''''' Check Alias emails
                    Dim intLoop As Integer = 0
                    Dim strAliasEmail As String = String.Empty
                    Dim arrAliases() As String = strAliasEmailList.Split(","c)
                    For intLoop = 0 To UBound(arrAliases)
                        strAliasEmail = arrAliases(intLoop)
                        If strAliasEmail IsNot String.Empty And Not blnOK Then
                            If .AssignedToEmail.ToLower.Trim = strAliasEmail.ToLower.Trim Then
                                blnOK = True
                            End If
                        End If
                    Next intLoop

                    '''''' Check Distribution Group
                    If blnOK = False And .DistributionGroupID > 0 Then
                        Dim objDB As Database
                        Dim objDBCmd As Common.DbCommand
                        Dim drResults As SqlDataReader
                        Dim strSQL As String = String.Empty

                        objDB = New SqlDatabase(_strConnectionString)
                        strSQL = ""

                        ' The WHERE conditions on tbl_VCRMAddresses and tbl_VCRMContact drop the
                        ' outer-joined rows that have no address or contact. A row survives only
                        ' for a group member whose address row with ParentTypeID 2 and
                        ' AddressNumber 1 has EmailAddress1 equal to the primary email, and whose
                        ' contact is neither ToBeDeleted nor IsDisabled, with null flags counting
                        ' as 0.
                        strSQL = "SELECT tbl_VCRMDistributionGroupMembers.ContactID " &
                        "FROM dbo.tbl_VCRMAddresses RIGHT OUTER JOIN " &
                        "dbo.tbl_VCRMContact ON dbo.tbl_VCRMAddresses.ParentID = dbo.tbl_VCRMContact.ContactID RIGHT OUTER JOIN " &
                        "dbo.tbl_VCRMDistributionGroupMembers ON dbo.tbl_VCRMContact.ContactID = dbo.tbl_VCRMDistributionGroupMembers.ContactID " &
                        "WHERE (dbo.tbl_VCRMDistributionGroupMembers.DistributionGroupID = " & .DistributionGroupID.ToString() & ") " &
                        "AND (dbo.tbl_VCRMAddresses.ParentTypeID = 2) " &
                        " AND (dbo.tbl_VCRMAddresses.AddressNumber = 1) and (dbo.tbl_VCRMAddresses.EmailAddress1 = @EmailAddress1) " &
                        " AND (dbo.tbl_VCRMContact.ToBeDeleted = 0 OR dbo.tbl_VCRMContact.ToBeDeleted IS NULL) " &
                        "AND (dbo.tbl_VCRMContact.IsDisabled = 0 OR dbo.tbl_VCRMContact.IsDisabled IS NULL)"

                        objDBCmd = objDB.GetSqlStringCommand(strSQL)
                        ' Only strPrimaryEmail is bound here; aliases play no part in the group
                        ' test.
                        objDB.AddInParameter(objDBCmd, "EmailAddress1", DbType.String, strPrimaryEmail)

                        drResults = objDB.ExecuteReader(objDBCmd)
                        ' One matching member row is enough to grant access.
                        If drResults.Read Then
                            blnOK = True
                        End If
                        drResults.Close()

                        objDBCmd.Dispose()
                        objDBCmd = Nothing
                        objDB = Nothing
                    End If
                End If
            End With
            objTaskDetails = Nothing
        End If

        Return blnOK
    End Function

    ''' <summary>Can Client access Queue?</summary>
    ''' <remarks>Check Client access to Queue through Company or Contact access</remarks>
    ''' 
    Public Function CheckAllowedQueues(strAllowedQueues As String, intQueueID As Integer) As Boolean
        ' strAllowedQueues is a comma-separated list of queue IDs compared as text after trimming.
        ' With "3, 12,40", queue 12 gives True, but an entry " 012" would not match 12 because
        ' "012" and "12" differ as strings.
        Dim blnOK As Boolean = False

        Dim arrAllowedQueues() As String

        ' Entries are keyed by their position in the list, so a repeated ID cannot cause a
        ' duplicate-key error; the table is only ever searched by value.
        Dim objAllowedQueues As Collections.Hashtable = New Collections.Hashtable
        Dim intLoop As Integer = 0

        ' An empty list denies every queue.
        If strAllowedQueues <> "" Then
            objAllowedQueues.Clear()
            arrAllowedQueues = Split(strAllowedQueues, ",")
            For intLoop = 0 To UBound(arrAllowedQueues)
                objAllowedQueues.Add(intLoop, arrAllowedQueues(intLoop).Trim)
            Next intLoop

            If objAllowedQueues.ContainsValue(intQueueID.ToString) Then
                blnOK = True
            End If
        End If

        objAllowedQueues = Nothing

        Return (blnOK)
    End Function

    ''' <summary>Change Request Link</summary>
    ''' <remarks>Checks the Click through link in a Change Request email</remarks>
    ''' 
    Public Function CheckChangeRequest(intChangeRequestID As Integer, strPrimaryEmail As String, strAliasEmail As String) As Boolean
        ' Grants access when the approval log of the change request has any row whose Email equals
        ' the primary address or any of the aliases.
        Dim blnCanAccess As Boolean = False
        Dim intCount As Integer = 0
        Dim intLoop As Integer = 0
        Dim arrAliasEmails() As String
        Dim strAliasParams As String = String.Empty

        Dim objDB As Database
        Dim objDS As DataSet
        Dim objDBCmd As Common.DbCommand
        Dim strSQL As String

        objDB = New SqlDatabase(_strConnectionString)
        objDS = New DataSet
        strAliasEmail = strAliasEmail.TrimEnd()
        strAliasEmail = Replace(strAliasEmail, ", ", ",")
        arrAliasEmails = Split(strAliasEmail, ",")
        ' Builds one placeholder per alias: three aliases give
        ' "@AliasEmail0,@AliasEmail1,@AliasEmail2", and the loop below binds them in the same
        ' order. Split on an empty string still yields one empty element, so the IN list is never
        ' empty.
        For intLoop = 0 To UBound(arrAliasEmails)
            If intLoop > 0 Then strAliasParams = strAliasParams & ","
            strAliasParams = strAliasParams & "@AliasEmail" & intLoop.ToString
        Next intLoop
        strSQL = String.Empty
        strSQL = "SELECT ApprovalLogID FROM dbo.tbl_ChangeRequestApprovalLog WHERE ChangeRequestID = " &
            intChangeRequestID.ToString & " AND (Email = @PrimaryEmail OR " &
            "Email IN (" & strAliasParams & "))"

        objDBCmd = objDB.GetSqlStringCommand(strSQL)
        ' A Nothing primary address is bound as an empty string rather than a null parameter.
        objDB.AddInParameter(objDBCmd, "PrimaryEmail", DbType.String, If(strPrimaryEmail, String.Empty))
        For intLoop = 0 To UBound(arrAliasEmails)
            objDB.AddInParameter(objDBCmd, "AliasEmail" & intLoop.ToString, DbType.String, arrAliasEmails(intLoop))
        Next intLoop
        objDS = objDB.ExecuteDataSet(objDBCmd)
        ' Only the row count matters; any row grants access.
        intCount = objDS.Tables(0).Rows.Count
        objDBCmd.Dispose()
        objDBCmd = Nothing
        objDS.Dispose()
        objDB = Nothing

        If intCount > 0 Then
            blnCanAccess = True
        End If

        Return blnCanAccess
    End Function

    ''' <summary>Forgot Password Processor</summary>
    ''' <remarks>Check for User and Password to generate a reminder email to the Primary Client Email</remarks>
    ''' 
    Public Sub PasswordReminder(blnVersaCRMEnabled As Boolean, strEmail As String, strClientValidationConnectionString As String, strClientReminderQuery As String, strClientValidationQuery As String, intPasswordReminderTemplateID As Integer, strMailServer As String, intSMTPPort As Integer, strMailFrom As String)
        Dim strUsername As String = String.Empty
        Dim strPassword As String = String.Empty
        Dim strQuery As String = String.Empty
        Dim strConnString As String = String.Empty

        ' Reset first, so the later test for 0 reflects only this call.
        _intErrorCode = 0
        _strErrorMessage = String.Empty
        Dim Clientrdr As SqlDataReader = Nothing

        Try
            strConnString = strClientValidationConnectionString
            strQuery = strClientReminderQuery
            ' Single quotes are doubled before the value replaces [EMAIL], so a name such as
            ' O'Neil stays inside a quoted literal in the configured query text.
            strQuery = Replace(strQuery, "[EMAIL]", Replace(strEmail, "'", "''"))

            Dim ClientCheck As Database = New SqlDatabase(strConnString)
            Clientrdr = ClientCheck.ExecuteReader(CommandType.Text, strQuery)
            ' Only the first row is used; no row or a null Username leaves strUsername empty,
            ' which ends with -1010 and no message.
            If Clientrdr.Read() Then
                If Not IsDBNull(Clientrdr("Username")) Then
                    strUsername = Clientrdr("Username")
                Else
                    strUsername = ""
                End If
            End If
            Clientrdr.Close()

            ' The second query is the configured validation query, keyed by the username that the
            ' first query found, and it supplies the Password column.
            If strUsername <> "" Then
                strQuery = strClientValidationQuery
                strQuery = Replace(strQuery, "[USERNAME]", Replace(strUsername, "'", "''"))
                Clientrdr = ClientCheck.ExecuteReader(CommandType.Text, strQuery)
                If Clientrdr.Read() Then
                    If Not IsDBNull(Clientrdr("Password")) Then
                        strPassword = Clientrdr("Password")
                    Else
                        strPassword = ""
                    End If
                End If
                Clientrdr.Close()

                ' When blnVersaCRMEnabled is True, the stored value goes through
                ' utils1.DecryptString before it is placed in the mail; a blank stored password
                ' stops the reminder with -1008.
                If strPassword <> "" Then
                    '''''' Decrypt Password if stored in Database Encrypted or HASH altered
                    If blnVersaCRMEnabled Then
                        strPassword = New utils1().DecryptString(strPassword, "")
                    End If
                Else
                    _intErrorCode = -1008
                    _strErrorMessage = "No password set"
                End If
            Else
                _intErrorCode = -1010
            End If
            Clientrdr = Nothing
            ClientCheck = Nothing
        Catch ex As Exception
            ' Closes the reader only if it was opened and is still open, so a failure in either
            ' query leaves no open reader.
            If Clientrdr IsNot Nothing AndAlso Not Clientrdr.IsClosed Then Clientrdr.Close()
            _intErrorCode = -999
            _strErrorMessage = "Error Accessing Database. " & ex.Message & " " & ex.Source
        End Try

        ' Mail is sent only when both lookups succeeded; any earlier error code ends the method
        ' here.
        If _intErrorCode = 0 Then
            Try
                Dim objCallUpdateTemplateDetails As New CallUpdateTemplateDetails
                With objCallUpdateTemplateDetails
                    .ConnectionString = _strConnectionString
                    .TemplateID = intPasswordReminderTemplateID
                    ' If the template cannot be loaded, nothing is sent and the method ends with
                    ' code 0 and an empty message.
                    If .GetCallUpdateTemplateDetails Then

                        ' Placeholders are replaced case-insensitively and at every occurrence
                        ' (start 1, count -1), so "[username]" and "[USERNAME]" both change.
                        .Body = Replace(.Body, "[USERNAME]", strUsername, 1, -1, CompareMethod.Text)
                        .Body = Replace(.Body, "[PASSWORD]", strPassword, 1, -1, CompareMethod.Text)

                        Dim objClientMailTools As New ClientMailTools
                        ' The reminder goes to the address supplied by the caller, with the
                        ' template's Cc, Bcc and Subject; a send failure copies ClientMailTools'
                        ' code and message.
                        If Not objClientMailTools.SendEmail(strMailServer, intSMTPPort, strMailFrom, strEmail, .MailCc, .MailBcc, .Subject, .Body, True) Then
                            _intErrorCode = objClientMailTools.ErrorCode
                            _strErrorMessage = objClientMailTools.ErrorMessage
                        Else
                            ' Success is reported as 1001, not 0, so callers must test for that
                            ' value.
                            _intErrorCode = 1001
                            _strErrorMessage = "Password reminder email has been sent"
                        End If
                        objClientMailTools = Nothing
                    End If
                End With
                objCallUpdateTemplateDetails = Nothing

            Catch ex As Exception
                _intErrorCode = -999
                _strErrorMessage = ex.Message & " " & ex.Source
            End Try
        End If
    End Sub

    ''' <summary>Get Alias Email address</summary>
    ''' <remarks>Process the Client information to find alias emails from ClientDB</remarks>
    ''' 
    Public Function GetAliasEmail(strUsername As String, strClientValidationConnectionString As String, strClientAliasEmailQuery As String) As String
        ' Returns the AliasEmail column of the first row of the configured alias query, with
        ' [USERNAME] filled in. It returns "" when the query text is blank, no row comes back, the
        ' column is null or anything throws, and it never touches ErrorCode.
        Dim strQuery As String = String.Empty
        Dim strConnString As String = String.Empty
        Dim strAliasEmail As String = String.Empty
        Dim Clientrdr As SqlDataReader = Nothing

        Try
            strConnString = strClientValidationConnectionString
            strQuery = strClientAliasEmailQuery
            strQuery = Replace(strQuery, "[USERNAME]", Replace(strUsername, "'", "''"))
            ' Trimming makes a query made only of spaces count as blank, so no database call is
            ' made for it.
            strQuery = strQuery.Trim

            Dim ClientCheck As Database = New SqlDatabase(strConnString)
            If strQuery <> "" Then
                Clientrdr = ClientCheck.ExecuteReader(CommandType.Text, strQuery)
                If Clientrdr.Read() Then
                    If Not IsDBNull(Clientrdr("AliasEmail")) Then
                        strAliasEmail = Clientrdr("AliasEmail")
                    Else
                        strAliasEmail = ""
                    End If
                End If
                Clientrdr.Close()
            End If
            Clientrdr = Nothing
            ClientCheck = Nothing
        Catch ex As Exception
            If Clientrdr IsNot Nothing AndAlso Not Clientrdr.IsClosed Then Clientrdr.Close()
            strAliasEmail = ""
        End Try

        Return strAliasEmail
    End Function

    ''' <summary>Check User</summary>
    ''' <remarks>Process the Client information to be used in Session variable from ClientDB or SRS User information</remarks>
    ''' 
    Public Function CheckUser(intMode As Integer, strClientValidationConnectionString As String, strClientValidationQuery As String, ByRef strCompanyID As String, ByRef strClientID As String, ByRef intSystemUserID As Integer, ByRef strUsername As String, strPassword As String, ByRef strUserFirstname As String, ByRef strUserLastname As String, blnVersaCRMEnabled As Boolean, ByRef blnClientCanManageProfile As Boolean, strClientDomain As String, ByRef strTimezone As String, ByRef strCulture As String, Optional blnAuthByCookie As Boolean = False) As String
        ' Returns the client's email when sign-in passes and "" otherwise, and fills the ByRef
        ' profile fields from the validation query row on the way. Callers use the returned email,
        ' not ErrorCode, to decide success, because some rejections (domain mismatch, other modes)
        ' set no code.
        Dim strEmail As String = String.Empty
        Dim strDBPassword As String = String.Empty
        Dim strAtEmailDomain As String = String.Empty
        Dim intpos As Integer = 0
        Dim strQuery As String = String.Empty
        Dim strConnString As String = String.Empty

        strConnString = strClientValidationConnectionString
        Dim ClientCheck As Database = New SqlDatabase(strConnString)
        Dim Clientrdr As SqlDataReader = Nothing

        Try
            strQuery = strClientValidationQuery
            ' Quotes in the username are doubled before it replaces [USERNAME] in the configured
            ' query text.
            strQuery = Replace(strQuery, "[USERNAME]", Replace(strUsername, "'", "''"))

            Clientrdr = ClientCheck.ExecuteReader(CommandType.Text, strQuery)

            ' Counts rows: a second row means the username is ambiguous, so the outputs below are
            ' cleared, strUsername becomes "Multiple" and reading stops. strCompanyID, strTimezone
            ' and strCulture keep the first row's values.
            Dim intChecks As Integer = 0
            While Clientrdr.Read()
                intChecks += 1

                If intChecks > 1 Then
                    strClientID = ""
                    strUserFirstname = ""
                    strUserLastname = ""
                    strUsername = "Multiple"
                    strPassword = ""
                    strEmail = ""
                    blnClientCanManageProfile = False
                    Exit While
                End If

                ' The Password column is read only in StandardAndCookies mode; no other mode
                ' compares a password.
                If intMode = ValidationMode.StandardAndCookies Then
                    '''''' Password check
                    If Not IsDBNull(Clientrdr("Password")) Then
                        strDBPassword = Clientrdr("Password")
                    Else
                        strDBPassword = ""
                    End If
                End If
                If Not IsDBNull(Clientrdr("CompanyID")) Then
                    strCompanyID = Clientrdr("CompanyID")
                Else
                    strCompanyID = ""
                End If
                If Not IsDBNull(Clientrdr("ContactID")) Then
                    strClientID = Clientrdr("ContactID")
                Else
                    strClientID = ""
                End If
                If Not IsDBNull(Clientrdr("Username")) Then
                    strUsername = Clientrdr("Username")
                Else
                    strUsername = ""
                End If
                If Not IsDBNull(Clientrdr("Email")) Then
                    strEmail = Clientrdr("Email")
                Else
                    strEmail = ""
                End If
                If Not IsDBNull(Clientrdr("FirstName")) Then
                    strUserFirstname = Clientrdr("FirstName")
                Else
                    strUserFirstname = ""
                End If
                If Not IsDBNull(Clientrdr("LastName")) Then
                    strUserLastname = Clientrdr("LastName")
                Else
                    strUserLastname = ""
                End If
                If Not IsDBNull(Clientrdr("Timezone")) Then
                    strTimezone = Clientrdr("Timezone")
                Else
                    strTimezone = ""
                End If
                If Not IsDBNull(Clientrdr("Culture")) Then
                    strCulture = Clientrdr("Culture")
                Else
                    strCulture = ""
                End If
                ' Read inside its own Try, so a validation query without this column still signs
                ' in, and a missing or null value leaves blnClientCanManageProfile as the caller
                ' passed it.
                Try
                    If Not IsDBNull(Clientrdr("CanManageProfile")) Then
                        blnClientCanManageProfile = Clientrdr("CanManageProfile")
                    End If
                Catch ex As Exception
                End Try

            End While

            ' The password check runs only in StandardAndCookies mode and only when the sign-in is
            ' not by cookie; a cookie sign-in is accepted on the username alone.
            If intMode = ValidationMode.StandardAndCookies Then
                If Not blnAuthByCookie Then
                    '''''' Decrypt Password if stored in Database Encrypted or HASH altered
                    If blnVersaCRMEnabled Then
                        strDBPassword = New utils1().DecryptString(strDBPassword, "")
                    End If

                    '''''' Check Password
                    If strPassword.Trim() <> "" Then
                        If strDBPassword <> strPassword Then
                            strEmail = ""
                        End If
                    Else
                        strEmail = ""
                    End If
                    ' An ambiguous username gives -1009 and any other failure, including no row at
                    ' all, gives -1002; both carry the same message.
                    If strUsername = "Multiple" And strEmail = "" Then
                        _intErrorCode = -1009
                        _strErrorMessage = "Invalid credentials."
                    ElseIf strEmail = "" Then
                        _intErrorCode = -1002
                        _strErrorMessage = "Invalid credentials."
                    End If
                End If
            End If
            Clientrdr.Close()

            ' The domain rule applies in every mode, cookie sign-in included. The text after the
            ' last "@" must equal strClientDomain ignoring case, so "Example.org" matches
            ' "example.org" but "mail.example.org" does not.
            If strEmail <> "" And strClientDomain <> "" Then
                '''''' Check for domain restriction
                If strEmail <> "" Then
                    intpos = InStrRev(strEmail, "@", -1, CompareMethod.Text)
                    ' Takes the text after the last "@"; an email with no "@", or one ending in
                    ' "@", leaves strAtEmailDomain empty and is rejected.
                    If intpos > 0 And strEmail.Length <> intpos Then
                        strAtEmailDomain = Mid(strEmail, intpos + 1, (strEmail.Length - intpos) + 1)
                    End If
                End If

                If strAtEmailDomain = "" Then
                    '''''' Username does not contain email address which it should by Domain restriction
                    strEmail = ""
                Else
                    '''''' Username contains different from Domain restriction
                    If strClientDomain.ToUpper() <> strAtEmailDomain.ToUpper() Then
                        strEmail = ""
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure in the validation steps rejects the sign-in and records -999 with an
            ' HTML-formatted message.
            If Clientrdr IsNot Nothing AndAlso Not Clientrdr.IsClosed Then Clientrdr.Close()
            strEmail = ""
            _intErrorCode = -999
            _strErrorMessage = "Error Accessing Database. " & "<br />Message: " & ex.Message & "<br />Source: " & ex.Source
        End Try

        '''''' Check if value set
        If strEmail <> "" Then

            '''''' Get SystemUserID if Client
            strQuery = "SELECT UserID FROM tbl_Users WHERE LogonStatus = 1 AND (Archived IS NULL OR Archived = 0) AND Email = @Email"
            ' The system user lookup runs on the client-validation connection and only for an
            ' email that passed. No active, unarchived match leaves intSystemUserID unchanged, a
            ' null UserID gives -1, and an error here is not caught and reaches the caller.
            Dim objUserCmd As Common.DbCommand = ClientCheck.GetSqlStringCommand(strQuery)
            ClientCheck.AddInParameter(objUserCmd, "Email", DbType.String, strEmail)
            Clientrdr = ClientCheck.ExecuteReader(objUserCmd)

            If Clientrdr.Read Then
                If Not IsDBNull(Clientrdr.Item("UserID")) Then
                    intSystemUserID = Clientrdr.Item("UserID")
                Else
                    intSystemUserID = -1
                End If
            End If
            Clientrdr.Close()
            objUserCmd.Dispose()
        End If
        Clientrdr = Nothing
        ClientCheck = Nothing

        Return (strEmail)
    End Function

    ''' <summary>Set the Client Session object after authentication</summary>
    ''' <remarks>Construct the Client Session object with profile information and set the authentication token</remarks>
    ''' 
    Public Sub SetUserSession(strCompanyID As String, strContactID As String, intSystemUserID As Integer, strUsername As String, strUserFirstname As String, strUserLastName As String, strEmail As String, strAliasEmail As String, blnClientCanManageProfile As Boolean, blnRemember As Boolean, strTimezone As String, strCulture As String)
        ' Builds a fresh profile and gives it a new token, then stores it under
        ' Session("SYSTEM_USER"), the key RunCheck reads, replacing any earlier profile there.
        Dim objClientDetails As New ClientDetails
        objClientDetails.SystemUserID = intSystemUserID
        objClientDetails.ClientID = strContactID
        objClientDetails.CompanyID = strCompanyID
        objClientDetails.Username = strUsername
        objClientDetails.Email = strEmail
        objClientDetails.AliasEmail = strAliasEmail
        objClientDetails.UserFirstName = strUserFirstname
        objClientDetails.UserLastName = strUserLastName
        objClientDetails.CanManageProfile = blnClientCanManageProfile
        objClientDetails.Timezone = strTimezone
        objClientDetails.Culture = strCulture
        ' A new GUID with its hyphens removed, giving 32 lowercase hexadecimal characters.
        Dim strAuthToken As String = Replace(System.Guid.NewGuid.ToString, "-", "", 1, -1, CompareMethod.Text).ToLower
        objClientDetails.AuthToken = strAuthToken
        Session("SYSTEM_USER") = objClientDetails
        objClientDetails = Nothing

        ' Remember-me stores only the protected username, set to expire seven days from now;
        ' CheckForRememberMe reverses it and CheckUser with blnAuthByCookie then skips the
        ' password.
        If blnRemember Then
            Dim pReq As System.Web.HttpCookie
            pReq = New System.Web.HttpCookie("versaPortal")

            pReq.Values.Add("Username", ProtectCookieValue(strUsername))
            pReq.Expires = DateTime.Now.AddDays(7)
            HttpContext.Current.Response.Cookies.Add(pReq)
        End If
    End Sub

    ''' <summary>Process cookie</summary>
    ''' <remarks>Processes the cookie to check if a set Client authentication object. Object key returned</remarks>
    ''' 
    Public Function CheckForRememberMe(Cookie As HttpCookie, ByRef strCookieUsername As String) As Boolean
        ' True only when the cookie exists and its Username value unprotects to non-empty text. A
        ' missing, altered or foreign value gives "" and False because UnprotectCookieValue
        ' returns "" on any failure.
        Dim blnOK As Boolean = False

        If Not Cookie Is Nothing Then
            strCookieUsername = UnprotectCookieValue(Cookie.Values.Get("Username"))
            blnOK = (strCookieUsername <> "")
        Else
            blnOK = False
            strCookieUsername = ""
        End If

        Return blnOK
    End Function

    ''' <summary>
    ''' Encrypts and signs the UTF-8 bytes with MachineKey.Protect, using the cookie name and
    ''' "Username" as purposes, then makes them URL-safe with UrlTokenEncode. Nothing is treated as
    ''' "", and only UnprotectCookieValue with the same purposes and machine key can read the
    ''' result.
    ''' </summary>
    Private Shared Function ProtectCookieValue(strValue As String) As String
        Dim arrData() As Byte = System.Text.Encoding.UTF8.GetBytes(If(strValue, String.Empty))
        Return HttpServerUtility.UrlTokenEncode(System.Web.Security.MachineKey.Protect(arrData, "versaPortal", "Username"))
    End Function

    ''' <summary>
    ''' Reverses ProtectCookieValue step by step. A bad token, different purposes, a changed machine
    ''' key or altered bytes all end as "" instead of an exception.
    ''' </summary>
    Private Shared Function UnprotectCookieValue(strValue As String) As String
        If String.IsNullOrEmpty(strValue) Then Return ""
        Try
            Dim arrData() As Byte = HttpServerUtility.UrlTokenDecode(strValue)
            If arrData Is Nothing Then Return ""
            Dim arrPlain() As Byte = System.Web.Security.MachineKey.Unprotect(arrData, "versaPortal", "Username")
            If arrPlain Is Nothing Then Return ""
            Return System.Text.Encoding.UTF8.GetString(arrPlain)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Is the User a Portal account?</summary>
    ''' <remarks>Checks the User against Client validation as a Portal User</remarks>
    ''' 
    Public Function IsPortalAccount(strClientValidationConnectionString As String, strClientValidationQuery As String, strUsername As String) As Boolean
        ' True when the first row the validation query returns for the username has a non-null,
        ' non-empty Email. No row, a null or empty Email, or an error gives False, and an error
        ' also sets -999.
        Dim blnOK As Boolean = False
        Dim strConnString As String = String.Empty
        Dim strQuery As String = String.Empty
        Dim strEmail As String = String.Empty
        Dim Clientrdr As SqlDataReader = Nothing

        Try
            strConnString = strClientValidationConnectionString
            strQuery = strClientValidationQuery
            strQuery = Replace(strQuery, "[USERNAME]", Replace(strUsername, "'", "''"))
            Dim ClientCheck As Database = New SqlDatabase(strConnString)
            Clientrdr = ClientCheck.ExecuteReader(CommandType.Text, strQuery)

            If Clientrdr.Read() Then
                If Not IsDBNull(Clientrdr("Email")) Then
                    blnOK = True
                    strEmail = Clientrdr("Email")
                Else
                    strEmail = ""
                End If
            End If
            Clientrdr.Close()
            Clientrdr = Nothing

            If strEmail = "" Then
                blnOK = False
            End If
        Catch ex As Exception
            If Clientrdr IsNot Nothing AndAlso Not Clientrdr.IsClosed Then Clientrdr.Close()
            blnOK = False
            _intErrorCode = -999
            _strErrorMessage = "Error Accessing Database. " & ex.Message & " " & ex.Source
        End Try

        Return blnOK
    End Function

    ''' <summary>Login restriction on Domain</summary>
    ''' <remarks>Process the User email against Domain restriction</remarks>
    ''' 
    Public Function IsPortalRestrictionPass(strDomainRestriction As String, strUsername As String) As Boolean
        ' Passes when no restriction is set. Otherwise the text after the last "@" of strUsername
        ' must equal strDomainRestriction exactly, with case counting, unlike CheckUser's
        ' case-insensitive domain test.
        Dim blnDomainCheck As Boolean = True
        Dim strEmail As String = String.Empty
        Dim strAtEmailDomain As String = String.Empty
        Dim intAtEmailDomain As Integer = 0
        Dim intDomainLength As Integer = 0

        If strDomainRestriction <> "" Then
            Try
                intAtEmailDomain = strUsername.LastIndexOf("@")
                intDomainLength = IIf(strUsername <> "", strUsername.Length, 0) - intAtEmailDomain
                ' Adding 2 turns the 0-based "@" index into the 1-based position just after it,
                ' and subtracting 1 drops the "@" from the length.
                If intAtEmailDomain > 0 Then intAtEmailDomain += 2
                If intDomainLength > 1 Then intDomainLength -= 1
                If intAtEmailDomain > 0 Then
                    strAtEmailDomain = Mid(strUsername, intAtEmailDomain, intDomainLength)
                    If strAtEmailDomain <> strDomainRestriction Then
                        blnDomainCheck = False
                    End If
                Else
                    ' No "@" (index -1) or an "@" as the first character (index 0) fails the
                    ' restriction; an "@" at the end gives an empty domain, which also fails.
                    blnDomainCheck = False
                End If
            Catch ex As Exception
                ' A Nothing username throws in LastIndexOf and lands here, failing with -1010.
                blnDomainCheck = False
                _intErrorCode = -1010
                _strErrorMessage = "Invalid Email Address. " & ex.Message & " " & ex.Source
            End Try
        End If

        Return (blnDomainCheck)
    End Function


    ''' <summary>Audit stamp the User access</summary>
    ''' <remarks>Stamps the audit table for the User action at the gateway point</remarks>
    ''' 
    Public Function SetUserAccessAudit(intUserID As Integer, intRecordID As Integer, intRecordTypeID As Integer, intSeqNum As Integer, intActionID As Integer, strNotes As String) As Integer
        ' Returns the new audit ID from the procedure's Id output parameter, or -1 if the database
        ' call fails; trouble finding the IP never stops the insert.
        Dim intAuditID As Integer = 0
        Dim strUserIP As String = String.Empty

        Try
            ' Uses the first non-empty of HTTP_X_CLUSTER_CLIENT_IP, HTTP_X_FORWARDED_FOR and
            ' REMOTE_ADDR; for a list such as "a, b", only the first entry is kept.
            strUserIP = HttpContext.Current.Request.ServerVariables("HTTP_X_CLUSTER_CLIENT_IP")
            If String.IsNullOrEmpty(strUserIP) Then
                strUserIP = HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_FOR")
                If String.IsNullOrEmpty(strUserIP) Then
                    strUserIP = HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
                End If
            End If
            If Not String.IsNullOrEmpty(strUserIP) Then
                strUserIP = strUserIP.Split(","c)(0)
            End If
        Catch ex As Exception
            ' On failure the exception text is written into the IP field, so the audit row is
            ' still inserted.
            strUserIP = "Cannot determine IP Address. " & ex.Message
        End Try

        Try
            Dim objDB As New SqlDatabase(_strConnectionString)
            Dim objDBCmd As Common.DbCommand
            objDBCmd = objDB.GetStoredProcCommand("sp_Set_UserAccessAudit")
            ' DateEntered comes from the web server's local clock.
            objDB.AddInParameter(objDBCmd, "DateEntered", SqlDbType.DateTime, Now)
            objDB.AddInParameter(objDBCmd, "UserID", SqlDbType.Int, intUserID)
            objDB.AddInParameter(objDBCmd, "RecordID", SqlDbType.Int, intRecordID)
            objDB.AddInParameter(objDBCmd, "RecordTypeID", SqlDbType.Int, intRecordTypeID)
            objDB.AddInParameter(objDBCmd, "SeqNum", SqlDbType.Int, intSeqNum)
            objDB.AddInParameter(objDBCmd, "ActionID", SqlDbType.Int, intActionID)
            objDB.AddInParameter(objDBCmd, "Notes", SqlDbType.NVarChar, strNotes)
            objDB.AddInParameter(objDBCmd, "UserIPAddress", SqlDbType.NVarChar, strUserIP)
            objDB.AddOutParameter(objDBCmd, "Id", SqlDbType.Int, 4)
            objDB.ExecuteNonQuery(objDBCmd)
            ' A null Id from the procedure would fail the conversion to Integer and make the
            ' method return -1.
            intAuditID = objDB.GetParameterValue(objDBCmd, "Id")
            objDBCmd.Dispose()
            objDBCmd = Nothing
        Catch ex As Exception
            intAuditID = -1
        End Try

        Return intAuditID
    End Function

End Class
