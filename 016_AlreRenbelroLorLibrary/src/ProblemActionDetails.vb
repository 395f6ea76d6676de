' Reads and writes problem audit entries in tbl_ProblemAudit, and holds one entry's values in
' private fields that are exposed as properties. The caller must set ConnectionString first,
' because every data method builds its own SqlDatabase from it. Update_AuditLog inserts a new
' entry and records its action count. CommitAttachments then links pending attachment rows to that
' count. Get_ActionDetails and Get_LastCorrespondence load one stored row into the fields, and
' MarkAsRead and MarkForResend change flags on an existing row, stamping SysReplication with a bit
' derived from the site number.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Xml.XPath
Imports System.IO
Imports System.Data.SqlTypes
Imports System.Runtime.Serialization.Json

''' <summary>
''' Class ProblemActionDetails.
''' </summary>
Public Class ProblemActionDetails
	Private _strConnectionString As String
	''' <summary>
	''' Only Update_AuditLog (the count it inserted) and Get_LastCorrespondence (the count of the
	''' row it found) set this. Get_ActionDetails leaves it unchanged, so after that call it may
	''' still hold an earlier entry's count.
	''' </summary>
	Private _intActionCount As Int32
	Private _intRegionID As Int32
	Private _intUserID As Int32
	Private _strUserFirstName As String
	Private _strUserLastName As String
	Private _intProblemID As Int32
	Private _intLinkID As Int32
       ''' <summary>
       ''' IsUnread, Flag and IsForReview are kept as integers. Get_ActionDetails turns the bit
       ''' columns into 0 or 1 and maps null to 0.
       ''' </summary>
       Private _intIsUnread As Int32
       Private _intFlag As Int32
       Private _intIsForReview As Int32
       Private _intActionID As Int32
	Private _strActionName As String
	''' <summary>
	''' Built only by Get_ActionDetails, either as "hh:mm:ss (hh:mm:ss)" from TimeWorked or as "(not
	''' applicable)" when TimeWorked is null.
	''' </summary>
	Private _strDisplayActionTime As String
	Private _datActionDate As Date
	Private _datPerformedOn As Date
	Private _intActionTime As Integer
	Private _strDescription As String
	Private _strMailFrom As String
	Private _strMailTo As String
	Private _strMailCc As String
	Private _strMailBcc As String
	Private _strSubject As String
	Private _strMessage As String

	''' <summary>
	''' Every data method below reads this when it creates its SqlDatabase, so it must be assigned
	''' before any of them is called.
	''' </summary>
	Public Property ConnectionString() As String
		Get
			Return _strConnectionString
		End Get
		Set(Value As String)
			_strConnectionString = Value
		End Set
	End Property

	''' <summary>
	''' Read-only from outside, so callers can read the count produced by Update_AuditLog or
	''' Get_LastCorrespondence but cannot set it.
	''' </summary>
	Public ReadOnly Property ActionCount() As Int32
		Get
			Return _intActionCount
		End Get
	End Property

	Public Property UserID() As Int32
		Get
			Return _intUserID
		End Get
		Set(Value As Int32)
			_intUserID = Value
		End Set
	End Property

	Public Property Region() As Int32
		Get
			Return _intRegionID
		End Get
		Set(Value As Int32)
			_intRegionID = Value
		End Set
	End Property

	Public Property UserFirstName() As String
		Get
			Return _strUserFirstName
		End Get
		Set(Value As String)
			_strUserFirstName = Value
		End Set
	End Property

	Public Property UserLastName() As String
		Get
			Return _strUserLastName
		End Get
		Set(Value As String)
			_strUserLastName = Value
		End Set
	End Property

	Public Property ProblemID() As Int32
		Get
			Return _intProblemID
		End Get
		Set(Value As Int32)
			_intProblemID = Value
		End Set
	End Property

	Public Property LinkID() As Int32
		Get
			Return _intLinkID
		End Get
		Set(Value As Int32)
			_intLinkID = Value
		End Set
	End Property

       Public Property ActionID() As Int32
           Get
               Return _intActionID
           End Get
           Set(Value As Int32)
               _intActionID = Value
           End Set
       End Property

       Public Property IsUnread() As Int32
           Get
               Return _intIsUnread
           End Get
           Set(Value As Int32)
               _intIsUnread = Value
           End Set
       End Property

       Public Property ActionName() As String
		Get
			Return _strActionName
		End Get
		Set(Value As String)
			_strActionName = Value
		End Set
       End Property

       Public Property Flag() As Int32
           Get
               Return _intFlag
           End Get
           Set(Value As Int32)
               _intFlag = Value
           End Set
       End Property

       Public Property IsForReview() As Int32
           Get
               Return _intIsForReview
           End Get
           Set(Value As Int32)
               _intIsForReview = Value
           End Set
       End Property

       Public Property DisplayActionTime() As String
		Get
			Return _strDisplayActionTime
		End Get
		Set(Value As String)
			_strDisplayActionTime = Value
		End Set
	End Property

	Public Property ActionDate() As Date
		Get
			Return _datActionDate
		End Get
		Set(Value As Date)
			_datActionDate = Value
		End Set
	End Property

	Public Property PerformedOn() As Date
		Get
			Return _datPerformedOn
		End Get
		Set(Value As Date)
			_datPerformedOn = Value
		End Set
	End Property

	Public Property ActionTime() As Integer
		Get
			Return _intActionTime
		End Get
		Set(Value As Integer)
			_intActionTime = Value
		End Set
	End Property

	Public Property Description() As String
		Get
			Return _strDescription
		End Get
		Set(Value As String)
			_strDescription = Value
		End Set
	End Property

	Public Property MailFrom() As String
		Get
			Return _strMailFrom
		End Get
		Set(Value As String)
			_strMailFrom = Value
		End Set
	End Property

	Public Property MailTo() As String
		Get
			Return _strMailTo
		End Get
		Set(Value As String)
			_strMailTo = Value
		End Set
	End Property

	Public Property MailCc() As String
		Get
			Return _strMailCc
		End Get
		Set(Value As String)
			_strMailCc = Value
		End Set
	End Property

	Public Property MailBcc() As String
		Get
			Return _strMailBcc
		End Get
		Set(Value As String)
			_strMailBcc = Value
		End Set
	End Property

	Public Property Subject() As String
		Get
			Return _strSubject
		End Get
		Set(Value As String)
			_strSubject = Value
		End Set
	End Property

	Public Property Message() As String
		Get
			Return _strMessage
		End Get
		Set(Value As String)
			_strMessage = Value
		End Set
	End Property

       ''' <summary>
       ''' Sets IsUnRead to 0 on the row with the given ActionCount and replaces SysReplication with
       ''' the single bit for the site. The result is True only when the update reports at least one
       ''' affected row; an unknown count, or any exception raised inside the Try, gives False.
       ''' </summary>
       Public Function MarkAsRead(ByVal intActionCount As Int32, ByVal intSiteID As Integer) As Boolean
           Dim bolSuccessful As Boolean = False
           Dim strSQL As String = String.Empty
           Dim intSCReplication As Integer = 0
           ' 2 ^ intSiteID is a Double that is converted to Integer, so site 0 gives 1 and site 3
           ' gives 8. Site 31 or higher falls outside the Integer range, so the conversion throws
           ' before the Try block is reached.
           intSCReplication = 2 ^ intSiteID
           strSQL = "UPDATE tbl_ProblemAudit SET IsUnRead = 0, SysReplication = " & intSCReplication.ToString & " WHERE ActionCount = " & intActionCount.ToString
           Dim db As New SqlDatabase(_strConnectionString)

           Try
               ' ExecuteNonQuery returns the affected row count, so a match on ActionCount is what
               ' makes the result True.
               If db.ExecuteNonQuery(CommandType.Text, strSQL) > 0 Then
                   bolSuccessful = True
               End If
           Catch excError As Exception
           End Try

           Return bolSuccessful
       End Function

       ''' <summary>
       ''' Works like MarkAsRead, except it sets SendMail to 1 on the matching row. The same site
       ''' bit replaces SysReplication, and True again means at least one row changed.
       ''' </summary>
       Public Function MarkForResend(ByVal intActionCount As Int32, ByVal intSiteID As Integer) As Boolean
           Dim bolSuccessful As Boolean = False
           Dim strSQL As String = String.Empty
           Dim intSCReplication As Integer = 0
           intSCReplication = 2 ^ intSiteID
           strSQL = "UPDATE tbl_ProblemAudit SET SendMail = 1, SysReplication = " & intSCReplication.ToString & " WHERE ActionCount = " & intActionCount.ToString
           Dim db As New SqlDatabase(_strConnectionString)

           Try
               If db.ExecuteNonQuery(CommandType.Text, strSQL) > 0 Then
                   bolSuccessful = True
               End If
           Catch excError As Exception
           End Try

           Return bolSuccessful
       End Function

       ''' <summary>
       ''' Inserts one audit row and returns its new action count, which is also stored so
       ''' ActionCount reflects it. Text values are embedded as quoted literals, while the date,
       ''' site bit and optional geolocation are derived here before the INSERT is built.
       ''' </summary>
       Public Function Update_AuditLog(ByVal intProblemID As Integer, ByVal intLinkID As Integer, ByVal intSiteID As Integer, ByVal intActionID As Integer, ByVal intHDUserID As Integer, ByVal strActionDesc As String, ByVal strMailFrom As String, ByVal strMailTo As String, ByVal strMailCc As String, ByVal strMailBcc As String, ByVal strSubject As String, ByVal strBodyText As String, ByVal strPerformedOn As String, ByVal intTotalSecs As Integer, ByVal intResolvedByID As Integer, ByVal intSendMail As Integer, ByVal intIsUnRead As Integer, Optional strGeoLocation As String = "") As Integer
           Dim intActionCount As Integer = 0
           Dim strLogValue As String = String.Empty
           Dim strSQL As String = String.Empty
           Dim strInsSyncValue As String = String.Empty
           Dim intSCReplication As Integer = 0
           Dim sysTools As New SystemTools
           sysTools.ConnectionString = _strConnectionString
           Dim gbSettings As New GlobalSettings

           ' The count is obtained before the insert and written explicitly into the ActionCount
           ' column. This lets the method return it without querying the row back, and lets
           ' callers pass it on to CommitAttachments.
           intActionCount = sysTools.Get_NewActionCount(gbSettings.UseMasterCounters)

           ' Same site-bit derivation as MarkAsRead: site 2 gives 4. Here there is no Try, so an
           ' out-of-range site number throws to the caller.
           intSCReplication = 2 ^ intSiteID

           Dim db As New SqlDatabase(_strConnectionString)

           ' An unparseable or empty PerformedOn falls back to the current local time in the same
           ' yyyyMMdd HH:mm:ss form used for ActionDate.
           If IsDate(strPerformedOn) = False Then
               strPerformedOn = Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
           End If

           ' Column order here must match the value order built in strInsSyncValue below, one
           ' value per column, 21 in all.
           strLogValue = "(ActionCount, ProblemID, LinkID, SiteID, ActionID, ActionDate, UserID, Description, MailFrom, MailTo, MailCc, MailBcc, Subject, Notes, PerformedOn, TimeWorked, ResUserID, SendMail, IsUnread, SysReplication, GeoLocation)"

           ' Only a non-empty value other than "NULL" is parsed; those two values are stored as
           ' given. The text must hold at least three comma-separated parts, latitude, longitude
           ' and accuracy; fewer parts cause an index error. The numbers are read with the current
           ' culture's number format.
           If strGeoLocation <> "" And strGeoLocation <> "NULL" Then
               Dim arrGeoLocation As String() = Split(strGeoLocation, ",")
               Dim oGeoLocation As New GeoLocation
               ' For example, "51.5,-0.12,20" gives latitude 51.5, longitude -0.12 and accuracy
               ' 20. CInt rounds a fractional accuracy.
               oGeoLocation.Latitude = CDbl(arrGeoLocation(0))
               oGeoLocation.Longitude = CDbl(arrGeoLocation(1))
               oGeoLocation.Accuracy = CInt(arrGeoLocation(2))

               ' The object is serialized as JSON into memory, and the position is reset to 0 so
               ' the reader starts at the beginning. The JSON text then replaces strGeoLocation
               ' and is stored in the GeoLocation column.
               Using stream As New MemoryStream()
                   Dim ser As New DataContractJsonSerializer(oGeoLocation.GetType())
                   ser.WriteObject(stream, oGeoLocation)
                   stream.Position = 0
                   Using sr As New StreamReader(stream)
                       strGeoLocation = sr.ReadToEnd()
                   End Using
               End Using
           End If

           ' Single quotes in each text value are doubled so they stay inside their N'...' Unicode
           ' literal. ActionDate is always the current local time in yyyyMMdd HH:mm:ss.
           ' strPerformedOn is not quote-doubled; it has either passed IsDate or been replaced
           ' with the current time above.
           strInsSyncValue = "(" & intActionCount.ToString & ", " & intProblemID.ToString & ", " & intLinkID.ToString & ", " & intSiteID.ToString & ", " & intActionID.ToString & ", '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & intHDUserID.ToString & ", N'" & Replace(strActionDesc, "'", "''") & "', N'" & Replace(strMailFrom, "'", "''") & "', N'" & Replace(strMailTo, "'", "''") & "', N'" & Replace(strMailCc, "'", "''") & "', N'" & Replace(strMailBcc, "'", "''") & "', N'" & Replace(strSubject, "'", "''") & "', N'" & Replace(strBodyText, "'", "''") & "', '" & strPerformedOn & "', " & intTotalSecs.ToString & ", " & intResolvedByID.ToString & ", " & intSendMail.ToString & ", " & intIsUnRead.ToString & ", " & intSCReplication.ToString & ", N'" & Replace(strGeoLocation, "'", "''") & "')"
           strSQL = "INSERT INTO tbl_ProblemAudit " & strLogValue & " VALUES " & strInsSyncValue
           ' The affected row count is ignored. A database exception propagates to the caller, and
           ' in that case _intActionCount keeps its previous value.
           db.ExecuteNonQuery(CommandType.Text, strSQL)
           db = Nothing
           gbSettings = Nothing

           _intActionCount = intActionCount

           Return intActionCount
       End Function

       ''' <summary>
       ''' Sets ActionCount on every attachment row whose UpdateGUID matches and returns how many
       ''' rows changed, which can be 0. The GUID is sent as a parameter, while the counts are
       ''' appended as numbers.
       ''' </summary>
       Public Function CommitAttachments(ByVal strUpdateGUID As String, ByVal intActionCount As Integer, Optional intProblemID As Integer = -1) As Integer
           Dim strSQL As String = String.Empty
           Dim db As New SqlDatabase(_strConnectionString)
           Dim intRowsAffected As Integer = 0

           strSQL = "UPDATE tbl_ProblemAuditAttach SET ActionCount = " & intActionCount.ToString & " WHERE UpdateGUID=@UpdateGUID"
           ' The default of -1 skips the ProblemID filter. Any value of 0 or more restricts the
           ' update to that problem as well.
           If intProblemID > -1 Then
               strSQL = strSQL & " AND ProblemID = " & intProblemID.ToString
           End If

           Dim cmdUpdate As DbCommand = db.GetSqlStringCommand(strSQL)
           ' A Nothing GUID is sent as an empty string rather than a null parameter.
           db.AddInParameter(cmdUpdate, "@UpdateGUID", DbType.String, If(strUpdateGUID, String.Empty))
           intRowsAffected = db.ExecuteNonQuery(cmdUpdate)
           db = Nothing

           Return intRowsAffected
       End Function

       ''' <summary>
       ''' Loads the row with the given ActionCount into the fields and returns True if it exists.
       ''' The inner joins to tbl_Users and tbl_SystemActions mean a row whose user or action is
       ''' missing from those tables is not found. When nothing is found, the method returns False
       ''' and every field keeps its earlier value.
       ''' </summary>
       Public Function Get_ActionDetails(ByVal intActionCount As Integer) As Boolean
           Dim strSQL As String = String.Empty
           Dim bolSuccessful As Boolean = False
           Dim intTotalSecs As Int32 = 0
           Dim intHours As Int32 = 0
           Dim intMinutes As Int32 = 0
           Dim intSeconds As Int32 = 0
           Dim strHours As String = String.Empty
           Dim strMinutes As String = String.Empty
           Dim strSeconds As String = String.Empty

           ' The correlated subquery picks IsForReview from tbl_RecordReview for this ActionCount
           ' with RecordTypeID 5. With no review row it yields null, which becomes 0 below.
           strSQL = "SELECT tbl_ProblemAudit.ProblemID, tbl_ProblemAudit.LinkID, tbl_ProblemAudit.ActionID, tbl_ProblemAudit.ActionDate, tbl_ProblemAudit.PerformedOn, tbl_ProblemAudit.TimeWorked, tbl_ProblemAudit.UserID, tbl_ProblemAudit.Description, tbl_ProblemAudit.Subject, tbl_ProblemAudit.Notes, tbl_ProblemAudit.MailFrom, tbl_ProblemAudit.MailTo, tbl_ProblemAudit.MailCc, tbl_ProblemAudit.MailBcc, tbl_Users.FirstName, tbl_Users.LastName, tbl_SystemActions.ActionName, tbl_ProblemAudit.IsUnRead, tbl_ProblemAudit.Flag, (SELECT tbl_RecordReview.IsForReview FROM tbl_RecordReview WITH (NOLOCK) WHERE tbl_RecordReview.RecordID = tbl_ProblemAudit.ActionCount And tbl_RecordReview.RecordTypeID = 5) As IsForReview FROM tbl_ProblemAudit INNER JOIN tbl_Users On tbl_ProblemAudit.UserID = tbl_Users.UserID INNER JOIN tbl_SystemActions On tbl_ProblemAudit.ActionID = tbl_SystemActions.ActionID WHERE ActionCount = " & intActionCount.ToString
           Dim db As New SqlDatabase(_strConnectionString)
           Dim srActions As SqlDataReader = db.ExecuteReader(CommandType.Text, strSQL)

           If srActions.Read Then
               bolSuccessful = True

               ' ProblemID, ActionID and UserID are read without a DBNull check, so those columns
               ' must be non-null. The other columns fall back to 0, Nothing or an empty string.
               _intProblemID = srActions.Item("ProblemID")
               If IsDBNull(srActions.Item("LinkID")) = False Then
                   _intLinkID = srActions.Item("LinkID")
               Else
                   _intLinkID = 0
               End If
               _intActionID = srActions.Item("ActionID")

               If IsDBNull(srActions.Item("ActionDate")) = False Then
                   _datActionDate = srActions.Item("ActionDate")
               Else
                   _datActionDate = Nothing
               End If

               If IsDBNull(srActions.Item("PerformedOn")) = False Then
                   _datPerformedOn = srActions.Item("PerformedOn")
               Else
                   _datPerformedOn = Nothing
               End If

               ' A null TimeWorked is kept apart from zero seconds. Null shows "(not applicable)",
               ' while 0 gives "00:00:00 (hh:mm:ss)".
               If IsDBNull(srActions.Item("TimeWorked")) = True Then
                   intTotalSecs = 0
                   _intActionTime = 0
                   _strDisplayActionTime = "(not applicable)"
               Else
                   intTotalSecs = srActions.Item("TimeWorked")
                   _intActionTime = intTotalSecs

                   ' The seconds are split into hours, minutes and seconds by floored division.
                   ' For example, 3725 gives 1 hour with 125 left, then 2 minutes with 5 left, so
                   ' the display is "01:02:05 (hh:mm:ss)".
                   intHours = Int(intTotalSecs / 3600)
                   intTotalSecs = intTotalSecs - (intHours * 3600)
                   intMinutes = Int(intTotalSecs / 60)
                   intTotalSecs = intTotalSecs - (intMinutes * 60)
                   intSeconds = intTotalSecs

                   ' The "00" format pads to two digits but does not truncate, so 100 or more
                   ' hours prints three or more digits.
                   strHours = intHours.ToString("00")
                   strMinutes = intMinutes.ToString("00")
                   strSeconds = intSeconds.ToString("00")

                   _strDisplayActionTime = strHours & ":" & strMinutes & ":" & strSeconds & " (hh:mm:ss)"
               End If

               _intUserID = srActions.Item("UserID")
               If IsDBNull(srActions.Item("FirstName")) = False Then
                   _strUserFirstName = srActions.Item("FirstName")
               Else
                   _strUserFirstName = ""
               End If
               If IsDBNull(srActions.Item("LastName")) = False Then
                   _strUserLastName = srActions.Item("LastName")
               Else
                   _strUserLastName = ""
               End If

               If IsDBNull(srActions.Item("ActionName")) = False Then
                   _strActionName = srActions.Item("ActionName")
               Else
                   _strActionName = ""
               End If

               If IsDBNull(srActions.Item("Description")) = False Then
                   _strDescription = srActions.Item("Description")
               Else
                   _strDescription = ""
               End If

               If IsDBNull(srActions.Item("Subject")) = False Then
                   _strSubject = srActions.Item("Subject")
               Else
                   _strSubject = ""
               End If

               If IsDBNull(srActions.Item("Notes")) = False Then
                   _strMessage = srActions.Item("Notes")
               Else
                   _strMessage = ""
               End If

               If IsDBNull(srActions.Item("MailFrom")) = False Then
                   _strMailFrom = srActions.Item("MailFrom")
               Else
                   _strMailFrom = ""
               End If

               If IsDBNull(srActions.Item("MailTo")) = False Then
                   _strMailTo = srActions.Item("MailTo")
               Else
                   _strMailTo = ""
               End If

               If IsDBNull(srActions.Item("MailCc")) = False Then
                   _strMailCc = srActions.Item("MailCc")
               Else
                   _strMailCc = ""
               End If

               If IsDBNull(srActions.Item("MailBcc")) = False Then
                   _strMailBcc = srActions.Item("MailBcc")
               Else
                   _strMailBcc = ""
               End If

               ' The bit column is compared with True and stored as 1 or 0. Null is treated the
               ' same as not unread.
               If IsDBNull(srActions.Item("IsUnRead")) = False Then
                   If srActions.Item("IsUnRead") = True Then
                       _intIsUnread = 1
                   Else
                       _intIsUnread = 0
                   End If
               Else
                   _intIsUnread = 0
               End If

               If IsDBNull(srActions.Item("Flag")) = False Then
                   _intFlag = srActions.Item("Flag")
               Else
                   _intFlag = 0
               End If

               If IsDBNull(srActions.Item("IsForReview")) = False Then
                   If srActions.Item("IsForReview") = True Then
                       _intIsForReview = 1
                   Else
                       _intIsForReview = 0
                   End If
               Else
                   _intIsForReview = 0
               End If
           End If
           ' The reader is closed on both the found and not-found paths, so the connection is
           ' released before returning.
           srActions.Close()
           srActions = Nothing

           Return bolSuccessful
       End Function

       ''' <summary>
       ''' Finds the newest audit row for the problem among the ActionIDs chosen by intMode, ordered
       ''' by ActionDate, and loads its mail fields into this object. It also sets ActionCount. It
       ''' does not touch user names, action name, description, worked time or the 0/1 flags, which
       ''' keep whatever an earlier call stored.
       ''' </summary>
       Public Function Get_LastCorrespondence(ByVal intProblemID As Integer, ByVal intMode As Integer) As Boolean
           Dim bolSuccessful As Boolean = False
           Dim strSQL As String = String.Empty
           Dim strWhere As String = String.Empty
           Dim sdrActions As SqlDataReader

           ' Mode 1 matches ActionID 132 or 133, mode 2 matches 128, 139 or 134, and any other
           ' value, including 0, matches only 133.
           Select Case intMode
               Case 1
                   strWhere = "(ActionID = 132 OR ActionID = 133)"
               Case 2
                   strWhere = "(ActionID IN (128, 139, 134))"
               Case Else
                   strWhere = "(ActionID = 133)"
           End Select

           ' TOP 1 combined with ORDER BY ActionDate DESC keeps only the latest matching row. When
           ' two rows share the newest date, which of them is returned is not fixed.
           strSQL = "SELECT TOP 1 tbl_ProblemAudit.ActionCount, tbl_ProblemAudit.ProblemID, tbl_ProblemAudit.LinkID, tbl_ProblemAudit.ActionID, tbl_ProblemAudit.ActionDate, tbl_ProblemAudit.PerformedOn, tbl_ProblemAudit.Notes, tbl_ProblemAudit.MailFrom, tbl_ProblemAudit.MailTo, tbl_ProblemAudit.MailCc, tbl_ProblemAudit.MailBcc, tbl_ProblemAudit.Subject FROM tbl_ProblemAudit WHERE " & strWhere & " AND ProblemID = " & intProblemID.ToString & "ORDER BY ActionDate DESC"
           Dim db As New SqlDatabase(_strConnectionString)
           sdrActions = db.ExecuteReader(CommandType.Text, strSQL)

           If sdrActions.Read = True Then
               bolSuccessful = True

               ' ActionCount, ProblemID and ActionID are read without a DBNull check; the text and
               ' date columns below fall back to empty strings or Nothing.
               _intActionCount = sdrActions.Item("ActionCount")
               _intProblemID = sdrActions.Item("ProblemID")
               If IsDBNull(sdrActions.Item("LinkID")) = False Then
                   _intLinkID = sdrActions.Item("LinkID")
               Else
                   _intLinkID = 0
               End If
               _intActionID = sdrActions.Item("ActionID")

               If IsDBNull(sdrActions.Item("ActionDate")) = False Then
                   _datActionDate = sdrActions.Item("ActionDate")
               Else
                   _datActionDate = Nothing
               End If

               If IsDBNull(sdrActions.Item("PerformedOn")) = False Then
                   _datPerformedOn = sdrActions.Item("PerformedOn")
               Else
                   _datPerformedOn = Nothing
               End If

               If IsDBNull(sdrActions.Item("Subject")) = False Then
                   _strSubject = sdrActions.Item("Subject")
               Else
                   _strSubject = ""
               End If

               If IsDBNull(sdrActions.Item("Notes")) = False Then
                   _strMessage = sdrActions.Item("Notes")
               Else
                   _strMessage = ""
               End If

               If IsDBNull(sdrActions.Item("MailFrom")) = False Then
                   _strMailFrom = sdrActions.Item("MailFrom")
               Else
                   _strMailFrom = ""
               End If

               If IsDBNull(sdrActions.Item("MailTo")) = False Then
                   _strMailTo = sdrActions.Item("MailTo")
               Else
                   _strMailTo = ""
               End If

               If IsDBNull(sdrActions.Item("MailCc")) = False Then
                   _strMailCc = sdrActions.Item("MailCc")
               Else
                   _strMailCc = ""
               End If

               If IsDBNull(sdrActions.Item("MailBcc")) = False Then
                   _strMailBcc = sdrActions.Item("MailBcc")
               Else
                   _strMailBcc = ""
               End If
           End If
           ' The reader is closed whether or not a row was read. A False result means no row
           ' matched, and the fields are left unchanged.
           sdrActions.Close()
           sdrActions = Nothing

           Return bolSuccessful
       End Function
   End Class
