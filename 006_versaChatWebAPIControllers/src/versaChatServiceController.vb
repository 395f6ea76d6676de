Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports versaChatLibrary
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports AlreRen.belroLor.Library
Imports System.Web
Imports System.Web.Http
Imports System.IO
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json

''' <summary>
''' Serves a web chat between site visitors and operators (system users) through Web API actions.
''' Each action reads query or form values, writes through the chat library's ChatRoom,
''' ChatParticipantDetails, ChatPost and ChatAvailableUsers objects, and also queries the chat
''' tables with SQL text. The actions share no in-memory state; they share only the database and the
''' fields loaded from configuration. Every post carries an ActionCount, which UpdateConversation
''' and RefreshConversation return to the client as the cursor for its next request. Joining a
''' system user raises that user's chat count and leaving lowers it. LeaveChatRoom may log a
''' help-desk call through LogNewCall and terminates the room once nobody is left; every action
''' except GetCurrentChatRooms returns a List(Of String).
''' </summary>
Public Class versaChatServiceController
    Inherits ApiController

    ''' <summary>
    ''' One connection string is used for every SqlDatabase created in this class and for every
    ''' library object, which receives it through SqlConnectionString or ConnectionString, so all
    ''' reads and writes here go to the same database.
    ''' </summary>
    Dim strSqlConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("SqlConnectionString").ConnectionString
    ''' <summary>
    ''' The format string comes from configuration and is used only to build strTodayDateTime on the
    ''' next line.
    ''' </summary>
    Dim strDateTimeFormat As String = System.Configuration.ConfigurationManager.AppSettings("DateTimeFormat")
    ''' <summary>
    ''' This is computed once, when the controller instance initialises its fields, and is not
    ''' refreshed afterwards. Every join notice, leave notice and message header produced while
    ''' handling one request therefore carries the same timestamp text.
    ''' </summary>
    Dim strTodayDateTime As String = Format(Now(), strDateTimeFormat)
    ''' <summary>
    ''' This is a path relative to the application root. Actions map it with "~/" and read elements
    ''' such as WelcomeMessage, BusyMessage and DefaultMessage by tag name, always taking the first
    ''' match, so each tag must exist once in that file.
    ''' </summary>
    Dim strChatMessageTemplate As String = System.Configuration.ConfigurationManager.AppSettings("ChatMessageTemplate")

    ''' <summary>
    ''' Decides whether a visitor may start or resume a chat. It compares the total room capacity of
    ''' active operators with their total current chats, and separately checks whether the given
    ''' session already has a live system participant. The reply is a JSON object with Available (0
    ''' or 1) and Message, the message text being taken from the XML template for the case that
    ''' applies.
    ''' </summary>
    <HttpGet()>
    <ActionName("OperatorAvailable")>
    Public Function OperatorAvailable(SessionCode As String) As IHttpActionResult
        ' This stays 0 unless the capacity check or the existing-session check succeeds. The
        ' offline, after-hours and busy messages all go out with Available = 0.
        Dim intAvailable As Integer = 0
        Dim strMessage As String = String.Empty
        Dim intMaxRooms As Integer = 0
        Dim intCurrentRoomCount As Integer = 0
        Dim blnIsExisting As Boolean = False
        Dim strSqlCmd As String = String.Empty

        '1. Get Concurrent Users Allowed
        '2. Get Number of Concurrent Users Logged On
        '3. Check Queue / Time Setups for Messages

        '-------------------------------------------------------------------------------------------------------------------------------------
        'v2.45 - Check All Online Operators - Change
        strSqlCmd = "SELECT SUM(MaxChatRooms) As MaxRooms, SUM(CurrentChatCount) As MaxCount FROM tbl_VersaChatAvailableUsers WHERE IsActive = 1"

        ' SUM over no active rows yields NULL rather than 0. The IsDBNull guards below then leave
        ' both counters at 0, which sends the request down the offline/after-hours branch instead
        ' of the busy branch.
        Dim db As SqlDatabase = New SqlDatabase(strSqlConnectionString)
        Dim dr As SqlDataReader = db.ExecuteReader(CommandType.Text, strSqlCmd)
        If dr.Read Then
            ' Both values are totals across all active operators. For example, operators with
            ' MaxChatRooms 3 and 2 and CurrentChatCount 1 and 2 give 5 rooms and 3 chats, so there
            ' is spare capacity.
            If IsDBNull(dr.Item("MaxRooms")) = False Then intMaxRooms = CInt(dr.Item("MaxRooms"))
            If IsDBNull(dr.Item("MaxCount")) = False Then intCurrentRoomCount = CInt(dr.Item("MaxCount"))
        End If
        dr.Close() : dr = Nothing

        ' This runs after the capacity query, which does not use SessionCode; the existing-session
        ' lookup below does use it.
        SessionCode = CheckForScript(SessionCode)

        ' An empty string, "-1" or "0" means the client has no session, so the lookup is skipped
        ' and blnIsExisting stays False.
        If (SessionCode <> "") And (SessionCode <> "-1") And (SessionCode <> "0") Then
            ' The value is matched against the SessionID column, not the session code column. A
            ' row exists only while the session has not been terminated and at least one
            ' participant in it is flagged IsSystemUser.
            strSqlCmd = "SELECT * FROM tbl_VersaChatParticipants CP INNER JOIN tbl_VersaChatSession CS ON CS.SessionID = CP.SessionID WHERE CS.SessionID = '" + Replace(SessionCode, "'", "''") + "' And IsSystemUser = 1 AND DateTerminated IS NULL"

            dr = db.ExecuteReader(CommandType.Text, strSqlCmd)
            If dr.Read Then
                blnIsExisting = True
            End If
            dr.Close() : dr = Nothing
        End If


        db = Nothing

        '4. If Available, send confirmation with welcome message
        '5. If Not Available, send confirmation with unavailable message

        Dim strXMLPath As String = System.Web.HttpContext.Current.Server.MapPath("~/" & strChatMessageTemplate)
        ' The template file is loaded on every call. A missing or malformed file throws before any
        ' reply is built.
        Dim xmldoc As New XmlDocument
        xmldoc.Load(strXMLPath)

        ' Spare capacity always wins. With 5 rooms and 3 chats the visitor is admitted even if no
        ' previous session exists; with 5 and 5 only an existing session gets in.
        If intCurrentRoomCount < intMaxRooms Then
            intAvailable = 1
            strMessage = xmldoc.GetElementsByTagName("WelcomeMessage")(0).InnerXml
        ElseIf blnIsExisting = True Then
            'This is a user trying to get back into a chatroom (same browser session ID)
            intAvailable = 1
            strMessage = xmldoc.GetElementsByTagName("WelcomeMessage")(0).InnerXml
        Else
            ' Zero capacity means no active operator offers rooms. The visitor then gets a
            ' schedule-dependent offline message rather than the busy message.
            If intMaxRooms = 0 Then
                ' With Sunday as the first day, Weekday returns 1 for Sunday, 2 to 6 for Monday to
                ' Friday and 7 for Saturday. That is why weekdays share the Normal settings and
                ' the two weekend days have their own.
                Dim intDayOfWeek As Integer = Weekday(Now, FirstDayOfWeek.Sunday)
                If (intDayOfWeek >= 2) And (intDayOfWeek <= 6) Then

                    Try
                        ' Each setting must be "hh:mm:ss" with three parts. A value such as
                        ' "08:00" splits into only two parts, so arStartTime(2) throws, and the
                        ' Catch below answers with the after-hours message.
                        Dim arStartTime() As String = Split(ConfigurationManager.AppSettings("NormalStartTime"), ":")
                        Dim arEndTime() As String = Split(ConfigurationManager.AppSettings("NormalEndTime"), ":")
                        Dim lower As New TimeSpan(arStartTime(0), arStartTime(1), arStartTime(2))  'EXPECTED TO BE 08:00:00 OR ANY TIME
                        Dim upper As New TimeSpan(arEndTime(0), arEndTime(1), arEndTime(2)) '16:30:00
                        ' Inside the configured hours the plain OfflineMessage is used, since the
                        ' service is open but nobody is taking chats. Outside them, the
                        ' after-hours text is used.
                        Dim InRange As Boolean = CheckTimeRange(Now, lower, upper) ' do your IF based on result
                        If InRange = False Then
                            'get from XML AFTER Hours
                            strMessage = xmldoc.GetElementsByTagName("OfflineMessageAfterHours")(0).InnerXml
                        Else
                            'get from XML OFFLINE
                            strMessage = xmldoc.GetElementsByTagName("OfflineMessage")(0).InnerXml
                        End If
                    Catch ex As Exception
                        'get from XML AFTER Hours
                        strMessage = xmldoc.GetElementsByTagName("OfflineMessageAfterHours")(0).InnerXml
                    End Try

                ElseIf intDayOfWeek = 7 Then

                    ' Saturday uses the SatStartTime/SatEndTime pair. Parsing and failure handling
                    ' are the same as on weekdays.
                    Try
                        Dim arStartTime() As String = Split(ConfigurationManager.AppSettings("SatStartTime"), ":")
                        Dim arEndTime() As String = Split(ConfigurationManager.AppSettings("SatEndTime"), ":")
                        Dim lower As New TimeSpan(arStartTime(0), arStartTime(1), arStartTime(2))  'EXPECTED TO BE 08:00:00 OR ANY TIME
                        Dim upper As New TimeSpan(arEndTime(0), arEndTime(1), arEndTime(2)) '16:30:00
                        Dim InRange As Boolean = CheckTimeRange(Now, lower, upper) ' do your IF based on result
                        If InRange = False Then
                            'get from XML AFTER Hours
                            strMessage = xmldoc.GetElementsByTagName("OfflineMessageAfterHours")(0).InnerXml
                        Else
                            'get from XML OFFLINE
                            strMessage = xmldoc.GetElementsByTagName("OfflineMessage")(0).InnerXml
                        End If
                    Catch ex As Exception
                        'get from XML AFTER Hours
                        strMessage = xmldoc.GetElementsByTagName("OfflineMessageAfterHours")(0).InnerXml
                    End Try

                ElseIf intDayOfWeek = 1 Then

                    ' Sunday uses the SunStartTime/SunEndTime pair. Parsing and failure handling
                    ' are the same as on weekdays.
                    Try
                        Dim arStartTime() As String = Split(ConfigurationManager.AppSettings("SunStartTime"), ":")
                        Dim arEndTime() As String = Split(ConfigurationManager.AppSettings("SunEndTime"), ":")
                        Dim lower As New TimeSpan(arStartTime(0), arStartTime(1), arStartTime(2))  'EXPECTED TO BE 08:00:00 OR ANY TIME
                        Dim upper As New TimeSpan(arEndTime(0), arEndTime(1), arEndTime(2)) '16:30:00
                        Dim InRange As Boolean = CheckTimeRange(Now, lower, upper) ' do your IF based on result
                        If InRange = False Then
                            'get from XML AFTER Hours
                            strMessage = xmldoc.GetElementsByTagName("OfflineMessageAfterHours")(0).InnerXml
                        Else
                            'get from XML OFFLINE
                            strMessage = xmldoc.GetElementsByTagName("OfflineMessage")(0).InnerXml
                        End If
                    Catch ex As Exception
                        'get from XML AFTER Hours
                        strMessage = xmldoc.GetElementsByTagName("OfflineMessageAfterHours")(0).InnerXml
                    End Try

                Else
                    'Offline
                    strMessage = xmldoc.GetElementsByTagName("OfflineMessage")(0).InnerXml
                End If

            ElseIf (intCurrentRoomCount >= intMaxRooms) And (blnIsExisting = False) Then
                'Busy
                intAvailable = 0
                ' Reached when capacity is non-zero but fully used and the session is not an
                ' existing one, for example 5 rooms with 5 chats.
                strMessage = xmldoc.GetElementsByTagName("BusyMessage")(0).InnerXml
            End If
        End If

        '------------------------------------------------------------------------------------------------------------
        'Remove unwanted text and line breaks
        strMessage = Replace(strMessage, vbCrLf, "", 1, -1, CompareMethod.Text)
        ' Only CR+LF pairs and tabs are stripped, so a message stays on one line inside the JSON.
        ' A lone line feed in the template is kept.
        strMessage = Replace(strMessage, vbTab, "", 1, -1, CompareMethod.Text)

        Dim myStringBuilder As New StringBuilder
        Dim myStringWriter As New StringWriter()

        ' JsonTextWriter escapes quotes and control characters in the message. The template's
        ' markup therefore arrives at the client as an intact string value.
        Using jsonWriter As New JsonTextWriter(myStringWriter)
            With jsonWriter
                .WriteStartObject()
                .WritePropertyName("Available")
                .WriteValue(intAvailable)
                .WritePropertyName("Message")
                .WriteValue(strMessage)
                .WriteEndObject()
            End With
        End Using
        '-------------------------------------------------------------------------------------------------------------

        Dim ServerMessage As String = myStringWriter.ToString()
        Dim ReturnArray As New List(Of String)
        ReturnArray.Add(ServerMessage)
        ' Web API serialises the list, so the response body is an array whose single element is
        ' itself JSON text. The client has to parse that element a second time.
        Return Ok(ReturnArray)
    End Function

    ''' <summary>
    ''' Lists the HDUserID of every active available-user row as one comma-separated string inside a
    ''' one-element list.
    ''' </summary>
    <HttpGet()>
    <ActionName("GetCurrentActiveUsers")>
    Public Function GetCurrentActiveUsers() As IHttpActionResult
        Dim ReturnArray As New List(Of String)
        Dim strUserList As String = String.Empty
        Dim strSqlCmd As String = String.Empty

        strSqlCmd = "SELECT HDUserID FROM tbl_VersaChatAvailableUsers WHERE IsActive = 1"

        Dim db As SqlDatabase = New SqlDatabase(strSqlConnectionString)
        Dim ds As New DataSet()
        ds = db.ExecuteDataSet(CommandType.Text, strSqlCmd)

        For Each dr As DataRow In ds.Tables(0).Rows
            ' Each ID is appended with a trailing comma; for example, IDs 4, 7 and 9 build
            ' "4,7,9,".
            strUserList = strUserList + CStr(dr.Item("HDUserID")) + ","
        Next

        ' The final comma is cut off, turning "4,7,9," into "4,7,9". With no active users the
        ' string stays empty, and an empty element is still returned.
        If strUserList <> "" Then strUserList = Left(strUserList, Len(strUserList) - 1)
        ds.Dispose()

        ReturnArray.Add(strUserList)

        Return Ok(ReturnArray)
    End Function

    ''' <summary>
    ''' Returns every non-terminated chat session, each paired with its creator's participant row.
    ''' UserEmail does not filter the sessions. It only decides which system-user email is reported
    ''' for each one. Every text field is encrypted with versaEncryption before the list goes back.
    ''' </summary>
    <HttpGet()>
    <ActionName("GetCurrentChatRooms")>
    Public Function GetCurrentChatRooms(UserEmail As String) As IHttpActionResult

        Dim strClientCountry As String = String.Empty
        Dim strSqlCmd As String = String.Empty

        ' Apostrophes are doubled before the script check, so the escaped text is what gets
        ' embedded in the subquery below.
        Dim nUserEmail As String = Replace(UserEmail, "'", "''", 1, -1, CompareMethod.Text)
        nUserEmail = CheckForScript(nUserEmail)

        'SYSCODE  - ACTIVE SYSTEM CHATS FOR EACH USER
        strSqlCmd = "SELECT DISTINCT tbl_VersaChatSession.SessionID, SessionCode, DateCreated, CreatedBy.FirstName As FirstName, CreatedBy.LastName As LastName, " _
        & "CreatedBy.EmailAddress As EmailAddress, CreatedBy.ClientAddress As ClientAddress, (CASE WHEN RequiresAttention = 1 THEN 'New' Else '' END) As ChatStatus, " _
        & "(SELECT TOP 1 EmailAddress FROM tbl_VersaChatParticipants CP WHERE CP.SessionID = tbl_VersaChatSession.SessionID AND IsSystemUser = 1 AND (CP.EmailAddress = '" + nUserEmail + "' OR CP.EmailAddress IS NULL) AND CreatedBy.EmailAddress <> CP.EmailAddress AND DateLeave IS NULL) As SystemUserEmail " _
        & "FROM tbl_VersaChatSession INNER JOIN tbl_VersaChatParticipants CreatedBy ON CreatedBy.EmailAddress = tbl_VersaChatSession.CreatedBy AND CreatedBy.SessionID = tbl_VersaChatSession.SessionID " _
        & "WHERE (DateTerminated Is NULL)"

        ' ChatStatus is 'New' while RequiresAttention = 1, a flag that JoinActiveChatRoom clears
        ' when a system user first enters. SystemUserEmail is one system participant who has not
        ' left, is not the creator, and has either the caller's email or a NULL email; when none
        ' exists it is NULL.
        Dim db As SqlDatabase = New SqlDatabase(strSqlConnectionString)
        Dim ds As New DataSet()
        ds = db.ExecuteDataSet(CommandType.Text, strSqlCmd)

        Dim nEncryption As New versaEncryption
        Dim strDecryption As String = String.Empty

        Dim nChatRoomData As New versaChatRoomData
        ' Each row becomes one ChatRoomDetails, appended in the order the query returns rows.
        For Each dr In ds.Tables(0).Rows
            Dim nChatRoomDetails As New versaChatRoomData.ChatRoomDetails
            ' The GUID is turned into its string form first, because EncryptString is given text
            ' here, like every other field.
            nChatRoomDetails.SessionID = nEncryption.EncryptString(CType(dr.item("SessionID"), Guid).ToString)
            nChatRoomDetails.SessionCode = nEncryption.EncryptString(dr.item("SessionCode"))
            ' Formatting to "yyyy-MM-dd HH:mm:ss" and converting back drops fractional seconds. A
            ' value of 10:15:30.750 becomes 10:15:30.
            nChatRoomDetails.DateCreated = CDate(Format(CDate(dr.item("DateCreated")), "yyyy-MM-dd HH:mm:ss"))
            nChatRoomDetails.FirstName = nEncryption.EncryptString(dr.item("FirstName"))
            nChatRoomDetails.LastName = nEncryption.EncryptString(dr.item("LastName"))
            nChatRoomDetails.EmailAddress = nEncryption.EncryptString(dr.item("EmailAddress"))
            nChatRoomDetails.ChatStatus = nEncryption.EncryptString(dr.item("ChatStatus"))

            ' A NULL address leaves both address fields empty, unencrypted. An empty-string
            ' address is still encrypted but skips the country lookup, so its country is the
            ' encrypted empty string.
            If IsDBNull(dr.item("ClientAddress")) = False Then
                If CStr(dr.Item("ClientAddress")) <> "" Then
                    strClientCountry = ConvertIPToCountryName(dr.Item("ClientAddress"))
                Else
                    strClientCountry = ""
                End If
                nChatRoomDetails.ClientAddress = nEncryption.EncryptString(dr.item("ClientAddress"))
                nChatRoomDetails.ClientCountry = nEncryption.EncryptString(strClientCountry)
            Else
                strClientCountry = ""
                nChatRoomDetails.ClientAddress = ""
                nChatRoomDetails.ClientCountry = ""
            End If

            ' Without a matching system participant, the field is an unencrypted empty string
            ' rather than an encrypted value.
            If IsDBNull(dr.item("SystemUserEmail")) = False Then
                nChatRoomDetails.SystemUserEmail = nEncryption.EncryptString(dr.item("SystemUserEmail"))
            Else
                nChatRoomDetails.SystemUserEmail = ""
            End If

            nChatRoomData.versaChatRoom.Add(nChatRoomDetails)
            nChatRoomDetails = Nothing
        Next
        nEncryption = Nothing

        ds.Dispose()

        ' Unlike the other actions, this returns the versaChatRoomData object itself, so the
        ' serializer shapes the JSON from its properties.
        Return Ok(nChatRoomData)
    End Function

    ''' <summary>
    ''' Creates a public room for the form's user, adds that user as a participant and, for a
    ''' non-system user, posts the templated opening message. It returns the new room's GUID as
    ''' text.
    ''' </summary>
    <HttpPost()>
    <ActionName("InitiateChatRoom")>
    Public Function InitiateChatRoom() As IHttpActionResult

        Dim ReturnArray As New List(Of String)
        Dim Request = HttpContext.Current.Request
        Dim strFirstName As String = Request.Form("FirstName")
        Dim strLastName As String = Request.Form("LastName")
        Dim strClientAddress As String = Request.Form("ClientAddress")
        Dim strEmailAddress As String = Request.Form("EmailAddress")
        ' The form text is converted implicitly to Boolean, so the client must send a value that
        ' converts, such as "True" or "False".
        Dim blnSysUser As Boolean = Request.Form("SysUser")

        strFirstName = CheckForScript(strFirstName)
        strLastName = CheckForScript(strLastName)
        strClientAddress = CheckForScript(strClientAddress)
        strEmailAddress = CheckForScript(strEmailAddress)

        Dim strClientCountry As String = String.Empty

        '---------------------------------------------------------------------------------------------------------------------------------
        'SAVED TO DB VERSION
        'Note: Default Message is retrieved from the XML
        Dim strXMLPath As String = System.Web.HttpContext.Current.Server.MapPath("~/" & strChatMessageTemplate)
        Dim xmldoc As New XmlDocument
        xmldoc.Load(strXMLPath)
        ' The DefaultMessage element is the opening text. It may contain the [DATETIME],
        ' [PARTICIPANT_FIRSTNAME], [PARTICIPANT_LASTNAME], [PARTICIPANT_EMAIL] and [SESSION_CODE]
        ' tokens replaced below.
        Dim strDefaultMessage As String = xmldoc.GetElementsByTagName("DefaultMessage")(0).InnerXml

        '------------------------------------------------------------------------
        Dim myNewChatRoomID As Guid = Guid.Empty
        Dim strCode As String = String.Empty
        Dim nChatRoom As New ChatRoom
        nChatRoom.SqlConnectionString = strSqlConnectionString
        nChatRoom.CreatedBy = strEmailAddress
        nChatRoom.IsPrivate = False
        ' InitiateChatSession must run before the next two lines, which read the SessionID and
        ' SessionCode from the same ChatRoom object.
        nChatRoom.InitiateChatSession()
        myNewChatRoomID = nChatRoom.SessionID
        strCode = nChatRoom.SessionCode

        Dim nChatParticipant As New ChatParticipantDetails
        nChatParticipant.SqlConnectionString = strSqlConnectionString
        nChatParticipant.SessionID = myNewChatRoomID
        nChatParticipant.FirstName = strFirstName
        nChatParticipant.LastName = strLastName
        nChatParticipant.EmailAddress = strEmailAddress
        nChatParticipant.IsSystemUser = blnSysUser
        nChatParticipant.Invisible = False
        nChatParticipant.ClientAddress = strClientAddress
        ' The participant is added with the new SessionID before any post is saved under that
        ' session.
        nChatParticipant.ParticipantEntersConversation()

        ' [DATETIME] is replaced for every user, using the instance-wide timestamp.
        Dim strOpenMessage As String = Replace(strDefaultMessage, "[DATETIME]", strTodayDateTime)

        If blnSysUser = False Then  'Not System User

            strOpenMessage = Replace(strOpenMessage, "[PARTICIPANT_FIRSTNAME]", strFirstName)
            strOpenMessage = Replace(strOpenMessage, "[PARTICIPANT_LASTNAME]", strLastName)
            strOpenMessage = Replace(strOpenMessage, "[PARTICIPANT_EMAIL]", strEmailAddress)
            strOpenMessage = Replace(strOpenMessage, "[SESSION_CODE]", strCode)

        Else  'System User

            strOpenMessage = "<span class=""chatNotify1"">[" + strTodayDateTime + "] " + nChatParticipant.FirstName + " " + nChatParticipant.LastName + " has joined the chat room...<br /><br /></span>"

        End If

        ' Only a room started by a non-system user gets its opening message stored. It becomes a
        ' post in the new session under that user's email.
        If blnSysUser = False Then
            Dim myChatPost As ChatPost
            myChatPost = New ChatPost(strSqlConnectionString)
            myChatPost.SaveUserPost(myNewChatRoomID, strEmailAddress, strOpenMessage, False)
        End If
        nChatParticipant = Nothing
        '------------------------------------------------------------------------

        '---------------------------------------------------------------------------------------------------

        ReturnArray.Add(myNewChatRoomID.ToString)

        ' The list holds just the new SessionID GUID string; SessionCode is used only inside the
        ' opening message.
        Return Ok(ReturnArray)
    End Function

    ''' <summary>
    ''' Opens, or reuses, a private chat between a system user, identified by SysUserID, and a
    ''' customer given by name and email. Both are then placed in the room through
    ''' JoinActiveChatRoom.
    ''' </summary>
    <HttpPost()>
    <ActionName("InitiateSystemChat")>
    Public Function InitiateSystemChat() As IHttpActionResult

        Dim ReturnArray As New List(Of String)
        Dim Request = HttpContext.Current.Request
        Dim strFirstName As String = Request.Form("FirstName")
        Dim strLastName As String = Request.Form("LastName")
        Dim strEmailAddress As String = Request.Form("EmailAddress")
        ' The form value is converted implicitly to Integer and used as the UserID for the lookup
        ' below.
        Dim intSysUserID As Integer = Request.Form("SysUserID")

        strFirstName = CheckForScript(strFirstName)
        strLastName = CheckForScript(strLastName)
        strEmailAddress = CheckForScript(strEmailAddress)

        Dim strMyNewSessionID As String
        strMyNewSessionID = String.Empty
        Dim strCode As String = String.Empty

        Dim nSysUserDetails As New AlreRen.belroLor.Library.UserDetails
        nSysUserDetails.ConnectionString = strSqlConnectionString
        nSysUserDetails.UserID = intSysUserID
        ' Only a user whose details load, whose LogonStatus is True and who is not archived
        ' proceeds. Anyone else gets back a list holding an empty string.
        If nSysUserDetails.GetUserDetails = True Then
            If nSysUserDetails.LogonStatus = True And nSysUserDetails.IsArchived = False Then

                'Currently, a system user can only have ONE active system chat session at any given time
                'Check whether there is an Active System Chat Session between this USER and the Customer 
                'If there is a System Chat Session already in place, return that SessionID
                '-------------------------------------------------------------------------------------------------------------------------
                'SYSCODE  - ACTIVE SYSTEM CHATS FOR EACH USER
                strCode = GetActiveSystemChat(nSysUserDetails.Email, strEmailAddress)

                'IF IT DOES NOT EXIST
                '----------------------------------------------------------------------------------------------------
                If strCode = "" Then

                    'ADD A NEW SESSION TO THE DB
                    Dim nChatRoom As New ChatRoom
                    nChatRoom.SqlConnectionString = strSqlConnectionString
                    ' A room created here is private and is recorded as created by the customer's
                    ' email.
                    nChatRoom.IsPrivate = True
                    nChatRoom.CreatedBy = strEmailAddress
                    nChatRoom.InitiateChatSession()
                    ' strCode is either the reused session code or the new one. Both
                    ' JoinActiveChatRoom calls that follow pass SysUser = True, the customer
                    ' included, and that is what lets GetActiveSystemChat match both emails as
                    ' system participants on a later call.
                    strCode = nChatRoom.SessionCode
                    '-------------------------------------------


                End If

                'ADD A NEW USER TO THE SESSION - IF THEY HAVE NOT ALREADY BEEN ADDED
                'OR UPDATE THIER PARTICIPATION STATUS IN THE SESSION
                'Check if the customer has already joined the chatroom and if so update THEIR Join and Leave dates
                '--------------------------------------------------------------------
                strMyNewSessionID = JoinActiveChatRoom(strFirstName, strLastName, strEmailAddress, strCode, True, False)

                'ADD SYSTEM USER DETAILS TO THE SESSION
                '---------------------------------------

                'This will add the user if they have not joined or update their join status if they have already joined the chat room
                strMyNewSessionID = JoinActiveChatRoom(nSysUserDetails.UserFirstName, nSysUserDetails.UserLastName, nSysUserDetails.Email, strCode, True, False)


            End If
        End If
        nSysUserDetails = Nothing

        ' After a successful run this is the GUID from the second join, which is the same room as
        ' the first. It is Guid.Empty text if the room code could not be loaded.
        ReturnArray.Add(strMyNewSessionID)

        Return Ok(ReturnArray)
    End Function

    ''' <summary>
    ''' Joins an existing room by session code with the form's name, email and flags, and returns
    ''' the room's GUID string from JoinActiveChatRoom.
    ''' </summary>
    <HttpPost()>
    <ActionName("JoinChatRoom")>
    Public Function JoinChatRoom() As IHttpActionResult

        Dim strMyNewSessionID As String = String.Empty
        '---------------------------------------------------------------------------
        Dim ReturnArray As New List(Of String)
        Dim Request = HttpContext.Current.Request
        Dim strFirstName As String = Request.Form("FirstName")
        Dim strLastName As String = Request.Form("LastName")
        Dim strEmailAddress As String = Request.Form("EmailAddress")
        Dim nSessionCode As String = Request.Form("SessionCode")
        Dim blnSysUser As Boolean = Request.Form("SysUser")
        Dim blnInvisible As Boolean = Request.Form("Invisible")

        strFirstName = CheckForScript(strFirstName)
        strLastName = CheckForScript(strLastName)
        strEmailAddress = CheckForScript(strEmailAddress)
        nSessionCode = CheckForScript(nSessionCode)

        ' The SysUser and Invisible flags pass straight through. They decide whether the user's
        ' chat count is raised and whether a join notice is posted.
        strMyNewSessionID = JoinActiveChatRoom(strFirstName, strLastName, strEmailAddress, nSessionCode, blnSysUser, blnInvisible)
        '---------------------------------------------------------------------------

        ReturnArray.Add(strMyNewSessionID)

        Return Ok(ReturnArray)
    End Function

    ''' <summary>
    ''' Records a participant leaving, updates the operator chat count, posts a leave notice, may
    ''' log a call, and terminates the room if nobody remains. The list holds "OK", "FAILED" or
    ''' nothing.
    ''' </summary>
    <HttpPost()>
    <ActionName("LeaveChatRoom")>
    Public Function LeaveChatRoom() As IHttpActionResult

        'WHEN A USER LEAVES A CHAT ROOM - THEY MUST BE UPDATED AS LEFT IN tbl_VersaChatParticipants

        Dim ReturnArray As New List(Of String)

        Dim Request = HttpContext.Current.Request
        Dim strSessionID As String = Request.Form("SessionID")
        Dim strEmailAddress As String = Request.Form("EmailAddress")

        strSessionID = CheckForScript(strSessionID)
        strEmailAddress = CheckForScript(strEmailAddress)

        ' New Guid throws on a value that is not a GUID, so a malformed SessionID ends the request
        ' with an exception.
        Dim myChatRoomID As Guid = New Guid(strSessionID)
        Dim nChatRoom As New versaChatLibrary.ChatRoom
        nChatRoom.SqlConnectionString = strSqlConnectionString
        ' GetChatRoomDetails loads the room, including CreatedBy, which is used later to log the
        ' call under the room's creator. If the room is not found, nothing else runs and an empty
        ' list is returned.
        nChatRoom.SessionID = myChatRoomID

        'Retrieve the chat room details to check if it exists and get the creator
        If nChatRoom.GetChatRoomDetails Then

            Dim nCusParticipant As New ChatParticipantDetails
            nCusParticipant.SqlConnectionString = strSqlConnectionString
            nCusParticipant.SessionID = myChatRoomID
            nCusParticipant.EmailAddress = strEmailAddress

            ' Only a participant whose details load is marked as left. The leave notice and the
            ' later steps still run on this object even when the load fails.
            If nCusParticipant.GetChatParticipantDetails Then

                ' The leave must be recorded before TerminateChatRoom runs, because it counts
                ' participants with no DateLeave. Otherwise the leaver would still count and the
                ' room would never close.
                nCusParticipant.ParticipantLeavesConversation(myChatRoomID, nCusParticipant.EmailAddress)

                If nCusParticipant.IsSystemUser = True Then
                    Dim intMyUserID As Integer = -1
                    ' The participant's email is mapped to a UserID in tbl_Users. The -1 default
                    ' stays when no row matches, and then the count update is skipped.
                    Dim strSqlCmd As String = "SELECT UserID FROM tbl_Users WHERE Email = '" + Replace(strEmailAddress, "'", "''") + "'"
                    Dim db As SqlDatabase = New SqlDatabase(strSqlConnectionString)
                    Dim dr As SqlDataReader = db.ExecuteReader(CommandType.Text, strSqlCmd)
                    If dr.Read Then
                        If IsDBNull(dr.Item("UserID")) = False Then
                            intMyUserID = CInt(dr.Item("UserID"))
                        End If
                    End If
                    dr.Close() : dr = Nothing

                    If intMyUserID > 0 Then
                        'This should trigger the notification
                        Dim nChatAvailableUsers As New versaChatLibrary.ChatAvailableUsers(strSqlConnectionString)
                        ' This is the counterpart of the +1 applied in JoinActiveChatRoom when a
                        ' system user first enters a room.
                        nChatAvailableUsers.UpdateUserChatCount(intMyUserID, -1)
                    End If

                End If
            End If

            ' Invisible participants leave without a notice, just as they join without one.
            If nCusParticipant.Invisible = False Then
                '------------------------------------------------------------------------
                Dim strOpenMessage As String = "<span class=""chatNotify1"">[" + strTodayDateTime + "] " + nCusParticipant.FirstName + " " + nCusParticipant.LastName + " has left the chat room...<br /><br /></span>"
                Dim myChatPost As ChatPost
                myChatPost = New ChatPost(strSqlConnectionString)
                myChatPost.SaveUserPost(myChatRoomID, strEmailAddress, strOpenMessage, False)
                '------------------------------------------------------------------------
            End If

            ' A call is considered only when the participant object reports zero system
            ' participants, and then only if the versaChatLogCallOnClosure setting is on.
            If nCusParticipant.NumberSystemParticipants = 0 Then
                Dim nGlobalSettings As New GlobalSettings
                nGlobalSettings.ConnectionString = strSqlConnectionString
                nGlobalSettings.LoadSysSettings()

                If nGlobalSettings.versaChatLogCallOnClosure = True Then

                    ' The same object is reloaded for the room's creator. The call is then logged
                    ' under the creator's name and email rather than the leaver's.
                    nCusParticipant.EmailAddress = nChatRoom.CreatedBy
                    If nCusParticipant.GetChatParticipantDetails Then

                        Dim intCase As Integer = -1
                        ' intCase receives the call ID through ByRef but is not returned; only
                        ' "OK" or "FAILED" reaches the client. If the creator's details do not
                        ' load, no element is added.
                        If LogNewCall(intCase, nCusParticipant.FirstName, nCusParticipant.LastName, nCusParticipant.EmailAddress, strSessionID) = True Then
                            ReturnArray.add("OK")
                        Else
                            ReturnArray.add("FAILED")
                        End If

                    End If

                Else
                    ReturnArray.add("OK")
                End If
            Else
                ReturnArray.add("OK")
            End If

            ' TerminateChatRoom runs after every leave by a known room. It closes the session only
            ' when the participant count it reads is zero.
            nCusParticipant = Nothing

            'CheckForChatTermination is ONLY called when a participant leaves the chatroom
            TerminateChatRoom(myChatRoomID.ToString)

        End If

        nChatRoom = Nothing

        ' The list is empty when the room was not found, or when logging on closure was on but the
        ' creator could not be loaded.
        Return Ok(ReturnArray)
    End Function

    ''' <summary>
    ''' Saves one message from a valid participant, then returns every post from the client's
    ''' LastActionCount up to the new post's ActionCount. The reply uses the same JSON shape as
    ''' RefreshConversation.
    ''' </summary>
    <HttpPost()>
    <ActionName("UpdateConversation")>
    Public Function UpdateConversation() As IHttpActionResult

        Dim ReturnArray As New List(Of String)
        Dim Request = HttpContext.Current.Request
        Dim strSessionID As String = Request.Form("SessionID")
        Dim strEmailAddress As String = Request.Form("EmailAddress")
        Dim strMessage As String = Request.Form("Message")
        Dim intLastActionCount As Integer = Request.Form("LastActionCount")
        Dim strCssStyle As String = Request.Form("CssStyle")
        Dim strConversation As String = String.Empty
        Dim intActionCount As Integer = 0
        Dim intLastUpdated As Integer = 0
        Dim strSqlCmd As String = String.Empty
        Dim strHeader As String = String.Empty
        Dim strFullName As String = String.Empty

        strSessionID = CheckForScript(strSessionID)
        strEmailAddress = CheckForScript(strEmailAddress)
        strMessage = CheckForScript(strMessage)
        strCssStyle = CheckForScript(strCssStyle)

        ' A session is valid only when a participant row exists for this SessionID and email. The
        ' participant's full name comes back through the ByRef argument and is used in the message
        ' header.
        If ValidSession(strSessionID, strEmailAddress, strFullName) Then
            ' Decoding before encoding stops double encoding. Both "&lt;b&gt;" and a raw "<b>" end
            ' up as "&lt;b&gt;", so the message shows as text rather than markup.
            strMessage = HttpUtility.HtmlEncode(HttpUtility.HtmlDecode(strMessage))
            strCssStyle = HttpUtility.HtmlAttributeEncode(HttpUtility.HtmlDecode(strCssStyle))

            ' The header uses the name stored for the participant, not one sent by the client.
            strHeader = "<span class=""chatStyle1"">" + strFullName + " says</span><span class=""chatDateTime1"">[" + strTodayDateTime + "]</span>"
            strMessage = strHeader + "<div class=""speechBubble1"" style=""" + strCssStyle + """>" + strMessage + "</div></span>"

            Dim myChatPost As New ChatPost(strSqlConnectionString)
            ' SaveUserPost returns the ActionCount given to the new post. That value bounds the
            ' query below and is returned to the client.
            intActionCount = myChatPost.SaveUserPost(New Guid(strSessionID), strEmailAddress, strMessage, False)

            ' BETWEEN includes both ends. With LastActionCount 10 and a new count of 13, posts 10
            ' to 13 come back, so the post the client last saw is included again.
            strSqlCmd = "SELECT PostedMessage FROM tbl_VersaChatPost WHERE SessionID = '" + strSessionID + "' AND ActionCount BETWEEN " + intLastActionCount.ToString() + " AND " + intActionCount.ToString() + " ORDER BY DatePosted"
            Dim db As SqlDatabase = New SqlDatabase(strSqlConnectionString)
            Dim ds As New DataSet()
            ds = db.ExecuteDataSet(CommandType.Text, strSqlCmd)
            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                strConversation = strConversation + CStr(ds.Tables(0).Rows(i).Item("PostedMessage"))
            Next
            ds.Dispose()

            ' LastUpdated is 0 after a successful post and -1 when the session is invalid.
            intLastUpdated = 0
        Else
            ' On an invalid session nothing is saved, and ActionCount is returned as 0.
            strConversation = "This session is no longer valid or does not exists!<br /><br />"
            intLastUpdated = -1
        End If

        Dim myStringBuilder As New StringBuilder
        Dim myStringWriter As New StringWriter()

        Using jsonWriter As New JsonTextWriter(myStringWriter)
            With jsonWriter
                .WriteStartObject()
                .WritePropertyName("ActionType")
                .WriteValue("Update")
                .WritePropertyName("SessionID")
                .WriteValue(strSessionID)
                .WritePropertyName("UpdateConversation")
                .WriteValue(strConversation)
                .WritePropertyName("ActionCount")
                .WriteValue(intActionCount)
                .WritePropertyName("LastUpdated")
                .WriteValue(intLastUpdated)
                .WriteEndObject()
            End With
        End Using

        Dim ServerMessage As String = myStringWriter.ToString()
        ReturnArray.Add(ServerMessage)
        Return Ok(ReturnArray)
    End Function

    ''' <summary>
    ''' Polls for posts the client has not yet shown. It returns them concatenated, with the newest
    ''' ActionCount, and with LastUpdated holding the seconds since the session's latest post, or -1
    ''' when the session is invalid or terminated.
    ''' </summary>
    <HttpPost()>
    <ActionName("RefreshConversation")>
    Public Function RefreshConversation() As IHttpActionResult

        Dim ReturnArray As New List(Of String)
        Dim Request = HttpContext.Current.Request
        Dim strSessionID As String = Request.Form("SessionID")
        Dim strEmailAddress As String = Request.Form("EmailAddress")
        Dim intLastActionCount As Integer = Request.Form("LastActionCount")
        Dim strConversation As String = String.Empty
        Dim strSqlCmd As String = String.Empty
        ' ActionCount starts at the client's value, so a poll that finds no new rows returns the
        ' same cursor.
        Dim intActionCount As Integer = intLastActionCount
        Dim intLastUpdated As Integer = 0
        Dim blnTerminated As Boolean = False
        Dim strFullName As String = String.Empty

        strSessionID = CheckForScript(strSessionID)
        strEmailAddress = CheckForScript(strEmailAddress)

        If ValidSession(strSessionID, strEmailAddress, strFullName) Then
            ' The email is escaped only after ValidSession, which uses the unescaped value; the
            ' escaped copy is embedded in the queries below.
            strEmailAddress = Replace(strEmailAddress, "'", "''", 1, -1, CompareMethod.Text)

            Dim db As SqlDatabase = New SqlDatabase(strSqlConnectionString)
            Dim ds As DataSet

            ' A positive count means the client has already loaded the conversation. Termination
            ' is checked only on this path, so a first load with count 0 never reports
            ' termination.
            If intActionCount > 0 Then
                strSqlCmd = "SELECT DateTerminated FROM tbl_VersaChatSession WHERE SessionID = '" + strSessionID + "'"
                Dim dr As SqlDataReader = db.ExecuteReader(CommandType.Text, strSqlCmd)
                If dr.Read Then
                    If IsDBNull(dr.Item("DateTerminated")) = False Then blnTerminated = True
                End If
                dr.Close() : dr = Nothing

                ' For a terminated session the full history is fetched, but the conversation text
                ' is replaced by the invalid-session notice further down.
                If blnTerminated = True Then
                    strSqlCmd = "SELECT ActionCount, PostedMessage, DateTerminated FROM tbl_VersaChatPost INNER JOIN tbl_VersaChatSession ON tbl_VersaChatSession.SessionID = tbl_VersaChatPost.SessionID WHERE tbl_VersaChatPost.SessionID = '" + strSessionID + "' ORDER BY DatePosted"
                Else
                    ' The strict ">" returns only posts newer than the cursor. A cursor of 7 with
                    ' posts 8 and 9 in the table returns those two.
                    strSqlCmd = "SELECT ActionCount, PostedMessage, DateTerminated FROM tbl_VersaChatPost INNER JOIN tbl_VersaChatSession ON tbl_VersaChatSession.SessionID = tbl_VersaChatPost.SessionID WHERE ActionCount > " + intActionCount.ToString() + " AND tbl_VersaChatPost.SessionID = '" + strSessionID + "' ORDER BY DatePosted"
                End If
            Else
                ' With count 0, the client is loading for the first time. Whether this email has
                ' ever posted decides how much history it sees.
                strSqlCmd = "SELECT TOP 1 ActionCount FROM tbl_VersaChatPost WHERE SessionID = '" + strSessionID + "' AND EmailAddress = '" + strEmailAddress + "'"
                Dim blnHasPosted As Boolean = False
                Dim myDR As SqlDataReader = db.ExecuteReader(CommandType.Text, strSqlCmd)
                If myDR.Read Then
                    blnHasPosted = True
                End If
                myDR.Close()

                If blnHasPosted = True Then
                    ' A user who has posted gets every post since their DateJoined in this
                    ' session, including other participants' posts.
                    strSqlCmd = "SELECT ActionCount, PostedMessage, DateTerminated FROM tbl_VersaChatPost INNER JOIN tbl_VersaChatSession ON tbl_VersaChatSession.SessionID = tbl_VersaChatPost.SessionID WHERE DatePosted >= (SELECT DateJoined FROM tbl_VersaChatParticipants WHERE EmailAddress = '" + strEmailAddress + "' AND SessionID = '" + strSessionID + "') AND tbl_VersaChatPost.SessionID = '" + strSessionID + "' ORDER BY DatePosted"
                Else
                    ' A user who has never posted gets only posts made under their own email, such
                    ' as the opening message stored by InitiateChatRoom.
                    strSqlCmd = "SELECT ActionCount, PostedMessage, DateTerminated FROM tbl_VersaChatPost INNER JOIN tbl_VersaChatSession ON tbl_VersaChatSession.SessionID = tbl_VersaChatPost.SessionID WHERE EmailAddress = '" + strEmailAddress + "' AND tbl_VersaChatPost.SessionID = '" + strSessionID + "' ORDER BY DatePosted"
                End If
            End If

            ds = New DataSet()
            ds = db.ExecuteDataSet(CommandType.Text, strSqlCmd)
            ' Rows are ordered by DatePosted, and each row overwrites intActionCount. The client
            ' therefore receives the ActionCount of the newest row, e.g. 9 after rows 8 and 9, and
            ' sends it back on the next poll.
            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                strConversation = strConversation + CStr(ds.Tables(0).Rows(i).Item("PostedMessage"))
                intActionCount = CInt(ds.Tables(0).Rows(i).Item("ActionCount"))
            Next

            ' Termination overrides whatever posts were collected, and LastUpdated is set to -1.
            If blnTerminated = True Then
                strConversation = "<span class=""chatComp1"">This session is no longer valid or does not exists!<br /><br /></span>"
                intLastUpdated = -1
            Else
                Dim strLastUpdatedCmd As String = String.Empty
                ' DATEDIFF in seconds between the newest post and the server's current time. For
                ' example, a last post 45 seconds ago gives LastUpdated = 45.
                strLastUpdatedCmd = "SELECT TOP 1 DATEDIFF(SECOND, DatePosted, GETDATE()) As LastUpdated FROM tbl_VersaChatPost WHERE SessionID = '" + strSessionID + "' ORDER BY DatePosted DESC"
                Dim drLastUpdated As SqlDataReader = db.ExecuteReader(CommandType.Text, strLastUpdatedCmd)
                If drLastUpdated.Read Then
                    If IsDBNull(drLastUpdated.Item("LastUpdated")) = False Then intLastUpdated = CInt(drLastUpdated.Item("LastUpdated"))
                End If
                drLastUpdated.Close() : drLastUpdated = Nothing
                strSqlCmd = strLastUpdatedCmd
            End If

            ds.Dispose()
            db = Nothing
        Else
            strConversation = "<span class=""chatComp1"">This session is no longer valid or does not exists!<br /><br /></span>"
            intLastUpdated = -1
        End If

        Dim myStringBuilder As New StringBuilder
        Dim myStringWriter As New StringWriter()

        Using jsonWriter As New JsonTextWriter(myStringWriter)
            With jsonWriter
                .WriteStartObject()
                .WritePropertyName("ActionType")
                .WriteValue("Refresh")
                .WritePropertyName("SessionID")
                .WriteValue(strSessionID)
                .WritePropertyName("UpdateConversation")
                .WriteValue(strConversation)
                .WritePropertyName("ActionCount")
                .WriteValue(intActionCount)
                .WritePropertyName("LastUpdated")
                .WriteValue(intLastUpdated)
                .WriteEndObject()
            End With
        End Using

        Dim ServerMessage As String = myStringWriter.ToString()
        ReturnArray.Add(ServerMessage)
        Return Ok(ReturnArray)
    End Function

    ''' <summary>
    ''' Terminates the session straight away, without counting participants as TerminateChatRoom
    ''' does, and always answers "OK".
    ''' </summary>
    <HttpPost()>
    <ActionName("CloseChatRoom")>
    Public Function CloseChatRoom() As IHttpActionResult

        Dim ReturnArray As New List(Of String)
        Dim strSessionID As String = HttpContext.Current.Request.Form("SessionID")

        strSessionID = CheckForScript(strSessionID)

        Dim nChatRoom As New ChatRoom
        nChatRoom.SqlConnectionString = strSqlConnectionString
        ' A value that is not a GUID throws here, before TerminateChatSession is reached.
        nChatRoom.SessionID = New Guid(strSessionID)
        nChatRoom.TerminateChatSession()

        ReturnArray.Add("OK")

        Return Ok(ReturnArray)
    End Function

    <HttpPost()>
    <ActionName("UploadAttachment")>
    Public Function UploadAttachment() As IHttpActionResult

        Dim ReturnArray As New List(Of String)
        Dim strSessionID As String = HttpContext.Current.Request.Form("SessionID")

        Return Ok(ReturnArray)
    End Function

    ''' <summary>
    ''' Logs a help-desk call for the given session and person through LogNewCall, and returns the
    ''' outcome as hand-built JSON text.
    ''' </summary>
    <HttpPost()>
    <ActionName("LogCall")>
    Public Function LogCall() As IHttpActionResult

        Dim ReturnArray As New List(Of String)
        Dim Request = HttpContext.Current.Request
        Dim strSessionID As String = Request.Form("SessionID")
        Dim strFirstName As String = Request.Form("FirstName")
        Dim strLastName As String = Request.Form("LastName")
        Dim strEmailAddress As String = Request.Form("EmailAddress")

        strSessionID = CheckForScript(strSessionID)
        strFirstName = CheckForScript(strFirstName)
        strLastName = CheckForScript(strLastName)
        strEmailAddress = CheckForScript(strEmailAddress)

        Dim intCallID As Integer = -1
        ' The CallID is the one from the call-template path, and 0 for the email methods. "No
        ' Data" with -1 is returned when LogNewCall reports False, including when the logging
        ' method setting is not 1, 2 or 3.
        If LogNewCall(intCallID, strFirstName, strLastName, strEmailAddress, strSessionID) = True Then
            ReturnArray.Add("{""CallID"":""" + intCallID.ToString() + """, ""Message"":""Called Logged Successfully""}")
        Else
            ReturnArray.Add("{""CallID"":""-1"", ""Message"":""No Data""}")
        End If

        Return Ok(ReturnArray)
    End Function

    ''' <summary>
    ''' True when ChatParticipantDetails can load a participant for this SessionID and email.
    ''' FullName is set to "First Last" only in that case and is left untouched otherwise.
    ''' </summary>
    Private Function ValidSession(ByVal SessionID As String, ByVal EmailAddress As String, ByRef FullName As String) As Boolean
        Dim blnValidSession As Boolean = False

        Dim nParticipant As New ChatParticipantDetails
        nParticipant.SqlConnectionString = strSqlConnectionString
        ' New Guid throws on malformed input, so an invalid SessionID surfaces as an exception
        ' rather than as False.
        nParticipant.SessionID = New Guid(SessionID)
        nParticipant.EmailAddress = EmailAddress
        If nParticipant.GetChatParticipantDetails Then
            FullName = nParticipant.FirstName + " " + nParticipant.LastName
            blnValidSession = True
        End If
        nParticipant = Nothing

        Return blnValidSession
    End Function

    ''' <summary>
    ''' Returns the text of key number intKeyID at level 1, 2 or 3, each level reading its own keys
    ''' table. It is used to fill the Key lines of the call audit notes.
    ''' </summary>
    Private Function GetKey(ByVal intKeyLevel As Integer, ByVal intKeyID As Integer) As String
        Dim strKey As String = String.Empty
        Dim strKeyField As String = String.Empty
        Dim strSqlCmd As String = String.Empty

        ' "Unassigned" is returned for key ID 0 without querying, and also when no row matches the
        ' ID.
        strKey = "Unassigned"
        If intKeyID <> 0 Then
            Dim dr As SqlDataReader
            Select Case intKeyLevel
                Case 1
                    strSqlCmd = "SELECT PrimaryKey FROM tbl_PrimaryKeys WHERE PrimaryKeyID = " + intKeyID.ToString()
                    strKeyField = "PrimaryKey"
                Case 2
                    strSqlCmd = "SELECT SecondaryKey FROM tbl_SecondaryKeys WHERE SecondaryKeyID = " + intKeyID.ToString()
                    strKeyField = "SecondaryKey"
                Case 3
                    strSqlCmd = "SELECT TertiaryKey FROM tbl_TertiaryKeys WHERE TertiaryKeyID = " + intKeyID.ToString()
                    strKeyField = "TertiaryKey"
            End Select

            Dim db As New SqlDatabase(strSqlConnectionString)
            dr = db.ExecuteReader(CommandType.Text, strSqlCmd)
            If dr.Read Then
                strKey = CStr(dr.Item(strKeyField))
            End If
            dr.Close()
            dr = Nothing
        End If

        Return strKey
    End Function

    ''' <summary>
    ''' Terminates the session only when every participant row has a DateLeave. It is called from
    ''' LeaveChatRoom after the leaver has been marked.
    ''' </summary>
    Private Sub TerminateChatRoom(ByVal SessionID As String)
        Dim strSQLCmd As String = String.Empty
        Dim intNumberActiveParticipants As Integer = 0

        'The last person (user or participant) to leave the chat room should be able to terminate the chat room
        'When everyone has left the chat room, terminate and record the date & time
        strSQLCmd = "SELECT Count(*) As NumRec FROM tbl_VersaChatParticipants WHERE SessionID = '" + SessionID + "' AND DateLeave IS NULL"
        Dim db As SqlDatabase = New SqlDatabase(strSqlConnectionString)
        Dim dr As SqlDataReader = db.ExecuteReader(CommandType.Text, strSQLCmd)
        If dr.Read Then
            If IsDBNull(dr.Item("NumRec")) = False Then intNumberActiveParticipants = CInt(dr.Item("NumRec"))
        End If
        dr.Close() : dr = Nothing

        '---------------------------------------------------------------------------------------------------------------------------------
        '4.  All participants have left
        '    Terminate and record date/time
        If intNumberActiveParticipants = 0 Then
            ' The room details are loaded before TerminateChatSession is called on the same
            ' object.
            Dim nChatRoom As New ChatRoom
            nChatRoom.SqlConnectionString = strSqlConnectionString
            nChatRoom.SessionID = New Guid(SessionID)
            nChatRoom.GetChatRoomDetails()

            'ONLY Set As Terminated if the group is empty
            '------------------------------------------------------
            nChatRoom.TerminateChatSession()
        End If
    End Sub

    ''' <summary>
    ''' True when this email has at least one row in the session with no DateLeave.
    ''' JoinActiveChatRoom uses it to tell a first entry from a repeat one.
    ''' </summary>
    Private Function IsParticipantInRoom(ByVal SessionID As String, ByVal EmailAddress As String)
        Dim blnIsInRoom As Boolean = False

        Dim strSqlCmd As String = String.Empty
        strSqlCmd = "SELECT * FROM tbl_VersaChatParticipants WHERE SessionID = '" + SessionID + "' AND EmailAddress = '" + Replace(EmailAddress, "'", "''") + "' AND DateLeave IS NULL"

        Dim myDB As New SqlDatabase(strSqlConnectionString)
        Dim myDR As SqlDataReader = myDB.ExecuteReader(CommandType.Text, strSqlCmd)
        If myDR.Read Then
            blnIsInRoom = True
        End If
        myDR.Close()
        Return blnIsInRoom
    End Function

    ''' <summary>
    ''' Checks whether the time of day of myDate falls within [minTime, maxTime). The start is
    ''' included and the end is excluded.
    ''' </summary>
    Private Function CheckTimeRange(ByVal myDate As DateTime, ByVal minTime As TimeSpan, ByVal maxTime As TimeSpan) As Boolean
        ' When the start is later than the end, the range wraps past midnight. With 22:00 to
        ' 06:00, 23:00 and 05:00 are inside and 12:00 is outside; with 08:00 to 16:30, 16:30
        ' itself is outside.
        If minTime > maxTime Then
            Return (myDate.TimeOfDay >= minTime OrElse myDate.TimeOfDay < maxTime)
        Else
            Return (myDate.TimeOfDay >= minTime AndAlso myDate.TimeOfDay < maxTime)
        End If
    End Function

    ''' <summary>
    ''' Maps a dotted IPv4 address to a country name by converting it to one number and finding the
    ''' tbl_IP2Country range that contains it. It returns an empty string when no range matches.
    ''' </summary>
    Private Function ConvertIPToCountryName(ByVal IPString As String) As String
        Dim strCountryName As String = String.Empty

        Try
            Dim arrIP() As String = IPString.Split(".")
            Dim lngIPNumber As Long = 0

            lngIPNumber = IIf(IsNumeric(arrIP(0)), arrIP(0), 0) * 2 ^ 24
            lngIPNumber = lngIPNumber + IIf(IsNumeric(arrIP(1)), arrIP(1), 0) * 2 ^ 16
            lngIPNumber = lngIPNumber + IIf(IsNumeric(arrIP(2)), arrIP(2), 0) * 256
            lngIPNumber = lngIPNumber + IIf(IsNumeric(arrIP(3)), arrIP(3), 0)

            Dim sqlCmd As String = String.Empty
            ' The number is compared inclusively against each row's IPFrom and IPTo. Only the
            ' first row the reader yields is used.
            sqlCmd = "SELECT CountryName FROM tbl_IP2Country WHERE " + CStr(lngIPNumber) + " BETWEEN IPFrom AND IPTo"

            Dim myDB As New SqlDatabase(strSqlConnectionString)
            Dim myDR As SqlDataReader = myDB.ExecuteReader(CommandType.Text, sqlCmd)
            If myDR.Read Then
                If IsDBNull(myDR.Item("CountryName")) = False Then
                    strCountryName = CStr(myDR.Item("CountryName"))
                Else
                    strCountryName = ""
                End If
            End If
            myDR.Close()
            myDR = Nothing
        Catch ex As Exception
            ' Any failure ends here with "Unknown IP: " plus the input, for example an address
            ' with fewer than four parts or a database error. That text is then encrypted as the
            ' country.
            strCountryName = "Unknown IP: " + IPString
        End Try

        Return strCountryName
    End Function

    ''' <summary>
    ''' Rewrites opening and closing script tags so the browser shows them as text. The match
    ''' ignores case, and the replacement text is inserted as written, so "&lt;SCRIPT&gt;" becomes
    ''' "&amp;lt;script&gt;".
    ''' </summary>
    Private Function CheckForScript(ByVal InString As String) As String
        Dim strTemp As String = String.Empty

        'HTML TAGS THAT SHOULD BE TOTALLY REMOVED
        'Remove <script>
        strTemp = Replace(InString, "<script", "&lt;script", 1, -1, CompareMethod.Text)
        ' Only the start of the closing tag is rewritten, so "</script>" becomes "&lt;/script>".
        strTemp = Replace(strTemp, "</script", "&lt;/script", 1, -1, CompareMethod.Text)
        '-------------------------------------------------------------------------------------------------
        Return strTemp
    End Function

    ''' <summary>
    ''' Returns the session code of a non-terminated session in which both emails are system
    ''' participants who have not left. It returns an empty string when there is none.
    ''' </summary>
    Private Function GetActiveSystemChat(ByVal SysEmail1 As String, ByVal SysEmail2 As String) As String
        Dim strCode As String = String.Empty
        Dim strSqlCmd As String = String.Empty

        ' Both emails are matched as IsSystemUser = 1. InitiateSystemChat joins the customer with
        ' that flag, and that is what lets its customer match here.
        strSqlCmd = "SELECT SessionCode FROM tbl_versaChatSession VCS INNER JOIN tbl_VersaChatParticipants VCP ON VCP.SessionID = VCS.SessionID WHERE ((VCP.EmailAddress = N'" + Replace(SysEmail1, "'", "''") + "' AND VCP.IsSystemUser = 1 AND VCP.DateLeave IS NULL) AND EXISTS (SELECT 1 FROM tbl_VersaChatParticipants VCP2 WHERE VCP2.SessionID = VCS.SessionID AND VCP2.EmailAddress = N'" + Replace(SysEmail2, "'", "''") + "' AND VCP2.IsSystemUser = 1 AND VCP2.DateLeave IS NULL)) AND (VCS.DateTerminated IS NULL)"
        Dim db As SqlDatabase = New SqlDatabase(strSqlConnectionString)
        Dim dr As SqlDataReader = db.ExecuteReader(CommandType.Text, strSqlCmd)
        ' The query has no ORDER BY, and only the first row read is used.
        If dr.Read Then
            strCode = dr.Item("SessionCode")
        End If
        dr.Close()
        dr = Nothing

        Return strCode
    End Function

    ''' <summary>
    ''' Adds a person to the room found by SessionCode and returns that room's SessionID GUID
    ''' string. If the code does not load a room, nothing is written and Guid.Empty text is
    ''' returned.
    ''' </summary>
    Private Function JoinActiveChatRoom(ByVal FirstName As String, ByVal LastName As String, ByVal EmailAddress As String, ByVal SessionCode As String, ByVal SysUser As Boolean, ByVal Invisible As Boolean) As String
        Dim myNewSessionID As New Guid

        Dim nChatRoom As New ChatRoom
        nChatRoom.SqlConnectionString = strSqlConnectionString
        nChatRoom.SessionCode = SessionCode
        ' The room is looked up by code, not by ID. The SessionID loaded here is what every later
        ' write in this method uses.
        If nChatRoom.GetChatRoomDetails = True Then
            myNewSessionID = nChatRoom.SessionID

            '------------------------------------------------------------------------
            'SYSCODE  - JOIN EACH CHATROOM AS SYSTEM USER - IF NOT ALREADY JOINED BEFORE
            Dim strOpenMessage As String = String.Empty
            Dim nCusParticipant As New ChatParticipantDetails
            ' A person counts as already present only while they have a row in this session
            ' without a DateLeave. Someone who left and returns takes the first-entry path again.
            If Not IsParticipantInRoom(myNewSessionID.ToString, EmailAddress) Then ' It is a new User joining
                nCusParticipant = New ChatParticipantDetails
                nCusParticipant.SqlConnectionString = strSqlConnectionString
                nCusParticipant.SessionID = myNewSessionID
                nCusParticipant.FirstName = FirstName
                nCusParticipant.LastName = LastName
                nCusParticipant.EmailAddress = EmailAddress
                nCusParticipant.IsSystemUser = SysUser
                nCusParticipant.Invisible = Invisible
                'This will add the user if they have not joined or update their join status if they have already joined the chat room
                nCusParticipant.ParticipantEntersConversation()

                'v2.3 Update Chat Count on system user entry into room
                '--------------------------------------------------------------------------------------------------------------------
                If nCusParticipant.IsSystemUser = True Then
                    ' A system user's first entry clears RequiresAttention, which turns the
                    ' session's 'New' status in GetCurrentChatRooms back to empty.
                    Dim strSqlCmd As String = "UPDATE tbl_VersaChatSession SET RequiresAttention = 0 WHERE SessionID = '" + myNewSessionID.ToString + "'"
                    Dim myDB As New SqlDatabase(strSqlConnectionString)
                    myDB.ExecuteNonQuery(CommandType.Text, strSqlCmd)

                    Dim intMyUserID As Integer = -1
                    strSqlCmd = "SELECT UserID FROM tbl_Users WHERE Email = '" + Replace(EmailAddress, "'", "''") + "'"
                    Dim myDR As SqlDataReader = myDB.ExecuteReader(CommandType.Text, strSqlCmd)
                    If myDR.Read Then
                        If IsDBNull(myDR.Item("UserID")) = False Then
                            intMyUserID = CInt(myDR.Item("UserID"))
                        End If
                    End If
                    myDR.Close() : myDR = Nothing

                    If intMyUserID > 0 Then
                        'This should trigger the notification
                        Dim nChatAvailableUsers As New versaChatLibrary.ChatAvailableUsers(strSqlConnectionString)
                        ' This raises the operator's chat count by one. LeaveChatRoom applies -1
                        ' when a system participant leaves, and the update is skipped when the
                        ' email has no UserID.
                        nChatAvailableUsers.UpdateUserChatCount(intMyUserID, +1)
                    End If
                End If
                '--------------------------------------------------------------------------------------------------------------------

                If Invisible = False Then
                    ' The join notice is stored as an ordinary post, so other participants see it
                    ' on their next refresh. Invisible participants join without one.
                    strOpenMessage = "<span class=""chatNotify1"">[" + strTodayDateTime + "] " + nCusParticipant.FirstName + " " + nCusParticipant.LastName + " has joined the chat room...<br /><br /></span>"
                    Dim myChatPost As New ChatPost(strSqlConnectionString)
                    myChatPost.SaveUserPost(myNewSessionID, EmailAddress, strOpenMessage, False)
                End If

                nCusParticipant = Nothing

            Else  'If it's an existing user (already joined) - JUST JOIN prevents multiple entries

                ' For someone already present, the object only supplies names for the notice. No
                ' participant method is called, so their existing row is not changed.
                nCusParticipant = New ChatParticipantDetails
                nCusParticipant.SqlConnectionString = strSqlConnectionString
                nCusParticipant.SessionID = myNewSessionID
                nCusParticipant.FirstName = FirstName
                nCusParticipant.LastName = LastName
                nCusParticipant.EmailAddress = EmailAddress
                nCusParticipant.IsSystemUser = SysUser
                nCusParticipant.Invisible = Invisible

                ' This notice is saved whatever the Invisible flag is, and it uses a different
                ' style class from the first-join notice.
                strOpenMessage = "<span class=""chatStyle1""><i>[" + strTodayDateTime + "] " + nCusParticipant.FirstName + " " + nCusParticipant.LastName + " has already joined the chat room...<br /><br /></i></span>"
                Dim myChatPost As New ChatPost(strSqlConnectionString)
                myChatPost.SaveUserPost(myNewSessionID, EmailAddress, strOpenMessage, False)
            End If

            '------------------------------------------------------------------------
        End If
        nChatRoom = Nothing

        ' The returned value is the SessionID of the room the code resolved to, whether the person
        ' was newly added or already present.
        Return myNewSessionID.ToString
    End Function

    ''' <summary>
    ''' Turns a chat session into a help-desk record using the CallLoggingMethod setting. Method 1
    ''' creates a call from a call template, method 2 emails a brace-tagged call description, and
    ''' method 3 emails the transcript. It returns True on success; CallID is set for method 1 and
    ''' set to 0 for methods 2 and 3.
    ''' </summary>
    Private Function LogNewCall(ByRef CallID As Integer, ByRef FirstName As String, ByRef Lastname As String, ByRef EmailAddress As String, ByRef SessionID As String) As Boolean
        Dim blnCallLogged As Boolean = False
        ' EmailSubject is the base subject for every method. A template's Problem may be prefixed
        ' to it below.
        Dim strProblem As String = ConfigurationManager.AppSettings("EmailSubject")
        Dim strSupportEmail As String = ConfigurationManager.AppSettings("SupportEmail")
        Dim strSMTPServer As String = ConfigurationManager.AppSettings("SMTPServer")
        Dim intSMTPPort As Integer = ConfigurationManager.AppSettings("SMTPPort")
        Dim intSMTPSSL As Integer = ConfigurationManager.AppSettings("SMTPSSL")
        Dim strSMTPAccount As String = ConfigurationManager.AppSettings("SMTPAccount")
        Dim strSMTPPassword As String = ConfigurationManager.AppSettings("SMTPPassword")
        Dim intCallTemplateID As Integer = ConfigurationManager.AppSettings("CallTemplateID")
        Dim intCallLoggingMethod As Integer = ConfigurationManager.AppSettings("CallLoggingMethod")

        'for email piping
        Dim strBody As String = String.Empty
        ' This is the ActionCount of the first post this email made in the session. It stays 0 if
        ' they never posted, and then the whole session is collected.
        Dim nStartActionCount As Integer = 0    'THIS IS THE FIRST ACTION FOR THE USER IN THE CHATROOM
        Dim strSQLCmd As String = String.Empty
        strSQLCmd = "SELECT Min(ActionCount) As MinActionCount FROM tbl_VersaChatPost WHERE SessionID = '" + Replace(SessionID, "'", "''") + "' AND EmailAddress = '" + Replace(EmailAddress, "'", "''") + "'"
        Dim myDB As New SqlDatabase(strSqlConnectionString)
        Dim myDR As SqlDataReader = myDB.ExecuteReader(CommandType.Text, strSQLCmd)
        If myDR.Read Then
            If IsDBNull(myDR.Item("MinActionCount")) = False Then nStartActionCount = CInt(myDR.Item("MinActionCount"))
        End If
        myDR.Close() : myDR = Nothing

        'This is to cater for participants joining at a later time than the main user
        'to ensure that ALL contributions are collated together as one post
        strSQLCmd = "SELECT PostedMessage FROM tbl_VersaChatPost WHERE SessionID = '" + Replace(SessionID, "'", "''") + "' AND ActionCount >= " + nStartActionCount.ToString()
        ' The body includes every post at or after that first action, whoever wrote it. With a
        ' first post at action 5, posts 5 onward are used and earlier posts are left out.
        Dim myDS As New DataSet()
        myDS = myDB.ExecuteDataSet(CommandType.Text, strSQLCmd)
        For Each dr As DataRow In myDS.Tables(0).Rows
            strBody = strBody + CStr(dr("PostedMessage"))
        Next
        myDS.Dispose()

        ' Any setting value other than 1, 2 or 3 falls to Case Else and returns False, with no
        ' call logged and no mail sent.
        Select Case intCallLoggingMethod
            Case 1 'using call template
                Dim nCallTemplate As New AlreRen.belroLor.Library.CallTemplateDetails
                nCallTemplate.ConnectionString = strSqlConnectionString
                nCallTemplate.TemplateID = intCallTemplateID
                Dim blnTemplateLoaded As Boolean = nCallTemplate.GetCallTemplateDetails
                If blnTemplateLoaded = True Then

                    ' The template's Problem is prefixed as "Problem - subject", for example "Chat
                    ' - Website chat". This does not happen when the Problem contains [IGNORE] in
                    ' any case, or is blank.
                    If InStr(nCallTemplate.Problem, "[IGNORE]", CompareMethod.Text) = 0 Then
                        If nCallTemplate.Problem.Trim <> "" Then
                            strProblem = nCallTemplate.Problem + " - " + strProblem
                        End If
                    End If
                    Dim nGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings
                    nGlobalSettings.ConnectionString = strSqlConnectionString
                    nGlobalSettings.LoadGlobalSettings()

                    Dim nSystemTools As New AlreRen.belroLor.Library.SystemTools
                    nSystemTools.ConnectionString = nGlobalSettings.ConnectionString
                    ' The call ID is allocated before anything is saved. The audit entries, the
                    ' call record and the history row all use it.
                    CallID = nSystemTools.Get_NewCall(nGlobalSettings.UseMasterCounters)

                    'v2.27
                    '-------------------------------------------------------------------------------------------------
                    'v2.1 CONTACT LOOKUP
                    Dim intContactID As Integer = 0
                    Dim strCompIDGUID As String = String.Empty
                    Dim strContIDGUID As String = String.Empty
                    Dim arContactArray(11) As String

                    ' The lookup query comes from global settings. Its [EMAIL] token is replaced
                    ' by the escaped email, and it runs against the ContactLookupDSN database
                    ' rather than the chat database.
                    If nGlobalSettings.ContactLookup = True Then
                        ' Slots 1 to 11 of arContactArray hold CField1 to CField11. Slot 1 is used
                        ' as company, 2 and 3 as first and last name, 5 as phone, 6 to 10 as
                        ' division, department, location, computer and username, and 11 as job
                        ' title.
                        strSQLCmd = Replace(nGlobalSettings.ContactLookupQuery, "[EMAIL]", Replace(EmailAddress, "'", "''")) 'Do not insert email in the parameter
                        Dim ContactDB As New SqlDatabase(nGlobalSettings.ContactLookupDSN)
                        Dim ContactDR As SqlDataReader = ContactDB.ExecuteReader(CommandType.Text, strSQLCmd)
                        If ContactDR.Read = True Then
                            If IsDBNull(ContactDR.Item("ContactID")) = False Then
                                intContactID = CInt(CStr(ContactDR("ContactID")))
                            Else
                                intContactID = 0
                            End If

                            ' Missing columns fall back to empty strings. The exceptions are
                            ' CField2 and CField3, which fall back to the chat's own first and
                            ' last names.
                            If IsDBNull(ContactDR.Item("CompanyIDGUID")) = False Then strCompIDGUID = CType(ContactDR("CompanyIDGUID"), Guid).ToString Else strCompIDGUID = ""
                            If IsDBNull(ContactDR.Item("ContactIDGUID")) = False Then strContIDGUID = CType(ContactDR("ContactIDGUID"), Guid).ToString Else strContIDGUID = ""
                            If IsDBNull(ContactDR.Item("CField1")) = False Then arContactArray(1) = ContactDR("CField1") Else arContactArray(1) = ""
                            If IsDBNull(ContactDR.Item("CField2")) = False Then arContactArray(2) = ContactDR("CField2") Else arContactArray(2) = FirstName
                            If IsDBNull(ContactDR.Item("CField3")) = False Then arContactArray(3) = ContactDR("CField3") Else arContactArray(3) = Lastname
                            If IsDBNull(ContactDR.Item("CField4")) = False Then arContactArray(4) = ContactDR("CField4") Else arContactArray(4) = ""
                            If IsDBNull(ContactDR.Item("CField5")) = False Then arContactArray(5) = ContactDR("CField5") Else arContactArray(5) = ""
                            If IsDBNull(ContactDR.Item("CField6")) = False Then arContactArray(6) = ContactDR("CField6") Else arContactArray(6) = ""
                            If IsDBNull(ContactDR.Item("CField7")) = False Then arContactArray(7) = ContactDR("CField7") Else arContactArray(7) = ""
                            If IsDBNull(ContactDR.Item("CField8")) = False Then arContactArray(8) = ContactDR("CField8") Else arContactArray(8) = ""
                            If IsDBNull(ContactDR.Item("CField9")) = False Then arContactArray(9) = ContactDR("CField9") Else arContactArray(9) = ""
                            If IsDBNull(ContactDR.Item("CField10")) = False Then arContactArray(10) = ContactDR("CField10") Else arContactArray(10) = ""
                            If IsDBNull(ContactDR.Item("CField11")) = False Then arContactArray(11) = ContactDR("CField11") Else arContactArray(11) = ""
                        Else
                            ' Without a matching contact, or with lookup switched off, only the
                            ' names are filled. The other slots stay Nothing and are concatenated
                            ' into the notes as empty text.
                            arContactArray(2) = FirstName
                            arContactArray(3) = Lastname
                        End If
                        ContactDR.Close() : ContactDR = Nothing
                    Else
                        arContactArray(2) = FirstName
                        arContactArray(3) = Lastname
                    End If
                    '---------------------------------------------------------------------------------------

                    Dim nQueue As New AlreRen.belroLor.Library.QueueDetails
                    nQueue.ConnectionString = nGlobalSettings.ConnectionString
                    nQueue.QueueID = nCallTemplate.QueueID
                    ' Queue, group, owner and help-desk owner details are loaded from the IDs held
                    ' by the template. nQueue is used later for the open-confirmation subject and
                    ' message.
                    nQueue.GetQueueDetails()

                    '-----------------------------------------------------------------------
                    'Note Group, User  & Priority Loading
                    Dim nGroup As New AlreRen.belroLor.Library.GroupDetails
                    nGroup.ConnectionString = nGlobalSettings.ConnectionString
                    nGroup.GroupID = nCallTemplate.SkillGroupID
                    nGroup.SetGroupDetails()

                    Dim nUser As New AlreRen.belroLor.Library.UserDetails
                    nUser.ConnectionString = nGlobalSettings.ConnectionString
                    nUser.UserID = nCallTemplate.UserID
                    nUser.GetUserDetails()

                    'Note: Help Desk Owner is using the User Details Object
                    Dim myHDUser As New AlreRen.belroLor.Library.UserDetails
                    myHDUser.ConnectionString = nGlobalSettings.ConnectionString
                    myHDUser.UserID = nCallTemplate.HDUserID
                    myHDUser.GetUserDetails()
                    ' The help-desk owner's full name is written back onto the template object, so
                    ' the "Logged By" line of the audit notes can read it.
                    nCallTemplate.HDUserFullName = myHDUser.UserFirstName + " " + myHDUser.UserLastName

                    'Audit Trail - Call Logging Recorded
                    Dim strAuditNotes As String = String.Empty
                    ' The audit notes are HTML lines whose captions come from SysLabels entries.
                    ' The key captions resolve through GetKey, so a key ID of 0 appears as
                    ' "Unassigned".
                    strAuditNotes = CStr(nGlobalSettings.SysLabels("SysLabel2")) + ": " + CStr(CallID) + "<br>" _
                    & "Logged By: " + nCallTemplate.HDUserFullName + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel3")) + ": " + strProblem + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel4")) + ": " + nCallTemplate.CallType + "<br>" _
                    & "Received By: " + nCallTemplate.ReceivedBy + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel5")) + ": " + strBody + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel6")) + ": " + nCallTemplate.SolutionType + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel7")) + ": " + nCallTemplate.Solution + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel8")) + ": " + nCallTemplate.QueueName + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel9")) + ": " + nCallTemplate.SkillGroupName + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel10")) + ": " + nCallTemplate.UserFirstName + " " + nCallTemplate.UserLastName + "<br>" _
                    & "Urgency: " + nCallTemplate.Urgency + "Risk: " + nCallTemplate.Risk _
                    & CStr(nGlobalSettings.SysLabels("SysLabel11")) + ": " + CStr(nCallTemplate.PriorityID) + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel12")) + ": " + GetKey(1, nCallTemplate.Key1) + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel13")) + ": " + GetKey(2, nCallTemplate.Key2) + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel14")) + ": " + GetKey(3, nCallTemplate.Key3) + "<br>"

                    'v2.23
                    strAuditNotes = strAuditNotes + "Due Date: <br>"
                    strAuditNotes = strAuditNotes + "Est Soln Date: <br>"

                    strAuditNotes = strAuditNotes + "Product Type: " + nCallTemplate.ProductType _
                    & "Product: " + nCallTemplate.Product _
                    & "Impact: " + nCallTemplate.Impact _
                    & "Service Area: " + nCallTemplate.ServiceArea _
                    & "Symptom Code: " + nCallTemplate.SymptomCode _
                    & "Cause Code: " + nCallTemplate.CauseCode _
                    & "Primary Requestor <br>" _
                    & "Company: " + arContactArray(1) + "<br>" _
                    & "Job Title: " + arContactArray(11) + "<br>" _
                    & "First Name: " + arContactArray(2) + "<br>" _
                    & "Last Name: " + arContactArray(3) + "<br>" _
                    & "Email: " + EmailAddress + "<br>" _
                    & "Phone: " + arContactArray(5) + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel15")) + ": " + arContactArray(6) + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel16")) + ": " + arContactArray(7) + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel17")) + ": " + arContactArray(8) + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel18")) + ": " + arContactArray(9) + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel19")) + ": " + arContactArray(10) + "<br>" _
                    & "Secondary Requestor <br>" _
                    & "Company: " + nCallTemplate.ReqCompanyName + "<br>" _
                    & "Job Title: " + nCallTemplate.ReqJobTitle + "<br>" _
                    & "First Name: " + nCallTemplate.ReqFirstName + "<br>" _
                    & "Last Name: " + nCallTemplate.ReqLastName + "<br>" _
                    & "Email: " + nCallTemplate.ReqEmail + "<br>" _
                    & "Phone: " + nCallTemplate.ReqPhone + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel15")) + ": " + nCallTemplate.ReqDivision + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel16")) + ": " + nCallTemplate.ReqDepartment + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel17")) + ": " + nCallTemplate.ReqLocation + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel18")) + ": " + nCallTemplate.ReqComputer + "<br>" _
                    & CStr(nGlobalSettings.SysLabels("SysLabel19")) + ": " + nCallTemplate.ReqUsername + "<br>"

                    ' Apostrophes in the finished notes are doubled before the text is passed to
                    ' Update_AuditLog.
                    strAuditNotes = Replace(strAuditNotes, "'", "''")

                    Dim nActionDetails As New AlreRen.belroLor.Library.ActionDetails
                    nActionDetails.ConnectionString = nGlobalSettings.ConnectionString
                    Dim nActionID As Integer = 20
                    Dim strSysNotes As String = String.Empty
                    ' Action ID 20 records the logging of the call. The open confirmation further
                    ' down is recorded with action ID 21.
                    nActionDetails.Update_AuditLog(CallID, 0, nGlobalSettings.SiteID, nActionID, 1, _
                    strAuditNotes, "", "", "", "", strProblem, strBody, "", 0, 0, 1, 1, "")

                    Dim nCallDetails As New AlreRen.belroLor.Library.CallDetails
                    nCallDetails.ConnectionString = nGlobalSettings.ConnectionString
                    nCallDetails.CallID = CallID
                    ' A new call from a chat always starts in status 1. The routing, priority,
                    ' keys and classification IDs are copied from the template.
                    nCallDetails.CallStatusID = 1 'Pending
                    nCallDetails.Problem = strProblem
                    nCallDetails.Description = strBody
                    nCallDetails.CallTypeID = nCallTemplate.CallTypeID
                    nCallDetails.ReceivedByID = nCallTemplate.ReceivedByID
                    nCallDetails.QueueID = nCallTemplate.QueueID
                    nCallDetails.SkillGroupID = nCallTemplate.SkillGroupID
                    nCallDetails.UserID = nCallTemplate.UserID 'User Owner
                    nCallDetails.HDUserID = nCallTemplate.HDUserID 'Help Desk Owner
                    nCallDetails.PriorityID = nCallTemplate.PriorityID

                    'NOTE: Call Due Date - See VersaSRS:frmCalls & frmQWorkflow : calcDueDate
                    Dim strDueDate As String = nSystemTools.CalcDueDate(nCallDetails.QueueID, nCallDetails.PriorityID, Now(), nGlobalSettings.Region, 0)
                    ' CalcDueDate returns text. DateFormatTools puts it into the configured
                    ' region's format, and CDate then converts it into the call's DueDate.
                    Dim nDateTools As New AlreRen.belroLor.Library.DateFormatTools(nGlobalSettings.ConnectionString, 1)
                    nDateTools.Region = nGlobalSettings.Region

                    nCallDetails.DueDate = CDate(nDateTools.CorrectFormat(strDueDate, True))
                    nDateTools = Nothing

                    'SET KEYS
                    nCallDetails.Key1 = nCallTemplate.Key1
                    nCallDetails.Key2 = nCallTemplate.Key2
                    nCallDetails.Key3 = nCallTemplate.Key3

                    'SET URGENCY, & IMPACT, & RISK
                    nCallDetails.UrgencyID = nCallTemplate.UrgencyID
                    nCallDetails.RiskID = nCallTemplate.RiskID
                    nCallDetails.ImpactID = nCallTemplate.ImpactID

                    'SET PRODUCT TYPE, PRODUCT & SERVICE AREA & SYMPTOM CODE & CAUSE CODE
                    '-------------------------------------------------
                    nCallDetails.ProductID = nCallTemplate.ProductID
                    nCallDetails.ProductTypeID = nCallTemplate.ProductTypeID
                    nCallDetails.ServiceAreaID = nCallTemplate.ServiceAreaID
                    nCallDetails.CauseCodeID = nCallTemplate.CauseCodeID
                    nCallDetails.SymptomCodeID = nCallTemplate.SymptomCodeID

                    'SET CONTACT DETAILS
                    '-------------------------------------------------------------------------------
                    'v2.27
                    nCallDetails.ContactID = intContactID 'CUSTOMER
                    ' CompanyID is always 0 here; the company is identified only through
                    ' CompanyIDGUID from the contact lookup.
                    nCallDetails.CompanyID = 0
                    nCallDetails.CompanyIDGUID = strCompIDGUID
                    nCallDetails.ContactIDGUID = strContIDGUID

                    nCallDetails.CompanyName = arContactArray(1)
                    nCallDetails.JobTitle = arContactArray(11)
                    nCallDetails.FirstName = arContactArray(2)
                    nCallDetails.LastName = arContactArray(3)
                    nCallDetails.Email = EmailAddress
                    nCallDetails.Phone = arContactArray(5)
                    nCallDetails.Division = arContactArray(6)
                    nCallDetails.Department = arContactArray(7)
                    nCallDetails.Location = arContactArray(8)
                    nCallDetails.Computer = arContactArray(9)
                    nCallDetails.Username = arContactArray(10)

                    'SAVE THE CALL
                    nCallDetails.SetCallDetails()

                    'SEND OPEN EMAIL NOTIFICATIONS
                    '-------------------------------------------------------------------------------
                    'v2.23
                    Dim strSubject As String = String.Empty
                    Dim strMessageDetails As String = String.Empty
                    ' With an open subject set on the queue, the call ID is wrapped in the
                    ' configured tag prefix and suffix. For example, "Call opened" with "[#", 1234
                    ' and "]" gives "Call opened [#1234]".
                    If nQueue.OpenSubject <> "" Then strSubject = nQueue.OpenSubject + " " + nGlobalSettings.CallTagPrefix + CallID.ToString() + nGlobalSettings.CallTagSuffix Else strSubject = ""
                    strMessageDetails = nQueue.OpenMessage

                    Dim nMailUtil As New AlreRen.belroLor.Library.MailUtil
                    nMailUtil.ConnectionString = nGlobalSettings.ConnectionString
                    ' Mail text is parsed with the call's details only when GetCallDetails
                    ' succeeds. Otherwise the raw queue subject and message are recorded.
                    If nMailUtil.GetCallDetails(CallID) = True Then
                        'user does not have email notifications switched off
                        strSubject = nMailUtil.ParseMailText(strSubject, nGlobalSettings.Region, True)
                        strMessageDetails = nMailUtil.ParseMailText(strMessageDetails, nGlobalSettings.Region, True)
                    End If
                    ' When surveys are enabled, a survey checksum for this call is applied to the
                    ' message.
                    If nGlobalSettings.VersaSurveys = True Then strMessageDetails = nMailUtil.ApplySurveyCheckSum(strMessageDetails, nGlobalSettings.VersaSurveyURL, CallID)

                    nActionID = 21
                    strSysNotes = CStr(nGlobalSettings.SysLabels("SysLabel1")) + " open confirmation"
                    ' The open confirmation's subject and message are recorded in the audit log
                    ' under action 21.
                    nActionDetails.Update_AuditLog(CallID, 0, nGlobalSettings.SiteID, nActionID, 1, strSysNotes, "", "", "", "", strSubject, strMessageDetails, "", 0, 0, 1, 1, "")
                    '-------------------------------------------------------------------------------

                    nQueue = Nothing
                    nCallDetails = Nothing

                    nActionDetails = Nothing
                    nMailUtil = Nothing

                End If

                nCallTemplate = Nothing

                '----------------------------------------------------------------------------------------------------------------
                'HISTORY TRACKING
                If blnTemplateLoaded = True Then
                    ' A row with RecordTypeID 1 links the new call to the chat session. It is
                    ' written, and the method reports success, only when the template loaded;
                    ' otherwise False is returned and CallID keeps the caller's value.
                    strSQLCmd = "INSERT INTO tbl_RecordVersaChats (RecordID, RecordTypeID, SessionID) VALUES (" + CStr(CallID) + ", 1, '" + Replace(SessionID, "'", "''") + "')"
                    myDB.ExecuteNonQuery(CommandType.Text, strSQLCmd)
                    '---------------------------------------------------------------------------------------------------------------

                    blnCallLogged = True
                End If

            ' Email piping describes the call in a mail message instead of creating it here, and
            ' CallID is reported as 0.
            Case 2 'email piping
                'Log to SRS manually (Toolbar)
                '-----------------------------------------------------------
                CallID = 0

                'LOAD PRE-DETERMINED VALUES FOR EVERY CHAT LOGGED
                Dim intCallTemplateQueueID As Integer = 0
                Dim intCallTemplateGroupID As Integer = 0
                Dim intCallTemplateUserID As Integer = 0
                Dim intCallTemplateCallTypeID As Integer = 0
                Dim intCallTemplateReceivedByID As Integer = 0
                Dim intCallTemplatePriorityID As Integer = 0
                Dim intCallTemplateKey1 As Integer = 0
                Dim intCallTemplateKey2 As Integer = 0
                Dim intCallTemplateKey3 As Integer = 0

                Dim nCallTemplate As New AlreRen.belroLor.Library.CallTemplateDetails
                nCallTemplate.ConnectionString = strSqlConnectionString
                nCallTemplate.TemplateID = intCallTemplateID
                If nCallTemplate.GetCallTemplateDetails = True Then
                    ' Unlike method 1, there is no blank check. An empty template Problem still
                    ' gives " - " followed by the subject. Every template-derived ID stays 0 if
                    ' the template does not load.
                    If InStr(nCallTemplate.Problem, "[IGNORE]", CompareMethod.Text) = 0 Then
                        strProblem = nCallTemplate.Problem + " - " + strProblem
                    End If

                    intCallTemplateQueueID = nCallTemplate.QueueID
                    intCallTemplateGroupID = nCallTemplate.SkillGroupID
                    intCallTemplateUserID = nCallTemplate.UserID
                    intCallTemplateCallTypeID = nCallTemplate.CallTypeID
                    intCallTemplateReceivedByID = nCallTemplate.ReceivedByID
                    intCallTemplatePriorityID = nCallTemplate.PriorityID
                    intCallTemplateKey1 = nCallTemplate.Key1
                    intCallTemplateKey2 = nCallTemplate.Key2
                    intCallTemplateKey3 = nCallTemplate.Key3
                End If
                nCallTemplate = Nothing

                Dim strCallXML As String = String.Empty
                ' The call description uses braces where XML would use angle brackets, and the
                ' transcript is wrapped in a {![CDATA[ ... ]]} section. The brace tags stay as
                ' plain text in the HTML body.
                strCallXML = "{LogCall}" + vbCrLf _
                + vbTab + "{CallData}" + vbCrLf _
                + vbTab + vbTab + "{CallID}" + CallID.ToString() + "{/CallID}" + vbCrLf _
                + vbTab + vbTab + "{CallPID}{/CallPID}" + vbCrLf _
                + vbTab + vbTab + "{SiteID}1{/SiteID}" + vbCrLf _
                + vbTab + vbTab + "{HDUserID}1{/HDUserID}" + vbCrLf _
                + vbTab + vbTab + "{Closed}{/Closed}" + vbCrLf _
                + vbTab + vbTab + "{PerformedOn}{/PerformedOn}" + vbCrLf _
                + vbTab + vbTab + "{ResUserID}{/ResUserID}" + vbCrLf _
                + vbTab + vbTab + "{DateStarted}{/DateStarted}" + vbCrLf _
                + vbTab + vbTab + "{ElapsedTime}{/ElapsedTime}" + vbCrLf _
                + vbTab + vbTab + "{CallType}" + intCallTemplateCallTypeID.ToString() + "{/CallType}" + vbCrLf _
                + vbTab + vbTab + "{ReceivedBy}" + intCallTemplateReceivedByID.ToString() + "{/ReceivedBy}" + vbCrLf _
                + vbTab + vbTab + "{CallStatusID}1{/CallStatusID}" + vbCrLf _
                + vbTab + vbTab + "{Subject}" + strProblem + "{/Subject}" + vbCrLf _
                + vbTab + vbTab + "{Description}{![CDATA[" + strBody + "]]}{/Description}" + vbCrLf _
                + vbTab + vbTab + "{SolutionTypeID}1{/SolutionTypeID}" + vbCrLf _
                + vbTab + vbTab + "{Solution}{/Solution}" + vbCrLf _
                + vbTab + vbTab + "{PriorityID}" + intCallTemplatePriorityID.ToString() + "{/PriorityID}" + vbCrLf _
                + vbTab + vbTab + "{Key1}" + intCallTemplateKey1.ToString() + "{/Key1}" + vbCrLf _
                + vbTab + vbTab + "{Key2}" + intCallTemplateKey2.ToString() + "{/Key2}" + vbCrLf _
                + vbTab + vbTab + "{Key3}" + intCallTemplateKey3.ToString() + "{/Key3}" + vbCrLf _
                + vbTab + vbTab + "{DueDate}{/DueDate}" + vbCrLf _
                + vbTab + vbTab + "{QueueID}" + intCallTemplateQueueID.ToString() + "{/QueueID}" + vbCrLf _
                + vbTab + vbTab + "{GroupID}" + intCallTemplateGroupID.ToString() + "{/GroupID}" + vbCrLf _
                + vbTab + vbTab + "{UserID}" + intCallTemplateUserID.ToString() + "{/UserID}" + vbCrLf _
                + vbTab + vbTab + "{EstSolDate}{/EstSolDate}" + vbCrLf _
                + vbTab + vbTab + "{Notification}{/Notification}" + vbCrLf _
                + vbTab + vbTab + "{EmailNotification}{/EmailNotification}" + vbCrLf _
                + vbTab + vbTab + "{ClosedOnCall}{/ClosedOnCall}" + vbCrLf _
                + vbTab + vbTab + "{CompanyName}{/CompanyName}" + vbCrLf _
                + vbTab + vbTab + "{CompanyID}{/CompanyID}" + vbCrLf _
                + vbTab + vbTab + "{ContactID}{/ContactID}" + vbCrLf _
                + vbTab + vbTab + "{CompanyIDGUID}{/CompanyIDGUID}" + vbCrLf _
                + vbTab + vbTab + "{ContactIDGUID}{/ContactIDGUID}" + vbCrLf _
                + vbTab + vbTab + "{FirstName}" + FirstName + "{/FirstName}" + vbCrLf _
                + vbTab + vbTab + "{LastName}" + Lastname + "{/LastName}" + vbCrLf _
                + vbTab + vbTab + "{Email}" + EmailAddress + "{/Email}" + vbCrLf _
                + vbTab + vbTab + "{Username}{/Username}" + vbCrLf _
                + vbTab + vbTab + "{Phone}{/Phone}" + vbCrLf _
                + vbTab + vbTab + "{Division}{/Division}" + vbCrLf _
                + vbTab + vbTab + "{Department}{/Department}" + vbCrLf _
                + vbTab + vbTab + "{Location}{/Location}" + vbCrLf _
                + vbTab + vbTab + "{Computer}{/Computer}" + vbCrLf _
                + vbTab + vbTab + "{ReqCompanyName}{/ReqCompanyName}" + vbCrLf _
                + vbTab + vbTab + "{ReqCompanyID}{/ReqCompanyID}" + vbCrLf _
                + vbTab + vbTab + "{ReqContactID}{/ReqContactID}" + vbCrLf _
                + vbTab + vbTab + "{ReqCompanyIDGUID}{/ReqCompanyIDGUID}" + vbCrLf _
                + vbTab + vbTab + "{ReqContactIDGUID}{/ReqContactIDGUID}" + vbCrLf _
                + vbTab + vbTab + "{ReqFirstName}{/ReqFirstName}" + vbCrLf _
                + vbTab + vbTab + "{ReqLastName}{/ReqLastName}" + vbCrLf _
                + vbTab + vbTab + "{ReqEmail}{/ReqEmail}" + vbCrLf _
                + vbTab + vbTab + "{ReqUsername}{/ReqUsername}" + vbCrLf _
                + vbTab + vbTab + "{ReqPhone}{/ReqPhone}" + vbCrLf _
                + vbTab + vbTab + "{ReqDivision}{/ReqDivision}" + vbCrLf _
                + vbTab + vbTab + "{ReqDepartment}{/ReqDepartment}" + vbCrLf _
                + vbTab + vbTab + "{ReqLocation}{/ReqLocation}" + vbCrLf _
                + vbTab + vbTab + "{ReqComputer}{/ReqComputer}" + vbCrLf _
                + vbTab + vbTab + "{DueDateNotification}{/DueDateNotification}" + vbCrLf _
                + vbTab + vbTab + "{EstSolDateNotification}{/EstSolDateNotification}" + vbCrLf _
                + vbTab + vbTab + "{OpenNotificationOnLog}1{/OpenNotificationOnLog}" + vbCrLf _
                + vbTab + vbTab + "{CloseNotificationOnLog}{/CloseNotificationOnLog}" + vbCrLf _
                + vbTab + vbTab + "{ContactLookup}1{/ContactLookup}" + vbCrLf _
                + vbTab + "{/CallData}" + vbCrLf _
                + "{/LogCall}"

                Dim myMail As New System.Net.Mail.MailMessage

                myMail.From() = New System.Net.Mail.MailAddress(strSupportEmail)
                ' The message is addressed to the chat participant's own email and name, and sent
                ' from the configured support address.
                myMail.To.Add(New System.Net.Mail.MailAddress(EmailAddress, FirstName + " " + Lastname))
                myMail.Subject = strProblem
                myMail.IsBodyHtml = True
                myMail.Body = strCallXML

                Dim smtp As New System.Net.Mail.SmtpClient
                smtp.Host = strSMTPServer
                smtp.Port = intSMTPPort
                smtp.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
                ' Credentials are set only when both the account and the password are non-empty.
                ' SSL is enabled only when SMTPSSL is exactly 1.
                If strSMTPAccount <> "" And strSMTPPassword <> "" Then smtp.Credentials = New System.Net.NetworkCredential(strSMTPAccount, strSMTPPassword) 'Default
                If intSMTPSSL = 1 Then
                    smtp.EnableSsl = True
                End If
                ' Send throws on failure, and nothing here catches it, so the exception leaves
                ' LogNewCall instead of a False result.
                smtp.Send(myMail)
                smtp.Dispose()

                '-----------------------------------------------------------

                blnCallLogged = True
            Case 3 'email notification

                'SEND AN EMAIL NOTIFICATION THAT A CHAT HAS TAKEN PLACE
                CallID = 0
                ' Method 3 sends the same kind of mail as method 2, but with the collected
                ' transcript as the HTML body, and reports CallID 0.
                Dim myMail As New System.Net.Mail.MailMessage

                myMail.From() = New System.Net.Mail.MailAddress(strSupportEmail)
                myMail.To.Add(New System.Net.Mail.MailAddress(EmailAddress, FirstName + " " + Lastname))
                myMail.Subject = strProblem
                myMail.IsBodyHtml = True
                ' strBody is the concatenated HTML of the posts gathered at the start of the
                ' method.
                myMail.Body = strBody

                Dim smtp As New System.Net.Mail.SmtpClient
                smtp.Host = strSMTPServer
                smtp.Port = intSMTPPort
                smtp.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
                If strSMTPAccount <> "" And strSMTPPassword <> "" Then smtp.Credentials = New System.Net.NetworkCredential(strSMTPAccount, strSMTPPassword) 'Default
                If intSMTPSSL = 1 Then
                    smtp.EnableSsl = True
                End If
                smtp.Send(myMail)
                smtp.Dispose()

                blnCallLogged = True
            Case Else
                ' This is the result for every logging method other than 1, 2 and 3.
                blnCallLogged = False
        End Select

        myDB = Nothing
        Return blnCallLogged
    End Function

End Class
