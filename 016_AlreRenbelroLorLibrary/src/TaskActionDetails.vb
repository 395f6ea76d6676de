' Reads and writes rows of tbl_ActionAudit, each keyed by an ActionCount, and exposes the columns
' of one row through properties. Update_AuditLog inserts a row under a newly issued ActionCount
' and records that number. CommitAttachments then links attachment rows to a given ActionCount,
' while MarkAsRead and MarkForResend change flags on an existing row. Get_ActionDetails and
' Get_LastCorrespondence copy one row into the private fields, so the properties reflect whichever
' call ran last, and fields a query does not read keep their earlier values. Every data method
' builds its own SqlDatabase from ConnectionString, and the write methods stamp SysReplication
' with 2 raised to the caller's site ID.
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO


Imports Microsoft.VisualBasic

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


Public Class TaskActionDetails
    ''' <summary>
    ''' Read by every data method to create a new SqlDatabase, so it has to be set before any of
    ''' them is called.
    ''' </summary>
    Private _strConnectionString As String
    ''' <summary>
    ''' Changed only by Update_AuditLog and Get_LastCorrespondence; Get_ActionDetails leaves it as
    ''' it was.
    ''' </summary>
    Private _intActionCount As Integer
    Private _intRegionID As Integer
    Private _intUserID As Integer
    Private _strUserFirstName As String
    Private _strUserLastName As String
    Private _intTaskID As Integer
    Private _intRecordID As Integer
    Private _intRecordTypeID As Integer
    ''' <summary>
    ''' Held as 1 or 0: Get_ActionDetails stores 1 for a true IsUnRead bit and 0 for false or NULL.
    ''' </summary>
    Private _intIsUnread As Integer
    Private _intFlag As Integer
    ''' <summary>
    ''' Held as 1 or 0, and also 0 when no tbl_RecordReview row matches the action, because the
    ''' subquery then yields NULL.
    ''' </summary>
    Private _intIsForReview As Integer
    Private _intActionID As Integer
    Private _strActionName As String
    ''' <summary>
    ''' Built from TimeWorked as hh:mm:ss followed by " (hh:mm:ss)", or "(not applicable)" when that
    ''' column is NULL.
    ''' </summary>
    Private _strDisplayActionTime As String
    ''' <summary>
    ''' Set to Nothing, which for a Date is DateTime.MinValue, when the column is NULL.
    ''' </summary>
    Private _datActionDate As Date
    Private _datPerformedOn As Date
    ''' <summary>
    ''' Seconds taken unchanged from TimeWorked; 0 when that column is NULL.
    ''' </summary>
    Private _intActionTime As Integer
    Private _strDescription As String
    Private _strMailFrom As String
    Private _strMailTo As String
    Private _strMailCc As String
    Private _strMailBcc As String
    Private _strSubject As String
    ''' <summary>
    ''' Filled from the Notes column.
    ''' </summary>
    Private _strMessage As String

    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set
            _strConnectionString = value
        End Set
    End Property


    ''' <summary>
    ''' Read-only from outside: it shows the count from the last insert or from the last
    ''' Get_LastCorrespondence match.
    ''' </summary>
    Public ReadOnly Property ActionCount() As Integer
        Get
            Return _intActionCount
        End Get
    End Property


    Public Property UserID() As Integer
        Get
            Return _intUserID
        End Get
        Set
            _intUserID = value
        End Set
    End Property


    Public Property Region() As Integer
        Get
            Return _intRegionID
        End Get
        Set
            _intRegionID = value
        End Set
    End Property


    Public Property UserFirstName() As String
        Get
            Return _strUserFirstName
        End Get
        Set
            _strUserFirstName = value
        End Set
    End Property


    Public Property UserLastName() As String
        Get
            Return _strUserLastName
        End Get
        Set
            _strUserLastName = value
        End Set
    End Property


    Public Property TaskID() As Integer
        Get
            Return _intTaskID
        End Get
        Set
            _intTaskID = value
        End Set
    End Property


    Public Property RecordID() As Integer
        Get
            Return _intRecordID
        End Get
        Set
            _intRecordID = value
        End Set
    End Property


    Public Property RecordTypeID() As Integer
        Get
            Return _intRecordTypeID
        End Get
        Set
            _intRecordTypeID = value
        End Set
    End Property


    Public Property ActionID() As Integer
        Get
            Return _intActionID
        End Get
        Set
            _intActionID = value
        End Set
    End Property


    Public Property IsUnread() As Integer
        Get
            Return _intIsUnread
        End Get
        Set
            _intIsUnread = value
        End Set
    End Property


    Public Property ActionName() As String
        Get
            Return _strActionName
        End Get
        Set
            _strActionName = value
        End Set
    End Property


    Public Property Flag() As Integer
        Get
            Return _intFlag
        End Get
        Set
            _intFlag = value
        End Set
    End Property


    Public Property IsForReview() As Integer
        Get
            Return _intIsForReview
        End Get
        Set
            _intIsForReview = value
        End Set
    End Property


    Public Property DisplayActionTime() As String
        Get
            Return _strDisplayActionTime
        End Get
        Set
            _strDisplayActionTime = value
        End Set
    End Property


    Public Property ActionDate() As Date
        Get
            Return _datActionDate
        End Get
        Set
            _datActionDate = value
        End Set
    End Property


    Public Property PerformedOn() As Date
        Get
            Return _datPerformedOn
        End Get
        Set
            _datPerformedOn = value
        End Set
    End Property


    Public Property ActionTime() As Integer
        Get
            Return _intActionTime
        End Get
        Set
            _intActionTime = value
        End Set
    End Property


    Public Property Description() As String
        Get
            Return _strDescription
        End Get
        Set
            _strDescription = value
        End Set
    End Property


    Public Property MailFrom() As String
        Get
            Return _strMailFrom
        End Get
        Set
            _strMailFrom = value
        End Set
    End Property


    Public Property MailTo() As String
        Get
            Return _strMailTo
        End Get
        Set
            _strMailTo = value
        End Set
    End Property


    Public Property MailCc() As String
        Get
            Return _strMailCc
        End Get
        Set
            _strMailCc = value
        End Set
    End Property


    Public Property MailBcc() As String
        Get
            Return _strMailBcc
        End Get
        Set
            _strMailBcc = value
        End Set
    End Property


    Public Property Subject() As String
        Get
            Return _strSubject
        End Get
        Set
            _strSubject = value
        End Set
    End Property


    Public Property Message() As String
        Get
            Return _strMessage
        End Get
        Set
            _strMessage = value
        End Set
    End Property


    ''' <summary>
    ''' Clears IsUnRead on the row with this ActionCount and restamps SysReplication. Returns True
    ''' only when at least one row changed. Any exception inside the Try, such as a failed
    ''' connection or statement, ends in False, so a caller cannot tell "no such row" from "database
    ''' error".
    ''' </summary>
    Public Function MarkAsRead(intActionCount As Integer, intSiteID As Integer) As Boolean
        Dim blnSuccess As Boolean = False
        Dim strSQL As String = String.Empty
        Dim intRepValue As Integer = 0

        ' Example: intSiteID 3 gives 2^3 = 8. Pow returns a Double, and for intSiteID 31 or above
        ' CInt overflows Int32; this runs before the Try, so that exception reaches the caller
        ' instead of producing False.
        intRepValue = CInt(System.Math.Pow(2, intSiteID))

        strSQL = "UPDATE tbl_ActionAudit SET IsUnRead = 0, SysReplication = " & intRepValue.ToString & " WHERE ActionCount = " & intActionCount.ToString

        Try
            Dim db As Database = New SqlDatabase(_strConnectionString)
            Dim intRowCount As Integer = 0

            intRowCount = db.ExecuteNonQuery(CommandType.Text, strSQL)

            ' An ActionCount with no matching row leaves the count at 0, so the method returns
            ' False.
            If intRowCount > 0 Then
                blnSuccess = True
            End If

        Catch ex As Exception
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Sets SendMail to 1 on the row with this ActionCount, with the same SysReplication stamp and
    ''' the same True/False rules as MarkAsRead.
    ''' </summary>
    Public Function MarkForResend(intActionCount As Integer, intSiteID As Integer) As Boolean
        Dim blnSuccess As Boolean = False
        Dim strSQL As String = String.Empty
        Dim intRepValue As Integer = 0

        ' Overflows for intSiteID 31 or above, outside the Try, as in MarkAsRead.
        intRepValue = CInt(System.Math.Pow(2, intSiteID))

        strSQL = "UPDATE tbl_ActionAudit SET SendMail = 1, SysReplication = " & intRepValue.ToString & " WHERE ActionCount = " & intActionCount.ToString

        Try
            Dim db As Database = New SqlDatabase(_strConnectionString)
            Dim intRowCount As Integer = 0

            intRowCount = db.ExecuteNonQuery(CommandType.Text, strSQL)

            If intRowCount > 0 Then
                blnSuccess = True
            End If


        Catch ex As Exception
        End Try

        Return blnSuccess
    End Function


    ''' <summary>
    ''' Inserts one audit row and returns its new ActionCount, also storing it in _intActionCount.
    ''' There is no Try here: a failing counter lookup, geolocation parse or insert throws to the
    ''' caller. Null strings are stored as empty text, and a PerformedOn that is not a date becomes
    ''' the current time.
    ''' </summary>
    Public Function Update_AuditLog(intTaskID As Integer, intRecordID As Integer, intRecordTypeID As Integer, intSiteID As Integer, intActionID As Integer,
    intHDUserID As Integer, strActionDesc As String, strMailFrom As String, strMailTo As String, strMailCc As String, strMailBcc As String, strSubject As String,
    strBodyText As String, strPerformedOn As String, intTotalSecs As Integer, intResolvedByID As Integer, intSendMail As Integer,
    intIsUnRead As Integer, Optional strGeoLocation As String = "") As Integer

        Dim intActionCount As Integer = 0
        Dim strFields As String = String.Empty
        Dim strValues As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim intRepValue As Integer = 0

        Dim objSystemTools As SystemTools = New SystemTools
        objSystemTools.ConnectionString = _strConnectionString
        Dim objGlobalSettings As GlobalSettings = New GlobalSettings

        ' The key is obtained before the insert, so the method knows the number it returns without
        ' reading it back; the UseMasterCounters setting is passed through as it stands.
        intActionCount = objSystemTools.Get_NewActionCount(objGlobalSettings.UseMasterCounters)

        ' Same power-of-two stamp as the Mark methods, so intSiteID 31 or above overflows here
        ' too.
        intRepValue = CInt(System.Math.Pow(2, intSiteID))

        Dim db As Database = New SqlDatabase(_strConnectionString)

        ' Any text IsDate rejects, including an empty string or Nothing, is replaced by the
        ' current local time written in the fixed "yyyyMMdd HH:mm:ss" form with the invariant
        ' culture.
        If IsDate(strPerformedOn) = False Then
            strPerformedOn = Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        End If

        strFields = "(ActionCount, TaskID, RecordID, RecordTypeID, SiteID, ActionID, ActionDate, UserID, Description, MailFrom, MailTo, " &
        "MailCc, MailBcc, Subject, Notes, PerformedOn, TimeWorked, ResUserID, SendMail, IsUnread, SysReplication, GeoLocation)"

        ' Only a value other than empty and the literal "NULL" is converted; "NULL" itself skips
        ' this block and is stored as that text. Input must be "latitude,longitude,accuracy", e.g.
        ' "51.5,-0.12,30" gives Latitude 51.5, Longitude -0.12 and Accuracy 30. Fewer than three
        ' parts throw an index exception, and a non-numeric part fails in CDbl or CInt.
        If strGeoLocation <> "" And strGeoLocation <> "NULL" Then
            Dim arrGeoLocation As String()

            arrGeoLocation = Split(strGeoLocation, ",")
            Dim myLocation As GeoLocation = New GeoLocation
            myLocation.Latitude = CDbl(arrGeoLocation(0))
            myLocation.Longitude = CDbl(arrGeoLocation(1))
            myLocation.Accuracy = CInt(arrGeoLocation(2))

            Using ms As New MemoryStream()
                ' Serializes the GeoLocation object to JSON, and that JSON text replaces the raw
                ' comma-separated input as the value stored.
                Dim jsonFormatter As New System.Runtime.Serialization.Json.DataContractJsonSerializer(myLocation.GetType)
                jsonFormatter.WriteObject(ms, myLocation)
                ' Rewinds to the start so the reader returns the JSON just written rather than
                ' nothing from the end of the stream.
                ms.Position = 0
                Using sr As New StreamReader(ms)
                    strGeoLocation = sr.ReadToEnd
                End Using
            End Using
        End If

        ' Every value is bound as a parameter in the same order as strFields; adding a column
        ' means changing both lists and adding an AddInParameter call.
        strValues = "(@ActionCount, @TaskID, @RecordID, @RecordTypeID, @SiteID, @ActionID, @ActionDate, @UserID, " &
        "@Description, @MailFrom, @MailTo, @MailCc, @MailBcc, @Subject, @Notes, @PerformedOn, @TimeWorked, " &
        "@ResUserID, @SendMail, @IsUnread, @SysReplication, @GeoLocation)"

        strSQL = "INSERT INTO tbl_ActionAudit " & strFields & " VALUES " & strValues

        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@ActionCount", DbType.Int32, intActionCount)
        db.AddInParameter(cmd, "@TaskID", DbType.Int32, intTaskID)
        db.AddInParameter(cmd, "@RecordID", DbType.Int32, intRecordID)
        db.AddInParameter(cmd, "@RecordTypeID", DbType.Int32, intRecordTypeID)
        db.AddInParameter(cmd, "@SiteID", DbType.Int32, intSiteID)
        db.AddInParameter(cmd, "@ActionID", DbType.Int32, intActionID)
        ' ActionDate is always the insert time, independent of strPerformedOn, and is sent as text
        ' in the same fixed format for the server to convert.
        db.AddInParameter(cmd, "@ActionDate", DbType.String, Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
        db.AddInParameter(cmd, "@UserID", DbType.Int32, intHDUserID)
        ' If() turns Nothing into an empty string, so these columns receive empty text rather than
        ' NULL.
        db.AddInParameter(cmd, "@Description", DbType.String, If(strActionDesc, String.Empty))
        db.AddInParameter(cmd, "@MailFrom", DbType.String, If(strMailFrom, String.Empty))
        db.AddInParameter(cmd, "@MailTo", DbType.String, If(strMailTo, String.Empty))
        db.AddInParameter(cmd, "@MailCc", DbType.String, If(strMailCc, String.Empty))
        db.AddInParameter(cmd, "@MailBcc", DbType.String, If(strMailBcc, String.Empty))
        db.AddInParameter(cmd, "@Subject", DbType.String, If(strSubject, String.Empty))
        db.AddInParameter(cmd, "@Notes", DbType.String, If(strBodyText, String.Empty))
        ' strPerformedOn is never Nothing here, because IsDate above replaced any non-date value.
        db.AddInParameter(cmd, "@PerformedOn", DbType.String, If(strPerformedOn, String.Empty))
        db.AddInParameter(cmd, "@TimeWorked", DbType.Int32, intTotalSecs)
        db.AddInParameter(cmd, "@ResUserID", DbType.Int32, intResolvedByID)
        db.AddInParameter(cmd, "@SendMail", DbType.Int32, intSendMail)
        db.AddInParameter(cmd, "@IsUnread", DbType.Int32, intIsUnRead)
        db.AddInParameter(cmd, "@SysReplication", DbType.Int32, intRepValue)
        db.AddInParameter(cmd, "@GeoLocation", DbType.String, If(strGeoLocation, String.Empty))

        ' The row count is not checked; only an exception signals failure.
        db.ExecuteNonQuery(cmd)

        db = Nothing
        objGlobalSettings = Nothing

        ' Set only after the insert has run, so a thrown insert leaves the previous value in
        ' place.
        _intActionCount = intActionCount

        Return intActionCount
    End Function

    ''' <summary>
    ''' Points every tbl_ActionAuditAttach row that carries strUpdateGUID at intActionCount, such as
    ''' the number returned by Update_AuditLog, and returns how many rows changed (0 when none
    ''' match). The GUID is bound as a parameter, while the two integers are written into the
    ''' statement text.
    ''' </summary>
    Public Function CommitAttachments(strUpdateGUID As String, intActionCount As Integer, Optional intTaskID As Integer = -1) As Integer
        Dim strSQL As String = String.Empty

        Dim db As Database = New SqlDatabase(_strConnectionString)

        strSQL = "UPDATE tbl_ActionAuditAttach SET ActionCount = " & intActionCount.ToString & " WHERE UpdateGUID = @UpdateGUID"

        ' The default -1, or any negative value, leaves TaskID out of the filter; 0 or above
        ' limits the update to that task's rows.
        If intTaskID > -1 Then strSQL &= " AND TaskID = " & intTaskID.ToString

        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@UpdateGUID", DbType.String, If(strUpdateGUID, String.Empty))

        Dim intRowCount = db.ExecuteNonQuery(cmd)

        db = Nothing
        Return intRowCount
    End Function

    ''' <summary>
    ''' Loads the row with this ActionCount into the fields and returns True, or returns False and
    ''' leaves every field unchanged when no row comes back. _intActionCount is not touched, so
    ''' ActionCount may not match the row loaded.
    ''' </summary>
    Public Function Get_ActionDetails(intActionCount As Integer) As Boolean
        Dim strSQL As String = String.Empty
        Dim blnSuccess As Boolean = False
        Dim intTime As Integer = 0
        Dim intHours As Integer = 0
        Dim intMinutes As Integer = 0
        Dim intSeconds As Integer = 0
        Dim strHours As String = String.Empty
        Dim strMinutes As String = String.Empty
        Dim strSeconds As String = String.Empty

        ' The INNER JOIN means a row whose ActionID has no tbl_SystemActions entry reads as not
        ' found. The LEFT JOIN keeps rows without a matching user, with NULL names. The review
        ' subquery must return at most one row, or SQL Server raises an error.
        strSQL = "SELECT tbl_ActionAudit.TaskID, tbl_ActionAudit.RecordID, tbl_ActionAudit.RecordTypeID, " &
           "tbl_ActionAudit.ActionID, tbl_ActionAudit.ActionDate, tbl_ActionAudit.PerformedOn, tbl_ActionAudit.TimeWorked, " &
           "tbl_ActionAudit.UserID, tbl_ActionAudit.Description, " &
           "tbl_ActionAudit.Subject, tbl_ActionAudit.Notes, tbl_ActionAudit.MailFrom, " &
           "tbl_ActionAudit.MailTo, tbl_ActionAudit.MailCc, tbl_ActionAudit.MailBcc, " &
           "tbl_Users.FirstName, tbl_Users.LastName, tbl_SystemActions.ActionName, " &
           "tbl_ActionAudit.IsUnRead, tbl_ActionAudit.Flag, " &
           "(SELECT tbl_RecordReview.IsForReview FROM tbl_RecordReview WITH (NOLOCK) " &
           "WHERE tbl_RecordReview.RecordID = tbl_ActionAudit.ActionCount) As IsForReview " &
           "FROM tbl_ActionAudit " &
           "LEFT OUTER JOIN tbl_Users On tbl_ActionAudit.UserID = tbl_Users.UserID " &
           "INNER JOIN tbl_SystemActions On tbl_ActionAudit.ActionID = tbl_SystemActions.ActionID " &
           "WHERE ActionCount = " & intActionCount.ToString

        Dim db As Database = New SqlDatabase(_strConnectionString)
        Dim dr As SqlDataReader

        dr = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        If dr.Read = True Then
            blnSuccess = True

            ' TaskID, ActionID and UserID are assigned without a DBNull check, so a NULL in any of
            ' them raises a cast exception instead of a default.
            _intTaskID = dr("TaskID")

            If Not IsDBNull(dr("RecordID")) Then
                _intRecordID = dr("RecordID")
            Else
                _intRecordID = 0
            End If

            If Not IsDBNull(dr("RecordTypeID")) Then
                _intRecordTypeID = dr("RecordTypeID")
            Else
                _intRecordTypeID = 0
            End If

            _intActionID = dr("ActionID")

            If Not IsDBNull(dr("ActionDate")) Then
                _datActionDate = dr("ActionDate")
            Else
                _datActionDate = Nothing
            End If

            If Not IsDBNull(dr("PerformedOn")) Then
                _datPerformedOn = dr("PerformedOn")
            Else
                _datPerformedOn = Nothing
            End If

            ' Derives the display text from a seconds count; _intActionTime keeps the raw seconds.
            If IsDBNull(dr("TimeWorked")) Then
                intTime = 0
                _intActionTime = 0
                _strDisplayActionTime = "(not applicable)"
            Else
                intTime = dr("TimeWorked")
                _intActionTime = intTime

                ' Int floors the Double quotient before each subtraction. Example: 3725 seconds
                ' gives 1 hour with 125 left, then 2 minutes with 5 left, shown as "01:02:05
                ' (hh:mm:ss)". Hours are not capped, so 360000 seconds shows as 100:00:00.
                intHours = CInt(Int(intTime / 3600))
                intTime -= (intHours * 3600)
                intMinutes = CInt(Int(intTime / 60))
                intTime -= (intMinutes * 60)
                intSeconds = intTime
                strHours = intHours.ToString("00")
                strMinutes = intMinutes.ToString("00")
                strSeconds = intSeconds.ToString("00")

                _strDisplayActionTime = strHours & ":" & strMinutes & ":" & strSeconds & " (hh:mm:ss)"
            End If

            _intUserID = dr("UserID")

            ' Names can be NULL because of the LEFT JOIN to tbl_Users; they become empty strings.
            If Not IsDBNull(dr("FirstName")) Then
                _strUserFirstName = dr("FirstName")
            Else
                _strUserFirstName = ""
            End If

            If Not IsDBNull(dr("LastName")) Then
                _strUserLastName = dr("LastName")
            Else
                _strUserLastName = ""
            End If

            If Not IsDBNull(dr("ActionName")) Then
                _strActionName = dr("ActionName")
            Else
                _strActionName = ""
            End If

            If Not IsDBNull(dr("Description")) Then
                _strDescription = dr("Description")
            Else
                _strDescription = ""
            End If

            If Not IsDBNull(dr("Subject")) Then
                _strSubject = dr("Subject")
            Else
                _strSubject = ""
            End If

            If Not IsDBNull(dr("Notes")) Then
                _strMessage = dr("Notes")
            Else
                _strMessage = ""
            End If

            If Not IsDBNull(dr("MailFrom")) Then
                _strMailFrom = dr("MailFrom")
            Else
                _strMailFrom = ""
            End If

            If Not IsDBNull(dr("MailTo")) Then
                _strMailTo = dr("MailTo")
            Else
                _strMailTo = ""
            End If

            If Not IsDBNull(dr("MailCc")) Then
                _strMailCc = dr("MailCc")
            Else
                _strMailCc = ""
            End If

            If Not IsDBNull(dr("MailBcc")) Then
                _strMailBcc = dr("MailBcc")
            Else
                _strMailBcc = ""
            End If

            If Not IsDBNull(dr("IsUnRead")) Then
                ' The bit column is compared with True; a true bit gives 1 and false gives 0.
                If dr("IsUnRead") = True Then
                    _intIsUnread = 1
                Else
                    _intIsUnread = 0
                End If
            Else
                _intIsUnread = 0
            End If

            If Not IsDBNull(dr("Flag")) Then
                _intFlag = dr("Flag")
            Else
                _intFlag = 0
            End If

            If Not IsDBNull(dr("IsForReview")) Then
                ' 1 only when a review row exists and its IsForReview bit is true.
                If dr("IsForReview") = True Then
                    _intIsForReview = 1
                Else
                    _intIsForReview = 0
                End If
            Else
                _intIsForReview = 0
            End If

        End If

        ' Closes the reader whether or not a row was read.
        dr.Close()
        dr = Nothing

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Loads the most recent action of one kind for a task into the fields and returns True, or
    ''' returns False and leaves the fields unchanged when the task has no such action.
    ''' </summary>
    Public Function Get_LastCorrespondence(intTaskID As Integer, intMode As Integer) As Boolean
        Dim blnSuccess As Boolean = False
        Dim strSQL As String = String.Empty
        Dim strActionCodes As String = String.Empty
        Dim dr As SqlDataReader

        ' Mode 2 selects ActionID 86; mode 1 and every other value fall back to ActionID 76.
        Select Case intMode
            Case 1
                strActionCodes = "(ActionID = 76)"
            Case 2
                strActionCodes = "(ActionID = 86)"
            Case Else
                strActionCodes = "(ActionID = 76)"
        End Select

        ' TOP 1 with ORDER BY ActionDate DESC picks the newest matching row. When dates tie, which
        ' row wins is not defined.
        strSQL = "SELECT TOP 1 tbl_ActionAudit.ActionCount, tbl_ActionAudit.TaskID, tbl_ActionAudit.RecordID, " &
                 "tbl_ActionAudit.RecordTypeID, tbl_ActionAudit.ActionID, tbl_ActionAudit.ActionDate, " &
                 "tbl_ActionAudit.PerformedOn, tbl_ActionAudit.Notes, tbl_ActionAudit.MailFrom, " &
                 "tbl_ActionAudit.MailTo, tbl_ActionAudit.MailCc, tbl_ActionAudit.MailBcc, " &
                 "tbl_ActionAudit.Subject " &
                 "FROM tbl_ActionAudit " &
                 "WHERE " & strActionCodes & " " &
                 "AND TaskID = " & intTaskID.ToString & "ORDER BY ActionDate DESC"

        dr = CType(New SqlDatabase(_strConnectionString).ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        ' Only the selected columns are copied. User names, description, action name, time worked,
        ' IsUnread, Flag and IsForReview keep whatever an earlier call left in them.
        If dr.Read() = True Then
            blnSuccess = True

            ' Unlike Get_ActionDetails, this query returns ActionCount, so the ActionCount
            ' property then points at the row found and can be passed to MarkAsRead or
            ' MarkForResend.
            _intActionCount = dr("ActionCount")

            ' TaskID and ActionID are read without DBNull checks, so a NULL in either raises a
            ' cast exception.
            _intTaskID = dr("TaskID")

            If Not IsDBNull(dr("RecordID")) Then
                _intRecordID = dr("RecordID")
            Else
                _intRecordID = 0
            End If

            If Not IsDBNull(dr("RecordTypeID")) Then
                _intRecordTypeID = dr("RecordTypeID")
            Else
                _intRecordTypeID = 0
            End If

            _intActionID = dr("ActionID")

            If Not IsDBNull(dr("ActionDate")) Then
                _datActionDate = dr("ActionDate")
            Else
                _datActionDate = Nothing
            End If

            If Not IsDBNull(dr("PerformedOn")) Then
                _datPerformedOn = dr("PerformedOn")
            Else
                _datPerformedOn = Nothing
            End If

            If Not IsDBNull(dr("Subject")) Then
                _strSubject = dr("Subject")
            Else
                _strSubject = ""
            End If

            If Not IsDBNull(dr("Notes")) Then
                _strMessage = dr("Notes")
            Else
                _strMessage = ""
            End If

            If Not IsDBNull(dr("MailFrom")) Then
                _strMailFrom = dr("MailFrom")
            Else
                _strMailFrom = ""
            End If

            If Not IsDBNull(dr("MailTo")) Then
                _strMailTo = dr("MailTo")
            Else
                _strMailTo = ""
            End If

            If Not IsDBNull(dr("MailCc")) Then
                _strMailCc = dr("MailCc")
            Else
                _strMailCc = ""
            End If

            If Not IsDBNull(dr("MailBcc")) Then
                _strMailBcc = dr("MailBcc")
            Else
                _strMailBcc = ""
            End If

        End If

        ' Closes the reader on both the found and not-found paths.
        dr.Close()
        dr = Nothing

        Return blnSuccess
    End Function

End Class
