' Loads and saves a single row of tbl_ActionTemplates, chosen by TemplateID, through a class that
' keeps one private field per column and exposes each through a property. GetActionTemplateDetails
' runs a SELECT on ConnectionString and copies the row into the fields, turning each NULL into 0,
' an empty string, False or the Date default. SetActionTemplateDetails reads the same fields back.
' It inserts a new row when TemplateID is 0 and updates the existing row otherwise, and both paths
' use AddTextParameters for the free-text columns. ConnectionString must be set before either
' call, and TemplateID must be set before loading or updating. A missing due date passes through
' as the Date default: NULL loads as that value and is saved as NULL again.
Imports System.Data
Imports System.Data.Common
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class ActionTemplateDetails
    ''' <summary>
    ''' Read at the start of both the load and the save method to build a new SqlDatabase, so it
    ''' must be set before either is called.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' Zero means the template has not been stored yet: SetActionTemplateDetails inserts in that
    ''' case and then replaces the value with the new identity.
    ''' </summary>
    Private intTemplateID As Integer
    Private strTemplateName As String
    Private intActionTypeID As Integer
    Private intActionStatusID As Integer
    Private intPercentComplete As Integer
    Private intActionCustom1ID As Integer
    Private intActionCustom2ID As Integer
    Private intActionCustom3ID As Integer
    Private intRiskID As Integer
    ''' <summary>
    ''' Filled from the row by GetActionTemplateDetails but never written back: an insert stores the
    ''' current time instead.
    ''' </summary>
    Private datDateEntered As Date
    ''' <summary>
    ''' Set from the row on load; every save writes the current time to the column regardless of
    ''' this value.
    ''' </summary>
    Private datLastUpdated As Date
    ''' <summary>
    ''' The Date default (#12:00:00 AM#, midnight on the first day of year 1) stands for "no due
    ''' date" in both directions: NULL loads as it, and it saves as NULL.
    ''' </summary>
    Private datDueDate As Date
    ''' <summary>
    ''' Written only by the INSERT; the UPDATE leaves the stored HDUserID as it was.
    ''' </summary>
    Private intHDUserID As Integer
    Private strActionTitle As String
    Private strActionDescription As String
    Private strNotes As String
    Private strResolution As String
    Private intDistributionGroupID As Integer
    Private intAssignedToCompanyID As Integer
    Private intAssignedToContactID As Integer
    ''' <summary>
    ''' The two GUID fields are held as plain strings and sent as AnsiString parameters, unlike the
    ''' other text fields, which go as String.
    ''' </summary>
    Private strAssignedToCompanyIDGUID As String
    Private strAssignedToContactIDGUID As String
    Private strAssignedToCompanyName As String
    Private strAssignedToJobTitle As String
    Private strAssignedToFirstName As String
    Private strAssignedToLastName As String
    Private strAssignedToEmail As String
    Private strAssignedToUsername As String
    Private strAssignedToPhone As String
    Private strAssignedToDivision As String
    Private strAssignedToDepartment As String
    Private strAssignedToLocation As String
    Private strAssignedToComputer As String
    Private blnActionCheck1 As Boolean
    Private blnSendNotification As Boolean
    Private blnIncludeAttachments As Boolean

    ''' <summary>
    ''' Must be assigned before GetActionTemplateDetails or SetActionTemplateDetails, since each
    ''' builds its database object from this value.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return Me.strConnectionString
        End Get
        Set(value As String)
            Me.strConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Selects the row to load or update; leaving it at 0 makes the next save an insert, after
    ''' which it holds the new row's ID.
    ''' </summary>
    Public Property TemplateID() As Integer
        Get
            Return Me.intTemplateID
        End Get
        Set(value As Integer)
            Me.intTemplateID = value
        End Set
    End Property

    Public Property TemplateName() As String
        Get
            Return Me.strTemplateName
        End Get
        Set(value As String)
            Me.strTemplateName = value
        End Set
    End Property

    ''' <summary>
    ''' Sent to the database only when a new row is inserted; an update does not change it.
    ''' </summary>
    Public Property HDUserID() As Integer
        Get
            Return Me.intHDUserID
        End Get
        Set(value As Integer)
            Me.intHDUserID = value
        End Set
    End Property

    Public Property ActionTypeID() As Integer
        Get
            Return Me.intActionTypeID
        End Get
        Set(value As Integer)
            Me.intActionTypeID = value
        End Set
    End Property

    Public Property ActionCustom1ID() As Integer
        Get
            Return Me.intActionCustom1ID
        End Get
        Set(value As Integer)
            Me.intActionCustom1ID = value
        End Set
    End Property

    Public Property ActionCustom2ID() As Integer
        Get
            Return Me.intActionCustom2ID
        End Get
        Set(value As Integer)
            Me.intActionCustom2ID = value
        End Set
    End Property

    Public Property ActionCustom3ID() As Integer
        Get
            Return Me.intActionCustom3ID
        End Get
        Set(value As Integer)
            Me.intActionCustom3ID = value
        End Set
    End Property

    Public Property ActionStatusID() As Integer
        Get
            Return Me.intActionStatusID
        End Get
        Set(value As Integer)
            Me.intActionStatusID = value
        End Set
    End Property

    ''' <summary>
    ''' Stored and written as an integer literal exactly as given; nothing in this class checks its
    ''' range.
    ''' </summary>
    Public Property PercentComplete() As Integer
        Get
            Return Me.intPercentComplete
        End Get
        Set(value As Integer)
            Me.intPercentComplete = value
        End Set
    End Property

    Public Property RiskID() As Integer
        Get
            Return Me.intRiskID
        End Get
        Set(value As Integer)
            Me.intRiskID = value
        End Set
    End Property

    Public Property ActionCheck1() As Boolean
        Get
            Return Me.blnActionCheck1
        End Get
        Set(value As Boolean)
            Me.blnActionCheck1 = value
        End Set
    End Property

    Public Property SendNotification() As Boolean
        Get
            Return Me.blnSendNotification
        End Get
        Set(value As Boolean)
            Me.blnSendNotification = value
        End Set
    End Property

    Public Property IncludeAttachments() As Boolean
        Get
            Return Me.blnIncludeAttachments
        End Get
        Set(value As Boolean)
            Me.blnIncludeAttachments = value
        End Set
    End Property

    Public Property ActionTitle() As String
        Get
            Return Me.strActionTitle
        End Get
        Set(value As String)
            Me.strActionTitle = value
        End Set
    End Property

    Public Property ActionDescription() As String
        Get
            Return Me.strActionDescription
        End Get
        Set(value As String)
            Me.strActionDescription = value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return Me.strNotes
        End Get
        Set(value As String)
            Me.strNotes = value
        End Set
    End Property

    Public Property Resolution() As String
        Get
            Return Me.strResolution
        End Get
        Set(value As String)
            Me.strResolution = value
        End Set
    End Property

    ''' <summary>
    ''' Values set here are not saved: an insert writes the current time to DateEntered and an
    ''' update leaves the column alone.
    ''' </summary>
    Public Property DateEntered() As Date
        Get
            Return Me.datDateEntered
        End Get
        Set(value As Date)
            Me.datDateEntered = value
        End Set
    End Property

    ''' <summary>
    ''' Changing this has no effect on the database, because every save writes the current time to
    ''' LastUpdated.
    ''' </summary>
    Public Property LastUpdated() As Date
        Get
            Return Me.datLastUpdated
        End Get
        Set(value As Date)
            Me.datLastUpdated = value
        End Set
    End Property

    ''' <summary>
    ''' Leave at the Date default to store NULL; any other value is written with its full date and
    ''' time to the second.
    ''' </summary>
    Public Property DueDate() As Date
        Get
            Return Me.datDueDate
        End Get
        Set(value As Date)
            Me.datDueDate = value
        End Set
    End Property

    Public Property DistributionGroupID() As Integer
        Get
            Return Me.intDistributionGroupID
        End Get
        Set(value As Integer)
            Me.intDistributionGroupID = value
        End Set
    End Property

    Public Property AssignedToCompanyID() As Integer
        Get
            Return Me.intAssignedToCompanyID
        End Get
        Set(value As Integer)
            Me.intAssignedToCompanyID = value
        End Set
    End Property

    Public Property AssignedToContactID() As Integer
        Get
            Return Me.intAssignedToContactID
        End Get
        Set(value As Integer)
            Me.intAssignedToContactID = value
        End Set
    End Property

    Public Property AssignedToCompanyIDGUID() As String
        Get
            Return Me.strAssignedToCompanyIDGUID
        End Get
        Set(value As String)
            Me.strAssignedToCompanyIDGUID = value
        End Set
    End Property

    Public Property AssignedToContactIDGUID() As String
        Get
            Return Me.strAssignedToContactIDGUID
        End Get
        Set(value As String)
            Me.strAssignedToContactIDGUID = value
        End Set
    End Property

    Public Property AssignedToCompanyName() As String
        Get
            Return Me.strAssignedToCompanyName
        End Get
        Set(value As String)
            Me.strAssignedToCompanyName = value
        End Set
    End Property

    Public Property AssignedToJobTitle() As String
        Get
            Return Me.strAssignedToJobTitle
        End Get
        Set(value As String)
            Me.strAssignedToJobTitle = value
        End Set
    End Property

    Public Property AssignedToFirstName() As String
        Get
            Return Me.strAssignedToFirstName
        End Get
        Set(value As String)
            Me.strAssignedToFirstName = value
        End Set
    End Property

    Public Property AssignedToLastName() As String
        Get
            Return Me.strAssignedToLastName
        End Get
        Set(value As String)
            Me.strAssignedToLastName = value
        End Set
    End Property

    Public Property AssignedToEmail() As String
        Get
            Return Me.strAssignedToEmail
        End Get
        Set(value As String)
            Me.strAssignedToEmail = value
        End Set
    End Property

    Public Property AssignedToUsername() As String
        Get
            Return Me.strAssignedToUsername
        End Get
        Set(value As String)
            Me.strAssignedToUsername = value
        End Set
    End Property

    Public Property AssignedToPhone() As String
        Get
            Return Me.strAssignedToPhone
        End Get
        Set(value As String)
            Me.strAssignedToPhone = value
        End Set
    End Property

    Public Property AssignedToDivision() As String
        Get
            Return Me.strAssignedToDivision
        End Get
        Set(value As String)
            Me.strAssignedToDivision = value
        End Set
    End Property

    Public Property AssignedToDepartment() As String
        Get
            Return Me.strAssignedToDepartment
        End Get
        Set(value As String)
            Me.strAssignedToDepartment = value
        End Set
    End Property

    Public Property AssignedToLocation() As String
        Get
            Return Me.strAssignedToLocation
        End Get
        Set(value As String)
            Me.strAssignedToLocation = value
        End Set
    End Property

    Public Property AssignedToComputer() As String
        Get
            Return Me.strAssignedToComputer
        End Get
        Set(value As String)
            Me.strAssignedToComputer = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when a row with the current TemplateID exists and its values have been copied
    ''' into the fields. Returns False when no row matches, and in that case the fields keep
    ''' whatever values they held before the call.
    ''' </summary>
    Public Function GetActionTemplateDetails() As Boolean
        ' A new SqlDatabase is built from the stored connection string on every call, so no
        ' connection state is kept on the object between calls.
        Dim objdb As New SqlDatabase(strConnectionString)
        Dim blnGet As Boolean = False

        Dim strSQL As String

        ' TemplateID is left out of the column list because it is already known; every other
        ' column the class keeps is listed and read by name below.
        strSQL = "SELECT TemplateName, HDUserID, DateEntered, LastUpdated, ActionTitle, ActionDescription, ActionTypeID, ActionCustom1ID, ActionCustom2ID, ActionCustom3ID, Notes, ActionStatusID, PercentComplete, DueDate, RiskID, ActionCheck1, SendNotification, IncludeAttachments, Resolution, DistributionGroupID, AssignedToCompanyName, AssignedToJobTitle, AssignedToCompanyID, AssignedToContactID, AssignedToCompanyIDGUID, AssignedToContactIDGUID, AssignedToFirstName, AssignedToLastName, AssignedToEmail, AssignedToUsername, AssignedToPhone, AssignedToDivision, AssignedToDepartment, AssignedToLocation, AssignedToComputer " & _
                 "FROM tbl_ActionTemplates " & _
                 "WHERE TemplateID = " & intTemplateID.ToString

        ' Runs before the Try, so an error while executing the query reaches the caller with no
        ' reader to close.
        Dim dtrResults As SqlDataReader = objdb.ExecuteReader(CommandType.Text, strSQL)
        Try

        ' Read returns False when no row matches. Only the first row is read.
        If dtrResults.Read Then
            blnGet = True

            ' Each column is checked for DBNull first, because assigning DBNull to a String,
            ' Integer, Date or Boolean field would throw. NULL text becomes "", and NULL numbers
            ' become 0.
            If Not (IsDBNull(dtrResults("TemplateName"))) Then
                ' Assigning the reader's Object value straight to a typed field depends on
                ' late-bound conversion (Option Strict Off). A value that cannot be converted
                ' throws InvalidCastException, and the Finally block still closes the reader.
                Me.strTemplateName = dtrResults("TemplateName")
            Else
                Me.strTemplateName = ""
            End If

            If Not (IsDBNull(dtrResults("ActionTypeID"))) Then
                Me.intActionTypeID = dtrResults("ActionTypeID")
            Else
                Me.intActionTypeID = 0
            End If

            If Not (IsDBNull(dtrResults("ActionCustom1ID"))) Then
                Me.intActionCustom1ID = dtrResults("ActionCustom1ID")
            Else
                Me.intActionCustom1ID = 0
            End If

            If Not (IsDBNull(dtrResults("ActionCustom2ID"))) Then
                Me.intActionCustom2ID = dtrResults("ActionCustom2ID")
            Else
                Me.intActionCustom2ID = 0
            End If

            If Not (IsDBNull(dtrResults("ActionCustom3ID"))) Then
                Me.intActionCustom3ID = dtrResults("ActionCustom3ID")
            Else
                Me.intActionCustom3ID = 0
            End If

            If Not (IsDBNull(dtrResults("ActionStatusID"))) Then
                Me.intActionStatusID = dtrResults("ActionStatusID")
            Else
                Me.intActionStatusID = 0
            End If

            If Not (IsDBNull(dtrResults("PercentComplete"))) Then
                Me.intPercentComplete = dtrResults("PercentComplete")
            Else
                Me.intPercentComplete = 0
            End If

            If Not (IsDBNull(dtrResults("RiskID"))) Then
                Me.intRiskID = dtrResults("RiskID")
            Else
                Me.intRiskID = 0
            End If

            If Not (IsDBNull(dtrResults("ActionTitle"))) Then
                Me.strActionTitle = dtrResults("ActionTitle")
            Else
                Me.strActionTitle = ""
            End If

            If Not (IsDBNull(dtrResults("ActionDescription"))) Then
                Me.strActionDescription = dtrResults("ActionDescription")
            Else
                Me.strActionDescription = ""
            End If

            If Not (IsDBNull(dtrResults("Notes"))) Then
                Me.strNotes = dtrResults("Notes")
            Else
                Me.strNotes = ""
            End If

            If Not (IsDBNull(dtrResults("Resolution"))) Then
                Me.strResolution = dtrResults("Resolution")
            Else
                Me.strResolution = ""
            End If

            If Not (IsDBNull(dtrResults("HDUserID"))) Then
                Me.intHDUserID = dtrResults("HDUserID")
            Else
                Me.intHDUserID = 0
            End If

            ' NULL dates become the Date default. For DueDate that value later turns back into
            ' NULL on save, while DateEntered and LastUpdated are not written back from these
            ' fields.
            If Not (IsDBNull(dtrResults("DateEntered"))) Then
                Me.datDateEntered = dtrResults("DateEntered")
            Else
                Me.datDateEntered = #12:00:00 AM#
            End If

            If Not (IsDBNull(dtrResults("LastUpdated"))) Then
                Me.datLastUpdated = dtrResults("LastUpdated")
            Else
                Me.datLastUpdated = #12:00:00 AM#
            End If

            If Not (IsDBNull(dtrResults("DueDate"))) Then
                Me.datDueDate = dtrResults("DueDate")
            Else
                Me.datDueDate = #12:00:00 AM#
            End If

            ' CBool accepts a bit column's Boolean as well as a numeric value. Any nonzero number
            ' gives True, so 1 and -1 both set the flag, and 0 or NULL clear it.
            If Not (IsDBNull(dtrResults("ActionCheck1"))) Then
                If CBool(dtrResults("ActionCheck1")) Then
                    Me.blnActionCheck1 = True
                Else
                    Me.blnActionCheck1 = False
                End If
            Else
                Me.blnActionCheck1 = False
            End If

            If Not (IsDBNull(dtrResults("SendNotification"))) Then
                If CBool(dtrResults("SendNotification")) Then
                    Me.blnSendNotification = True
                Else
                    Me.blnSendNotification = False
                End If
            Else
                Me.blnSendNotification = False
            End If

            If Not (IsDBNull(dtrResults("IncludeAttachments"))) Then
                If CBool(dtrResults("IncludeAttachments")) Then
                    Me.blnIncludeAttachments = True
                Else
                    Me.blnIncludeAttachments = False
                End If
            Else
                Me.blnIncludeAttachments = False
            End If

            ' IDs that are NULL load as 0 and are saved back as the literal 0, so a NULL ID column
            ' comes back as 0 after a load and save.
            If Not (IsDBNull(dtrResults("DistributionGroupID"))) Then
                Me.intDistributionGroupID = dtrResults("DistributionGroupID")
            Else
                Me.intDistributionGroupID = 0
            End If

            If Not (IsDBNull(dtrResults("AssignedToCompanyID"))) Then
                Me.intAssignedToCompanyID = dtrResults("AssignedToCompanyID")
            Else
                Me.intAssignedToCompanyID = 0
            End If

            If Not (IsDBNull(dtrResults("AssignedToContactID"))) Then
                Me.intAssignedToContactID = dtrResults("AssignedToContactID")
            Else
                Me.intAssignedToContactID = 0
            End If

            If Not (IsDBNull(dtrResults("AssignedToCompanyIDGUID"))) Then
                Me.strAssignedToCompanyIDGUID = dtrResults("AssignedToCompanyIDGUID")
            Else
                Me.strAssignedToCompanyIDGUID = ""
            End If

            If Not (IsDBNull(dtrResults("AssignedToContactIDGUID"))) Then
                Me.strAssignedToContactIDGUID = dtrResults("AssignedToContactIDGUID")
            Else
                Me.strAssignedToContactIDGUID = ""
            End If

            If Not (IsDBNull(dtrResults("AssignedToCompanyName"))) Then
                Me.strAssignedToCompanyName = dtrResults("AssignedToCompanyName")
            Else
                Me.strAssignedToCompanyName = ""
            End If

            If Not (IsDBNull(dtrResults("AssignedToJobTitle"))) Then
                Me.strAssignedToJobTitle = dtrResults("AssignedToJobTitle")
            Else
                Me.strAssignedToJobTitle = ""
            End If

            If Not (IsDBNull(dtrResults("AssignedToFirstName"))) Then
                Me.strAssignedToFirstName = dtrResults("AssignedToFirstName")
            Else
                Me.strAssignedToFirstName = ""
            End If

            If Not (IsDBNull(dtrResults("AssignedToLastName"))) Then
                Me.strAssignedToLastName = dtrResults("AssignedToLastName")
            Else
                Me.strAssignedToLastName = ""
            End If

            If Not (IsDBNull(dtrResults("AssignedToEmail"))) Then
                Me.strAssignedToEmail = dtrResults("AssignedToEmail")
            Else
                Me.strAssignedToEmail = ""
            End If

            If Not (IsDBNull(dtrResults("AssignedToUsername"))) Then
                Me.strAssignedToUsername = dtrResults("AssignedToUsername")
            Else
                Me.strAssignedToUsername = ""
            End If

            If Not (IsDBNull(dtrResults("AssignedToPhone"))) Then
                Me.strAssignedToPhone = dtrResults("AssignedToPhone")
            Else
                Me.strAssignedToPhone = ""
            End If

            If Not (IsDBNull(dtrResults("AssignedToDivision"))) Then
                Me.strAssignedToDivision = dtrResults("AssignedToDivision")
            Else
                Me.strAssignedToDivision = ""
            End If

            If Not (IsDBNull(dtrResults("AssignedToDepartment"))) Then
                Me.strAssignedToDepartment = dtrResults("AssignedToDepartment")
            Else
                Me.strAssignedToDepartment = ""
            End If

            If Not (IsDBNull(dtrResults("AssignedToLocation"))) Then
                Me.strAssignedToLocation = dtrResults("AssignedToLocation")
            Else
                Me.strAssignedToLocation = ""
            End If

            If Not (IsDBNull(dtrResults("AssignedToComputer"))) Then
                Me.strAssignedToComputer = dtrResults("AssignedToComputer")
            Else
                Me.strAssignedToComputer = ""
            End If

        End If

        ' Always close the reader.
        Finally
            ' Closing here happens whether the row copy finished or a conversion threw part way
            ' through, so the reader never outlives this method.
            dtrResults.Close()
            dtrResults = Nothing
        End Try

        ' False only when the query returned no row; a load that throws never reaches this line.
        Return blnGet
    End Function

    ''' <summary>
    ''' Adds the 18 text parameters that both the INSERT and the UPDATE refer to by name, so each
    ''' placeholder in those statements must match one of these names exactly. If(x, "") sends an
    ''' empty string for a field that is Nothing, so text columns are never set to NULL from this
    ''' class.
    ''' </summary>
    Private Sub AddTextParameters(ByVal objdb As SqlDatabase, ByVal objCommand As DbCommand)
        objdb.AddInParameter(objCommand, "@TemplateName", DbType.String, If(Me.strTemplateName, ""))
        objdb.AddInParameter(objCommand, "@ActionTitle", DbType.String, If(Me.strActionTitle, ""))
        objdb.AddInParameter(objCommand, "@ActionDescription", DbType.String, If(Me.strActionDescription, ""))
        objdb.AddInParameter(objCommand, "@Notes", DbType.String, If(Me.strNotes, ""))
        objdb.AddInParameter(objCommand, "@Resolution", DbType.String, If(Me.strResolution, ""))
        ' The two GUID columns go as AnsiString (non-Unicode) parameters while the other text goes
        ' as String (Unicode).
        objdb.AddInParameter(objCommand, "@AssignedToCompanyIDGUID", DbType.AnsiString, If(Me.strAssignedToCompanyIDGUID, ""))
        objdb.AddInParameter(objCommand, "@AssignedToContactIDGUID", DbType.AnsiString, If(Me.strAssignedToContactIDGUID, ""))
        objdb.AddInParameter(objCommand, "@AssignedToCompanyName", DbType.String, If(Me.strAssignedToCompanyName, ""))
        objdb.AddInParameter(objCommand, "@AssignedToJobTitle", DbType.String, If(Me.strAssignedToJobTitle, ""))
        objdb.AddInParameter(objCommand, "@AssignedToFirstName", DbType.String, If(Me.strAssignedToFirstName, ""))
        objdb.AddInParameter(objCommand, "@AssignedToLastName", DbType.String, If(Me.strAssignedToLastName, ""))
        objdb.AddInParameter(objCommand, "@AssignedToEmail", DbType.String, If(Me.strAssignedToEmail, ""))
        objdb.AddInParameter(objCommand, "@AssignedToUsername", DbType.String, If(Me.strAssignedToUsername, ""))
        objdb.AddInParameter(objCommand, "@AssignedToPhone", DbType.String, If(Me.strAssignedToPhone, ""))
        objdb.AddInParameter(objCommand, "@AssignedToDivision", DbType.String, If(Me.strAssignedToDivision, ""))
        objdb.AddInParameter(objCommand, "@AssignedToDepartment", DbType.String, If(Me.strAssignedToDepartment, ""))
        objdb.AddInParameter(objCommand, "@AssignedToLocation", DbType.String, If(Me.strAssignedToLocation, ""))
        objdb.AddInParameter(objCommand, "@AssignedToComputer", DbType.String, If(Me.strAssignedToComputer, ""))
    End Sub

    ''' <summary>
    ''' Writes the fields to tbl_ActionTemplates and returns TemplateID. After an insert that is the
    ''' new row's ID, or 0 if no ID came back. After an update it is the unchanged ID, whether or
    ''' not a row matched.
    ''' </summary>
    Public Function SetActionTemplateDetails() As Integer
        Dim objdb As New SqlDatabase(strConnectionString)

        ' Zero is the only value that selects the insert path; any other ID, including a negative
        ' one, is treated as an existing row to update.
        If intTemplateID = 0 Then

            Dim strInsertFields As String
            Dim strInsertValues As String

            ' Values below are matched to these columns by position, so adding, removing or
            ' reordering a column here needs the same change in strInsertValues.
            strInsertFields = "(TemplateName, HDUserID, DateEntered, LastUpdated, ActionTitle, ActionDescription, ActionTypeID, ActionCustom1ID, ActionCustom2ID, ActionCustom3ID, Notes, ActionStatusID, PercentComplete, DueDate, RiskID, ActionCheck1, SendNotification, IncludeAttachments, Resolution, DistributionGroupID, AssignedToCompanyID, AssignedToContactID, AssignedToCompanyIDGUID, AssignedToContactIDGUID, AssignedToCompanyName, AssignedToJobTitle, AssignedToFirstName, AssignedToLastName, AssignedToEmail, AssignedToUsername, AssignedToPhone, AssignedToDivision, AssignedToDepartment, AssignedToLocation, AssignedToComputer)"
            ' Free text goes in as parameters. Integers, flags and dates are written into the SQL
            ' text as literals. Now is read twice, so DateEntered and LastUpdated can differ by a
            ' second if the clock ticks between the two calls. The format keeps whole seconds and
            ' a 24-hour clock and drops fractions. It is built with the invariant culture in the
            ' unseparated date form, so the literal SQL Server parses does not depend on the
            ' thread culture.
            strInsertValues = "(@TemplateName, " & _
                              Me.HDUserID.ToString & ", " & _
                              "'" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                              "'" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                              "@ActionTitle, " & _
                              "@ActionDescription, " & _
                              Me.intActionTypeID.ToString & ", " & _
                              Me.intActionCustom1ID.ToString & ", " & _
                              Me.intActionCustom2ID.ToString & ", " & _
                              Me.intActionCustom3ID.ToString & ", " & _
                              "@Notes, " & _
                              Me.intActionStatusID.ToString & ", " & _
                              Me.intPercentComplete.ToString & ", "

            ' The Date default means "no due date", so a new object whose DueDate was never set
            ' stores NULL here.
            If Me.datDueDate = #12:00:00 AM# Then
                strInsertValues += "NULL, "
            Else
                ' The format gives an eight-digit year-month-day block, a space, and
                ' hours:minutes:seconds on a 24-hour clock, with fractions of a second dropped.
                strInsertValues += "'" & Me.datDueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            strInsertValues += Me.intRiskID.ToString & ", "

            ' Each flag becomes a literal 1 or 0, which SQL Server converts to the column type on
            ' insert.
            If blnActionCheck1 = True Then
                strInsertValues += "1, "
            Else
                strInsertValues += "0, "
            End If

            If blnSendNotification = True Then
                strInsertValues += "1, "
            Else
                strInsertValues += "0, "
            End If

            If blnIncludeAttachments = True Then
                strInsertValues += "1, "
            Else
                strInsertValues += "0, "
            End If

            ' Continues the values in the same order as the column list, from Resolution through
            ' AssignedToComputer, and closes the parenthesis.
            strInsertValues += "@Resolution, " & _
                                Me.intDistributionGroupID.ToString & ", " & _
                                Me.intAssignedToCompanyID.ToString & ", " & _
                                Me.intAssignedToContactID.ToString & ", " & _
                                "@AssignedToCompanyIDGUID, " & _
                                "@AssignedToContactIDGUID, " & _
                                "@AssignedToCompanyName, " & _
                                "@AssignedToJobTitle, " & _
                                "@AssignedToFirstName, " & _
                                "@AssignedToLastName, " & _
                                "@AssignedToEmail, " & _
                                "@AssignedToUsername, " & _
                                "@AssignedToPhone, " & _
                                "@AssignedToDivision, " & _
                                "@AssignedToDepartment, " & _
                                "@AssignedToLocation, " & _
                                "@AssignedToComputer )"

            ' The INSERT and the SELECT run as one batch on one connection. @@IDENTITY is the last
            ' identity value produced on that connection, and the SELECT returns the matching
            ' TemplateID as the batch's only result set.
            Dim strSQL As String = "INSERT INTO tbl_ActionTemplates " & strInsertFields & _
                                   " VALUES " & strInsertValues & _
                                   "; SELECT TemplateID FROM tbl_ActionTemplates WHERE (TemplateID = @@IDENTITY)"

            Dim objCommand As DbCommand = objdb.GetSqlStringCommand(strSQL)
            ' Parameters must be added after the command is built from the full SQL text and
            ' before it executes; a placeholder left without a value makes the command fail.
            AddTextParameters(objdb, objCommand)

            ' The INSERT returns no result set, so the reader's first result is the row from the
            ' SELECT.
            Dim dtrResults As SqlDataReader = objdb.ExecuteReader(objCommand)

            ' If no row comes back, intTemplateID stays 0, the method returns 0, and the next save
            ' would try another insert.
            If dtrResults.Read Then
                ' Late-bound conversion of the returned value into the Integer field.
                intTemplateID = dtrResults("TemplateID")
            End If

            ' Always close the reader.
            dtrResults.Close()
            dtrResults = Nothing

        Else

            ' The UPDATE leaves DateEntered and HDUserID alone, so only an insert ever writes
            ' them. LastUpdated is always overwritten with the current time, formatted as on the
            ' insert path.
            Dim strSQL As String = "UPDATE tbl_ActionTemplates Set " & _
                                   "TemplateName = @TemplateName, " & _
                                   "LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                                   "ActionTitle = @ActionTitle, " & _
                                   "ActionDescription = @ActionDescription, " & _
                                   "ActionTypeID = " & Me.intActionTypeID.ToString & ", " & _
                                   "ActionCustom1ID = " & Me.intActionCustom1ID.ToString & ", " & _
                                   "ActionCustom2ID = " & Me.intActionCustom2ID.ToString & ", " & _
                                   "ActionCustom3ID = " & Me.intActionCustom3ID.ToString & ", " & _
                                   "Notes = @Notes, " & _
                                   "Resolution = @Resolution, " & _
                                   "ActionStatusID = " & Me.intActionStatusID.ToString & ", " & _
                                   "PercentComplete = " & Me.intPercentComplete.ToString & ", " & _
                                   "RiskID = " & Me.intRiskID.ToString & ", "

            ' Same rule as the insert path: the Date default clears the due date to NULL, and any
            ' other value replaces it.
            If Me.datDueDate = #12:00:00 AM# Then
                strSQL += "DueDate = NULL, "
            Else
                strSQL += "DueDate = '" & Me.datDueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' Flags are written as literal 1 or 0, and a flag never becomes NULL on update.
            If blnActionCheck1 = True Then
                strSQL += "ActionCheck1 = 1, "
            Else
                strSQL += "ActionCheck1 = 0, "
            End If

            If blnSendNotification = True Then
                strSQL += "SendNotification = 1, "
            Else
                strSQL += "SendNotification = 0, "
            End If

            If blnIncludeAttachments = True Then
                strSQL += "IncludeAttachments = 1, "
            Else
                strSQL += "IncludeAttachments = 0, "
            End If

            ' The last assignment has no trailing comma, because the WHERE clause follows it
            ' directly.
            strSQL += "DistributionGroupID = " & Me.intDistributionGroupID.ToString & ", " & _
                      "AssignedToCompanyID = " & Me.intAssignedToCompanyID.ToString & ", " & _
                      "AssignedToContactID = " & Me.intAssignedToContactID.ToString & ", " & _
                      "AssignedToCompanyIDGUID = @AssignedToCompanyIDGUID, " & _
                      "AssignedToContactIDGUID = @AssignedToContactIDGUID, " & _
                      "AssignedToCompanyName = @AssignedToCompanyName, " & _
                      "AssignedToJobTitle = @AssignedToJobTitle, " & _
                      "AssignedToFirstName = @AssignedToFirstName, " & _
                      "AssignedToLastName = @AssignedToLastName, " & _
                      "AssignedToEmail = @AssignedToEmail, " & _
                      "AssignedToUsername = @AssignedToUsername, " & _
                      "AssignedToPhone = @AssignedToPhone, " & _
                      "AssignedToDivision = @AssignedToDivision, " & _
                      "AssignedToDepartment = @AssignedToDepartment, " & _
                      "AssignedToLocation = @AssignedToLocation, " & _
                      "AssignedToComputer = @AssignedToComputer " & _
                      "WHERE TemplateID = " & Me.intTemplateID.ToString

            Dim objCommand As DbCommand = objdb.GetSqlStringCommand(strSQL)
            ' The same 18 text parameters as the insert; every one of them appears in the SET list
            ' above.
            AddTextParameters(objdb, objCommand)

            ' The rows-affected count is discarded, so a caller cannot tell from the return value
            ' whether a row was changed.
            objdb.ExecuteNonQuery(objCommand)

        End If

        objdb = Nothing

        ' On the update path this is the ID the caller supplied. On the insert path it is the
        ' identity read back, or 0 if none was read.
        Return intTemplateID
    End Function

End Class
