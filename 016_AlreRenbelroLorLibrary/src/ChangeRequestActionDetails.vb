' Reads and writes rows of the change-request audit table through Enterprise Library's
' SqlDatabase, and keeps the last row handled in private fields that the properties expose.
' ConnectionString must be set before any database method is called, because each method builds
' its SqlDatabase from that field. The usual write path is Update_AuditLog, which inserts a row
' under a newly issued ActionCount and remembers it, followed by CommitAttachments, which ties
' attachment rows to that ActionCount. On the read side, Get_ActionDetails and
' Get_LastCorrespondence fill the fields from one stored row. MarkAsRead and MarkForResend change
' a single flag on an existing row.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class ChangeRequestActionDetails
    ''' <summary>
    ''' Read by every database method when it builds its SqlDatabase, so it has to be assigned
    ''' before the first call.
    ''' </summary>
    Private _strConnectionString As String

    ''' <summary>
    ''' Only Update_AuditLog (after a successful insert) and Get_LastCorrespondence assign this;
    ''' Get_ActionDetails leaves it as it was.
    ''' </summary>
    Private _intActionCount As Integer

    Private _intRegionID As Integer

    Private _intUserID As Integer
    Private _strUserFirstName As String
    Private _strUserLastName As String
    Private _intChangeRequestID As Integer
    Private _intLinkID As Integer
    ''' <summary>
    ''' Holds 0 or 1, converted from the IsUnRead bit column by Get_ActionDetails; a null column
    ''' gives 0.
    ''' </summary>
    Private _intIsUnread As Integer
    Private _intFlag As Integer
    ''' <summary>
    ''' Holds 0 or 1 from the review subquery in Get_ActionDetails; a missing review row gives 0.
    ''' </summary>
    Private _intIsForReview As Integer
    Private _intActionID As Integer
    Private _strActionName As String
    ''' <summary>
    ''' Either "(not applicable)" when TimeWorked is null, or the worked seconds laid out as
    ''' hh:mm:ss followed by " (hh:mm:ss)".
    ''' </summary>
    Private _strDisplayActionTime As String

    Private _datActionDate As Date
    Private _datPerformedOn As Date

    ''' <summary>
    ''' Raw TimeWorked value in seconds, kept unformatted next to _strDisplayActionTime.
    ''' </summary>
    Private _intActionTime As Integer
    Private _strDescription As String
    Private _strMailFrom As String
    Private _strMailTo As String
    Private _strMailCc As String
    Private _strMailBcc As String
    Private _strSubject As String
    ''' <summary>
    ''' Filled from the table's Notes column, not from a column named Message.
    ''' </summary>
    Private _strMessage As String


    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value

        End Set
    End Property

    ''' <summary>
    ''' Return current Action Count.
    ''' </summary>
    Public ReadOnly Property ActionCount() As Integer
        Get
            ' Has no setter, so callers can only get this value by inserting a row or by loading
            ' the last correspondence.
            Return _intActionCount

        End Get

    End Property


    Public Property UserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal Value As Integer)
            _intUserID = Value
        End Set
    End Property

    Public Property Region() As Integer
        Get
            Return _intRegionID
        End Get
        Set(ByVal Value As Integer)
            _intRegionID = Value
        End Set
    End Property

    Public Property UserFirstName() As String
        Get
            Return _strUserFirstName
        End Get
        Set(ByVal Value As String)
            _strUserFirstName = Value
        End Set
    End Property

    Public Property UserLastName() As String
        Get
            Return _strUserLastName
        End Get
        Set(ByVal Value As String)
            _strUserLastName = Value
        End Set
    End Property

    Public Property ChangeRequestID() As Integer
        Get
            Return _intChangeRequestID
        End Get
        Set(ByVal Value As Integer)
            _intChangeRequestID = Value
        End Set
    End Property

    Public Property LinkID() As Integer
        Get
            Return _intLinkID
        End Get
        Set(ByVal Value As Integer)
            _intLinkID = Value
        End Set
    End Property

    Public Property ActionID() As Integer
        Get
            Return _intActionID
        End Get
        Set(ByVal Value As Integer)
            _intActionID = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses 0/1 integers in place of Boolean, matching the values Get_ActionDetails stores.
    ''' </summary>
    Public Property IsUnread() As Integer
        Get
            Return _intIsUnread
        End Get
        Set(ByVal Value As Integer)
            _intIsUnread = Value
        End Set
    End Property

    Public Property ActionName() As String
        Get
            Return _strActionName
        End Get
        Set(ByVal Value As String)
            _strActionName = Value
        End Set
    End Property

    Public Property Flag() As Integer
        Get
            Return _intFlag
        End Get
        Set(ByVal Value As Integer)
            _intFlag = Value
        End Set
    End Property

    Public Property IsForReview() As Integer
        Get
            Return _intIsForReview
        End Get
        Set(ByVal Value As Integer)
            _intIsForReview = Value
        End Set
    End Property

    Public Property DisplayActionTime() As String
        Get
            Return _strDisplayActionTime
        End Get
        Set(ByVal Value As String)
            _strDisplayActionTime = Value
        End Set
    End Property

    Public Property ActionDate() As Date
        Get
            Return _datActionDate
        End Get
        Set(ByVal Value As Date)
            _datActionDate = Value
        End Set

    End Property

    Public Property PerformedOn() As Date
        Get
            Return _datPerformedOn
        End Get
        Set(ByVal Value As Date)
            _datPerformedOn = Value
        End Set
    End Property

    Public Property ActionTime() As Integer
        Get
            Return _intActionTime
        End Get
        Set(ByVal Value As Integer)
            _intActionTime = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _strDescription
        End Get
        Set(ByVal Value As String)
            _strDescription = Value
        End Set
    End Property

    Public Property MailFrom() As String
        Get
            Return _strMailFrom
        End Get
        Set(ByVal Value As String)
            _strMailFrom = Value
        End Set
    End Property

    Public Property MailTo() As String
        Get
            Return _strMailTo
        End Get
        Set(ByVal Value As String)
            _strMailTo = Value
        End Set
    End Property

    Public Property MailCc() As String
        Get
            Return _strMailCc
        End Get
        Set(ByVal Value As String)
            _strMailCc = Value
        End Set
    End Property

    Public Property MailBcc() As String
        Get
            Return _strMailBcc
        End Get
        Set(ByVal Value As String)
            _strMailBcc = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return _strSubject
        End Get
        Set(ByVal Value As String)
            _strSubject = Value
        End Set
    End Property

    ''' <summary>
    ''' The Notes text of the loaded row; Update_AuditLog writes the same column from its
    ''' strBodyText argument.
    ''' </summary>
    Public Property Message() As String
        Get
            Return _strMessage
        End Get
        Set(ByVal Value As String)
            _strMessage = Value
        End Set
    End Property

    '******************************************************************************
    '* Created:     2006-11-20
    ' ******************************************************************************
    Public Function MarkAsRead(ByVal intActionCount As Integer, ByVal intSiteID As Integer) As Boolean
        ' Returns True only when the UPDATE changed at least one row. A missing row returns False,
        ' and so does any exception, because the Catch block is empty.
        Dim blnResponse As Boolean
        Dim strSQL As String
        Dim intReplicationID As Integer
        blnResponse = False
        strSQL = String.Empty
        intReplicationID = 0

        ' Each site gets its own power-of-two bit, so site 3 gives 2^3 = 8. The Double result is
        ' narrowed to Integer, which means a site ID of 31 or more overflows; that happens before
        ' the Try, so the exception reaches the caller.
        intReplicationID = 2 ^ CDbl(intSiteID)

        ' Puts IsUnRead back to 0 and replaces the whole SysReplication value with this site's
        ' single bit, rather than OR-ing the bit into what is already there.
        strSQL = "UPDATE " & _
                    "tbl_ChangeRequestAudit " & _
                      "SET " & _
                        "IsUnRead = 0, " & _
                        "SysReplication = " & intReplicationID.ToString() & " " & _
                      "WHERE ActionCount = " & intActionCount.ToString()

        Try
            If (New SqlDatabase(_strConnectionString)).ExecuteNonQuery(CommandType.Text, strSQL) > 0 Then
                blnResponse = True
            End If

        Catch ex As Exception

        End Try

        Return blnResponse

    End Function

    '******************************************************************************
    '* Created:     2006-08-30
    ' ******************************************************************************
    Public Function MarkForResend(ByVal intActionCount As Integer, ByVal intSiteID As Integer) As Boolean
        ' Follows the same pattern as MarkAsRead, but sets SendMail to 1. It returns False when no
        ' row matched or when the statement threw.
        Dim blnResponse As Boolean
        Dim strSQL As String
        Dim intReplicationID As Integer

        blnResponse = False
        strSQL = String.Empty
        intReplicationID = 0

        ' Example: site 5 gives 2^5 = 32, and that value overwrites SysReplication. As in
        ' MarkAsRead, this line sits outside the Try.
        intReplicationID = 2 ^ CDbl(intSiteID)

        strSQL = "UPDATE " & _
                    "tbl_ChangeRequestAudit " & _
                      "SET " & _
                        "SendMail = 1, " & _
                        "SysReplication = " & intReplicationID.ToString() & " " & _
                      "WHERE ActionCount = " & intActionCount.ToString()

        Try
            If (New SqlDatabase(_strConnectionString)).ExecuteNonQuery(CommandType.Text, strSQL) > 0 Then
                blnResponse = True
            End If

        Catch ex As Exception

        End Try

        Return blnResponse

    End Function


    ''' <summary>
    ''' Inserts one audit row and returns its ActionCount, which it also saves for the ActionCount
    ''' property. Exceptions from the counter, the geolocation parsing or the insert are not caught
    ''' here, so they reach the caller.
    ''' </summary>
    Public Function Update_AuditLog(ByVal intChangeRequestID As Integer, ByVal intLinkID As Integer, ByVal intSiteID As Integer, ByVal intActionID As Integer, ByVal intHDUserID As Integer, ByVal strActionDesc As String, ByVal strMailFrom As String, ByVal strMailTo As String, ByVal strMailCc As String, ByVal strMailBcc As String, ByVal strSubject As String, ByVal strBodyText As String, ByVal strPerformedOn As String, ByVal intTotalSecs As Integer, ByVal intResolvedByID As Integer, ByVal intSendMail As Integer, ByVal intIsUnRead As Integer, Optional ByVal strGeoLocation As String = "") As Integer

        Dim intActionCount As Integer
        Dim strSQLFields As String
        Dim strSQLItems As String
        Dim strSQL As String
        Dim intReplicationID As Integer

        intActionCount = 0
        strSQLFields = String.Empty
        strSQLItems = String.Empty
        strSQL = String.Empty
        intReplicationID = 0

        Dim oSysTools As New SystemTools

        oSysTools.ConnectionString = _strConnectionString
        Dim oGS As New GlobalSettings
        ' The new ActionCount comes from SystemTools, not from the database during the insert. The
        ' same number is written into the row, returned, and used later by CommitAttachments to
        ' link attachments.
        intActionCount = oSysTools.Get_NewActionCount(oGS.UseMasterCounters)
        ' Site 4, for example, gives 16. The value goes into the insert's SysReplication
        ' parameter, marking the row with only this site's bit.
        intReplicationID = 2 ^ CDbl(intSiteID)

        Dim objDataObject As New SqlDatabase(_strConnectionString)

        ' If strPerformedOn cannot be read as a date, including when it is empty, the current
        ' local time is used instead, written in invariant yyyyMMdd HH:mm:ss form so it parses the
        ' same way whatever the server culture is.
        If Not IsDate(strPerformedOn) Then
            strPerformedOn = Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        End If

        ' Column order here must match the parameter order in strSQLItems one for one; adding a
        ' column means editing both lists.
        strSQLFields = "(" & _
        "ActionCount, " & _
        "ChangeRequestID, " & _
        "LinkID, " & _
        "SiteID, " & _
        "ActionID, " & _
        "ActionDate, " & _
        "UserID, " & _
        "Description, " & _
        "MailFrom, " & _
        "MailTo, " & _
        "MailCc, " & _
        "MailBcc, " & _
        "Subject, " & _
        "Notes, " & _
        "PerformedOn, " & _
        "TimeWorked, " & _
        "ResUserID, " & _
        "SendMail, " & _
        "IsUnread, " & _
        "SysReplication, " & _
        "GeoLocation" & _
        ")"

        ' Serialize the geolocation
        If strGeoLocation <> "" And strGeoLocation <> "NULL" Then
            ' The input must hold latitude, longitude and accuracy separated by commas. With fewer
            ' than three parts, the indexing below throws and the insert is never reached.
            Dim strGeoLocationArray() As String = Split(strGeoLocation, ",")
            Dim oGeoLocation As New GeoLocation
            oGeoLocation.Latitude = strGeoLocationArray(0)
            oGeoLocation.Longitude = strGeoLocationArray(1)
            oGeoLocation.Accuracy = strGeoLocationArray(2)

            ' The text is turned into a GeoLocation object and then replaced by its JSON form, so
            ' the column stores JSON rather than the comma list. Empty input is passed through
            ' unchanged, and so is the literal "NULL", which gets stored as that text.
            Using ms As New MemoryStream()
                Dim jsonSerializer As New System.Runtime.Serialization.Json.DataContractJsonSerializer(oGeoLocation.[GetType]())
                jsonSerializer.WriteObject(ms, oGeoLocation)
                ' The stream has to be rewound after writing; otherwise ReadToEnd starts at the
                ' end and returns an empty string.
                ms.Position = 0
                Using sr As New StreamReader(ms)
                    strGeoLocation = sr.ReadToEnd()
                End Using
            End Using
        End If

        ' Named parameters keep the caller's text values out of the SQL string itself, unlike the
        ' other methods in this class.
        strSQLItems = _
            "(" & _
            "@ActionCount, " & _
            "@ChangeRequestID, " & _
            "@LinkID, " & _
            "@SiteID, " & _
            "@ActionID, " & _
            "@ActionDate, " & _
            "@UserID, " & _
            "@Description, " & _
            "@MailFrom, " & _
            "@MailTo, " & _
            "@MailCc, " & _
            "@MailBcc, " & _
            "@Subject, " & _
            "@Notes, " & _
            "@PerformedOn, " & _
            "@TimeWorked, " & _
            "@ResUserID, " & _
            "@SendMail, " & _
            "@IsUnread, " & _
            "@SysReplication, " & _
            "@GeoLocation" & _
            ")"

        strSQL = "INSERT INTO tbl_ChangeRequestAudit " & strSQLFields & " VALUES " & strSQLItems
        Using cmdInsert As System.Data.Common.DbCommand = objDataObject.GetSqlStringCommand(strSQL)
            objDataObject.AddInParameter(cmdInsert, "@ActionCount", DbType.Int32, intActionCount)
            objDataObject.AddInParameter(cmdInsert, "@ChangeRequestID", DbType.Int32, intChangeRequestID)
            objDataObject.AddInParameter(cmdInsert, "@LinkID", DbType.Int32, intLinkID)
            objDataObject.AddInParameter(cmdInsert, "@SiteID", DbType.Int32, intSiteID)
            objDataObject.AddInParameter(cmdInsert, "@ActionID", DbType.Int32, intActionID)
            ' ActionDate is always the local time at insert, sent as text in yyyyMMdd
            ' HH:mm:ss form. It ignores any caller-supplied time.
            objDataObject.AddInParameter(cmdInsert, "@ActionDate", DbType.String, Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            objDataObject.AddInParameter(cmdInsert, "@UserID", DbType.Int32, intHDUserID)
            ' A Nothing argument is sent as an empty string, so these text columns get "" rather
            ' than a database null.
            objDataObject.AddInParameter(cmdInsert, "@Description", DbType.String, If(strActionDesc, String.Empty))
            objDataObject.AddInParameter(cmdInsert, "@MailFrom", DbType.String, If(strMailFrom, String.Empty))
            objDataObject.AddInParameter(cmdInsert, "@MailTo", DbType.String, If(strMailTo, String.Empty))
            objDataObject.AddInParameter(cmdInsert, "@MailCc", DbType.String, If(strMailCc, String.Empty))
            objDataObject.AddInParameter(cmdInsert, "@MailBcc", DbType.String, If(strMailBcc, String.Empty))
            objDataObject.AddInParameter(cmdInsert, "@Subject", DbType.String, If(strSubject, String.Empty))
            objDataObject.AddInParameter(cmdInsert, "@Notes", DbType.String, If(strBodyText, String.Empty))
            ' Sent as text, which SQL Server converts to the column's type. The invariant format
            ' set above is what makes that conversion predictable.
            objDataObject.AddInParameter(cmdInsert, "@PerformedOn", DbType.String, strPerformedOn)
            objDataObject.AddInParameter(cmdInsert, "@TimeWorked", DbType.Int32, intTotalSecs)
            objDataObject.AddInParameter(cmdInsert, "@ResUserID", DbType.Int32, intResolvedByID)
            objDataObject.AddInParameter(cmdInsert, "@SendMail", DbType.Int32, intSendMail)
            objDataObject.AddInParameter(cmdInsert, "@IsUnread", DbType.Int32, intIsUnRead)
            objDataObject.AddInParameter(cmdInsert, "@SysReplication", DbType.Int32, intReplicationID)
            objDataObject.AddInParameter(cmdInsert, "@GeoLocation", DbType.String, If(strGeoLocation, String.Empty))
            ' With no Try here, a failed insert throws before _intActionCount is updated, so
            ' ActionCount never refers to a row that was not written.
            objDataObject.ExecuteNonQuery(cmdInsert)
        End Using
        objDataObject = Nothing

        oGS = Nothing
        _intActionCount = intActionCount
        Return intActionCount

    End Function

    ''' <summary>
    ''' Updates the HD Audit Log file for all files that are currently attached to the action (by GUID) id so that they have the correct actionID so they won't be deleted by the cleanup utility.
    ''' Fall back Change Request ID is CR is already created
    ''' </summary>
    ''' <remarks>Always call this function whenever a form is submitted</remarks>
    Public Function CommitAttachments(ByVal strUpdateGUID As String, ByVal intActionCount As Integer, Optional ByVal intChangeRequestID As Integer = -1) As Integer
        ' Moves every attachment row carrying the form's UpdateGUID over to the given ActionCount,
        ' and returns how many rows changed (0 if none matched).
        Dim strSQL As String
        Dim objDataObject As SqlDatabase
        Dim intRowsAffected As Integer

        strSQL = String.Empty

        objDataObject = New SqlDatabase(_strConnectionString)

        strSQL = "UPDATE tbl_ChangeRequestAuditAttach SET ActionCount = @ActionCount WHERE UpdateGUID = @UpdateGUID"

        ' The default of -1 means no ChangeRequestID filter. Zero and any positive ID do filter.
        ' The clause and its parameter below both test the same condition, so they must always
        ' change together.
        If intChangeRequestID > -1 Then
            strSQL &= " AND ChangeRequestID = @ChangeRequestID"
        End If

        Using cmdUpdate As System.Data.Common.DbCommand = objDataObject.GetSqlStringCommand(strSQL)
            objDataObject.AddInParameter(cmdUpdate, "@ActionCount", DbType.Int32, intActionCount)
            ' A Nothing GUID becomes "", so only rows whose UpdateGUID is empty would match.
            objDataObject.AddInParameter(cmdUpdate, "@UpdateGUID", DbType.String, If(strUpdateGUID, String.Empty))
            If intChangeRequestID > -1 Then
                objDataObject.AddInParameter(cmdUpdate, "@ChangeRequestID", DbType.Int32, intChangeRequestID)
            End If
            intRowsAffected = objDataObject.ExecuteNonQuery(cmdUpdate)
        End Using

        objDataObject = Nothing

        ' Send simple row count as return value to calling sub
        Return intRowsAffected

    End Function

    ''' <summary>
    ''' Sets the values of the methods of the applicable action details
    ''' </summary>
    Public Function Get_ActionDetails(ByVal intActionCount As Integer) As Boolean

        ' Loads one audit row by ActionCount into the fields and returns True if it was found. If
        ' it was not found, the fields keep their previous values and the method returns False.
        Dim strSQL As String
        Dim sdrActionRecord As SqlDataReader
        Dim blnResponse As Boolean

        Dim intSecs As Integer
        Dim intNewSecs As Integer
        Dim intHrs As Integer
        Dim intMins As Integer
        Dim strHrs As String
        Dim strMins As String
        Dim strSecs As String

        strSQL = String.Empty
        blnResponse = False

        intSecs = 0
        intNewSecs = 0
        intHrs = 0
        intMins = 0
        intNewSecs = 0
        strHrs = String.Empty
        strMins = String.Empty
        strSecs = String.Empty

        ' Both joins are INNER, so a row whose UserID or ActionID has no match in the user or
        ' action table is not returned. The method then reports False even though the audit row
        ' exists. The review subquery has to yield at most one row per ActionCount.
        strSQL = "SELECT " & _
                    "tbl_ChangeRequestAudit.ChangeRequestID, " & _
                    "tbl_ChangeRequestAudit.LinkID, " & _
                    "tbl_ChangeRequestAudit.ActionID, " & _
                    "tbl_ChangeRequestAudit.ActionDate, " & _
                    "tbl_ChangeRequestAudit.PerformedOn, " & _
                    "tbl_ChangeRequestAudit.TimeWorked, " & _
                    "tbl_ChangeRequestAudit.UserID, " & _
                    "tbl_ChangeRequestAudit.Description, " & _
                    "tbl_ChangeRequestAudit.Subject, " & _
                    "tbl_ChangeRequestAudit.Notes, " & _
                    "tbl_ChangeRequestAudit.MailFrom, " & _
                    "tbl_ChangeRequestAudit.MailTo, " & _
                    "tbl_ChangeRequestAudit.MailCc, " & _
                    "tbl_ChangeRequestAudit.MailBcc, " & _
                    "tbl_Users.FirstName, " & _
                    "tbl_Users.LastName, " & _
                    "tbl_SystemActions.ActionName, " & _
                    "tbl_ChangeRequestAudit.IsUnRead, " & _
                    "tbl_ChangeRequestAudit.Flag, " & _
                    "(SELECT tbl_RecordReview.IsForReview FROM tbl_RecordReview WITH (NOLOCK) WHERE tbl_RecordReview.RecordID = tbl_ChangeRequestAudit.ActionCount And tbl_RecordReview.RecordTypeID = 13) As IsForReview " & _
                    "FROM tbl_ChangeRequestAudit " & _
                      "INNER JOIN tbl_Users On tbl_ChangeRequestAudit.UserID = tbl_Users.UserID " & _
                        "INNER JOIN tbl_SystemActions On tbl_ChangeRequestAudit.ActionID = tbl_SystemActions.ActionID " & _
                      "WHERE ActionCount = " & intActionCount.ToString()

        ' This command runs without a Try, so errors from the query go to the caller.
        sdrActionRecord = CType((New SqlDatabase(_strConnectionString)).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        ' Only the first row is read. The ActionCount field is not set here, so the ActionCount
        ' property keeps whatever an earlier call left in it.
        If sdrActionRecord.Read() Then

            blnResponse = True

            _intChangeRequestID = CInt(sdrActionRecord.Item("ChangeRequestID"))

            If Not IsDBNull(sdrActionRecord.Item("LinkID")) Then
                _intLinkID = CInt(sdrActionRecord.Item("LinkID"))
            Else
                _intLinkID = 0
            End If

            _intActionID = CInt(sdrActionRecord.Item("ActionID"))

            If Not IsDBNull(sdrActionRecord.Item("ActionDate")) Then
                _datActionDate = CDate(sdrActionRecord.Item("ActionDate"))
            Else
                ' Assigning Nothing to a Date gives Date.MinValue, so callers test against that
                ' value, not against null.
                _datActionDate = Nothing
            End If

            If Not IsDBNull(sdrActionRecord.Item("PerformedOn")) Then
                _datPerformedOn = CDate(sdrActionRecord.Item("PerformedOn"))
            Else
                _datPerformedOn = Nothing
            End If

            If IsDBNull(sdrActionRecord.Item("TimeWorked")) Then

                intSecs = 0
                _intActionTime = 0
                _strDisplayActionTime = "(not applicable)"

            Else
                intSecs = CInt(sdrActionRecord.Item("TimeWorked"))
                _intActionTime = intSecs

                ' The seconds are split into hours, minutes and seconds using Int on Double
                ' division. For example, 3725 seconds gives 1 hour with 125 left, then 2 minutes
                ' with 5 left, which shows as "01:02:05 (hh:mm:ss)".
                intHrs = Int(intSecs / 3600)
                intSecs = intSecs - intHrs * 3600
                intMins = Int(intSecs / 60)
                intSecs = intSecs - intMins * 60
                intNewSecs = intSecs
                ' The "00" format pads only to at least two digits, so 100 hours or more prints as
                ' three or more digits.
                strHrs = intHrs.ToString("00")
                strMins = intMins.ToString("00")
                strSecs = intNewSecs.ToString("00")
                _strDisplayActionTime = strHrs & ":" & strMins & ":" & strSecs & " (hh:mm:ss)"

            End If

            _intUserID = CInt(sdrActionRecord.Item("UserID"))

            If Not IsDBNull(sdrActionRecord.Item("FirstName")) Then
                _strUserFirstName = CStr(sdrActionRecord.Item("FirstName"))
            Else
                _strUserFirstName = ""
            End If

            If Not IsDBNull(sdrActionRecord.Item("LastName")) Then
                _strUserLastName = CStr(sdrActionRecord.Item("LastName"))
            Else
                _strUserLastName = ""
            End If

            If Not IsDBNull(sdrActionRecord.Item("ActionName")) Then
                _strActionName = CStr(sdrActionRecord.Item("ActionName"))
            Else
                _strActionName = ""
            End If

            If Not IsDBNull(sdrActionRecord.Item("Description")) Then
                _strDescription = CStr(sdrActionRecord.Item("Description"))
            Else
                _strDescription = ""
            End If

            If Not IsDBNull(sdrActionRecord.Item("Subject")) Then
                _strSubject = CStr(sdrActionRecord.Item("Subject"))
            Else
                _strSubject = ""
            End If

            If Not IsDBNull(sdrActionRecord.Item("Notes")) Then
                _strMessage = CStr(sdrActionRecord.Item("Notes"))
            Else
                _strMessage = ""
            End If

            If Not IsDBNull(sdrActionRecord.Item("MailFrom")) Then
                _strMailFrom = CStr(sdrActionRecord.Item("MailFrom"))
            Else
                _strMailFrom = ""
            End If

            If Not IsDBNull(sdrActionRecord.Item("MailTo")) Then
                _strMailTo = CStr(sdrActionRecord.Item("MailTo"))
            Else
                _strMailTo = ""
            End If

            If Not IsDBNull(sdrActionRecord.Item("MailCc")) Then
                _strMailCc = CStr(sdrActionRecord.Item("MailCc"))
            Else
                _strMailCc = ""
            End If

            If Not IsDBNull(sdrActionRecord.Item("MailBcc")) Then
                _strMailBcc = CStr(sdrActionRecord.Item("MailBcc"))
            Else
                _strMailBcc = ""
            End If

            If Not IsDBNull(sdrActionRecord.Item("IsUnRead")) Then
                ' The bit column comes back as Boolean, and the comparison is late-bound. True
                ' becomes 1 and False becomes 0.
                If sdrActionRecord.Item("IsUnRead") = True Then
                    _intIsUnread = 1
                Else
                    _intIsUnread = 0
                End If
            Else
                _intIsUnread = 0
            End If

            If Not IsDBNull(sdrActionRecord.Item("Flag")) Then
                _intFlag = CInt(sdrActionRecord.Item("Flag"))
            Else
                _intFlag = 0
            End If

            If Not IsDBNull(sdrActionRecord.Item("IsForReview")) Then
                ' IsForReview is null whenever the subquery finds no review row, and that case
                ' ends in 0 through the Else branch.
                If sdrActionRecord.Item("IsForReview") = True Then
                    _intIsForReview = 1
                Else
                    _intIsForReview = 0
                End If
            Else
                _intIsForReview = 0
            End If

        End If

        ' The reader is closed on both the found and not-found paths. It is not closed if an
        ' exception happens in between.
        sdrActionRecord.Close()
        sdrActionRecord = Nothing

        Return blnResponse

    End Function

    ''' <summary>
    ''' Sets the values of the methods of the last correspondence sent to the change requestor.
    ''' </summary>
    Public Function Get_LastCorrespondence(ByVal intChangeRequestID As Integer, ByVal intMode As Integer) As Boolean

        ' Loads the newest audit row of one change request whose ActionID falls in the set chosen
        ' by intMode. Returns True when a row is found; if not, the fields keep their earlier
        ' values.
        Dim blnResponse As Boolean
        Dim strSQL As String
        Dim strWhere As String
        Dim sdrData As SqlDataReader

        blnResponse = False
        strSQL = String.Empty
        strWhere = String.Empty

        ' Determine caller
        Select Case intMode
            ' Only modes 1 and 2 have their own action lists. Every other value, including 0 and
            ' negative numbers, matches action 242 only.
            Case 1
                ' 241 Solution sent to user
                ' 242 Response Sent to Issuer
                strWhere = "(ActionID = 241 OR ActionID = 242)"
            Case 2
                ' 237 Email Sent to Change Requestor (Auto-Response Sent)
                strWhere = "(ActionID IN (237, 248, 243))"
            Case Else
                strWhere = "(ActionID = 242)"
        End Select

        ' TOP 1 combined with ActionDate DESC picks the most recent matching row. If two rows
        ' share the same ActionDate, which one comes back is not defined.
        strSQL = "SELECT TOP 1 " & _
                    "tbl_ChangeRequestAudit.ActionCount, " & _
                    "tbl_ChangeRequestAudit.ChangeRequestID, " & _
                    "tbl_ChangeRequestAudit.LinkID, " & _
                    "tbl_ChangeRequestAudit.ActionID, " & _
                    "tbl_ChangeRequestAudit.ActionDate, " & _
                    "tbl_ChangeRequestAudit.PerformedOn, " & _
                    "tbl_ChangeRequestAudit.Notes, " & _
                    "tbl_ChangeRequestAudit.MailFrom, " & _
                    "tbl_ChangeRequestAudit.MailTo, " & _
                    "tbl_ChangeRequestAudit.MailCc, " & _
                    "tbl_ChangeRequestAudit.MailBcc, " & _
                    "tbl_ChangeRequestAudit.Subject " & _
                    "FROM tbl_ChangeRequestAudit " & _
                    "WHERE " & strWhere & " AND ChangeRequestID = " & intChangeRequestID.ToString() & "ORDER BY ActionDate DESC"

        sdrData = CType((New SqlDatabase(_strConnectionString)).ExecuteReader(CommandType.Text, strSQL), System.Data.SqlClient.SqlDataReader)

        If sdrData.Read Then
            blnResponse = True

            ' Unlike Get_ActionDetails, this does set ActionCount. It leaves the user names,
            ' action name, description, time worked and flag fields untouched, so those still hold
            ' values from any earlier load.
            _intActionCount = CInt(sdrData.Item("ActionCount"))
            _intChangeRequestID = CInt(sdrData.Item("ChangeRequestID"))

            If Not IsDBNull(sdrData.Item("LinkID")) Then
                _intLinkID = CInt(sdrData.Item("LinkID"))
            Else
                _intLinkID = 0
            End If

            _intActionID = CInt(sdrData.Item("ActionID"))

            If Not IsDBNull(sdrData.Item("ActionDate")) Then
                _datActionDate = CDate(sdrData.Item("ActionDate"))
            Else
                _datActionDate = Nothing
            End If

            If Not IsDBNull(sdrData.Item("PerformedOn")) Then
                _datPerformedOn = CDate(sdrData.Item("PerformedOn"))
            Else
                _datPerformedOn = Nothing
            End If

            If Not IsDBNull(sdrData.Item("Subject")) Then
                ' This relies on implicit conversion from Object to String instead of CStr. A
                ' non-null value of any type is converted by the runtime.
                _strSubject = sdrData.Item("Subject")
            Else
                _strSubject = ""
            End If

            If Not IsDBNull(sdrData.Item("Notes")) Then
                _strMessage = sdrData.Item("Notes")
            Else
                _strMessage = ""
            End If

            If Not IsDBNull(sdrData.Item("MailFrom")) Then
                _strMailFrom = sdrData.Item("MailFrom")
            Else
                _strMailFrom = ""
            End If

            If Not IsDBNull(sdrData.Item("MailTo")) Then
                _strMailTo = sdrData.Item("MailTo")
            Else
                _strMailTo = ""
            End If

            If Not IsDBNull(sdrData.Item("MailCc")) Then
                _strMailCc = sdrData.Item("MailCc")
            Else
                _strMailCc = ""
            End If

            If Not IsDBNull(sdrData.Item("MailBcc")) Then
                _strMailBcc = sdrData.Item("MailBcc")
            Else
                _strMailBcc = ""
            End If

        End If

        ' The reader has to be closed to release the connection it holds, both when a row was read
        ' and when none was found.
        sdrData.Close()
        sdrData = Nothing

        Return blnResponse
    End Function

End Class
