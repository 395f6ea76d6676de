''' <summary>
''' Holds one task (a row of tbl_Actions keyed by CallActionID) and its escalation row
''' (tbl_ActionEscalations, same key), and moves both between these fields and SQL Server through
''' Enterprise Library's SqlDatabase. A caller sets ConnectionString and CallActionID, then calls
''' GetCallActionDetails and GetCallActionEscalations to fill the fields. To save, it sets the
''' properties and calls SetCallActionDetails and SetCallActionEscalations; each inserts the row
''' when none has that ID and updates it otherwise. Every statement is built as text from the field
''' values, with dates formatted by SqlDateText and single quotes doubled in string values.
''' GenerateAuditLogs compares two loaded instances and records each difference through an
''' ActionDetails object, turning IDs into names with the lookup functions here. Clear resets every
''' field except the connection string, so one instance can be reused for another task.
''' </summary>
Public Class CallActionDetails

#Region "Private Variables"

    ''' <summary>
    ''' Each data method builds a new SqlDatabase from this value, and nothing here checks it. It
    ''' must be set before the first Get, Set, lookup or log call, and Clear leaves it untouched.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' This is the key of both tbl_Actions and tbl_ActionEscalations. Every load and save selects
    ''' by it, and both insert paths write it into the new row, so it must be set even for a task
    ''' that does not exist yet.
    ''' </summary>
    Private intCallActionID As Integer
    ''' <summary>
    ''' Only the insert writes CallID; an update keeps the value already stored. GenerateAuditLogs
    ''' takes the call ID for every entry from the new snapshot.
    ''' </summary>
    Private intCallID As Integer
    Private intSiteID As Integer
    ''' <summary>
    ''' The ID fields for type, status, custom values and risk are what the saves write. Their
    ''' display names are only looked up on load.
    ''' </summary>
    Private intActionTypeID As Integer
    Private intActionStatusID As Integer
    ''' <summary>
    ''' Loaded and saved as it stands; no range is enforced here.
    ''' </summary>
    Private intPercentComplete As Integer
    Private intActionCustom1ID As Integer
    Private intActionCustom2ID As Integer
    Private intActionCustom3ID As Integer
    Private intRiskID As Integer
    ''' <summary>
    ''' Both loads fill this field, but neither save writes it back. Each save writes 2 raised to
    ''' the SiteID instead.
    ''' </summary>
    Private intSysReplication As Integer
    ''' <summary>
    ''' Date fields use the default Date value (what Nothing assigns) to mean "no date": loads set
    ''' it for NULL columns and saves turn it back into NULL. DateEntered and LastUpdated are the
    ''' exception, because saves never take those two from here.
    ''' </summary>
    Private datDateEntered As Date
    Private datLastUpdated As Date
    ''' <summary>
    ''' The insert and the update both write DateStarted, DueDate and DateCompleted, as NULL when
    ''' unset.
    ''' </summary>
    Private datDateStarted As Date
    Private datDueDate As Date
    Private datDateCompleted As Date
    ''' <summary>
    ''' The five trigger dates, recipient lists and statuses form five parallel slots in one
    ''' tbl_ActionEscalations row. Slot n uses TriggerN, RecipientsN and TriggerStatusN.
    ''' </summary>
    Private datTrigger1 As Date
    Private datTrigger2 As Date
    Private datTrigger3 As Date
    Private datTrigger4 As Date
    Private datTrigger5 As Date
    Private strRecipients1 As String
    Private strRecipients2 As String
    Private strRecipients3 As String
    Private strRecipients4 As String
    Private strRecipients5 As String
    ''' <summary>
    ''' Trigger statuses are written as plain integers, and only the escalation methods read or
    ''' write them.
    ''' </summary>
    Private intTriggerStatus1 As Integer
    Private intTriggerStatus2 As Integer
    Private intTriggerStatus3 As Integer
    Private intTriggerStatus4 As Integer
    Private intTriggerStatus5 As Integer
    ''' <summary>
    ''' The HD user is saved only on insert; the update statement leaves the stored HDUserID alone.
    ''' GenerateAuditLogs also uses this instance's value as the user on every entry.
    ''' </summary>
    Private intHDUserID As Integer
    Private strHDUserFirstName As String
    Private strHDUserLastName As String
    ''' <summary>
    ''' The load builds this from the first name, a space and the last name; it is never written to
    ''' the database.
    ''' </summary>
    Private strHDUserFullName As String
    Private strActionTitle As String
    Private strActionDescription As String
    Private strNotes As String
    Private strResolution As String
    ''' <summary>
    ''' These name fields come from lookups in the select statement and are not saved. Changing them
    ''' has no effect on the database, while changing the matching ID fields does.
    ''' </summary>
    Private strActionType As String
    Private strActionStatus As String
    Private strActionCustom1 As String
    Private strActionCustom2 As String
    Private strActionCustom3 As String
    Private strRisk As String
    ''' <summary>
    ''' The assigned-to IDs and GUIDs are saved on both paths, but GenerateAuditLogs does not
    ''' compare them.
    ''' </summary>
    Private intAssignedToCompanyID As Integer
    Private intAssignedToContactID As Integer
    ''' <summary>
    ''' GUIDs are kept as text and written without the N prefix, unlike the name fields beside them.
    ''' </summary>
    Private strAssignedToCompanyIDGUID As String
    Private strAssignedToContactIDGUID As String
    Private strAssignedToCompanyName As String
    Private strAssignedToFirstName As String
    Private strAssignedToLastName As String
    Private strAssignedToEmail As String
    Private strAssignedToUsername As String
    Private strAssignedToPhone As String
    Private strAssignedToDivision As String
    Private strAssignedToDepartment As String
    Private strAssignedToLocation As String
    Private strAssignedToComputer As String
    ''' <summary>
    ''' Saved as 1 or 0; a NULL column loads as False.
    ''' </summary>
    Private blnActionCheck1 As Boolean

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Must be set before any method that touches the database. The lookups inside
    ''' GenerateAuditLogs run on the new snapshot, so that object needs it too.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal value As String)
            strConnectionString = value
        End Set
    End Property
    ''' <summary>
    ''' When no row has this ID, the Get methods return False and leave every field as it was.
    ''' Calling Clear before loading a different task keeps values from the previous task from
    ''' carrying over.
    ''' </summary>
    Public Property CallActionID() As Integer
        Get
            Return intCallActionID
        End Get
        Set(ByVal value As Integer)
            intCallActionID = value
        End Set
    End Property
    Public Property CallID() As Integer
        Get
            Return intCallID
        End Get
        Set(ByVal value As Integer)
            intCallID = value
        End Set
    End Property
    ''' <summary>
    ''' Both Get methods assign SiteID, so whichever runs last decides its value. Both Set methods
    ''' derive the replication value from it, and IsActionAttachmentsLog filters on it.
    ''' </summary>
    Public Property SiteID() As Integer
        Get
            Return intSiteID
        End Get
        Set(ByVal value As Integer)
            intSiteID = value
        End Set
    End Property
    ''' <summary>
    ''' Written by the insert only; loaded together with the user's names from tbl_Users.
    ''' </summary>
    Public Property HDUserID() As Integer
        Get
            Return intHDUserID
        End Get
        Set(ByVal value As Integer)
            intHDUserID = value
        End Set
    End Property
    ''' <summary>
    ''' Filled from tbl_Users on load and never saved.
    ''' </summary>
    Public Property HDUserFirstName() As String
        Get
            Return strHDUserFirstName
        End Get
        Set(ByVal value As String)
            strHDUserFirstName = value
        End Set
    End Property
    Public Property HDUserLastName() As String
        Get
            Return strHDUserLastName
        End Get
        Set(ByVal value As String)
            strHDUserLastName = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing here reads this property except to return it; each load rebuilds it from the two
    ''' name parts.
    ''' </summary>
    Public Property HDUserFullName() As String
        Get
            Return strHDUserFullName
        End Get
        Set(ByVal value As String)
            strHDUserFullName = value
        End Set
    End Property
    ''' <summary>
    ''' Saved on both insert and update. GetActionType turns it into the name shown in audit
    ''' entries.
    ''' </summary>
    Public Property ActionTypeID() As Integer
        Get
            Return intActionTypeID
        End Get
        Set(ByVal value As Integer)
            intActionTypeID = value
        End Set
    End Property
    Public Property ActionCustom1ID() As Integer
        Get
            Return intActionCustom1ID
        End Get
        Set(ByVal value As Integer)
            intActionCustom1ID = value
        End Set
    End Property
    Public Property ActionCustom2ID() As Integer
        Get
            Return intActionCustom2ID
        End Get
        Set(ByVal value As Integer)
            intActionCustom2ID = value
        End Set
    End Property
    Public Property ActionCustom3ID() As Integer
        Get
            Return intActionCustom3ID
        End Get
        Set(ByVal value As Integer)
            intActionCustom3ID = value
        End Set
    End Property
    ''' <summary>
    ''' GenerateAuditLogs treats a change to ID 1 specially and stamps DateCompleted on the new
    ''' snapshot.
    ''' </summary>
    Public Property ActionStatusID() As Integer
        Get
            Return intActionStatusID
        End Get
        Set(ByVal value As Integer)
            intActionStatusID = value
        End Set
    End Property
    ''' <summary>
    ''' Compared and logged as a plain integer by GenerateAuditLogs.
    ''' </summary>
    Public Property PercentComplete() As Integer
        Get
            Return intPercentComplete
        End Get
        Set(ByVal value As Integer)
            intPercentComplete = value
        End Set
    End Property
    Public Property RiskID() As Integer
        Get
            Return intRiskID
        End Get
        Set(ByVal value As Integer)
            intRiskID = value
        End Set
    End Property
    ''' <summary>
    ''' A value set here has no effect on saves, which compute SysReplication from SiteID.
    ''' </summary>
    Public Property SysReplication() As Integer
        Get
            Return intSysReplication
        End Get
        Set(ByVal value As Integer)
            intSysReplication = value
        End Set
    End Property
    ''' <summary>
    ''' Audit entries for this flag are captioned with SysLabel27 from GlobalSettings.
    ''' </summary>
    Public Property ActionCheck1() As Boolean
        Get
            Return blnActionCheck1
        End Get
        Set(ByVal value As Boolean)
            blnActionCheck1 = value
        End Set
    End Property
    Public Property ActionTitle() As String
        Get
            Return strActionTitle
        End Get
        Set(ByVal Value As String)
            strActionTitle = Value
        End Set
    End Property
    Public Property ActionDescription() As String
        Get
            Return strActionDescription
        End Get
        Set(ByVal Value As String)
            strActionDescription = Value
        End Set
    End Property
    Public Property Notes() As String
        Get
            Return strNotes
        End Get
        Set(ByVal Value As String)
            strNotes = Value
        End Set
    End Property
    Public Property Resolution() As String
        Get
            Return strResolution
        End Get
        Set(ByVal Value As String)
            strResolution = Value
        End Set
    End Property
    ''' <summary>
    ''' Display name from the last load; setting it does not change the saved ActionTypeID.
    ''' </summary>
    Public Property ActionType() As String
        Get
            Return strActionType
        End Get
        Set(ByVal Value As String)
            strActionType = Value
        End Set
    End Property
    Public Property ActionStatus() As String
        Get
            Return strActionStatus
        End Get
        Set(ByVal Value As String)
            strActionStatus = Value
        End Set
    End Property
    Public Property ActionCustom1() As String
        Get
            Return strActionCustom1
        End Get
        Set(ByVal Value As String)
            strActionCustom1 = Value
        End Set
    End Property
    Public Property ActionCustom2() As String
        Get
            Return strActionCustom2
        End Get
        Set(ByVal Value As String)
            strActionCustom2 = Value
        End Set
    End Property
    Public Property ActionCustom3() As String
        Get
            Return strActionCustom3
        End Get
        Set(ByVal Value As String)
            strActionCustom3 = Value
        End Set
    End Property
    Public Property Risk() As String
        Get
            Return strRisk
        End Get
        Set(ByVal Value As String)
            strRisk = Value
        End Set
    End Property
    ''' <summary>
    ''' Loaded from the row but ignored on save, because an insert stamps the current time instead.
    ''' </summary>
    Public Property DateEntered() As Date
        Get
            Return datDateEntered
        End Get
        Set(ByVal Value As Date)
            datDateEntered = Value
        End Set
    End Property
    ''' <summary>
    ''' Every save of the task row writes the current local time to LastUpdated, whatever this
    ''' holds.
    ''' </summary>
    Public Property LastUpdated() As Date
        Get
            Return datLastUpdated
        End Get
        Set(ByVal Value As Date)
            datLastUpdated = Value
        End Set
    End Property
    Public Property DateStarted() As Date
        Get
            Return datDateStarted
        End Get
        Set(ByVal Value As Date)
            datDateStarted = Value
        End Set
    End Property
    ''' <summary>
    ''' The default Date value is saved as NULL. Any other value is compared to the second in
    ''' GenerateAuditLogs.
    ''' </summary>
    Public Property DueDate() As Date
        Get
            Return datDueDate
        End Get
        Set(ByVal Value As Date)
            datDueDate = Value
        End Set
    End Property
    ''' <summary>
    ''' GenerateAuditLogs can overwrite this on the new snapshot when the status changes to ID 1.
    ''' </summary>
    Public Property DateCompleted() As Date
        Get
            Return datDateCompleted
        End Get
        Set(ByVal Value As Date)
            datDateCompleted = Value
        End Set
    End Property
    ''' <summary>
    ''' Only the ten assigned-to text fields are compared for the assignment audit entry; this ID
    ''' and the other ID and GUIDs are not.
    ''' </summary>
    Public Property AssignedToCompanyID() As Integer
        Get
            Return intAssignedToCompanyID
        End Get
        Set(ByVal value As Integer)
            intAssignedToCompanyID = value
        End Set
    End Property
    Public Property AssignedToContactID() As Integer
        Get
            Return intAssignedToContactID
        End Get
        Set(ByVal value As Integer)
            intAssignedToContactID = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as text and written inside a plain quoted literal with quotes doubled.
    ''' </summary>
    Public Property AssignedToCompanyIDGUID() As String
        Get
            Return strAssignedToCompanyIDGUID
        End Get
        Set(ByVal value As String)
            strAssignedToCompanyIDGUID = value
        End Set
    End Property
    Public Property AssignedToContactIDGUID() As String
        Get
            Return strAssignedToContactIDGUID
        End Get
        Set(ByVal value As String)
            strAssignedToContactIDGUID = value
        End Set
    End Property
    Public Property AssignedToCompanyName() As String
        Get
            Return strAssignedToCompanyName
        End Get
        Set(ByVal value As String)
            strAssignedToCompanyName = value
        End Set
    End Property
    Public Property AssignedToFirstName() As String
        Get
            Return strAssignedToFirstName
        End Get
        Set(ByVal value As String)
            strAssignedToFirstName = value
        End Set
    End Property
    Public Property AssignedToLastName() As String
        Get
            Return strAssignedToLastName
        End Get
        Set(ByVal value As String)
            strAssignedToLastName = value
        End Set
    End Property
    Public Property AssignedToEmail() As String
        Get
            Return strAssignedToEmail
        End Get
        Set(ByVal value As String)
            strAssignedToEmail = value
        End Set
    End Property
    Public Property AssignedToUsername() As String
        Get
            Return strAssignedToUsername
        End Get
        Set(ByVal value As String)
            strAssignedToUsername = value
        End Set
    End Property
    Public Property AssignedToPhone() As String
        Get
            Return strAssignedToPhone
        End Get
        Set(ByVal value As String)
            strAssignedToPhone = value
        End Set
    End Property
    Public Property AssignedToDivision() As String
        Get
            Return strAssignedToDivision
        End Get
        Set(ByVal value As String)
            strAssignedToDivision = value
        End Set
    End Property
    Public Property AssignedToDepartment() As String
        Get
            Return strAssignedToDepartment
        End Get
        Set(ByVal value As String)
            strAssignedToDepartment = value
        End Set
    End Property
    Public Property AssignedToLocation() As String
        Get
            Return strAssignedToLocation
        End Get
        Set(ByVal value As String)
            strAssignedToLocation = value
        End Set
    End Property
    Public Property AssignedToComputer() As String
        Get
            Return strAssignedToComputer
        End Get
        Set(ByVal value As String)
            strAssignedToComputer = value
        End Set
    End Property
    ''' <summary>
    ''' The default Date value means no trigger and is saved as NULL.
    ''' </summary>
    Public Property Trigger1() As Date
        Get
            Return datTrigger1
        End Get
        Set(ByVal Value As Date)
            datTrigger1 = Value
        End Set
    End Property
    Public Property Trigger2() As Date
        Get
            Return datTrigger2
        End Get
        Set(ByVal Value As Date)
            datTrigger2 = Value
        End Set
    End Property
    Public Property Trigger3() As Date
        Get
            Return datTrigger3
        End Get
        Set(ByVal Value As Date)
            datTrigger3 = Value
        End Set
    End Property
    Public Property Trigger4() As Date
        Get
            Return datTrigger4
        End Get
        Set(ByVal Value As Date)
            datTrigger4 = Value
        End Set
    End Property
    Public Property Trigger5() As Date
        Get
            Return datTrigger5
        End Get
        Set(ByVal Value As Date)
            datTrigger5 = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved as text in an N literal. GenerateAuditLogs HTML-encodes it before logging.
    ''' </summary>
    Public Property Recipients1() As String
        Get
            Return strRecipients1
        End Get
        Set(ByVal Value As String)
            strRecipients1 = Value
        End Set
    End Property
    Public Property Recipients2() As String
        Get
            Return strRecipients2
        End Get
        Set(ByVal Value As String)
            strRecipients2 = Value
        End Set
    End Property
    Public Property Recipients3() As String
        Get
            Return strRecipients3
        End Get
        Set(ByVal Value As String)
            strRecipients3 = Value
        End Set
    End Property
    Public Property Recipients4() As String
        Get
            Return strRecipients4
        End Get
        Set(ByVal Value As String)
            strRecipients4 = Value
        End Set
    End Property
    Public Property Recipients5() As String
        Get
            Return strRecipients5
        End Get
        Set(ByVal Value As String)
            strRecipients5 = Value
        End Set
    End Property
    ''' <summary>
    ''' Saved and loaded as an integer alongside Trigger1 and Recipients1.
    ''' </summary>
    Public Property TriggerStatus1() As Integer
        Get
            Return intTriggerStatus1
        End Get
        Set(ByVal Value As Integer)
            intTriggerStatus1 = Value
        End Set
    End Property
    Public Property TriggerStatus2() As Integer
        Get
            Return intTriggerStatus2
        End Get
        Set(ByVal Value As Integer)
            intTriggerStatus2 = Value
        End Set
    End Property
    Public Property TriggerStatus3() As Integer
        Get
            Return intTriggerStatus3
        End Get
        Set(ByVal Value As Integer)
            intTriggerStatus3 = Value
        End Set
    End Property
    Public Property TriggerStatus4() As Integer
        Get
            Return intTriggerStatus4
        End Get
        Set(ByVal Value As Integer)
            intTriggerStatus4 = Value
        End Set
    End Property
    Public Property TriggerStatus5() As Integer
        Get
            Return intTriggerStatus5
        End Get
        Set(ByVal Value As Integer)
            intTriggerStatus5 = Value
        End Set
    End Property

#End Region

#Region "Public Functions & Sub Routines"
    ''' <summary>
    ''' Reads the tbl_Actions row for CallActionID into the fields and returns True when it exists.
    ''' Each column is checked with IsDBNull before assignment, so a NULL number becomes 0, NULL
    ''' text an empty string and a NULL date the default Date. When no row matches, nothing is
    ''' assigned and the previous values stay.
    ''' </summary>
    Public Function GetCallActionDetails() As Boolean
        ' A new SqlDatabase is created on each call; no connection is kept between calls.
        Dim dbApp As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnectionString)
        Dim bExists As Boolean = False
        Dim drTemp As SqlClient.SqlDataReader

        ' The ID is appended as an integer's text, so the WHERE clause compares a number. Each
        ' subquery fetches a name from a lookup table by the row's own ID column. A missing lookup
        ' row yields NULL and then an empty string. A lookup ID that matched two rows would make
        ' the subquery raise an error, so those IDs must be unique in their tables.
        Dim strSql As String = "SELECT CallID, SiteID, HDUserID, ActionTitle, ActionDescription, ActionTypeID, ActionCustom1ID, ActionCustom2ID, ActionCustom3ID, Notes, ActionStatusID, PercentComplete, DateEntered, LastUpdated, DateStarted, DueDate, DateCompleted, RiskID, ActionCheck1, Resolution, SysReplication, " & _
                               "AssignedToCompanyName, AssignedToCompanyID, AssignedToContactID, AssignedToCompanyIDGUID, AssignedToContactIDGUID, AssignedToFirstName, AssignedToLastName, AssignedToEmail, AssignedToUsername, AssignedToPhone, AssignedToDivision, AssignedToDepartment, AssignedToLocation, AssignedToComputer, " & _
                               "(SELECT FirstName FROM tbl_Users WHERE UserID = tbl_Actions.HDUserID) AS HDFirstName, (SELECT LastName FROM tbl_Users WHERE UserID = tbl_Actions.HDUserID) AS HDLastName, (SELECT ActionType FROM tbl_ActionTypes WHERE ActionTypeID = tbl_Actions.ActionTypeID) AS ActionType, (SELECT ActionStatus FROM tbl_ActionStatus WHERE ActionStatusID = tbl_Actions.ActionStatusID) AS ActionStatus, (SELECT Risk FROM tbl_ActionRisk WHERE RiskID = tbl_Actions.RiskID) AS Risk, (SELECT ActionCustom1 FROM tbl_ActionCustom1 WHERE ActionCustom1ID = tbl_Actions.ActionCustom1ID) AS ActionCustom1, (SELECT ActionCustom2 FROM tbl_ActionCustom2 WHERE ActionCustom2ID = tbl_Actions.ActionCustom2ID) AS ActionCustom2, (SELECT ActionCustom3 FROM tbl_ActionCustom3 WHERE ActionCustom3ID = tbl_Actions.ActionCustom3ID) AS ActionCustom3 FROM tbl_Actions WHERE CallActionID = " & intCallActionID.ToString

        ' Only the first row is read; CallActionID is expected to match at most one row.
        drTemp = dbApp.ExecuteReader(CommandType.Text, strSql)

        ' Read returns False when no row matches, which skips every assignment and leaves bExists
        ' False.
        If drTemp.Read Then
            bExists = True
            ' Values are assigned from Object by late conversion, so a column whose type cannot
            ' convert to the field's type throws at run time.
            If IsDBNull(drTemp("CallID")) = False Then
                intCallID = drTemp("CallID")
            Else
                intCallID = 0
            End If
            If IsDBNull(drTemp("SiteID")) = False Then
                intSiteID = drTemp("SiteID")
            Else
                intSiteID = 0
            End If
            If IsDBNull(drTemp("ActionTypeID")) = False Then
                intActionTypeID = drTemp("ActionTypeID")
            Else
                intActionTypeID = 0
            End If
            If IsDBNull(drTemp("ActionCustom1ID")) = False Then
                intActionCustom1ID = drTemp("ActionCustom1ID")
            Else
                intActionCustom1ID = 0
            End If
            If IsDBNull(drTemp("ActionCustom2ID")) = False Then
                intActionCustom2ID = drTemp("ActionCustom2ID")
            Else
                intActionCustom2ID = 0
            End If
            If IsDBNull(drTemp("ActionCustom3ID")) = False Then
                intActionCustom3ID = drTemp("ActionCustom3ID")
            Else
                intActionCustom3ID = 0
            End If
            If IsDBNull(drTemp("ActionStatusID")) = False Then
                intActionStatusID = drTemp("ActionStatusID")
            Else
                intActionStatusID = 0
            End If
            If IsDBNull(drTemp("PercentComplete")) = False Then
                intPercentComplete = drTemp("PercentComplete")
            Else
                intPercentComplete = 0
            End If
            If IsDBNull(drTemp("RiskID")) = False Then
                intRiskID = drTemp("RiskID")
            Else
                intRiskID = 0
            End If
            ' Text columns map NULL to an empty string, so after a successful load these fields
            ' are never Nothing.
            If IsDBNull(drTemp("ActionTitle")) = False Then
                strActionTitle = drTemp("ActionTitle")
            Else
                strActionTitle = ""
            End If
            If IsDBNull(drTemp("ActionDescription")) = False Then
                strActionDescription = drTemp("ActionDescription")
            Else
                strActionDescription = ""
            End If
            If IsDBNull(drTemp("Notes")) = False Then
                strNotes = drTemp("Notes")
            Else
                strNotes = ""
            End If
            If IsDBNull(drTemp("Resolution")) = False Then
                strResolution = drTemp("Resolution")
            Else
                strResolution = ""
            End If
            ' Names are taken only when HDUserID is present; a NULL user clears all four user
            ' fields together.
            If IsDBNull(drTemp("HDUserID")) = False Then
                intHDUserID = drTemp("HDUserID")

                If IsDBNull(drTemp("HDFirstName")) = False Then
                    strHDUserFirstName = drTemp("HDFirstName")
                Else
                    strHDUserFirstName = ""
                End If
                If IsDBNull(drTemp("HDLastName")) = False Then
                    strHDUserLastName = drTemp("HDLastName")
                Else
                    strHDUserLastName = ""
                End If

                ' With first name A and last name B this gives "A B". With both names NULL it
                ' gives a single space, not an empty string.
                strHDUserFullName = strHDUserFirstName & " " & strHDUserLastName
            Else
                intHDUserID = 0
                strHDUserFirstName = ""
                strHDUserLastName = ""
                strHDUserFullName = ""
            End If
            ' A NULL date becomes the default Date value, which the save methods recognise and
            ' write back as NULL.
            If IsDBNull(drTemp("DateEntered")) = False Then
                datDateEntered = drTemp("DateEntered")
            Else
                datDateEntered = Nothing
            End If
            If IsDBNull(drTemp("LastUpdated")) = False Then
                datLastUpdated = drTemp("LastUpdated")
            Else
                datLastUpdated = Nothing
            End If
            If IsDBNull(drTemp("DateStarted")) = False Then
                datDateStarted = drTemp("DateStarted")
            Else
                datDateStarted = Nothing
            End If
            If IsDBNull(drTemp("DueDate")) = False Then
                datDueDate = drTemp("DueDate")
            Else
                datDueDate = Nothing
            End If
            If IsDBNull(drTemp("DateCompleted")) = False Then
                datDateCompleted = drTemp("DateCompleted")
            Else
                datDateCompleted = Nothing
            End If
            ' Loaded for reading only; the saves compute their own value from SiteID.
            If IsDBNull(drTemp("SysReplication")) = False Then
                intSysReplication = drTemp("SysReplication")
            Else
                intSysReplication = 0
            End If
            If IsDBNull(drTemp("AssignedToCompanyID")) = False Then
                intAssignedToCompanyID = drTemp("AssignedToCompanyID")
            Else
                intAssignedToCompanyID = 0
            End If
            If IsDBNull(drTemp("AssignedToContactID")) = False Then
                intAssignedToContactID = drTemp("AssignedToContactID")
            Else
                intAssignedToContactID = 0
            End If
            If IsDBNull(drTemp("AssignedToCompanyIDGUID")) = False Then
                strAssignedToCompanyIDGUID = drTemp("AssignedToCompanyIDGUID")
            Else
                strAssignedToCompanyIDGUID = ""
            End If
            If IsDBNull(drTemp("AssignedToContactIDGUID")) = False Then
                strAssignedToContactIDGUID = drTemp("AssignedToContactIDGUID")
            Else
                strAssignedToContactIDGUID = ""
            End If
            ' These names come from the subqueries and are read-only copies for display.
            If IsDBNull(drTemp("ActionType")) = False Then
                strActionType = drTemp("ActionType")
            Else
                strActionType = ""
            End If
            If IsDBNull(drTemp("ActionCustom1")) = False Then
                strActionCustom1 = drTemp("ActionCustom1")
            Else
                strActionCustom1 = ""
            End If
            If IsDBNull(drTemp("ActionCustom2")) = False Then
                strActionCustom2 = drTemp("ActionCustom2")
            Else
                strActionCustom2 = ""
            End If
            If IsDBNull(drTemp("ActionCustom3")) = False Then
                strActionCustom3 = drTemp("ActionCustom3")
            Else
                strActionCustom3 = ""
            End If
            If IsDBNull(drTemp("ActionStatus")) = False Then
                strActionStatus = drTemp("ActionStatus")
            Else
                strActionStatus = ""
            End If
            If IsDBNull(drTemp("Risk")) = False Then
                strRisk = drTemp("Risk")
            Else
                strRisk = ""
            End If
            ' A non-NULL value is tested for truth, so 1 gives True and 0 gives False.
            If IsDBNull(drTemp("ActionCheck1")) = False Then
                If drTemp("ActionCheck1") Then
                    blnActionCheck1 = True
                Else
                    blnActionCheck1 = False
                End If
            Else
                blnActionCheck1 = False
            End If
            If IsDBNull(drTemp("AssignedToCompanyName")) = False Then
                strAssignedToCompanyName = drTemp("AssignedToCompanyName")
            Else
                strAssignedToCompanyName = ""
            End If
            If IsDBNull(drTemp("AssignedToFirstName")) = False Then
                strAssignedToFirstName = drTemp("AssignedToFirstName")
            Else
                strAssignedToFirstName = ""
            End If
            If IsDBNull(drTemp("AssignedToLastName")) = False Then
                strAssignedToLastName = drTemp("AssignedToLastName")
            Else
                strAssignedToLastName = ""
            End If
            If IsDBNull(drTemp("AssignedToEmail")) = False Then
                strAssignedToEmail = drTemp("AssignedToEmail")
            Else
                strAssignedToEmail = ""
            End If
            If IsDBNull(drTemp("AssignedToUsername")) = False Then
                strAssignedToUsername = drTemp("AssignedToUsername")
            Else
                strAssignedToUsername = ""
            End If
            If IsDBNull(drTemp("AssignedToPhone")) = False Then
                strAssignedToPhone = drTemp("AssignedToPhone")
            Else
                strAssignedToPhone = ""
            End If
            If IsDBNull(drTemp("AssignedToDivision")) = False Then
                strAssignedToDivision = drTemp("AssignedToDivision")
            Else
                strAssignedToDivision = ""
            End If
            If IsDBNull(drTemp("AssignedToDepartment")) = False Then
                strAssignedToDepartment = drTemp("AssignedToDepartment")
            Else
                strAssignedToDepartment = ""
            End If
            If IsDBNull(drTemp("AssignedToLocation")) = False Then
                strAssignedToLocation = drTemp("AssignedToLocation")
            Else
                strAssignedToLocation = ""
            End If
            If IsDBNull(drTemp("AssignedToComputer")) = False Then
                strAssignedToComputer = drTemp("AssignedToComputer")
            Else
                strAssignedToComputer = ""
            End If
        End If

        ' The reader is closed in both the found and the not-found case before returning.
        drTemp.Close()
        drTemp = Nothing
        dbApp = Nothing

        Return bExists
    End Function
    ''' <summary>
    ''' Saves the task fields to tbl_Actions in two round trips. A COUNT for CallActionID decides
    ''' between INSERT and UPDATE, then the chosen statement runs. Returns True when ExecuteNonQuery
    ''' reports at least one affected row.
    ''' </summary>
    Public Function SetCallActionDetails() As Boolean
        Dim bSuccess As Boolean = False
        Dim dbApp As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim bNewRecord As Boolean = True
        Dim intNumRecs As Integer
        Dim intResults As Integer
        ' In VB, 2 ^ SiteID is a Double that is converted to Integer, giving one bit per site:
        ' SiteID 0 gives 1 and SiteID 3 gives 8. For SiteID 31 or more the value exceeds Integer
        ' and the conversion throws OverflowException, so this method works for SiteID 0 through
        ' 30.
        Dim intCurrentReplication As Integer = 2 ^ IntSiteID
        Dim strConnection As String = strConnectionString
        Dim drTemp As SqlClient.SqlDataReader

        dbApp = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnectionString)

        ' COUNT always returns one row, so NumRec is 0 for a new task and 1 or more for an
        ' existing one.
        Dim strSql As String = "SELECT COUNT(CallActionID) AS NumRec FROM tbl_Actions WHERE CallActionID = " & intCallActionID.ToString

        drTemp = dbApp.ExecuteReader(CommandType.Text, strSql)
        intNumRecs = 0
        If drTemp.Read Then
            intNumRecs = drTemp("NumRec")
        End If
        ' Any non-zero count takes the update path, which changes every row with that
        ' CallActionID.
        If intNumRecs <> 0 Then
            bNewRecord = False
        End If

        drTemp.Close()
        drTemp = Nothing

        Dim strFields As String
        Dim strValues As String
        Dim strSQL2 As String

        ' The insert supplies CallActionID itself, so the caller must have chosen an ID not yet in
        ' the table.
        If bNewRecord = True Then
            strFields = "(CallActionID, CallID, SiteID, HDUserID, ActionTitle, ActionDescription, ActionTypeID, ActionCustom1ID, ActionCustom2ID, ActionCustom3ID, Notes, ActionStatusID, PercentComplete, DateEntered, LastUpdated, DateStarted, DueDate, DateCompleted, RiskID, ActionCheck1, Resolution, AssignedToCompanyID, AssignedToContactID, AssignedToCompanyIDGUID, AssignedToContactIDGUID, AssignedToCompanyName, AssignedToFirstName, AssignedToLastName, AssignedToEmail, AssignedToUsername, AssignedToPhone, AssignedToDivision, AssignedToDepartment, AssignedToLocation, AssignedToComputer, SysReplication)"
            ' On insert, DateEntered and LastUpdated both take the current local time, and the
            ' matching properties are not read. Dates are written in the unseparated yyyyMMdd
            ' form, which SQL Server reads the same under any culture or date order.
            strValues = "(" & intCallActionID.ToString & ", " & intCallID.ToString & ", " & intSiteID.ToString & ", " & HDUserID.ToString & ", N'" & Replace(strActionTitle, "'", "''") & "', N'" & Replace(strActionDescription, "'", "''") & "', " & intActionTypeID.ToString & ", " & intActionCustom1ID.ToString & ", " & intActionCustom2ID.ToString & ", " & intActionCustom3ID.ToString & ", N'" & Replace(strNotes, "'", "''") & "', " & intActionStatusID.ToString & ", " & intPercentComplete.ToString & ", '" & SqlDateText(Now) & "', '" & SqlDateText(Now) & "', "
            ' A date equal to the default Date value, as left by a NULL load or by Clear, is
            ' written as SQL NULL instead of a literal.
            If datDateStarted = Nothing Then
                strValues += "NULL, "
            Else
                strValues += "'" & SqlDateText(datDateStarted) & "', "
            End If
            If datDueDate = Nothing Then
                strValues += "NULL, "
            Else
                strValues += "'" & SqlDateText(datDueDate) & "', "
            End If
            If datDateCompleted = Nothing Then
                strValues += "NULL, "
            Else
                strValues += "'" & SqlDateText(datDateCompleted) & "', "
            End If
            ' RiskID comes after the three dates to match its place in strFields. Every value here
            ' must sit in the same position as its column name.
            strValues += intRiskID.ToString & ", "
            ' The Boolean goes in as 1 or 0 rather than True or False text.
            If blnActionCheck1 = True Then
                strValues += "1, "
            Else
                strValues += "0, "
            End If
            ' Each text value has its single quotes doubled, so it's becomes 'it''s' inside the
            ' literal, and the N prefix keeps non-ASCII characters. A string never set is Nothing,
            ' which VB concatenation treats as empty, so it is stored as an empty string rather
            ' than NULL. SysReplication closes the list, matching the last column in strFields.
            strValues += "N'" & Replace(strResolution, "'", "''") & "', " & intAssignedToCompanyID.ToString & ", " & intAssignedToContactID.ToString & ", '" & Replace(strAssignedToCompanyIDGUID, "'", "''") & "', '" & Replace(strAssignedToContactIDGUID, "'", "''") & "', N'" & Replace(strAssignedToCompanyName, "'", "''") & "', N'" & Replace(strAssignedToFirstName, "'", "''") & "', N'" & Replace(strAssignedToLastName, "'", "''") & "', N'" & Replace(strAssignedToEmail, "'", "''") & "', N'" & Replace(strAssignedToUsername, "'", "''") & "', N'" & Replace(strAssignedToPhone, "'", "''") & "', N'" & Replace(strAssignedToDivision, "'", "''") & "', N'" & Replace(strAssignedToDepartment, "'", "''") & "', N'" & Replace(strAssignedToLocation, "'", "''") & "', N'" & Replace(strAssignedToComputer, "'", "''") & "', " & intCurrentReplication.ToString & ")"
            ' Column list and value list are joined here, so adding a column needs both lists
            ' edited at the same position.
            strSQL2 = "INSERT INTO tbl_Actions " & strFields & " VALUES " & strValues
        Else
            ' The update rewrites every task column except CallActionID, CallID, SiteID, HDUserID
            ' and DateEntered. It also stamps LastUpdated with the current time and resets
            ' SysReplication to this site's bit.
            strValues = "UPDATE tbl_Actions Set SysReplication = " & intCurrentReplication.ToString & ", LastUpdated = '" & SqlDateText(Now) & "', ActionTitle = N'" & Replace(strActionTitle, "'", "''") & "', ActionDescription = N'" & Replace(strActionDescription, "'", "''") & "', ActionTypeID = " & intActionTypeID.ToString & ", ActionCustom1ID = " & intActionCustom1ID.ToString & ", ActionCustom2ID = " & intActionCustom2ID.ToString & ", ActionCustom3ID = " & intActionCustom3ID.ToString & ", Notes = N'" & Replace(strNotes, "'", "''") & "', Resolution = N'" & Replace(strResolution, "'", "''") & "', ActionStatusID = " & intActionStatusID.ToString & ", PercentComplete = " & intPercentComplete.ToString & ", RiskID = " & intRiskID.ToString & ", "
            ' The same default-Date-to-NULL rule as the insert applies to each of the three dates.
            If datDateStarted = Nothing Then
                strValues += "DateStarted = NULL, "
            Else
                strValues += "DateStarted = '" & SqlDateText(datDateStarted) & "', "
            End If
            If datDueDate = Nothing Then
                strValues += "DueDate = NULL, "
            Else
                strValues += "DueDate = '" & SqlDateText(datDueDate) & "', "
            End If
            If datDateCompleted = Nothing Then
                strValues += "DateCompleted = NULL, "
            Else
                strValues += "DateCompleted = '" & SqlDateText(datDateCompleted) & "', "
            End If
            ' Written as 1 or 0, the same as the insert.
            If blnActionCheck1 = True Then
                strValues += "ActionCheck1 = 1, "
            Else
                strValues += "ActionCheck1 = 0, "
            End If
            ' This piece ends with the WHERE clause on the ID, so the statement only touches the
            ' task's own row.
            strValues += "AssignedToCompanyID = " & intAssignedToCompanyID.ToString & ", AssignedToContactID = " & intAssignedToContactID.ToString & ", AssignedToCompanyIDGUID = '" & Replace(strAssignedToCompanyIDGUID, "'", "''") & "', AssignedToContactIDGUID = '" & Replace(strAssignedToContactIDGUID, "'", "''") & "', AssignedToCompanyName = N'" & Replace(strAssignedToCompanyName, "'", "''") & "', AssignedToFirstName = N'" & Replace(strAssignedToFirstName, "'", "''") & "', AssignedToLastName = N'" & Replace(strAssignedToLastName, "'", "''") & "', AssignedToEmail = N'" & Replace(strAssignedToEmail, "'", "''") & "', AssignedToUsername = N'" & Replace(strAssignedToUsername, "'", "''") & "', AssignedToPhone = N'" & Replace(strAssignedToPhone, "'", "''") & "', AssignedToDivision = N'" & Replace(strAssignedToDivision, "'", "''") & "', AssignedToDepartment = N'" & Replace(strAssignedToDepartment, "'", "''") & "', AssignedToLocation = N'" & Replace(strAssignedToLocation, "'", "''") & "', AssignedToComputer = N'" & Replace(strAssignedToComputer, "'", "''") & "' WHERE CallActionID = " & intCallActionID.ToString
            strSQL2 = strValues
        End If

        ' ExecuteNonQuery returns the number of rows changed: 1 for a fresh insert or for an
        ' update that matched one row.
        intResults = dbApp.ExecuteNonQuery(CommandType.Text, strSQL2)
        ' Zero rows means nothing was written, for example when the row disappeared between the
        ' count and the update.
        If intResults <> 0 Then
            bSuccess = True
        End If

        dbApp = Nothing

        Return bSuccess
    End Function
    ''' <summary>
    ''' Loads the escalation row for CallActionID using the same pattern as GetCallActionDetails. It
    ''' also overwrites SiteID and SysReplication, so calling it after GetCallActionDetails replaces
    ''' the task row's SiteID with the escalation row's whenever one exists.
    ''' </summary>
    Public Function GetCallActionEscalations() As Boolean
        Dim dbApp As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnectionString)
        Dim bExists As Boolean = False
        Dim drTemp As SqlClient.SqlDataReader

        ' Only the first matching row is used.
        Dim strSql As String = "SELECT SiteID, SysReplication, Trigger1, Recipients1, TriggerStatus1, Trigger2, Recipients2, TriggerStatus2, Trigger3, Recipients3, TriggerStatus3, Trigger4, Recipients4, TriggerStatus4, Trigger5, Recipients5, TriggerStatus5 FROM tbl_ActionEscalations WHERE CallActionID = " & intCallActionID.ToString

        drTemp = dbApp.ExecuteReader(CommandType.Text, strSql)

        ' When no row matches, it returns False and leaves the five slots with whatever they held
        ' before.
        If drTemp.Read Then
            bExists = True
            If IsDBNull(drTemp("SiteID")) = False Then
                intSiteID = drTemp("SiteID")
            Else
                intSiteID = 0
            End If
            If IsDBNull(drTemp("SysReplication")) = False Then
                intSysReplication = drTemp("SysReplication")
            Else
                intSysReplication = 0
            End If
            ' A NULL trigger becomes the default Date value, which SetCallActionEscalations writes
            ' back as NULL.
            If IsDBNull(drTemp("Trigger1")) = False Then
                datTrigger1 = drTemp("Trigger1")
            Else
                datTrigger1 = Nothing
            End If
            If IsDBNull(drTemp("Recipients1")) = False Then
                strRecipients1 = drTemp("Recipients1")
            Else
                strRecipients1 = ""
            End If
            ' A NULL status loads as 0, the same value Clear gives.
            If IsDBNull(drTemp("TriggerStatus1")) = False Then
                intTriggerStatus1 = drTemp("TriggerStatus1")
            Else
                intTriggerStatus1 = 0
            End If
            If IsDBNull(drTemp("Trigger2")) = False Then
                datTrigger2 = drTemp("Trigger2")
            Else
                datTrigger2 = Nothing
            End If
            If IsDBNull(drTemp("Recipients2")) = False Then
                strRecipients2 = drTemp("Recipients2")
            Else
                strRecipients2 = ""
            End If
            If IsDBNull(drTemp("TriggerStatus2")) = False Then
                intTriggerStatus2 = drTemp("TriggerStatus2")
            Else
                intTriggerStatus2 = 0
            End If
            If IsDBNull(drTemp("Trigger3")) = False Then
                datTrigger3 = drTemp("Trigger3")
            Else
                datTrigger3 = Nothing
            End If
            If IsDBNull(drTemp("Recipients3")) = False Then
                strRecipients3 = drTemp("Recipients3")
            Else
                strRecipients3 = ""
            End If
            If IsDBNull(drTemp("TriggerStatus3")) = False Then
                intTriggerStatus3 = drTemp("TriggerStatus3")
            Else
                intTriggerStatus3 = 0
            End If
            If IsDBNull(drTemp("Trigger4")) = False Then
                datTrigger4 = drTemp("Trigger4")
            Else
                datTrigger4 = Nothing
            End If
            If IsDBNull(drTemp("Recipients4")) = False Then
                strRecipients4 = drTemp("Recipients4")
            Else
                strRecipients4 = ""
            End If
            If IsDBNull(drTemp("TriggerStatus4")) = False Then
                intTriggerStatus4 = drTemp("TriggerStatus4")
            Else
                intTriggerStatus4 = 0
            End If
            If IsDBNull(drTemp("Trigger5")) = False Then
                datTrigger5 = drTemp("Trigger5")
            Else
                datTrigger5 = Nothing
            End If
            If IsDBNull(drTemp("Recipients5")) = False Then
                strRecipients5 = drTemp("Recipients5")
            Else
                strRecipients5 = ""
            End If
            If IsDBNull(drTemp("TriggerStatus5")) = False Then
                intTriggerStatus5 = drTemp("TriggerStatus5")
            Else
                intTriggerStatus5 = 0
            End If
        End If

        drTemp.Close()
        drTemp = Nothing
        dbApp = Nothing

        Return bExists
    End Function
    ''' <summary>
    ''' Uses the same count-then-insert-or-update flow as SetCallActionDetails, against
    ''' tbl_ActionEscalations. The insert writes CallActionID and SiteID with the five slots. The
    ''' update rewrites the five slots and SysReplication but leaves SiteID as stored.
    ''' </summary>
    Public Function SetCallActionEscalations() As Boolean
        Dim bSuccess As Boolean = False
        Dim dbApp As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim bNewRecord As Boolean = True
        Dim intNumRecs As Integer
        Dim intResults As Integer
        ' The same one-bit-per-site value as in SetCallActionDetails, with the same limit of
        ' SiteID 0 to 30.
        Dim intCurrentReplication As Integer = 2 ^ IntSiteID
        ' The database is built from this copy, which holds the same text as strConnectionString.
        Dim strConnection As String = strConnectionString
        Dim drTemp As SqlClient.SqlDataReader

        dbApp = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnection)

        ' COUNT always yields one row; a non-zero count means an escalation row exists and is
        ' updated.
        Dim strSql As String = "SELECT COUNT(CallActionID) AS NumRec FROM tbl_ActionEscalations WHERE CallActionID = " & intCallActionID.ToString
        drTemp = dbApp.ExecuteReader(CommandType.Text, strSql)
        intNumRecs = 0
        If drTemp.Read Then
            intNumRecs = drTemp("NumRec")
        End If
        If intNumRecs <> 0 Then
            bNewRecord = False
        End If

        drTemp.Close()
        drTemp = Nothing

        Dim strFields As String
        Dim strValues As String
        Dim strSQL2 As String

        ' Value order follows strFields: the ID, SiteID, then date, recipients and status for each
        ' slot, then SysReplication.
        If bNewRecord = True Then
            strFields = "(CallActionID, SiteID, Trigger1, Recipients1, TriggerStatus1, Trigger2, Recipients2, TriggerStatus2, Trigger3, Recipients3, TriggerStatus3, Trigger4, Recipients4, TriggerStatus4, Trigger5, Recipients5, TriggerStatus5, SysReplication)"
            strValues = "(" & intCallActionID.ToString & ", " & intSiteID.ToString & ", "
            ' The default Date value means no trigger and becomes NULL.
            If datTrigger1 = Nothing Then
                strValues += "NULL, "
            Else
                strValues += "'" & SqlDateText(datTrigger1) & "', "
            End If
            ' Recipients text has its quotes doubled inside an N literal; the status goes in as a
            ' plain number.
            strValues += "N'" & Replace(strRecipients1, "'", "''") & "', " & intTriggerStatus1.ToString & ", "
            If datTrigger2 = Nothing Then
                strValues += "NULL, "
            Else
                strValues += "'" & SqlDateText(datTrigger2) & "', "
            End If
            strValues += "N'" & Replace(strRecipients2, "'", "''") & "', " & intTriggerStatus2.ToString & ", "
            If datTrigger3 = Nothing Then
                strValues += "NULL, "
            Else
                strValues += "'" & SqlDateText(datTrigger3) & "', "
            End If
            strValues += "N'" & Replace(strRecipients3, "'", "''") & "', " & intTriggerStatus3.ToString & ", "
            If datTrigger4 = Nothing Then
                strValues += "NULL, "
            Else
                strValues += "'" & SqlDateText(datTrigger4) & "', "
            End If
            strValues += "N'" & Replace(strRecipients4, "'", "''") & "', " & intTriggerStatus4.ToString & ", "
            If datTrigger5 = Nothing Then
                strValues += "NULL, "
            Else
                strValues += "'" & SqlDateText(datTrigger5) & "', "
            End If
            strValues += "N'" & Replace(strRecipients5, "'", "''") & "', " & intTriggerStatus5.ToString & ", "
            strValues += intCurrentReplication.ToString & ")"
            strSQL2 = "INSERT INTO tbl_ActionEscalations " & strFields & " VALUES " & strValues
        Else
            ' The update starts with SysReplication so each later piece can end in a comma and
            ' space. The last piece closes with the WHERE clause.
            strSQL2 = "UPDATE tbl_ActionEscalations Set SysReplication = " & intCurrentReplication.ToString & ", "
            If datTrigger1 = Nothing Then
                strSQL2 += "Trigger1 = NULL, "
            Else
                strSQL2 += "Trigger1 = '" & SqlDateText(datTrigger1) & "', "
            End If
            strSQL2 += "Recipients1 = N'" & Replace(strRecipients1, "'", "''") & "', TriggerStatus1 = " & intTriggerStatus1.ToString & ", "
            If datTrigger2 = Nothing Then
                strSQL2 += "Trigger2 = NULL, "
            Else
                strSQL2 += "Trigger2 = '" & SqlDateText(datTrigger2) & "', "
            End If
            strSQL2 += "Recipients2 = N'" & Replace(strRecipients2, "'", "''") & "', TriggerStatus2 = " & intTriggerStatus2.ToString & ", "
            If datTrigger3 = Nothing Then
                strSQL2 += "Trigger3 = NULL, "
            Else
                strSQL2 += "Trigger3 = '" & SqlDateText(datTrigger3) & "', "
            End If
            strSQL2 += "Recipients3 = N'" & Replace(strRecipients3, "'", "''") & "', TriggerStatus3 = " & intTriggerStatus3.ToString & ", "
            If datTrigger4 = Nothing Then
                strSQL2 += "Trigger4 = NULL, "
            Else
                strSQL2 += "Trigger4 = '" & SqlDateText(datTrigger4) & "', "
            End If
            strSQL2 += "Recipients4 = N'" & Replace(strRecipients4, "'", "''") & "', TriggerStatus4 = " & intTriggerStatus4.ToString & ", "
            If datTrigger5 = Nothing Then
                strSQL2 += "Trigger5 = NULL, "
            Else
                strSQL2 += "Trigger5 = '" & SqlDateText(datTrigger5) & "', "
            End If
            strSQL2 += "Recipients5 = N'" & Replace(strRecipients5, "'", "''") & "', TriggerStatus5 = " & intTriggerStatus5.ToString & " WHERE CallActionID = " & intCallActionID.ToString
        End If

        intResults = 0
        intResults = dbApp.ExecuteNonQuery(CommandType.Text, strSQL2)

        ' True only when a row was inserted or updated.
        If intResults <> 0 Then
            bSuccess = True
        End If

        dbApp = Nothing

        Return bSuccess
    End Function
    ''' <summary>
    ''' Returns the ActionType name for an ID. The result is the string Unassigned when no
    ''' tbl_ActionTypes row has that ID, and an empty string when the row's name is NULL.
    ''' GenerateAuditLogs calls it for both the old and the new ID, so with ID 0 and no row 0 the
    ''' entry reads "from Unassigned".
    ''' </summary>
    Public Function GetActionType(ByVal intKeyID As Integer) As String
        Dim strConnection As String = strConnectionString
        Dim dbApp As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnection)
        Dim strSql As String
        Dim drTemp As SqlClient.SqlDataReader
        ' Stays as the default when Read finds no row.
        Dim strValue As String = "Unassigned"

        strSql = "SELECT ActionType FROM tbl_ActionTypes WHERE ActionTypeID = " & intKeyID.ToString
        drTemp = dbApp.ExecuteReader(CommandType.Text, strSql)

        ' Only the first row is used; a NULL name gives an empty string, which distinguishes it
        ' from a missing row.
        If drTemp.Read Then
            If IsDBNull(drTemp("ActionType")) = False Then
                strValue = drTemp("ActionType")
            Else
                strValue = ""
            End If
        End If

        drTemp.Close()
        drTemp = Nothing
        dbApp = Nothing

        Return strValue
    End Function
    ''' <summary>
    ''' Same lookup against tbl_ActionStatus: Unassigned for a missing ID, empty for a NULL name.
    ''' </summary>
    Public Function GetStatus(ByVal intKeyID As Integer) As String
        Dim strConnection As String = strConnectionString
        Dim dbApp As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnection)
        Dim strSql As String
        Dim drTemp As SqlClient.SqlDataReader
        Dim strValue As String = "Unassigned"

        strSql = "SELECT ActionStatus FROM tbl_ActionStatus WHERE ActionStatusID = " & intKeyID.ToString
        drTemp = dbApp.ExecuteReader(CommandType.Text, strSql)

        If drTemp.Read Then
            If IsDBNull(drTemp("ActionStatus")) = False Then
                strValue = drTemp("ActionStatus")
            Else
                strValue = ""
            End If
        End If

        drTemp.Close()
        drTemp = Nothing
        dbApp = Nothing

        Return strValue
    End Function
    ''' <summary>
    ''' Same lookup against tbl_ActionRisk, with the same Unassigned and empty-string results.
    ''' </summary>
    Public Function GetRisk(ByVal intKeyID As Integer) As String
        Dim strConnection As String = strConnectionString
        Dim dbApp As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnection)
        Dim strSql As String
        Dim drTemp As SqlClient.SqlDataReader
        Dim strValue As String = "Unassigned"

        strSql = "SELECT Risk FROM tbl_ActionRisk WHERE RiskID = " & intKeyID.ToString
        drTemp = dbApp.ExecuteReader(CommandType.Text, strSql)

        If drTemp.Read Then
            If IsDBNull(drTemp("Risk")) = False Then
                strValue = drTemp("Risk")
            Else
                strValue = ""
            End If
        End If

        drTemp.Close()
        drTemp = Nothing
        dbApp = Nothing

        Return strValue
    End Function
    ''' <summary>
    ''' Same lookup against tbl_ActionCustom1; the audit entry captions it with SysLabel24.
    ''' </summary>
    Public Function GetCustom1(ByVal intKeyID As Integer) As String
        Dim strConnection As String = strConnectionString
        Dim dbApp As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnection)
        Dim strSql As String
        Dim drTemp As SqlClient.SqlDataReader
        Dim strValue As String = "Unassigned"

        strSql = "SELECT ActionCustom1 FROM tbl_ActionCustom1 WHERE ActionCustom1ID = " & intKeyID.ToString
        drTemp = dbApp.ExecuteReader(CommandType.Text, strSql)

        If drTemp.Read Then
            If IsDBNull(drTemp("ActionCustom1")) = False Then
                strValue = drTemp("ActionCustom1")
            Else
                strValue = ""
            End If
        End If

        drTemp.Close()
        drTemp = Nothing
        dbApp = Nothing

        Return strValue
    End Function
    ''' <summary>
    ''' Same lookup against tbl_ActionCustom2; the audit entry captions it with SysLabel25.
    ''' </summary>
    Public Function GetCustom2(ByVal intKeyID As Integer) As String
        Dim strConnection As String = strConnectionString
        Dim dbApp As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnection)
        Dim strSql As String
        Dim drTemp As SqlClient.SqlDataReader
        Dim strValue As String = "Unassigned"

        strSql = "SELECT ActionCustom2 FROM tbl_ActionCustom2 WHERE ActionCustom2ID = " & intKeyID.ToString
        drTemp = dbApp.ExecuteReader(CommandType.Text, strSql)

        If drTemp.Read Then
            If IsDBNull(drTemp("ActionCustom2")) = False Then
                strValue = drTemp("ActionCustom2")
            Else
                strValue = ""
            End If
        End If

        drTemp.Close()
        drTemp = Nothing
        dbApp = Nothing

        Return strValue
    End Function
    ''' <summary>
    ''' Same lookup against tbl_ActionCustom3; the audit entry captions it with SysLabel26.
    ''' </summary>
    Public Function GetCustom3(ByVal intKeyID As Integer) As String
        Dim strConnection As String = strConnectionString
        Dim dbApp As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnection)
        Dim strSql As String
        Dim drTemp As SqlClient.SqlDataReader
        Dim strValue As String = "Unassigned"

        strSql = "SELECT ActionCustom3 FROM tbl_ActionCustom3 WHERE ActionCustom3ID = " & intKeyID.ToString
        drTemp = dbApp.ExecuteReader(CommandType.Text, strSql)

        If drTemp.Read Then
            If IsDBNull(drTemp("ActionCustom3")) = False Then
                strValue = drTemp("ActionCustom3")
            Else
                strValue = ""
            End If
        End If

        drTemp.Close()
        drTemp = Nothing
        dbApp = Nothing

        Return strValue
    End Function
    ''' <summary>
    ''' Resets every data field to 0, an empty string, False or the default Date, keeping only the
    ''' connection string so the same instance can load or save another task. It is needed before
    ''' reuse because the Get methods keep old values when no row is found. Always returns True.
    ''' </summary>
    Public Function Clear() As Boolean
        ' CallActionID is zeroed too, so a following load or save needs it set again.
        intCallActionID = 0
        intCallID = 0
        intSiteID = 0
        intSysReplication = 0
        intHDUserID = 0
        intActionTypeID = 0
        intActionStatusID = 0
        intPercentComplete = 0
        intActionCustom1ID = 0
        intActionCustom2ID = 0
        intActionCustom3ID = 0
        intRiskID = 0
        intTriggerStatus1 = 0
        intTriggerStatus2 = 0
        intTriggerStatus3 = 0
        intTriggerStatus4 = 0
        intTriggerStatus5 = 0
        strHDUserFirstName = ""
        strHDUserLastName = ""
        strHDUserFullName = ""
        strActionTitle = ""
        strActionDescription = ""
        strNotes = ""
        strResolution = ""
        strActionType = ""
        strActionStatus = ""
        strActionCustom1 = ""
        strActionCustom2 = ""
        strActionCustom3 = ""
        strRisk = ""
        strRecipients1 = ""
        strRecipients2 = ""
        strRecipients3 = ""
        strRecipients4 = ""
        strRecipients5 = ""
        ' Dates go back to the default Date value, which the saves write as NULL.
        datDateEntered = Nothing
        datLastUpdated = Nothing
        datDateStarted = Nothing
        datDueDate = Nothing
        datDateCompleted = Nothing
        datTrigger1 = Nothing
        datTrigger2 = Nothing
        datTrigger3 = Nothing
        datTrigger4 = Nothing
        datTrigger5 = Nothing
        intAssignedToCompanyID = 0
        intAssignedToContactID = 0
        strAssignedToCompanyIDGUID = ""
        strAssignedToContactIDGUID = ""
        strAssignedToCompanyName = ""
        strAssignedToFirstName = ""
        strAssignedToLastName = ""
        strAssignedToEmail = ""
        strAssignedToUsername = ""
        strAssignedToPhone = ""
        strAssignedToDivision = ""
        strAssignedToDepartment = ""
        strAssignedToLocation = ""
        strAssignedToComputer = ""
        blnActionCheck1 = False

        Clear = True
    End Function
    ''' <summary>
    ''' Compares two snapshots of one task and writes one audit entry for each field that differs.
    ''' Each field has its own action code. The entries carry the SiteID and HDUserID of the
    ''' instance this method is called on, not those of either snapshot. Name lookups run through
    ''' oCallActionDetailsNew, so that object needs its ConnectionString set. The values returned by
    ''' Update_AuditLog are not examined, and the function always returns True. The title and
    ''' recipients are plain text and are HTML-encoded; details, notes and resolution hold HTML
    ''' already and go in as they are.
    ''' </summary>
    Public Function GenerateAuditLogs(ByVal oCallActionDetailsOld As CallActionDetails, ByVal oCallActionDetailsNew As CallActionDetails, ByVal oActionDetails As ActionDetails, ByVal oGlobalSettings As GlobalSettings) As Boolean
        Dim intReturn As Integer
        Dim strAuditLogDetails As String

        ' Each block compares one field of the two snapshots and, when they differ, logs old and
        ' new values under its own code. The codes are 50 title, 51 details, 52 notes, 53
        ' resolution, 54 type, 55 status, 56 percent, 57 risk, 60 and 61 the first two custom
        ' fields, 77 the third, 62 the check box, 58 due date, 59 completion date, 63 assignment,
        ' 64 to 68 triggers, and 69 to 73 recipients.
        If oCallActionDetailsNew.ActionTitle <> oCallActionDetailsOld.ActionTitle Then
            strAuditLogDetails = "Task Title changed from<br><br>" & HtmlText(oCallActionDetailsOld.ActionTitle) & "<br><br>to<br><br>" & HtmlText(oCallActionDetailsNew.ActionTitle)
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 50, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' String <> in VB treats Nothing and an empty string as equal. A field never set on one
        ' snapshot and empty on the other therefore logs nothing.
        If oCallActionDetailsNew.ActionDescription <> oCallActionDetailsOld.ActionDescription Then
            strAuditLogDetails = "Task Details changed from<br><br>" & oCallActionDetailsOld.ActionDescription & "<br><br>to<br><br>" & oCallActionDetailsNew.ActionDescription
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 51, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.Notes <> oCallActionDetailsOld.Notes Then
            strAuditLogDetails = "Task Notes changed from<br><br>" & oCallActionDetailsOld.Notes & "<br><br>to<br><br>" & oCallActionDetailsNew.Notes
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 52, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.Resolution <> oCallActionDetailsOld.Resolution Then
            strAuditLogDetails = "Task Resolution changed from<br><br>" & oCallActionDetailsOld.Resolution & "<br><br>to<br><br>" & oCallActionDetailsNew.Resolution
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 53, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' IDs are compared, and only when they differ are both turned into names through the new
        ' snapshot's lookup, costing two queries per changed field.
        If oCallActionDetailsNew.ActionTypeID <> oCallActionDetailsOld.ActionTypeID Then
            strAuditLogDetails = "Task Type changed from<br><br>" & oCallActionDetailsNew.GetActionType(oCallActionDetailsOld.ActionTypeID) & "<br><br>to<br><br>" & oCallActionDetailsNew.GetActionType(oCallActionDetailsNew.ActionTypeID)
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 54, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.ActionStatusID <> oCallActionDetailsOld.ActionStatusID Then
            strAuditLogDetails = "Task Status changed from<br><br>" & oCallActionDetailsNew.GetStatus(oCallActionDetailsOld.ActionStatusID) & "<br><br>to<br><br>" & oCallActionDetailsNew.GetStatus(oCallActionDetailsNew.ActionStatusID)
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 55, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
            ' When the new status ID is 1, the new snapshot's DateCompleted field is set to now.
            ' This runs before the DateCompleted comparison below, so that comparison sees a
            ' change and logs code 59 as well. A later SetCallActionDetails on that snapshot saves
            ' the completion time. The private field is reachable because both objects are this
            ' class.
            If oCallActionDetailsNew.ActionStatusID = 1 Then
                oCallActionDetailsNew.datDateCompleted = Now
            End If
        End If
        If oCallActionDetailsNew.PercentComplete <> oCallActionDetailsOld.PercentComplete Then
            ' Percentages are logged as plain integers, for example from 40 to 75.
            strAuditLogDetails = "Task Percent Complete changed from<br><br>" & oCallActionDetailsOld.PercentComplete.ToString & "<br><br>to<br><br>" & oCallActionDetailsNew.PercentComplete.ToString
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 56, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.RiskID <> oCallActionDetailsOld.RiskID Then
            strAuditLogDetails = "Task Risk changed from<br><br>" & oCallActionDetailsNew.GetRisk(oCallActionDetailsOld.RiskID) & "<br><br>to<br><br>" & oCallActionDetailsNew.GetRisk(oCallActionDetailsNew.RiskID)
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 57, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.ActionCustom1ID <> oCallActionDetailsOld.ActionCustom1ID Then
            ' The custom field captions come from SysLabels entries 24 to 27, so the entry text
            ' follows the configured names.
            strAuditLogDetails = "Task " & oGlobalSettings.SysLabels("SysLabel24") & " changed from<br><br>" & oCallActionDetailsNew.GetCustom1(oCallActionDetailsOld.ActionCustom1ID) & "<br><br>to<br><br>" & oCallActionDetailsNew.GetCustom1(oCallActionDetailsNew.ActionCustom1ID)
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 60, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.ActionCustom2ID <> oCallActionDetailsOld.ActionCustom2ID Then
            strAuditLogDetails = "Task " & oGlobalSettings.SysLabels("SysLabel25") & " changed from<br><br>" & oCallActionDetailsNew.GetCustom2(oCallActionDetailsOld.ActionCustom2ID) & "<br><br>to<br><br>" & oCallActionDetailsNew.GetCustom2(oCallActionDetailsNew.ActionCustom2ID)
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 61, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.ActionCustom3ID <> oCallActionDetailsOld.ActionCustom3ID Then
            strAuditLogDetails = "Task " & oGlobalSettings.SysLabels("SysLabel26") & " changed from<br><br>" & oCallActionDetailsNew.GetCustom3(oCallActionDetailsOld.ActionCustom3ID) & "<br><br>to<br><br>" & oCallActionDetailsNew.GetCustom3(oCallActionDetailsNew.ActionCustom3ID)
            ' The third custom field uses code 77, not the number after 61.
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 77, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.ActionCheck1 <> oCallActionDetailsOld.ActionCheck1 Then
            ' Boolean ToString writes True or False into the entry.
            strAuditLogDetails = "Task " & oGlobalSettings.SysLabels("SysLabel27") & " changed from<br><br>" & oCallActionDetailsOld.ActionCheck1.ToString & "<br><br>to<br><br>" & oCallActionDetailsNew.ActionCheck1.ToString
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 62, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' Date <> compares exact values including the time. An unset date is the default Date, and
        ' its ToString text, in the current culture, appears in the entry as it is.
        If oCallActionDetailsNew.DueDate <> oCallActionDetailsOld.DueDate Then
            strAuditLogDetails = "Task Due Date updated from " & oCallActionDetailsOld.DueDate.ToString & " to " & oCallActionDetailsNew.DueDate.ToString
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 58, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.DateCompleted <> oCallActionDetailsOld.DateCompleted Then
            strAuditLogDetails = "Task Date Completed updated from " & oCallActionDetailsOld.DateCompleted.ToString & " to " & oCallActionDetailsNew.DateCompleted.ToString
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 59, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' Ten text fields are compared, and any difference produces one combined entry. Changing
        ' only the assigned-to IDs or GUIDs logs nothing.
        If oCallActionDetailsNew.AssignedToCompanyName <> oCallActionDetailsOld.AssignedToCompanyName Or oCallActionDetailsNew.AssignedToUsername <> oCallActionDetailsOld.AssignedToUsername Or oCallActionDetailsNew.AssignedToFirstName <> oCallActionDetailsOld.AssignedToFirstName Or oCallActionDetailsNew.AssignedToLastName <> oCallActionDetailsOld.AssignedToLastName Or oCallActionDetailsNew.AssignedToEmail <> oCallActionDetailsOld.AssignedToEmail Or oCallActionDetailsNew.AssignedToPhone <> oCallActionDetailsOld.AssignedToPhone Or oCallActionDetailsNew.AssignedToDivision <> oCallActionDetailsOld.AssignedToDivision Or oCallActionDetailsNew.AssignedToDepartment <> oCallActionDetailsOld.AssignedToDepartment Or oCallActionDetailsNew.AssignedToLocation <> oCallActionDetailsOld.AssignedToLocation Or oCallActionDetailsNew.AssignedToComputer <> oCallActionDetailsOld.AssignedToComputer Then
            ' The entry lists every assigned-to text field for both sides, separated by CR LF
            ' instead of <br>, and none of the values are HTML-encoded. Captions for division,
            ' department, location, computer and username come from SysLabels 15 to 19.
            strAuditLogDetails = "The Assigned To has been updated from " & vbCrLf & vbCrLf & "Company: " & oCallActionDetailsOld.AssignedToCompanyName & vbCrLf & "First Name: " & oCallActionDetailsOld.AssignedToFirstName & vbCrLf & "LastName: " & oCallActionDetailsOld.AssignedToLastName & vbCrLf & "Email: " & oCallActionDetailsOld.AssignedToEmail & vbCrLf & "Phone: " & oCallActionDetailsOld.AssignedToPhone & vbCrLf & oGlobalSettings.SysLabels("SysLabel15") & ": " & oCallActionDetailsOld.AssignedToDivision & vbCrLf & oGlobalSettings.SysLabels("SysLabel16") & ": " & oCallActionDetailsOld.AssignedToDepartment & vbCrLf & oGlobalSettings.SysLabels("SysLabel17") & ": " & oCallActionDetailsOld.AssignedToLocation & vbCrLf & oGlobalSettings.SysLabels("SysLabel18") & ": " & oCallActionDetailsOld.AssignedToComputer & vbCrLf & oGlobalSettings.SysLabels("SysLabel19") & ": " & oCallActionDetailsOld.AssignedToUsername & vbCrLf & vbCrLf & "To " & vbCrLf & vbCrLf & "Company: " & oCallActionDetailsNew.AssignedToCompanyName & vbCrLf & "First Name: " & oCallActionDetailsNew.AssignedToFirstName & vbCrLf & "LastName: " & oCallActionDetailsNew.AssignedToLastName & vbCrLf & "Email: " & oCallActionDetailsNew.AssignedToEmail & vbCrLf & "Phone: " & oCallActionDetailsNew.AssignedToPhone & vbCrLf & oGlobalSettings.SysLabels("SysLabel15") & ": " & oCallActionDetailsNew.AssignedToDivision & vbCrLf & oGlobalSettings.SysLabels("SysLabel16") & ": " & oCallActionDetailsNew.AssignedToDepartment & vbCrLf & oGlobalSettings.SysLabels("SysLabel17") & ": " & oCallActionDetailsNew.AssignedToLocation & vbCrLf & oGlobalSettings.SysLabels("SysLabel18") & ": " & oCallActionDetailsNew.AssignedToComputer & vbCrLf & oGlobalSettings.SysLabels("SysLabel19") & ": " & oCallActionDetailsNew.AssignedToUsername & vbCrLf
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 63, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' Each trigger is compared as a full date and time; slot 1 uses code 64, up to 68 for slot
        ' 5.
        If oCallActionDetailsNew.Trigger1 <> oCallActionDetailsOld.Trigger1 Then
            strAuditLogDetails = "Task Trigger 1 updated from " & oCallActionDetailsOld.Trigger1.ToString & " to " & oCallActionDetailsNew.Trigger1.ToString
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 64, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.Trigger2 <> oCallActionDetailsOld.Trigger2 Then
            strAuditLogDetails = "Task Trigger 2 updated from " & oCallActionDetailsOld.Trigger2.ToString & " to " & oCallActionDetailsNew.Trigger2.ToString
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 65, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.Trigger3 <> oCallActionDetailsOld.Trigger3 Then
            strAuditLogDetails = "Task Trigger 3 updated from " & oCallActionDetailsOld.Trigger3.ToString & " to " & oCallActionDetailsNew.Trigger3.ToString
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 66, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.Trigger4 <> oCallActionDetailsOld.Trigger4 Then
            strAuditLogDetails = "Task Trigger 4 updated from " & oCallActionDetailsOld.Trigger4.ToString & " to " & oCallActionDetailsNew.Trigger4.ToString
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 67, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.Trigger5 <> oCallActionDetailsOld.Trigger5 Then
            strAuditLogDetails = "Task Trigger 5 updated from " & oCallActionDetailsOld.Trigger5.ToString & " to " & oCallActionDetailsNew.Trigger5.ToString
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 68, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' Recipients codes run from 69 for slot 1 to 73 for slot 5, and both sides are
        ' HTML-encoded.
        If oCallActionDetailsNew.Recipients1 <> oCallActionDetailsOld.Recipients1 Then
            strAuditLogDetails = "Task Recipients 1 changed from<br><br>" & HtmlText(oCallActionDetailsOld.Recipients1) & "<br><br>to<br><br>" & HtmlText(oCallActionDetailsNew.Recipients1)
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 69, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.Recipients2 <> oCallActionDetailsOld.Recipients2 Then
            strAuditLogDetails = "Task Recipients 2 changed from<br><br>" & HtmlText(oCallActionDetailsOld.Recipients2) & "<br><br>to<br><br>" & HtmlText(oCallActionDetailsNew.Recipients2)
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 70, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.Recipients3 <> oCallActionDetailsOld.Recipients3 Then
            strAuditLogDetails = "Task Recipients 3 changed from<br><br>" & HtmlText(oCallActionDetailsOld.Recipients3) & "<br><br>to<br><br>" & HtmlText(oCallActionDetailsNew.Recipients3)
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 71, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.Recipients4 <> oCallActionDetailsOld.Recipients4 Then
            strAuditLogDetails = "Task Recipients 4 changed from<br><br>" & HtmlText(oCallActionDetailsOld.Recipients4) & "<br><br>to<br><br>" & HtmlText(oCallActionDetailsNew.Recipients4)
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 72, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oCallActionDetailsNew.Recipients5 <> oCallActionDetailsOld.Recipients5 Then
            strAuditLogDetails = "Task Recipients 5 changed from<br><br>" & HtmlText(oCallActionDetailsOld.Recipients5) & "<br><br>to<br><br>" & HtmlText(oCallActionDetailsNew.Recipients5)
            intReturn = oActionDetails.Update_AuditLog(oCallActionDetailsNew.CallID, oCallActionDetailsNew.CallActionID, intSiteID, 73, intHDUserID, strAuditLogDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        GenerateAuditLogs = True
    End Function
    ''' <summary>
    ''' Looks for an audit row with code 83 for this call and task and writes one when none with a
    ''' non-zero count exists. The parameters intCallID and intCallActionID hide the fields of the
    ''' same names, so the query and the log call use the arguments, while intSiteID is still this
    ''' instance's field.
    ''' </summary>
    Public Function IsActionAttachmentsLog(ByVal intCallID As Integer, ByVal intCallActionID As Integer, ByVal oActionDetails As ActionDetails) As Integer
        Dim dbApp As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase

        Dim strSQL As String = ""
        Dim intAuditResults As Integer = 0
        Dim drActionsList As SqlClient.SqlDataReader

        dbApp = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnectionString)
        ' Matches on call, task, site and code 83; only the first row's ActionCount is used.
        strSQL = "SELECT ActionCount FROM tbl_CallAudit WHERE CallID = " & intCallID.ToString & " AND LinkID = " & intCallActionID.ToString & " AND ActionID = 83 AND SiteID = " & intSiteID.ToString
        drActionsList = dbApp.ExecuteReader(CommandType.Text, strSQL)

        If drActionsList.Read Then
            ' A NULL count leaves 0 and is treated like a missing row.
            If IsDBNull(drActionsList("ActionCount")) = False Then
                intAuditResults = drActionsList("ActionCount")
            End If
        End If
        drActionsList.Close()
        drActionsList = Nothing

        ' A missing row, a NULL count and a stored 0 all give 0 here, and each leads to a new
        ' entry.
        If intAuditResults = 0 Then
            ' Unlike GenerateAuditLogs, this passes 1 as the user and 0, 0, 0, 0 as the last four
            ' arguments, with the fixed text Action Attachments.
            intAuditResults = oActionDetails.Update_AuditLog(intCallID, intCallActionID, intSiteID, 83, 1, "Action Attachments", "", "", "", "", "", "", "", 0, 0, 0, 0)
        End If

        dbApp = Nothing
        ' The same integer carries either the stored count or Update_AuditLog's result, so the
        ' caller cannot tell the two cases apart from the value alone.
        Return intAuditResults
    End Function
    ''' <summary>
    ''' Formats a date as an unseparated yyyyMMdd literal that SQL Server reads the same under any
    ''' culture or date order.
    ''' </summary>
    Private Function SqlDateText(ByVal datValue As Date) As String
        ' After yyyyMMdd comes a space and the 24-hour time to the second, so 2:07:09 PM is
        ' written as 14:07:09 and fractions of a second are dropped. InvariantCulture keeps the
        ' colon separator fixed whatever the thread culture.
        Return datValue.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Encodes text so it shows as plain text inside an HTML audit entry.
    ''' </summary>
    Private Function HtmlText(ByVal strText As String) As String
        ' The & is replaced first, because doing it later would turn the & of &lt; into &amp;lt;.
        ' For example, a & b's <x> becomes a &amp; b&#39;s &lt;x&gt;.
        Return Replace(Replace(Replace(Replace(Replace(strText, "&", "&amp;"), "<", "&lt;"), ">", "&gt;"), """", "&quot;"), "'", "&#39;")
    End Function

#End Region
End Class
