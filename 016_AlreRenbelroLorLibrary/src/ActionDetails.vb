' Reads and writes rows of tbl_CallAudit, the action log kept for each call, and holds the last
' row loaded in its fields, which the properties expose. ConnectionString has to be set before any
' method runs, because each method builds its own SqlDatabase from it. Update_AuditLog inserts a
' new row and returns its number, which CommitAttachments can then write onto staged attachment
' rows. Get_ActionDetails and Get_LastCorrespondence fill the fields from a single row and return
' False when none matches. MarkAsRead and MarkForResend change flags on an existing row by its
' number.
#Region " Imports "

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Json
Imports System.IO

#End Region

Public Class ActionDetails

#Region " Variables "

  ''' <summary>
  ''' Every SqlDatabase in this class is built from this string, so it must be set before any method
  ''' is called.
  ''' </summary>
  Private _strConnectionString As String
  ''' <summary>
  ''' Only Update_AuditLog and Get_LastCorrespondence set this, which is why ActionCount has no
  ''' setter; Get_ActionDetails takes the number as an argument and leaves this field as it was.
  ''' </summary>
  Private _intActionCount As Integer
  ''' <summary>
  ''' No method in this class reads or writes this field; only the Region property uses it.
  ''' </summary>
  Private _intRegionID As Integer
  Private _intUserID As Integer
  Private _strUserFirstName As String
  Private _strUserLastName As String
  Private _intCallID As Integer
  Private _intLinkID As Integer
  ''' <summary>
  ''' Get_ActionDetails stores 1 or 0 here from the bit column, and stores 0 when the column is
  ''' NULL.
  ''' </summary>
  Private _intIsUnread As Integer
  Private _intFlag As Integer
  ''' <summary>
  ''' Get_ActionDetails sets 1 only when a review row of record type 3 exists with its flag true,
  ''' and 0 otherwise.
  ''' </summary>
  Private _intIsForReview As Integer
  Private _intActionID As Integer
  Private _strActionName As String
  ''' <summary>
  ''' Text built by Get_ActionDetails, for example "01:02:05 (hh:mm:ss)", or "(Not applicable)" when
  ''' TimeWorked is NULL.
  ''' </summary>
  Private _strDisplayActionTime As String
  ''' <summary>
  ''' Date.MinValue stands for a NULL date after either load method runs.
  ''' </summary>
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

#End Region

  '-----------------------------------------------------------------------------

#Region " Properties "

  Property ConnectionString() As String
    Get
      Return _strConnectionString
    End Get
    Set(value As String)
      _strConnectionString = value
    End Set
  End Property

  ''' <summary>
  ''' Holds the number of the row inserted by Update_AuditLog or found by Get_LastCorrespondence.
  ''' </summary>
  ReadOnly Property ActionCount() As Integer
    Get
      Return _intActionCount
    End Get
  End Property

  Property UserID() As Integer
    Get
      Return _intUserID
    End Get
    Set(Value As Integer)
      _intUserID = Value
    End Set
  End Property

  Property Region() As Integer
    Get
      Return _intRegionID
    End Get
    Set(Value As Integer)
      _intRegionID = Value
    End Set
  End Property

  Property UserFirstName() As String
    Get
      Return _strUserFirstName
    End Get
    Set(value As String)
      _strUserFirstName = value
    End Set
  End Property

  Property UserLastName() As String
    Get
      Return _strUserLastName
    End Get
    Set(value As String)
      _strUserLastName = value
    End Set
  End Property

  Property CallID() As Integer
    Get
      Return _intCallID
    End Get
    Set(Value As Integer)
      _intCallID = Value
    End Set
  End Property

  Property LinkID() As Integer
    Get
      Return _intLinkID
    End Get
    Set(Value As Integer)
      _intLinkID = Value
    End Set
  End Property

  Property ActionID() As Integer
    Get
      Return _intActionID
    End Get
    Set(Value As Integer)
      _intActionID = Value
    End Set
  End Property

  ''' <summary>
  ''' After Get_ActionDetails this is 1 or 0, not a raw database value.
  ''' </summary>
  Property IsUnread() As Integer
    Get
      Return _intIsUnread
    End Get
    Set(Value As Integer)
      _intIsUnread = Value
    End Set
  End Property

  Property ActionName() As String
    Get
      Return _strActionName
    End Get
    Set(value As String)
      _strActionName = value
    End Set
  End Property

  Property Flag() As Integer
    Get
      Return _intFlag
    End Get
    Set(Value As Integer)
      _intFlag = Value
    End Set
  End Property

  Property IsForReview() As Integer
    Get
      Return _intIsForReview
    End Get
    Set(Value As Integer)
      _intIsForReview = Value
    End Set
  End Property

  ''' <summary>
  ''' Only Get_ActionDetails fills this; Get_LastCorrespondence does not touch it.
  ''' </summary>
  Property DisplayActionTime() As String
    Get
      Return _strDisplayActionTime
    End Get
    Set(value As String)
      _strDisplayActionTime = value
    End Set
  End Property

  Property ActionDate() As Date
    Get
      Return _datActionDate
    End Get
    Set(Value As Date)
      _datActionDate = Value
    End Set
  End Property

  Property PerformedOn() As Date
    Get
      Return _datPerformedOn
    End Get
    Set(Value As Date)
      _datPerformedOn = Value
    End Set
  End Property

  ''' <summary>
  ''' Raw seconds from TimeWorked, with 0 when the column is NULL.
  ''' </summary>
  Property ActionTime() As Integer
    Get
      Return _intActionTime
    End Get
    Set(Value As Integer)
      _intActionTime = Value
    End Set
  End Property

  Property Description() As String
    Get
      Return _strDescription
    End Get
    Set(value As String)
      _strDescription = value
    End Set
  End Property

  Property MailFrom() As String
    Get
      Return _strMailFrom
    End Get
    Set(value As String)
      _strMailFrom = value
    End Set
  End Property

  Property MailTo() As String
    Get
      Return _strMailTo
    End Get
    Set(value As String)
      _strMailTo = value
    End Set
  End Property

  Property MailCc() As String
    Get
      Return _strMailCc
    End Get
    Set(value As String)
      _strMailCc = value
    End Set
  End Property

  Property MailBcc() As String
    Get
      Return _strMailBcc
    End Get
    Set(value As String)
      _strMailBcc = value
    End Set
  End Property

  Property Subject() As String
    Get
      Return _strSubject
    End Get
    Set(value As String)
      _strSubject = value
    End Set
  End Property

  Property Message() As String
    Get
      Return _strMessage
    End Get
    Set(value As String)
      _strMessage = value
    End Set
  End Property

#End Region

  '-----------------------------------------------------------------------------

#Region " Methods "

  ''' <summary>
  ''' Clears the unread flag on one audit row. It returns True only when at least one row was
  ''' updated. Any database exception is swallowed and gives False.
  ''' </summary>
  Public Function MarkAsRead(intActionCount As Integer, intSiteID As Integer) As Boolean

    Dim blnReturnCode As Boolean = False
    Dim strSQL As String = ""
    Dim intBitMaskForSys As Integer = 0

    ' syncing enhancement
    intBitMaskForSys = 2 ^ intSiteID

    ' SysReplication is overwritten rather than combined, so the row keeps only the bit of this
    ' site. Site 3, for example, gives 2 ^ 3 = 8.
    strSQL = "UPDATE tbl_CallAudit SET IsUnRead = 0, SysReplication = " & intBitMaskForSys.ToString & " WHERE ActionCount = " & intActionCount.ToString

    Try
      Dim dbase As New SqlDatabase(_strConnectionString)
      Dim intRec As Integer = dbase.ExecuteNonQuery(CommandType.Text, strSQL)

      ' An unknown ActionCount updates no rows and so returns False, the same result as a failure.
      If intRec > 0 Then
        blnReturnCode = True
      End If

    Catch ex As Exception

    End Try

    Return blnReturnCode

  End Function

  ''' <summary>
  ''' Sets SendMail to 1 on one audit row and overwrites its SysReplication bit in the same way as
  ''' MarkAsRead. It returns False both when no row matches and when the database throws.
  ''' </summary>
  Public Function MarkForResend(intActionCount As Integer, intSiteID As Integer) As Boolean

    Dim blnReturnCode As Boolean = False
    Dim strSQL As String = ""
    Dim intBitMaskForSys As Integer = 0

    ' syncing enhancement
    intBitMaskForSys = 2 ^ intSiteID

    strSQL = "UPDATE tbl_CallAudit SET SendMail = 1, SysReplication = " & intBitMaskForSys.ToString & " WHERE ActionCount = " & intActionCount.ToString

    Try
      Dim dbase As New SqlDatabase(_strConnectionString)
      Dim intRec As Integer = dbase.ExecuteNonQuery(CommandType.Text,
        strSQL)

      If intRec > 0 Then
        blnReturnCode = True
      End If

    Catch ex As Exception

    End Try

    Return blnReturnCode

  End Function

  ''' <summary>
  ''' Inserts one audit row and returns the new ActionCount, which it also stores for the
  ''' ActionCount property. Unlike the Mark methods, it does not catch database exceptions, so a
  ''' failed insert reaches the caller. Null strings are stored as empty strings.
  ''' </summary>
  Public Function Update_AuditLog(ByVal intCallID As Integer, ByVal intLinkID As Integer,
          ByVal intSiteID As Integer, ByVal intActionID As Integer, ByVal intHDUserID As Integer,
          ByVal strActionDesc As String, ByVal strMailFrom As String, ByVal strMailTo As String,
          ByVal strMailCc As String, ByVal strMailBcc As String, ByVal strSubject As String, ByVal strBodyText As String,
          ByVal strPerformedOn As String, ByVal intTotalSecs As Integer, ByVal intResolvedByID As Integer,
          ByVal intSendMail As Integer, ByVal intIsUnRead As Integer, Optional strGeoLocation As String = "") As Integer

    Dim intNewActionCount As Integer = 0
    Dim strFields As String = ""
    Dim strValues As String = ""
    Dim strSQL As String = ""
    Dim intBitMaskForSys As Integer = 0

    '----------------------------------------------------
    ' Update params

    Dim objTools As New SystemTools

    objTools.ConnectionString = _strConnectionString

    '-------------------------
    ' Get a new Action Count incrementor
    Dim objSettings As New GlobalSettings
    ' The row number comes from SystemTools rather than from the database on insert, so the value
    ' is known before the INSERT runs and can be returned and reused.
    intNewActionCount = objTools.Get_NewActionCount(objSettings.UseMasterCounters)
    ' syncing enhancement
    intBitMaskForSys = 2 ^ intSiteID

    '-------------------------

    Dim objDataBase As New SqlDatabase(_strConnectionString)
    ' A PerformedOn value that cannot be read as a date is replaced by the current local time as
    ' text in yyyyMMdd HH:mm:ss form, for example "20240105 14:30:00". The same invariant format
    ' is used for ActionDate, so both reach the server as text.
    If Not IsDate(strPerformedOn) Then strPerformedOn = Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)

    strFields = "(ActionCount, CallID, LinkID, SiteID, ActionID, ActionDate, UserID, Description, " &
                  "MailFrom, MailTo, MailCc, MailBcc, Subject, Notes, " &
                  "PerformedOn, TimeWorked, ResUserID, SendMail, IsUnread, SysReplication, GeoLocation)"

    ' The literal text "NULL" skips the conversion and is stored unchanged, as is an empty string.
    If strGeoLocation <> "" And strGeoLocation <> "NULL" Then

      ' The input must be "latitude,longitude,accuracy". With fewer than three comma-separated
      ' parts, the index on the next lines throws before any insert.
      Dim arrCoordinates() As String = Split(strGeoLocation, ",")
      Dim geoloc As New GeoLocation

      geoloc.Latitude = arrCoordinates(0)
      geoloc.Longitude = arrCoordinates(1)
      geoloc.Accuracy = arrCoordinates(2)

      ' Turns the GeoLocation object into JSON text in memory. The stream is rewound before
      ' reading, so the reader starts at the first byte written.
      Using ms As MemoryStream = New MemoryStream()
        Dim ser As New DataContractJsonSerializer(geoloc.GetType())

        ser.WriteObject(ms, geoloc)
        ms.Position = 0

        Using sr As New StreamReader(ms)
          strGeoLocation = sr.ReadToEnd()
        End Using
      End Using


    End If


    strValues = "(@ActionCount, @CallID, @LinkID, @SiteID, @ActionID, @ActionDate, @UserID, @Description, " &
                  "@MailFrom, @MailTo, @MailCc, @MailBcc, @Subject, @Notes, " &
                  "@PerformedOn, @TimeWorked, @ResUserID, @SendMail, @IsUnread, @SysReplication, @GeoLocation)"


    ' Every value goes in as a parameter, so text such as mail bodies and subjects needs no
    ' quoting.
    strSQL = "INSERT INTO tbl_CallAudit " & strFields & " VALUES " & strValues

    ' The parameter names match the placeholders in strValues one for one. A placeholder added
    ' without its AddInParameter call makes the insert fail.
    Dim cmd As DbCommand = objDataBase.GetSqlStringCommand(strSQL)
    objDataBase.AddInParameter(cmd, "@ActionCount", DbType.Int32, intNewActionCount)
    objDataBase.AddInParameter(cmd, "@CallID", DbType.Int32, intCallID)
    objDataBase.AddInParameter(cmd, "@LinkID", DbType.Int32, intLinkID)
    objDataBase.AddInParameter(cmd, "@SiteID", DbType.Int32, intSiteID)
    objDataBase.AddInParameter(cmd, "@ActionID", DbType.Int32, intActionID)
    objDataBase.AddInParameter(cmd, "@ActionDate", DbType.AnsiString, Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
    objDataBase.AddInParameter(cmd, "@UserID", DbType.Int32, intHDUserID)
    objDataBase.AddInParameter(cmd, "@Description", DbType.String, If(strActionDesc, ""))
    objDataBase.AddInParameter(cmd, "@MailFrom", DbType.String, If(strMailFrom, ""))
    objDataBase.AddInParameter(cmd, "@MailTo", DbType.String, If(strMailTo, ""))
    objDataBase.AddInParameter(cmd, "@MailCc", DbType.String, If(strMailCc, ""))
    objDataBase.AddInParameter(cmd, "@MailBcc", DbType.String, If(strMailBcc, ""))
    objDataBase.AddInParameter(cmd, "@Subject", DbType.String, If(strSubject, ""))
    objDataBase.AddInParameter(cmd, "@Notes", DbType.String, If(strBodyText, ""))
    objDataBase.AddInParameter(cmd, "@PerformedOn", DbType.AnsiString, strPerformedOn)
    objDataBase.AddInParameter(cmd, "@TimeWorked", DbType.Int32, intTotalSecs)
    objDataBase.AddInParameter(cmd, "@ResUserID", DbType.Int32, intResolvedByID)
    objDataBase.AddInParameter(cmd, "@SendMail", DbType.Int32, intSendMail)
    objDataBase.AddInParameter(cmd, "@IsUnread", DbType.Int32, intIsUnRead)
    objDataBase.AddInParameter(cmd, "@SysReplication", DbType.Int32, intBitMaskForSys)
    objDataBase.AddInParameter(cmd, "@GeoLocation", DbType.String, If(strGeoLocation, ""))

    Call objDataBase.ExecuteNonQuery(cmd)

    objDataBase = Nothing

    objSettings = Nothing

    ' Stored only after the insert returns, so a thrown exception leaves the previous ActionCount
    ' in place.
    _intActionCount = intNewActionCount

    Return intNewActionCount

  End Function

  ''' <summary>
  ''' Writes an action number onto the attachment rows staged under one UpdateGUID, such as the
  ''' number Update_AuditLog returns, and returns how many rows changed. With the default intCallID
  ''' of -1 the rows are matched by GUID alone; a value of 0 or above also limits them to that call.
  ''' Database errors are not caught.
  ''' </summary>
  Public Function CommitAttachments(ByVal strUpdateGUID As String, ByVal intActionCount As Integer,
          Optional ByVal intCallID As Integer = -1) As Integer

    Dim intRecordsChanged As Integer = 0
    Dim strSQL As String = ""

    Dim objDatabase As New SqlDatabase(_strConnectionString)

    strSQL = "UPDATE tbl_CallAuditAttach SET ActionCount = " & intActionCount.ToString &
              " WHERE UpdateGUID=@UpdateGUID"

    If intCallID > -1 Then strSQL = strSQL & " AND CallID = " & intCallID.ToString

    Dim cmd As DbCommand = objDatabase.GetSqlStringCommand(strSQL)
    ' A null GUID is sent as an empty string, so it matches only rows whose UpdateGUID is empty.
    objDatabase.AddInParameter(cmd, "@UpdateGUID", DbType.String, If(strUpdateGUID, ""))

    intRecordsChanged = objDatabase.ExecuteNonQuery(cmd)

    objDatabase = Nothing

    Return intRecordsChanged

  End Function

  ''' <summary>
  ''' Loads one audit row with the user's name, the action name and the review flag into the fields,
  ''' and returns True when a row was found. The inner joins mean that a row whose UserID or
  ''' ActionID has no match in tbl_Users or tbl_SystemActions is treated as not found. When nothing
  ''' is found the fields keep their earlier values.
  ''' </summary>
  Public Function Get_ActionDetails(ByVal intActionCount As Integer) As Boolean

    Dim blnReturnCode As Boolean = False
    Dim strSQL As String

    ' get the long version of the actionID, we are not viewing individual actionIDs here, we need full details

    strSQL = "SELECT tbl_CallAudit.CallID, tbl_CallAudit.LinkID, tbl_CallAudit.ActionID, tbl_CallAudit.ActionDate, " &
         "tbl_CallAudit.PerformedOn, tbl_CallAudit.TimeWorked, tbl_CallAudit.UserID, tbl_CallAudit.Description, " &
         "tbl_CallAudit.Subject, tbl_CallAudit.Notes, tbl_CallAudit.MailFrom, tbl_CallAudit.MailTo, tbl_CallAudit.MailCc, tbl_CallAudit.MailBcc, tbl_Users.FirstName, tbl_Users.LastName, tbl_SystemActions.ActionName, " &
          "tbl_CallAudit.IsUnRead, tbl_CallAudit.Flag, " &
          "(SELECT tbl_RecordReview.IsForReview FROM tbl_RecordReview WITH (NOLOCK) WHERE tbl_RecordReview.RecordID = tbl_CallAudit.ActionCount And tbl_RecordReview.RecordTypeID = 3) As IsForReview " &
         "FROM tbl_CallAudit WITH (NOLOCK) " &
         "INNER JOIN tbl_Users On tbl_CallAudit.UserID = tbl_Users.UserID " &
         "INNER JOIN tbl_SystemActions On tbl_CallAudit.ActionID = tbl_SystemActions.ActionID " &
         "WHERE ActionCount = " & intActionCount.ToString

    Dim dbase As New SqlDatabase(_strConnectionString)

    ' The reader opens outside the Try, so the Finally below closes only a reader that was
    ' actually opened.
    Dim dtr As SqlDataReader = dbase.ExecuteReader(CommandType.Text, strSQL)

    Try
    If dtr.Read Then

      blnReturnCode = True

      ' CallID, ActionID and UserID are read without a NULL check, so the query is expected to
      ' return a value for each of them.
      _intCallID = dtr("CallID")

      If Not IsDBNull(dtr("LinkID")) Then
        _intLinkID = dtr("LinkID")
      Else
        _intLinkID = 0
      End If

      _intActionID = dtr("ActionID")

      If Not IsDBNull(dtr("ActionDate")) Then
        _datActionDate = dtr("ActionDate")
      Else
        _datActionDate = Date.MinValue
      End If

      If Not IsDBNull(dtr("PerformedOn")) Then
        _datPerformedOn = dtr("PerformedOn")
      Else
        _datPerformedOn = Date.MinValue
      End If

      ' we need to show in a format of hh:mm:ss, so do a little conversion first

      Dim actionTotalSecs As Integer = 0
      Dim actionHours As Integer = 0
      Dim actionMins As Integer = 0
      Dim actionSecs As Integer = 0
      Dim actionTotalHrs As String = ""
      Dim actionTotalMins As String = ""
      Dim actionTotalSeconds As String = ""

      If IsDBNull(dtr("TimeWorked")) Then
        actionTotalSecs = 0
        _intActionTime = 0
        _strDisplayActionTime = "(Not applicable)"
      Else
        actionTotalSecs = dtr("TimeWorked")
        _intActionTime = actionTotalSecs

        ' Splits the seconds into whole hours, then minutes, then leftover seconds. For 3725,
        ' hours = 1 leaves 125, minutes = 2 leaves 5, which shows as "01:02:05". Format "00" pads
        ' to two digits but does not cut longer values, so 100 hours shows as "100".
        actionHours = Int(actionTotalSecs / 3600)
        actionTotalSecs = actionTotalSecs - (actionHours * 3600)
        actionMins = Int(actionTotalSecs / 60)
        actionTotalSecs = actionTotalSecs - (actionMins * 60)
        actionSecs = actionTotalSecs
        actionTotalHrs = actionHours.ToString("00")
        actionTotalMins = actionMins.ToString("00")
        actionTotalSeconds = actionSecs.ToString("00")

        _strDisplayActionTime = actionTotalHrs & ":" & actionTotalMins & ":" & actionTotalSeconds & " (" &
                                  "hh:mm:ss)"

      End If

      _intUserID = dtr("UserID")

      If Not IsDBNull(dtr("FirstName")) Then
        _strUserFirstName = dtr("FirstName")
      Else
        _strUserFirstName = ""
      End If

      If Not IsDBNull(dtr("LastName")) Then
        _strUserLastName = dtr("LastName")
      Else
        _strUserLastName = ""
      End If

      If Not IsDBNull(dtr("ActionName")) Then
        _strActionName = dtr("ActionName")
      Else
        _strActionName = ""
      End If

      If Not IsDBNull(dtr("Description")) Then
        _strDescription = dtr("Description")
      Else
        _strDescription = ""
      End If

      If Not IsDBNull(dtr("Subject")) Then
        _strSubject = dtr("Subject")
      Else
        _strSubject = ""
      End If

      If Not IsDBNull(dtr("Notes")) Then
        _strMessage = dtr("Notes")
      Else
        _strMessage = ""
      End If

      If Not IsDBNull(dtr("MailFrom")) Then
        _strMailFrom = dtr("MailFrom")
      Else
        _strMailFrom = ""
      End If

      If Not IsDBNull(dtr("MailTo")) Then
        _strMailTo = dtr("MailTo")
      Else
        _strMailTo = ""
      End If

      If Not IsDBNull(dtr("MailCc")) Then
        _strMailCc = dtr("MailCc")
      Else
        _strMailCc = ""
      End If

      If Not IsDBNull(dtr("MailBcc")) Then
        _strMailBcc = dtr("MailBcc")
      Else
        _strMailBcc = ""
      End If


      If Not IsDBNull(dtr("IsUnRead")) Then
        ' The bit column comes back as a Boolean, which is mapped to the 1 or 0 that the Integer
        ' field holds.
        If dtr("IsUnRead") = True Then
          _intIsUnread = 1
        Else
          _intIsUnread = 0
        End If
      Else
        _intIsUnread = 0
      End If

      If Not IsDBNull(dtr("Flag")) Then
        _intFlag = dtr("Flag")
      Else
        _intFlag = 0
      End If

      ' The subquery gives NULL when no review row exists for this action, which counts the same
      ' as not for review.
      If Not IsDBNull(dtr("IsForReview")) Then
        If dtr("IsForReview") = True Then
          _intIsForReview = 1
        Else
          _intIsForReview = 0
        End If
      Else
        _intIsForReview = 0
      End If

    End If

    Finally
      ' Runs on success, on no row and on a conversion exception, so the connection behind the
      ' reader is released in every case.
      dtr.Close()
      dtr = Nothing
    End Try

    Return blnReturnCode

  End Function

  ''' <summary>
  ''' Finds the newest audit row of the chosen kinds for one call and loads it into the fields,
  ''' including ActionCount. It returns False when the call has no such row, and the fields then
  ''' keep their earlier values. It does not fill the user names, action name, description, time
  ''' worked or review flags, so those keep whatever an earlier load left there.
  ''' </summary>
  Public Function Get_LastCorrespondence(intCallID As Integer, intMode As Integer) As Boolean

    ' mode can be:
    ' 1 = return any type of action
    ' 2 = return only incoming actions
    ' 3 = return only outgoing actions

    Dim blnReturnCode As Boolean = False
    Dim strSQL As String = ""
    Dim strWhere As String = ""

    ' Mode 1 allows action IDs 19 and 20, and mode 2 allows 15, 21 and 26. Mode 3 and any other
    ' value, 0 included, fall to the else branch and allow only 20.
    Select Case intMode
      Case 1
        strWhere = "(ActionID = 19 OR ActionID = 20)"
      Case 2
        strWhere = "(ActionID IN (15, 26, 21))"
      Case Else
        strWhere = "(ActionID = 20)"
    End Select


    ' TOP 1 with ORDER BY ActionDate DESC returns only the latest matching row. When two rows
    ' share that date, which one is returned is not fixed.
    strSQL = "SELECT TOP 1 tbl_CallAudit.ActionCount, tbl_CallAudit.CallID, tbl_CallAudit.LinkID, tbl_CallAudit.ActionID, " &
       "tbl_CallAudit.ActionDate, tbl_CallAudit.PerformedOn, tbl_CallAudit.Notes, " &
       "tbl_CallAudit.MailFrom, tbl_CallAudit.MailTo, tbl_CallAudit.MailCc, tbl_CallAudit.MailBcc, " &
       "tbl_CallAudit.Subject FROM tbl_CallAudit WHERE " & strWhere &
       " AND CallID = " & intCallID.ToString & "ORDER BY ActionDate DESC"


    Dim dbase As New SqlDatabase(_strConnectionString)

    Dim dtr As SqlDataReader = dbase.ExecuteReader(CommandType.Text, strSQL)

    If dtr.Read Then

      blnReturnCode = True

      ' This is the only place outside Update_AuditLog where ActionCount changes, so MarkAsRead or
      ' MarkForResend can use it afterwards to act on the row found here.
      _intActionCount = dtr("ActionCount")
      _intCallID = dtr("CallID")

      If Not IsDBNull(dtr("LinkID")) Then
        _intLinkID = dtr("LinkID")
      Else
        _intLinkID = 0
      End If

      _intActionID = dtr("ActionID")

      If Not IsDBNull(dtr("ActionDate")) Then
        _datActionDate = dtr("ActionDate")
      Else
        _datActionDate = Date.MinValue
      End If

      If Not IsDBNull(dtr("PerformedOn")) Then
        _datPerformedOn = dtr("PerformedOn")
      Else
        _datPerformedOn = Date.MinValue
      End If

      If Not IsDBNull(dtr("Subject")) Then
        _strSubject = dtr("Subject")
      Else
        _strSubject = ""
      End If

      If Not IsDBNull(dtr("Notes")) Then
        _strMessage = dtr("Notes")
      Else
        _strMessage = ""
      End If

      If Not IsDBNull(dtr("MailFrom")) Then
        _strMailFrom = dtr("MailFrom")
      Else
        _strMailFrom = ""
      End If

      If Not IsDBNull(dtr("MailTo")) Then
        _strMailTo = dtr("MailTo")
      Else
        _strMailTo = ""
      End If

      If Not IsDBNull(dtr("MailCc")) Then
        _strMailCc = dtr("MailCc")
      Else
        _strMailCc = ""
      End If

      If Not IsDBNull(dtr("MailBcc")) Then
        _strMailBcc = dtr("MailBcc")
      Else
        _strMailBcc = ""
      End If

    End If

    ' There is no Try around the reads, so these lines run only when no exception occurred while
    ' the fields were being filled.
    dtr.Close()
    dtr = Nothing

    Return blnReturnCode

  End Function

#End Region

  '-----------------------------------------------------------------------------


End Class
