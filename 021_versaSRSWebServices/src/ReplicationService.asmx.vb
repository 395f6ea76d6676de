Imports System.Web.Services
Imports System.ComponentModel
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Web.Mail
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Configuration
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Security.Cryptography
Imports System.Transactions
Imports AlreRen.belroLor.Library

''' <summary>
''' Exposes web methods that write records into a SQL Server database and read attachment data back,
''' all through one connection string field. Most Set_ methods follow the same path: a SELECT on the
''' record's key decides between INSERT and UPDATE, and the statement is built as literal SQL text.
''' In that text, string values have their single quotes doubled and date strings are either quoted
''' or replaced by null. The statement runs inside a TransactionScope, and the method returns
''' whether any row was affected. Two methods take a DataSet instead: they copy its rows by column
''' position into a schema fetched with SELECT TOP 1, then insert them through a parameterized
''' command via UpdateDataSet. Methods share no state beyond the connection string, so they can be
''' called in any order.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://alreren.com/webservices/")> _
Public Class ReplicationService
    Inherits System.Web.Services.WebService

#Region " Web Services Designer Generated Code "

    ''' <summary>
    ''' Designer-generated constructor. The strConnect field initializer runs as part of
    ''' construction, after MyBase.New, so every instance has its connection string before any web
    ''' method runs.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()

        'Add your own initialization code after the InitializeComponent() call

    End Sub

    'Required by the Web Services Designer
    Private components As IContainer

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    'Disposes the object when the session ends.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing Then
            ' Only the designer container is released here. The SqlDatabase objects the web
            ' methods create are locals and are not tracked by it.
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        ' The base WebService dispose runs on both the disposing and the finalizer path.
        MyBase.Dispose(disposing)
    End Sub

#End Region

    ''' <summary>
    ''' Connection string shared by every web method. Each call builds its own SqlDatabase from it
    ''' rather than keeping a connection open on the instance.
    ''' </summary>
    Dim strConnect As String = AppConfiguration.ConnectionStringSettings.ConnectionString

    ''' <summary>
    ''' Upserts one tbl_CallAudit row keyed by ActionCount: a SELECT decides between INSERT and
    ''' UPDATE, and both write every stored column from the arguments. Returns True only when the
    ''' write statement reports at least one affected row; any exception is swallowed and gives
    ''' False.
    ''' </summary>
    <WebMethod()> Public Function Set_AuditLog(ByVal intActionCount As Integer, ByVal intCallID As Integer, ByVal intLinkID As Integer, ByVal intSiteID As Integer, ByVal intActionID As Integer, ByVal strActionDate As String, ByVal strPerformedOn As String, ByVal intTimeWorked As Integer, ByVal intUserID As Integer, ByVal strDescription As String, ByVal strNotes As String, ByVal strHeaders As String, ByVal strMailFrom As String, ByVal strMailTo As String, ByVal strMailCc As String, ByVal strMailBcc As String, ByVal strSubject As String, ByVal intResUserID As Integer, ByVal intIsUnRead As Integer, ByVal intFlag As Integer) As Boolean

        ' Fixed value written to SendMail on both insert and update; no argument can change it.
        Dim intSendMail As Integer = 0
        ' SysReplication is stored as 0 on every write from this method, as it is in the other
        ' scalar Set_ methods.
        Dim intSysReplication As Integer = 0

        Dim bolSuccess As Boolean = False

        If IsNumeric(intActionCount) Then
            ' The existence check and the write share one ambient transaction. Connections opened
            ' inside the Using block enlist in it, and disposing the scope without calling
            ' Complete rolls the work back.
            Using tScope As New TransactionScope

                Try
                    Dim sdb As New SqlDatabase(strConnect)

                    Dim sqlString As String
                    ' Existence probe: only whether a row comes back matters, not its value. The
                    ' key is an Integer, so its ToString text contains only digits and an optional
                    ' minus sign.
                    sqlString = "SELECT ActionCount From tbl_CallAudit Where ActionCount=" & intActionCount.ToString()

                    Dim dr As SqlClient.SqlDataReader
                    dr = sdb.ExecuteReader(CommandType.Text, sqlString)

                    Dim bIsNewAudit As Boolean
                    ' Reading one row is enough to choose the path. If ActionCount were
                    ' duplicated, the UPDATE below would rewrite every matching row.
                    If dr.Read Then
                        bIsNewAudit = False
                    Else
                        bIsNewAudit = True
                    End If
                    ' Closing the reader releases it and its connection before the write command
                    ' runs on the database.
                    dr.Close()


                    ' Converts a date string into a SQL literal. Text that IsDate accepts is
                    ' wrapped in single quotes; anything else, including an empty string, becomes
                    ' the bare keyword null. On the update path, an invalid or empty date
                    ' therefore clears the stored column. The text itself is passed through
                    ' unchanged, so SQL Server parses it again under its own date settings, and a
                    ' mismatch makes the statement fail.
                    If IsDate(strPerformedOn) Then
                        strPerformedOn = "'" & strPerformedOn & "'"
                    Else
                        strPerformedOn = "null"
                    End If

                    ' Same conversion for the action date. Both variables now hold
                    ' ready-to-concatenate SQL text rather than raw input.
                    If IsDate(strActionDate) Then
                        strActionDate = "'" & strActionDate & "'"
                    Else
                        strActionDate = "null"
                    End If

                    Dim strInsFields, strInsVals As String
                    ' New key: the INSERT lists ActionCount itself, so the new row carries the
                    ' caller's key.
                    If bIsNewAudit Then
                        strInsFields = "(ActionCount, CallID, LinkID, SiteID, ActionID, ActionDate, UserID, Description, MailFrom, MailTo, MailCc, MailBcc, Subject, Notes, PerformedOn, TimeWorked, ResUserID, SendMail, IsUnRead, Flag, SysReplication)"
                        ' Text values are emitted as N'...' Unicode literals with each single
                        ' quote doubled, e.g. it's becomes N'it''s'. Integers go in through
                        ' ToString, and the two date variables are already quoted or null.
                        strInsVals = "(" & intActionCount.ToString() & ", " & intCallID.ToString() & ", " & intLinkID.ToString() & ", " & intSiteID.ToString() & ", " & intActionID.ToString() & ", " & strActionDate & ", " & intUserID.ToString() & ", N'" & Replace(strDescription, "'", "''") & "', N'" & Replace(strMailFrom, "'", "''") & "', N'" & Replace(strMailTo, "'", "''") & "', N'" & Replace(strMailCc, "'", "''") & "', N'" & Replace(strMailBcc, "'", "''") & "', N'" & Replace(strSubject, "'", "''") & "', N'" & Replace(strNotes, "'", "''") & "', " & strPerformedOn & ", " & intTimeWorked.ToString() & ", " & intResUserID.ToString() & ", " & intSendMail.ToString() & ", " & intIsUnRead.ToString() & ", " & intFlag.ToString() & ", " & intSysReplication & ")"
                        sqlString = "INSERT INTO tbl_CallAudit " & strInsFields & " VALUES " & strInsVals
                    Else
                        ' Existing key: every non-key column is overwritten from the arguments, so
                        ' a caller must send the complete record, not only the fields that
                        ' changed.
                        sqlString = "UPDATE tbl_CallAudit Set CallID = " & intCallID.ToString() & ", LinkID = " & intLinkID.ToString() & ", SiteID = " & intSiteID.ToString() & ", ActionID = " & intActionID.ToString() & ", ActionDate = " & strActionDate & ", UserID = " & intUserID.ToString() & ", Description = N'" & Replace(strDescription, "'", "''") & "', MailFrom = N'" & Replace(strMailFrom, "'", "''") & "', MailTo = N'" & Replace(strMailTo, "'", "''") & "', MailCc = N'" & Replace(strMailCc, "'", "''") & "', MailBcc = N'" & Replace(strMailBcc, "'", "''") & "', Subject = N'" & Replace(strSubject, "'", "''") & "', Notes = N'" & Replace(strNotes, "'", "''") & "', PerformedOn = " & strPerformedOn & ", TimeWorked = " & intTimeWorked.ToString() & ", ResUserID = " & intResUserID.ToString() & ", SendMail = " & intSendMail.ToString() & ", IsUnRead = " & intIsUnRead.ToString() & ", Flag = " & intFlag.ToString() & ", SysReplication = " & intSysReplication.ToString() & " WHERE ActionCount = " & intActionCount.ToString()
                    End If

                    Dim I As Integer
                    ' ExecuteNonQuery returns the count of affected rows. A result of 0, e.g. an
                    ' UPDATE whose row vanished after the probe, leaves the result False.
                    I = sdb.ExecuteNonQuery(CommandType.Text, sqlString)

                    If I > 0 Then
                        bolSuccess = True
                    End If


                    sdb = Nothing

                Catch ex As Exception
                    ' Any failure, such as SQL Server rejecting a date literal, surfaces only as
                    ' False; the exception details are discarded.
                    bolSuccess = False
                End Try

                ' Complete is reached whether or not an exception was caught. The only write in
                ' the scope is the single statement above, which either applied as a whole or not
                ' at all.
                tScope.Complete()
            End Using
        End If

        ' Returns False unchanged when the IsNumeric guard does not pass.
        Return bolSuccess

    End Function


    ''' <summary>
    ''' Upserts the metadata of one attachment in tbl_CallAuditAttach, keyed by the pair ActionCount
    ''' and SeqNum. Neither statement mentions FileObject, so the binary content is left as stored
    ''' on update and not set on insert; Set_AuditLogAttachmentAndBLOB is the method that writes it.
    ''' Returns True when a row was affected.
    ''' </summary>
    <WebMethod()> Public Function Set_AuditLogAttachment(ByVal intCallID As Integer, ByVal intActionCount As Integer, ByVal intSeqNum As Integer, ByVal strFileName As String, ByVal intFileSize As Integer, ByVal intSiteID As Integer) As Boolean

        Dim intSysReplication As Integer = 0

        Dim bolSuccess As Boolean = False

        If IsNumeric(intActionCount) Then
            Using tScope As New TransactionScope

                Try
                    Dim sdb As New SqlDatabase(strConnect)

                    Dim sqlstring As String
                    ' Composite key: ActionCount 5 with SeqNum 1 and ActionCount 5 with SeqNum 2
                    ' are two separate attachment rows.
                    sqlstring = "SELECT ActionCount FROM tbl_CallAuditAttach WHERE ActionCount = " & intActionCount.ToString() & " AND SeqNum = " & intSeqNum.ToString()

                    Dim dr As SqlClient.SqlDataReader
                    dr = sdb.ExecuteReader(CommandType.Text, sqlstring)

                    Dim bIsnew As Boolean
                    If dr.Read Then
                        bIsnew = False
                    Else
                        bIsnew = True
                    End If
                    ' The reader is closed before the write so it no longer holds the database
                    ' while the INSERT or UPDATE runs.
                    dr.Close()

                    Dim strInsFields, strInsVals As String
                    If bIsnew Then
                        strInsFields = "(CallID, ActionCount, SeqNum, Filename, FileSize, SiteID, SysReplication)"
                        ' The file name is a quote-doubled N'...' literal; the size, site and key
                        ' values are plain integers.
                        strInsVals = "(" & intCallID.ToString() & ", " & intActionCount.ToString() & ", " & intSeqNum.ToString() & ", N'" & Replace(strFileName, "'", "''") & "', " & intFileSize.ToString() & ", " & intSiteID.ToString() & ", " & intSysReplication & ")"
                        sqlstring = "INSERT INTO tbl_CallAuditAttach " & strInsFields & " VALUES " & strInsVals
                    Else
                        ' The key columns are set to the same values used in the WHERE clause, so
                        ' this path never changes a row's key.
                        sqlstring = "UPDATE tbl_CallAuditAttach Set CallID = " & intCallID.ToString() & ", ActionCount = " & intActionCount.ToString() & ", SeqNum = " & intSeqNum.ToString() & ", Filename = N'" & Replace(strFileName, "'", "''") & "', FileSize = " & intFileSize.ToString() & ", SiteID = " & intSiteID.ToString() & ", SysReplication = " & intSysReplication.ToString() & " WHERE ActionCount = " & intActionCount.ToString() & " AND SeqNum = " & intSeqNum.ToString()
                    End If

                    Dim I As Integer
                    I = sdb.ExecuteNonQuery(CommandType.Text, sqlstring)

                    If I > 0 Then
                        bolSuccess = True
                    End If

                    ' The SqlDatabase is a local and is released when the method returns.
                    sdb = Nothing

                Catch ex As Exception
                    ' An error returns False with no detail to the caller.
                    bolSuccess = False
                End Try

                ' Reached on both success and error; only the one statement ran inside the scope.
                tScope.Complete()
            End Using
        End If

        Return bolSuccess

    End Function


    ''' <summary>
    ''' Upserts one tbl_Calls row keyed by CallID, with owner and requester contact details stored
    ''' in the same row. Insert and update write different column sets. Insert fills SiteID,
    ''' HDUserID, DateEntered, ElapsedTime, Notification, EmailNotification, OpenNotificationOnLog,
    ''' CloseNotificationOnLog and ClosedOnCall, which update leaves as stored. Update writes
    ''' DueDateNotification and EstSolDateNotification, which insert does not list. Returns True
    ''' when a row was affected.
    ''' </summary>
    <WebMethod()> Public Function Set_Call(ByVal intCallID As Integer, ByVal intCallPID As Integer, ByVal intSiteID As Integer, ByVal intHDUserID As Integer, ByVal strDateEntered As String, ByVal strLastUpdated As String, ByVal strClosed As String, ByVal strPerformedOn As String, ByVal intResUserID As String, ByVal strDateStarted As String, ByVal intElapsedTime As Integer, ByVal intCallType As Integer, ByVal intReceivedBy As Integer, ByVal intCallStatusID As Integer, ByVal strSubject As String, ByVal strDescription As String, ByVal intHotNewsID As Integer, ByVal intSolutionTypeID As Integer, ByVal strSolution As String, ByVal intPriorityID As Integer, ByVal intKey1 As Integer, ByVal intKey2 As Integer, ByVal intKey3 As Integer, ByVal strDueDate As String, ByVal intQueueID As Integer, ByVal intGroupID As Integer, ByVal intUserID As Integer, ByVal strEstSolDate As String, ByVal intNotification As Integer, ByVal intEmailNotification As Integer, ByVal intClosedOnCall As Integer, ByVal intDueDateNotification As Integer, ByVal intEstSolDateNotification As Integer, ByVal intOpenNotificationOnLog As Integer, ByVal intCloseNotificationOnLog As Integer, ByVal intCompanyID As Integer, ByVal intContactID As Integer, ByVal strCompanyIDGUID As String, ByVal strContactIDGUID As String, ByVal strCompanyName As String, ByVal strFirstName As String, ByVal strLastName As String, ByVal strEmail As String, ByVal strUsername As String, ByVal strPhone As String, ByVal strDivision As String, ByVal strDepartment As String, ByVal strLocation As String, ByVal strComputer As String, ByVal intReqCompanyID As Integer, ByVal intReqContactID As Integer, ByVal strReqCompanyIDGUID As String, ByVal strReqContactIDGUID As String, ByVal strReqCompanyName As String, ByVal strReqFirstName As String, ByVal strReqLastName As String, ByVal strReqEmail As String, ByVal strReqUsername As String, ByVal strReqPhone As String, ByVal strReqDivision As String, ByVal strReqDepartment As String, ByVal strReqLocation As String, ByVal strReqComputer As String) As Boolean

        Dim intSysReplication As Integer = 0
        Dim bolSuccess As Boolean = False
        ' The scope and the SqlDatabase are created before the key guard here, so a failed guard
        ' only skips the SQL work and still returns False.
        Using tScope As New TransactionScope

            Try
                Dim sdb As New SqlDatabase(strConnect)

                If IsNumeric(intCallID) Then

                    Dim sqlString As String
                    Dim bIsnewCall As Boolean
                    ' Existence probe by CallID; the SiteID value read back is not used.
                    sqlString = "SELECT SiteID From tbl_Calls Where CallID=" & intCallID.ToString()

                    Dim dr As SqlClient.SqlDataReader
                    dr = sdb.ExecuteReader(CommandType.Text, sqlString)

                    If dr.Read Then
                        bIsnewCall = False
                    Else
                        bIsnewCall = True
                    End If
                    dr.Close()

                    ' Seven date arguments get the same treatment below. A valid date becomes a
                    ' quoted literal; anything else becomes null, which on update clears that
                    ' column.
                    If IsDate(strDateEntered) Then
                        strDateEntered = "'" & strDateEntered & "'"
                    Else
                        strDateEntered = "null"
                    End If

                    If IsDate(strLastUpdated) Then
                        strLastUpdated = "'" & strLastUpdated & "'"
                    Else
                        strLastUpdated = "null"
                    End If

                    If IsDate(strClosed) Then
                        strClosed = "'" & strClosed & "'"
                    Else
                        strClosed = "null"
                    End If

                    If IsDate(strPerformedOn) Then
                        strPerformedOn = "'" & strPerformedOn & "'"
                    Else
                        strPerformedOn = "null"
                    End If

                    If IsDate(strDateStarted) Then
                        strDateStarted = "'" & strDateStarted & "'"
                    Else
                        strDateStarted = "null"
                    End If

                    If IsDate(strDueDate) Then
                        strDueDate = "'" & strDueDate & "'"
                    Else
                        strDueDate = "null"
                    End If

                    If IsDate(strEstSolDate) Then
                        strEstSolDate = "'" & strEstSolDate & "'"
                    Else
                        strEstSolDate = "null"
                    End If

                    ' ResUserID arrives as a String, so a caller can send an empty value. Numeric
                    ' text is normalized through CLng, e.g. 042 becomes 42, and anything else
                    ' becomes SQL null. From here on the variable holds SQL text despite its int
                    ' prefix.
                    If IsNumeric(intResUserID) Then
                        intResUserID = CLng(intResUserID).ToString()
                    Else
                        intResUserID = "null"
                    End If

                    ' Insert path for a CallID not yet present; the caller's CallID is written as
                    ' the key.
                    If bIsnewCall Then
                        Dim strInsFields, strInsVals As String

                        ' The order of this column list must match the value list built on the
                        ' next line one to one; adding a column means adding it at the same
                        ' position in both.
                        strInsFields = "(CallID, CallPID, SiteID, SysReplication, HDUserID, DateEntered, LastUpdated, DateStarted, ElapsedTime, CallType, ReceivedBy, CallStatusID, Subject, Description, SolutionTypeID, Solution, PriorityID, Key1, Key2, Key3, QueueID, GroupID, UserID, CompanyID, ContactID, CompanyIDGUID, ContactIDGUID, CompanyName, FirstName, LastName, Email, Username, Phone, Division, Department, Location, Computer, ReqCompanyID, ReqContactID, ReqCompanyIDGUID, ReqContactIDGUID, ReqCompanyName, ReqFirstName, ReqLastName, ReqEmail, ReqUsername, ReqPhone, ReqDivision, ReqDepartment, ReqLocation, ReqComputer, Notification, EmailNotification, OpenNotificationOnLog, CloseNotificationOnLog, ClosedOnCall, Closed, PerformedOn, ResUserID, DueDate, EstSolDate)"
                        ' The GUID columns use plain '...' literals, while every other text column
                        ' is an N'...' Unicode literal; both kinds have their single quotes
                        ' doubled. ResUserID goes in as digits or null.
                        strInsVals = "(" & intCallID.ToString() & ", " & intCallPID.ToString() & ", " & intSiteID.ToString() & ", " & intSysReplication.ToString() & ", " & intHDUserID.ToString() & ", " & strDateEntered & ", " & strLastUpdated & ", " & strDateStarted & ", " & intElapsedTime.ToString() & ", " & intCallType.ToString() & ", " & intReceivedBy.ToString() & ", " & intCallStatusID.ToString() & ", N'" & Replace(strSubject, "'", "''") & "', N'" & Replace(strDescription, "'", "''") & "', " & intSolutionTypeID.ToString() & ", N'" & Replace(strSolution, "'", "''") & "', " & intPriorityID.ToString() & ", " & intKey1.ToString() & ", " & intKey2.ToString() & ", " & intKey3.ToString() & ", " & intQueueID.ToString() & ", " & intGroupID.ToString() & ", " & intUserID.ToString() & ", " & intCompanyID.ToString() & ", " & intContactID.ToString() & ", '" & Replace(strCompanyIDGUID, "'", "''") & "', '" & Replace(strContactIDGUID, "'", "''") & "', N'" & Replace(strCompanyName, "'", "''") & "', N'" & Replace(strFirstName, "'", "''") & "', N'" & Replace(strLastName, "'", "''") & "', N'" & Replace(strEmail, "'", "''") & "', N'" & Replace(strUsername, "'", "''") & "', N'" & Replace(strPhone, "'", "''") & "', N'" & Replace(strDivision, "'", "''") & "', N'" & Replace(strDepartment, "'", "''") & "', N'" & Replace(strLocation, "'", "''") & "', N'" & Replace(strComputer, "'", "''") & "', " & intReqCompanyID.ToString() & ", " & intReqContactID.ToString() & ", '" & Replace(strReqCompanyIDGUID, "'", "''") & "', '" & Replace(strReqContactIDGUID, "'", "''") & "', N'" & Replace(strReqCompanyName, "'", "''") & "', N'" & Replace(strReqFirstName, "'", "''") & "', N'" & Replace(strReqLastName, "'", "''") & "', N'" & Replace(strReqEmail, "'", "''") & "', N'" & Replace(strReqUsername, "'", "''") & "', N'" & Replace(strReqPhone, "'", "''") & "', N'" & Replace(strReqDivision, "'", "''") & "', N'" & Replace(strReqDepartment, "'", "''") & "', N'" & Replace(strReqLocation, "'", "''") & "', N'" & Replace(strReqComputer, "'", "''") & "', " & intNotification.ToString() & ", " & intEmailNotification.ToString() & ", " & intOpenNotificationOnLog.ToString() & ", " & intCloseNotificationOnLog.ToString() & ", " & intClosedOnCall.ToString() & ", " & strClosed & ", " & strPerformedOn & ", " & intResUserID.ToString() & ", " & strDueDate & ", " & strEstSolDate & ")"
                        sqlString = "INSERT INTO tbl_Calls " & strInsFields & " VALUES " & strInsVals
                    Else
                        ' Update path: ResUserID is concatenated without ToString because it
                        ' already holds digits or null. The WHERE clause matches on CallID alone.
                        sqlString = "UPDATE tbl_Calls Set CallPID = " & intCallPID.ToString() & ", SysReplication = " & intSysReplication.ToString() & ", LastUpdated = " & strLastUpdated & ", Closed = " & strClosed & ", PerformedOn = " & strPerformedOn & ", ResUserID = " & intResUserID & ", DateStarted = " & strDateStarted & ", CallType = " & intCallType.ToString() & ", ReceivedBy = " & intReceivedBy.ToString() & ", CallStatusID = " & intCallStatusID.ToString() & ", Subject = N'" & Replace(strSubject, "'", "''") & "', Description = N'" & Replace(strDescription, "'", "''") & "', PriorityID = " & intPriorityID.ToString() & ", Key1 = " & intKey1.ToString() & ", Key2 = " & intKey2.ToString() & ", Key3 = " & intKey3.ToString() & ", DueDate = " & strDueDate & ", QueueID = " & intQueueID.ToString() & ", GroupID = " & intGroupID.ToString() & ", UserID = " & intUserID.ToString() & ", DueDateNotification = " & intDueDateNotification.ToString() & ", EstSolDate = " & strEstSolDate & ", EstSolDateNotification = " & intEstSolDateNotification.ToString() & ", SolutionTypeID = " & intSolutionTypeID.ToString() & ", Solution = N'" & Replace(strSolution, "'", "''") & "', CompanyID = " & intCompanyID.ToString() & ", ContactID = " & intContactID.ToString() & ", CompanyIDGUID = '" & Replace(strCompanyIDGUID, "'", "''") & "', ContactIDGUID = '" & Replace(strContactIDGUID, "'", "''") & "', CompanyName = N'" & Replace(strCompanyName, "'", "''") & "', FirstName = N'" & Replace(strFirstName, "'", "''") & "', LastName = N'" & Replace(strLastName, "'", "''") & "', Email = N'" & Replace(strEmail, "'", "''") & "', Username = N'" & Replace(strUsername, "'", "''") & "', Phone = N'" & Replace(strPhone, "'", "''") & "', Division = N'" & Replace(strDivision, "'", "''") & "', Department = N'" & Replace(strDepartment, "'", "''") & "', Location = N'" & Replace(strLocation, "'", "''") & "', Computer = N'" & Replace(strComputer, "'", "''") & "', ReqCompanyID = " & intReqCompanyID.ToString() & ", ReqContactID = " & intReqContactID.ToString() & ", ReqCompanyIDGUID = '" & Replace(strReqCompanyIDGUID, "'", "''") & "', ReqContactIDGUID = '" & Replace(strReqContactIDGUID, "'", "''") & "', ReqCompanyName = N'" & Replace(strReqCompanyName, "'", "''") & "', ReqFirstName = N'" & Replace(strReqFirstName, "'", "''") & "', ReqLastName = N'" & Replace(strReqLastName, "'", "''") & "', ReqEmail = N'" & Replace(strReqEmail, "'", "''") & "', ReqUsername = N'" & Replace(strReqUsername, "'", "''") & "', ReqPhone = N'" & Replace(strReqPhone, "'", "''") & "', ReqDivision = N'" & Replace(strReqDivision, "'", "''") & "', ReqDepartment = N'" & Replace(strReqDepartment, "'", "''") & "', ReqLocation = N'" & Replace(strReqLocation, "'", "''") & "', ReqComputer = N'" & Replace(strReqComputer, "'", "''") & "' WHERE CallID = " & intCallID.ToString()
                    End If

                    Dim I As Integer
                    ' Returns the number of rows written; 1 is expected for either path.
                    I = sdb.ExecuteNonQuery(CommandType.Text, sqlString)

                    If I > 0 Then
                        bolSuccess = True
                    End If

                End If

                ' The SqlDatabase is a local and is released when the method returns.
                sdb = Nothing

            Catch ex As Exception
                'Just return success or failure
                bolSuccess = False
            End Try

            ' Reached after success, after a failed guard, or after a caught error. In each case
            ' at most one statement ran inside the scope.
            tScope.Complete()
        End Using

        ' True only if the statement reported an affected row.
        Return bolSuccess

    End Function


    ''' <summary>
    ''' Upserts the single tbl_CallEscalations row of a call, keyed by CallID alone, holding ten
    ''' integer trigger values and the site. No key guard wraps the work, so the probe always runs.
    ''' Returns True when the write affected a row.
    ''' </summary>
    <WebMethod()> Public Function Set_CallEscalation(ByVal intCallID As Integer, ByVal intSiteID As Integer, ByVal intTrigger1 As Integer, ByVal intTrigger2 As Integer, ByVal intTrigger3 As Integer, ByVal intTrigger4 As Integer, ByVal intTrigger5 As Integer, ByVal intTrigger6 As Integer, ByVal intTrigger7 As Integer, ByVal intTrigger8 As Integer, ByVal intTrigger9 As Integer, ByVal intTrigger10 As Integer) As Boolean

        Dim intSysReplication As Integer = 0
        Dim bolSuccess As Boolean = False
        Using tScope As New TransactionScope

            Try
                Dim sdb As New SqlDatabase(strConnect)


                Dim sqlstring As String
                ' Existence probe by CallID; only whether a row exists decides the path.
                sqlstring = "SELECT SiteID FROM tbl_CallEscalations WHERE CallID=" & intCallID.ToString()

                Dim dr As SqlClient.SqlDataReader
                dr = sdb.ExecuteReader(CommandType.Text, sqlstring)

                Dim bIsnew As Boolean
                If dr.Read Then
                    bIsnew = False
                Else
                    bIsnew = True
                End If
                ' The reader is closed before the write so it no longer holds the database.
                dr.Close()

                Dim strInsFields, strInsVals As String

                If bIsnew Then
                    strInsFields = "(CallID, SiteID, Trigger1, Trigger2, Trigger3, Trigger4, Trigger5, Trigger6, Trigger7, Trigger8, Trigger9, Trigger10, SysReplication)"
                    ' Every value here is an Integer, so no quoting or escaping is needed;
                    ' Trigger1 to Trigger10 keep their positions from the column list.
                    strInsVals = "(" & intCallID.ToString() & ", " & intSiteID.ToString() & ", " & intTrigger1.ToString() & ", " & intTrigger2.ToString() & ", " & intTrigger3.ToString() & ", " & intTrigger4.ToString() & ", " & intTrigger5.ToString() & ", " & intTrigger6.ToString() & ", " & intTrigger7.ToString() & ", " & intTrigger8.ToString() & ", " & intTrigger9.ToString() & ", " & intTrigger10.ToString() & ", " & intSysReplication.ToString() & ")"
                    sqlstring = "INSERT INTO tbl_CallEscalations " & strInsFields & " VALUES " & strInsVals
                Else
                    ' SiteID and all ten triggers are overwritten; a caller sends every trigger,
                    ' not only changed ones.
                    sqlstring = "UPDATE tbl_CallEscalations Set SiteID = " & intSiteID.ToString() & ", Trigger1 = " & intTrigger1.ToString() & ", Trigger2 = " & intTrigger2.ToString() & ", Trigger3 = " & intTrigger3.ToString() & ", Trigger4 = " & intTrigger4.ToString() & ", Trigger5 = " & intTrigger5.ToString() & ", Trigger6 = " & intTrigger6.ToString() & ", Trigger7 = " & intTrigger7.ToString() & ", Trigger8 = " & intTrigger8.ToString() & ", Trigger9 = " & intTrigger9.ToString() & ", Trigger10 = " & intTrigger10.ToString() & ", SysReplication = " & intSysReplication.ToString() & " WHERE CallID = " & intCallID.ToString()
                End If

                Dim I As Integer
                ' The count of affected rows decides the result.
                I = sdb.ExecuteNonQuery(CommandType.Text, sqlstring)

                If I > 0 Then
                    bolSuccess = True
                End If

                sdb = Nothing

            Catch ex As Exception
                ' Any error returns False without detail.
                bolSuccess = False
            End Try

            ' Reached on success and on error; the single write either applied or did not.
            tScope.Complete()
        End Using

        ' True only when a row was affected.
        Return bolSuccess

    End Function

    ''' <summary>
    ''' Upserts the tbl_Billing row of a call, keyed by CallID. Charge and Quote arrive as text and
    ''' are written as unquoted numeric literals, with non-numeric input replaced by 0.0. Returns
    ''' True when a row was affected.
    ''' </summary>
    <WebMethod()> Public Function Set_Billing(ByVal intCallID As Integer, ByVal intSiteID As Integer, ByVal intNumTransactions As Integer, ByVal intCumulativeTime As Integer, ByVal intEstimatedTime As Integer, ByVal strCharge As String, ByVal intChargeType As Integer, ByVal strChargeCompany As String, ByVal intBilledTo As Integer, ByVal strSLA As String, ByVal strQuote As String, ByVal strRefNum As String, ByVal strNotes As String) As Boolean

        Dim intSysReplication As Integer = 0

        Dim bolSuccess As Boolean = False

        If IsNumeric(intCallID) Then

            Using tScope As New TransactionScope

                Try
                    Dim sdb As New SqlDatabase(strConnect)

                    Dim sqlstring As String
                    ' Existence probe by CallID; the returned SiteID is not used.
                    sqlstring = "SELECT SiteID From tbl_Billing Where CallID=" & intCallID.ToString()

                    Dim dr As SqlClient.SqlDataReader
                    dr = sdb.ExecuteReader(CommandType.Text, sqlstring)

                    Dim bIsnew As Boolean
                    If dr.Read Then
                        bIsnew = False
                    Else
                        bIsnew = True
                    End If
                    ' The reader is closed before the write so it no longer holds the database.
                    dr.Close()

                    ' Charge is spliced into the SQL without quotes, so it must be numeric text:
                    ' 12.50 is written as 12.50, while an empty or non-numeric value becomes 0.0
                    ' rather than null. Text that IsNumeric accepts under the server culture but
                    ' SQL Server cannot parse makes the statement fail, which is reported as
                    ' False.
                    If Not IsNumeric(strCharge) Then
                        strCharge = "0.0"
                    End If

                    ' Same rule for Quote: non-numeric text becomes 0.0.
                    If Not IsNumeric(strQuote) Then
                        strQuote = "0.0"
                    End If

                    Dim strInsFields, strInsVals As String

                    If bIsnew Then
                        strInsFields = "(CallID, SiteID, NumTransactions, CumulativeTime, EstimatedTime, Charge, ChargeType, ChargeCompany, BilledTo, SLA, Quote, RefNum, Notes, SysReplication)"
                        ' ChargeCompany, SLA, RefNum and Notes are quote-doubled N'...' literals;
                        ' ChargeType and BilledTo are integers, and Charge and Quote are the
                        ' numeric text checked above.
                        strInsVals = "(" & intCallID.ToString() & ", " & intSiteID.ToString() & ", " & intNumTransactions.ToString() & ", " & intCumulativeTime.ToString() & ", " & intEstimatedTime.ToString() & ", " & strCharge & ", " & intChargeType.ToString() & ", N'" & Replace(strChargeCompany, "'", "''") & "', " & intBilledTo.ToString() & ", N'" & Replace(strSLA, "'", "''") & "', " & strQuote & ", N'" & Replace(strRefNum, "'", "''") & "', N'" & Replace(strNotes, "'", "''") & "', " & intSysReplication & ")"
                        sqlstring = "INSERT INTO tbl_Billing " & strInsFields & " VALUES " & strInsVals
                    Else
                        ' Overwrites every billing column for the call from the arguments.
                        sqlstring = "UPDATE tbl_Billing Set SiteID = " & intSiteID.ToString() & ", NumTransactions = " & intNumTransactions.ToString() & ", CumulativeTime = " & intCumulativeTime.ToString() & ", EstimatedTime = " & intEstimatedTime.ToString() & ", Charge = " & strCharge & ", ChargeType = " & intChargeType.ToString() & ", ChargeCompany = N'" & Replace(strChargeCompany, "'", "''") & "', BilledTo = " & intBilledTo.ToString() & ", SLA = N'" & Replace(strSLA, "'", "''") & "', Quote = " & strQuote & ", RefNum = N'" & Replace(strRefNum, "'", "''") & "', Notes = N'" & Replace(strNotes, "'", "''") & "', SysReplication = " & intSysReplication.ToString() & " WHERE CallID = " & intCallID.ToString()
                    End If

                    Dim I As Integer
                    ' The count of affected rows decides the result.
                    I = sdb.ExecuteNonQuery(CommandType.Text, sqlstring)

                    If I > 0 Then
                        bolSuccess = True
                    End If

                    sdb = Nothing

                Catch ex As Exception
                    ' Any error returns False without detail.
                    bolSuccess = False
                End Try

                ' Reached on success and on error; only the one statement ran inside the scope.
                tScope.Complete()
            End Using

        End If

        ' Stays False when the key guard fails or the statement reports no row.
        Return bolSuccess

    End Function


    ''' <summary>
    ''' Replaces one attachment row, binary FileObject included, from a DataSet whose first table
    ''' holds rows shaped like tbl_CallAuditAttach. The key of the first source row drives a DELETE,
    ''' then every source row is inserted through a parameterized command, so the binary data
    ''' travels as a parameter rather than as SQL text. The transaction commits only when the insert
    ''' affected at least one row; otherwise the DELETE is rolled back as well.
    ''' </summary>
    <WebMethod()> Public Function Set_AuditLogAttachmentAndBLOB(ByVal objSourceDBTableDataSet As DataSet) As Integer

        Dim strSql As String
        Dim intActionCount, intSeqNum As Integer
        Dim objDestDataSet As New DataSet
        Dim bolSuccess As Boolean = False

        Using tScope As New TransactionScope

            Try
                Dim sdb As New SqlDatabase(strConnect)
                Dim I As Integer

                ' Only row 0 supplies the key. An empty source table throws here, which ends in
                ' the failure result, and a DBNull key falls back to 0.
                If IsDBNull(objSourceDBTableDataSet.Tables(0).Rows(0).Item("ActionCount")) = False Then
                    intActionCount = CInt(objSourceDBTableDataSet.Tables(0).Rows(0).Item("ActionCount"))
                Else
                    intActionCount = 0
                End If

                If IsDBNull(objSourceDBTableDataSet.Tables(0).Rows(0).Item("SeqNum")) = False Then
                    intSeqNum = CInt(objSourceDBTableDataSet.Tables(0).Rows(0).Item("SeqNum"))
                Else
                    intSeqNum = 0
                End If

                ' Deleting first turns the later insert into a replace. Only the first row's key
                ' is cleared; later source rows are inserted without a prior delete.
                strSql = "DELETE FROM tbl_CallAuditAttach WHERE ActionCount = " & intActionCount.ToString() & " AND SeqNum = " & intSeqNum.ToString()
                sdb.ExecuteNonQuery(CommandType.Text, strSql)

                ' TOP 1 fetches the destination column layout and types. Any row it returns is
                ' loaded as Unchanged, so UpdateDataSet does not insert it again.
                strSql = "SELECT TOP 1 * FROM tbl_CallAuditAttach"

                objDestDataSet = sdb.ExecuteDataSet(CommandType.Text, strSql)
                objDestDataSet.DataSetName = "tbl_CallAuditAttach"
                ' The source DataSet comes from the caller; only its first table is read.
                Dim objSourceTable As DataTable = objSourceDBTableDataSet.Tables(0)
                Dim objDestTable As DataTable = objDestDataSet.Tables(0)

                'Copy data from the source table to the destination table.
                Dim rowNum As Integer

                ' Values are copied by ordinal: source column i goes into destination column i.
                ' The source must list its columns in the table's order and have at least as many,
                ' or the index throws and the call fails. Every source row is copied, not only the
                ' first.
                For rowNum = 0 To objSourceTable.Rows.Count - 1
                    Dim objNewDestRow As DataRow = objDestTable.NewRow()
                    Dim colNum As Integer
                    For colNum = 0 To objDestTable.Columns.Count - 1
                        objNewDestRow(colNum) = objSourceTable.Rows(rowNum)(colNum)
                    Next
                    ' Rows added this way are in the Added state, which is what makes
                    ' UpdateDataSet route them to the insert command.
                    objDestTable.Rows.Add(objNewDestRow)
                Next

                ' The command text starts empty and is set after the parameters. Each parameter
                ' binds by column name to the Current value of the row being inserted.
                Dim cmdUpdate As DbCommand = sdb.GetSqlStringCommand("")
                sdb.AddInParameter(cmdUpdate, "CallID", DbType.Int32, "CallID", DataRowVersion.Current)
                sdb.AddInParameter(cmdUpdate, "ActionCount", DbType.Int32, "ActionCount", DataRowVersion.Current)
                sdb.AddInParameter(cmdUpdate, "SeqNum", DbType.Int32, "SeqNum", DataRowVersion.Current)
                sdb.AddInParameter(cmdUpdate, "Filename", DbType.String, "Filename", DataRowVersion.Current)
                sdb.AddInParameter(cmdUpdate, "FileSize", DbType.Int32, "FileSize", DataRowVersion.Current)
                ' Carries the file content as a binary parameter, so no escaping of the bytes is
                ' involved.
                sdb.AddInParameter(cmdUpdate, "FileObject", DbType.Binary, "FileObject", DataRowVersion.Current)
                sdb.AddInParameter(cmdUpdate, "UpdateGUID", DbType.Guid, "UpdateGUID", DataRowVersion.Current)
                sdb.AddInParameter(cmdUpdate, "SiteID", DbType.Int32, "SiteID", DataRowVersion.Current)
                sdb.AddInParameter(cmdUpdate, "SysReplication", DbType.Int32, "SysReplication", DataRowVersion.Current)

                Dim strInsFields, strInsVals As String

                strInsFields = "(CallID, ActionCount, SeqNum, Filename, FileSize, FileObject, UpdateGUID, SiteID, SysReplication)"
                strInsVals = "(@CallID, @ActionCount, @SeqNum, @Filename, @FileSize, @FileObject, @UpdateGUID, @SiteID, @SysReplication)"

                ' Each @ placeholder matches a parameter added above, e.g. @SeqNum receives the
                ' SeqNum value of each added row.
                cmdUpdate.CommandText = "Insert Into tbl_CallAuditAttach " & strInsFields & " Values " & strInsVals

                ' The update and delete commands are Nothing, which is enough because only Added
                ' rows exist in the table. UpdateBehavior.Standard stops at the first failing row.
                ' The return value is the number of rows inserted.
                I = sdb.UpdateDataSet(objDestDataSet, objDestTable.TableName, cmdUpdate, Nothing, Nothing, UpdateBehavior.Standard)

                sdb = Nothing
                If I > 0 Then
                    bolSuccess = True
                End If
            Catch ex As Exception
                'Just return success or failure
                bolSuccess = False
            End Try

            ' Commits only on success; otherwise disposing the scope undoes the DELETE, leaving
            ' the previous attachment row as it was.
            If bolSuccess Then tScope.Complete()
        End Using

        ' A Boolean returned through an Integer function: under Visual Basic conversion, True
        ' becomes -1 and False becomes 0.
        Return bolSuccess

    End Function

    ''' <summary>
    ''' Bulk-loads the rows of the first table in a DataSet into the named table, optionally
    ''' emptying the table first. The destination schema is read from the database, and a
    ''' parameterized INSERT is generated from its columns, so one routine serves any table whose
    ''' columns line up by position with the source. Returns the delete count when clearing, 0 when
    ''' appending, or -99 on any failure, in which case the whole transaction, delete included,
    ''' rolls back.
    ''' </summary>
    <WebMethod()> Public Function Manage_DBRecords(ByVal strTableName As String, ByVal intAppend As Integer, ByVal objSourceDBTableDataSet As DataSet) As Integer
        Dim strSql As String
        Dim objDestDataSet As New DataSet
        Dim intRecsDeleted As Integer

        Using tScope As New TransactionScope

            Try
                Dim sdb As New SqlDatabase(strConnect)

                If intAppend = 0 Then
                    ' An intAppend of 0 means replace, and every row of the table is deleted
                    ' first; any other value appends. A ] in the name is doubled so the name stays
                    ' inside one bracketed identifier, e.g. a]b becomes [a]]b].
                    strSql = "DELETE FROM [" & Replace(strTableName, "]", "]]") & "]"
                    intRecsDeleted = sdb.ExecuteNonQuery(CommandType.Text, strSql)
                End If

                ' Fetches the column layout; a row it returns is Unchanged and is not written
                ' back.
                strSql = "SELECT TOP 1 * FROM [" & Replace(strTableName, "]", "]]") & "]"

                objDestDataSet = sdb.ExecuteDataSet(CommandType.Text, strSql)
                ' Only the DataSet name is set from the table name; the DataTable keeps the name
                ' ExecuteDataSet gave it, which UpdateDataSet uses below.
                objDestDataSet.DataSetName = strTableName
                Dim objSourceTable As DataTable = objSourceDBTableDataSet.Tables(0)
                Dim objDestTable As DataTable = objDestDataSet.Tables(0)

                'Copy data from the source table to the destination table.
                Dim rowNum As Integer

                ' Same positional copy as the attachment method: the source must present the
                ' destination's columns in the same order, and a source with fewer columns throws
                ' and yields -99.
                For rowNum = 0 To objSourceTable.Rows.Count - 1
                    Dim objNewDestRow As DataRow = objDestTable.NewRow()
                    Dim colNum As Integer
                    For colNum = 0 To objDestTable.Columns.Count - 1
                        objNewDestRow(colNum) = objSourceTable.Rows(rowNum)(colNum)
                    Next
                    objDestTable.Rows.Add(objNewDestRow)
                Next

                'Write the copied rows to the destination table.
                Dim cmdUpdate As DbCommand = sdb.GetSqlStringCommand("")
                Dim strInsFields, strInsVals As String
                Dim intColNum As Integer
                Dim objDbType As DbType

                strInsFields = ""
                strInsVals = ""

                ' Builds one parameter per destination column, named p0, p1 and so on by position,
                ' each bound by column name to the row being inserted.
                For intColNum = 0 To objDestTable.Columns.Count - 1
                    ' The DbType is derived from the .NET type name. Byte[] and TimeSpan are
                    ' mapped explicitly because those names are not DbType members; names such as
                    ' Int32, String, DateTime, Boolean, Decimal or Guid parse directly. A type
                    ' name with no matching DbType member makes Enum.Parse throw, which ends the
                    ' call with -99.
                    Select Case objDestTable.Columns(intColNum).DataType.Name
                        Case "Byte[]"
                            objDbType = DbType.Binary
                        Case "TimeSpan"
                            objDbType = DbType.Time
                        Case Else
                            objDbType = CType([Enum].Parse(GetType(DbType), objDestTable.Columns(intColNum).DataType.Name), DbType)
                    End Select
                    sdb.AddInParameter(cmdUpdate, "p" & intColNum.ToString(), objDbType, objDestTable.Columns(intColNum).ColumnName, DataRowVersion.Current)

                    ' Separators go before every column except the first, so the lists never start
                    ' or end with a comma.
                    If intColNum > 0 Then
                        strInsFields = strInsFields & ", "
                        strInsVals = strInsVals & ", "
                    End If
                    ' Column names are bracketed with ] doubled. For destination columns Id and
                    ' Name, the loop builds [Id], [Name] and @p0, @p1.
                    strInsFields = strInsFields & "[" & Replace(objDestTable.Columns(intColNum).ColumnName, "]", "]]") & "]"
                    strInsVals = strInsVals & "@p" & intColNum.ToString()
                Next

                ' The resulting text, e.g. Insert Into [T] ([Id], [Name]) Values (@p0, @p1), lists
                ' every column of the destination schema.
                cmdUpdate.CommandText = "Insert Into [" & Replace(strTableName, "]", "]]") & "] (" & strInsFields & ") Values (" & strInsVals & ")"

                ' Inserts the Added rows. Its return value is not kept, so the method result
                ' reports the delete count, not the number of rows inserted.
                sdb.UpdateDataSet(objDestDataSet, objDestTable.TableName, cmdUpdate, Nothing, Nothing, UpdateBehavior.Standard)

            Catch ex As Exception
                'Just return success or failure
                intRecsDeleted = -99
            End Try

            ' -99 is the failure marker; any other value, including 0 from append mode, commits
            ' the delete and the inserts together.
            If intRecsDeleted <> -99 Then tScope.Complete()
        End Using

        ' Callers must test for -99 to tell a failure from an append or an empty table.
        Return intRecsDeleted
    End Function

    ''' <summary>
    ''' Reads the name, size and binary content of one attachment by ActionCount and SeqNum and
    ''' returns them as a DataSet, the read side of Set_AuditLogAttachmentAndBLOB. When nothing
    ''' matches, the set holds an empty table; when the query throws, the exception is swallowed and
    ''' a set with no tables comes back.
    ''' </summary>
    <WebMethod()> Public Function Get_Attachment(ByVal intActionCount As Integer, ByVal intSeqNum As Integer) As DataSet

        Dim strSQLString As String
        Dim rsds As New DataSet

        Using tScope As New TransactionScope

            Try
                Dim sdb As New SqlDatabase(strConnect)

                ' The Integer arguments are concatenated through implicit string conversion, so
                ' only digits and an optional minus sign reach the SQL.
                strSQLString = "Select FileName, FileSize, FileObject From tbl_CallAuditAttach Where ActionCount=" & intActionCount & " AND SeqNum=" & intSeqNum

                rsds.DataSetName = "Attachments"
                ' rsds is replaced by the set ExecuteDataSet returns, so the Attachments name
                ' stays only on the empty set returned when the query throws.
                rsds = sdb.ExecuteDataSet(CommandType.Text, strSQLString)

            Catch ex As Exception
            End Try
            ' Completing a scope that only read data changes nothing in the database; it just lets
            ' the scope end without a rollback.
            tScope.Complete()
        End Using

        ' Never Nothing: either the query result or the empty initial set.
        Return rsds

    End Function


    ''' <summary>
    ''' Upserts one tbl_CallAssets row linking an asset to a call, keyed by the pair CallID and
    ''' AssetID, with a Removed flag. Returns True when a row was affected.
    ''' </summary>
    <WebMethod()> Public Function Set_CallAsset(ByVal intCallID As Integer, ByVal intSiteID As Integer, ByVal intAssetID As Integer, ByVal intRemoved As Integer) As Boolean

        Dim intSysReplication As Integer = 0

        Dim bolSuccess As Boolean = False

        If IsNumeric(intCallID) Then
            Using tScope As New TransactionScope

                Try
                    Dim sdb As New SqlDatabase(strConnect)

                    Dim sqlstring As String
                    ' Composite key: the same asset on two calls, or two assets on one call, are
                    ' separate rows.
                    sqlstring = "SELECT AssetID From tbl_CallAssets WHERE CallID = " & intCallID.ToString() & " AND AssetID = " & intAssetID.ToString()

                    Dim dr As SqlClient.SqlDataReader
                    dr = sdb.ExecuteReader(CommandType.Text, sqlstring)

                    Dim bIsnew As Boolean
                    If dr.Read Then
                        bIsnew = False
                    Else
                        bIsnew = True
                    End If
                    ' The reader is closed before the write so it no longer holds the database.
                    dr.Close()

                    Dim strInsFields, strInsVals As String
                    If bIsnew Then
                        strInsFields = "(CallID, SiteID, AssetID, Removed, SysReplication)"
                        ' All values are integers, so no quoting is needed.
                        strInsVals = "(" & intCallID.ToString() & ", " & intSiteID.ToString() & ", " & intAssetID.ToString() & ", " & intRemoved.ToString() & ", " & intSysReplication & ")"
                        sqlstring = "INSERT INTO tbl_CallAssets " & strInsFields & " VALUES " & strInsVals
                    Else
                        ' CallID and AssetID are set to the values in the WHERE clause, so only
                        ' SiteID, Removed and SysReplication can actually change.
                        sqlstring = "UPDATE tbl_CallAssets Set CallID = " & intCallID.ToString() & ", SiteID = " & intSiteID.ToString() & ", AssetID = " & intAssetID.ToString() & ", Removed = " & intRemoved.ToString() & ", SysReplication = " & intSysReplication.ToString() & " WHERE CallID = " & intCallID.ToString() & " AND AssetID = " & intAssetID.ToString()
                    End If

                    ' The count of affected rows decides the result.
                    Dim I As Integer = sdb.ExecuteNonQuery(CommandType.Text, sqlstring)

                    sdb = Nothing

                    If I > 0 Then
                        bolSuccess = True
                    End If

                Catch ex As Exception
                    'Just return success or failure
                    bolSuccess = False
                End Try

                ' Reached on success and on error; only one statement ran inside the scope.
                tScope.Complete()
            End Using
        End If

        ' Stays False when the guard fails or the write reports no row.
        Return bolSuccess

    End Function


    ''' <summary>
    ''' Upserts one tbl_Actions row keyed by the pair TaskID and CallID, with the assigned-to
    ''' contact details stored in the same row. Insert writes every column. Update leaves SiteID,
    ''' HDUserID and DateEntered as stored and overwrites the rest. Returns True when a row was
    ''' affected.
    ''' </summary>
    <WebMethod()> Public Function Set_Action(ByVal intTaskID As Integer, ByVal intCallID As Integer, ByVal intSiteID As Integer, ByVal intHDUserID As Integer, ByVal strDateEntered As String, ByVal strLastUpdated As String, ByVal strDateStarted As String, ByVal strDueDate As String, ByVal strDateCompleted As String, ByVal strActionTitle As String, ByVal strActionDescription As String, ByVal strNotes As String, ByVal strResolution As String, ByVal intActionTypeID As Integer, ByVal intActionCustom1ID As Integer, ByVal intActionCustom2ID As Integer, ByVal intActionCustom3ID As Integer, ByVal intActionStatusID As Integer, ByVal intPercentComplete As Integer, ByVal intRiskID As Integer, ByVal intActionCheck1 As Integer, ByVal intAssignedToCompanyID As Integer, ByVal intAssignedToContactID As Integer, ByVal strAssignedToCompanyIDGUID As String, ByVal strAssignedToContactIDGUID As String, ByVal strAssignedToCompanyName As String, ByVal strAssignedToFirstName As String, ByVal strAssignedToLastName As String, ByVal strAssignedToEmail As String, ByVal strAssignedToUsername As String, ByVal strAssignedToPhone As String, ByVal strAssignedToDivision As String, ByVal strAssignedToDepartment As String, ByVal strAssignedToLocation As String, ByVal strAssignedToComputer As String) As Boolean

        Dim intSysReplication As Integer = 0
        Dim bolSuccess As Boolean = False
        Using tScope As New TransactionScope

            Try
                Dim sdb As New SqlDatabase(strConnect)

                ' Both key parts are checked before any SQL runs; the SqlDatabase already exists
                ' at this point.
                If IsNumeric(intTaskID) And IsNumeric(intCallID) Then

                    Dim sqlString As String
                    ' Existence probe on the composite key; the SiteID read back is not used.
                    sqlString = "SELECT SiteID FROM tbl_Actions WHERE TaskID = " & intTaskID.ToString() & " AND CallID = " & intCallID.ToString()

                    Dim dr As SqlClient.SqlDataReader
                    dr = sdb.ExecuteReader(CommandType.Text, sqlString)

                    Dim bIsnew As Boolean
                    If dr.Read Then
                        bIsnew = False
                    Else
                        bIsnew = True
                    End If
                    ' The reader is closed before the write so it no longer holds the database.
                    dr.Close()

                    ' Five date arguments follow. A valid date becomes a quoted literal; anything
                    ' else becomes null, which on update clears the column.
                    If IsDate(strDateEntered) Then
                        strDateEntered = "'" & strDateEntered & "'"
                    Else
                        strDateEntered = "null"
                    End If

                    If IsDate(strLastUpdated) Then
                        strLastUpdated = "'" & strLastUpdated & "'"
                    Else
                        strLastUpdated = "null"
                    End If

                    If IsDate(strDateStarted) Then
                        strDateStarted = "'" & strDateStarted & "'"
                    Else
                        strDateStarted = "null"
                    End If

                    If IsDate(strDueDate) Then
                        strDueDate = "'" & strDueDate & "'"
                    Else
                        strDueDate = "null"
                    End If

                    If IsDate(strDateCompleted) Then
                        strDateCompleted = "'" & strDateCompleted & "'"
                    Else
                        strDateCompleted = "null"
                    End If

                    ' Insert path: the row takes both key parts as the caller supplied them.
                    If bIsnew Then
                        Dim strInsFields, strInsVals As String

                        ' This column list and the value list on the next line must stay aligned
                        ' position by position.
                        strInsFields = "(TaskID, CallID, SiteID, SysReplication, HDUserID, DateEntered, LastUpdated, DateStarted, DueDate, DateCompleted, ActionTitle, ActionDescription, Notes, Resolution, ActionTypeID, ActionCustom1ID, ActionCustom2ID, ActionCustom3ID, ActionStatusID, PercentComplete, RiskID, ActionCheck1, AssignedToCompanyID, AssignedToContactID, AssignedToCompanyIDGUID, AssignedToContactIDGUID, AssignedToCompanyName, AssignedToFirstName, AssignedToLastName, AssignedToEmail, AssignedToUsername, AssignedToPhone, AssignedToDivision, AssignedToDepartment, AssignedToLocation, AssignedToComputer)"
                        ' The assigned-to GUID columns use plain '...' literals, while all other
                        ' text is N'...' with single quotes doubled. Dates are already quoted or
                        ' null.
                        strInsVals = "(" & intTaskID.ToString() & ", " & intCallID.ToString() & ", " & intSiteID.ToString() & ", " & intSysReplication.ToString() & ", " & intHDUserID.ToString() & ", " & strDateEntered & ", " & strLastUpdated & ", " & strDateStarted & ", " & strDueDate & ", " & strDateCompleted & ", N'" & Replace(strActionTitle, "'", "''") & "', N'" & Replace(strActionDescription, "'", "''") & "', N'" & Replace(strNotes, "'", "''") & "', N'" & Replace(strResolution, "'", "''") & "', " & intActionTypeID.ToString() & ", " & intActionCustom1ID.ToString() & ", " & intActionCustom2ID.ToString() & ", " & intActionCustom3ID.ToString() & ", " & intActionStatusID.ToString() & ", " & intPercentComplete.ToString() & ", " & intRiskID.ToString() & ", " & intActionCheck1.ToString() & ", " & intAssignedToCompanyID.ToString() & ", " & intAssignedToContactID.ToString() & ", '" & Replace(strAssignedToCompanyIDGUID, "'", "''") & "', '" & Replace(strAssignedToContactIDGUID, "'", "''") & "', N'" & Replace(strAssignedToCompanyName, "'", "''") & "', N'" & Replace(strAssignedToFirstName, "'", "''") & "', N'" & Replace(strAssignedToLastName, "'", "''") & "', N'" & Replace(strAssignedToEmail, "'", "''") & "', N'" & Replace(strAssignedToUsername, "'", "''") & "', N'" & Replace(strAssignedToPhone, "'", "''") & "', N'" & Replace(strAssignedToDivision, "'", "''") & "', N'" & Replace(strAssignedToDepartment, "'", "''") & "', N'" & Replace(strAssignedToLocation, "'", "''") & "', N'" & Replace(strAssignedToComputer, "'", "''") & "')"
                        sqlString = "INSERT INTO tbl_Actions " & strInsFields & " VALUES " & strInsVals
                    Else
                        ' The update never writes DateEntered, so the original entry date survives
                        ' repeated calls; LastUpdated and every other date are replaced.
                        sqlString = "UPDATE tbl_Actions Set SysReplication = " & intSysReplication.ToString() & ", LastUpdated = " & strLastUpdated & ", DateStarted = " & strDateStarted & ", DueDate = " & strDueDate & ", DateCompleted = " & strDateCompleted & ", ActionTitle = N'" & Replace(strActionTitle, "'", "''") & "', ActionDescription = N'" & Replace(strActionDescription, "'", "''") & "', Notes = N'" & Replace(strNotes, "'", "''") & "', Resolution = N'" & Replace(strResolution, "'", "''") & "', ActionTypeID = " & intActionTypeID.ToString() & ", ActionCustom1ID = " & intActionCustom1ID.ToString() & ", ActionCustom2ID = " & intActionCustom2ID.ToString() & ", ActionCustom3ID = " & intActionCustom3ID.ToString() & ", ActionStatusID = " & intActionStatusID.ToString() & ", PercentComplete = " & intPercentComplete.ToString() & ", RiskID = " & intRiskID.ToString() & ", ActionCheck1 = " & intActionCheck1.ToString() & ", AssignedToCompanyID = " & intAssignedToCompanyID.ToString() & ", AssignedToContactID = " & intAssignedToContactID.ToString() & ", AssignedToCompanyIDGUID = '" & Replace(strAssignedToCompanyIDGUID, "'", "''") & "', AssignedToContactIDGUID = '" & Replace(strAssignedToContactIDGUID, "'", "''") & "', AssignedToCompanyName = N'" & Replace(strAssignedToCompanyName, "'", "''") & "', AssignedToFirstName = N'" & Replace(strAssignedToFirstName, "'", "''") & "', AssignedToLastName = N'" & Replace(strAssignedToLastName, "'", "''") & "', AssignedToEmail = N'" & Replace(strAssignedToEmail, "'", "''") & "', AssignedToUsername = N'" & Replace(strAssignedToUsername, "'", "''") & "', AssignedToPhone = N'" & Replace(strAssignedToPhone, "'", "''") & "', AssignedToDivision = N'" & Replace(strAssignedToDivision, "'", "''") & "', AssignedToDepartment = N'" & Replace(strAssignedToDepartment, "'", "''") & "', AssignedToLocation = N'" & Replace(strAssignedToLocation, "'", "''") & "', AssignedToComputer = N'" & Replace(strAssignedToComputer, "'", "''") & "' WHERE TaskID = " & intTaskID.ToString() & " AND CallID = " & intCallID.ToString()
                    End If

                    Dim I As Integer
                    ' The count of affected rows decides the result.
                    I = sdb.ExecuteNonQuery(CommandType.Text, sqlString)

                    If I > 0 Then
                        bolSuccess = True
                    End If

                End If

                ' The SqlDatabase is a local and is released when the method returns.
                sdb = Nothing

            Catch ex As Exception
                'Just return success or failure
                bolSuccess = False
            End Try

            ' Reached after success, a failed guard, or a caught error; at most one statement ran
            ' inside the scope.
            tScope.Complete()
        End Using

        ' True only if the statement reported an affected row.
        Return bolSuccess

    End Function


    ''' <summary>
    ''' Upserts the tbl_ActionEscalations row of an action, keyed by TaskID alone. It holds five
    ''' escalation slots, each made of a trigger date, a recipients text and an integer status.
    ''' Returns True when a row was affected.
    ''' </summary>
    <WebMethod()> Public Function Set_ActionEscalations(ByVal intTaskID As Integer, ByVal intSiteID As Integer, ByVal strTrigger1 As String, ByVal strRecipients1 As String, ByVal intTriggerStatus1 As Integer, ByVal strTrigger2 As String, ByVal strRecipients2 As String, ByVal intTriggerStatus2 As Integer, ByVal strTrigger3 As String, ByVal strRecipients3 As String, ByVal intTriggerStatus3 As Integer, ByVal strTrigger4 As String, ByVal strRecipients4 As String, ByVal intTriggerStatus4 As Integer, ByVal strTrigger5 As String, ByVal strRecipients5 As String, ByVal intTriggerStatus5 As Integer) As Boolean

        Dim intSysReplication As Integer = 0
        Dim bolSuccess As Boolean = False
        Using tScope As New TransactionScope

            Try
                Dim sdb As New SqlDatabase(strConnect)

                Dim sqlString As String

                ' Existence probe by TaskID; only whether a row exists matters.
                sqlString = "SELECT SiteID FROM tbl_ActionEscalations WHERE TaskID =" & intTaskID.ToString()

                Dim dr As SqlClient.SqlDataReader
                dr = sdb.ExecuteReader(CommandType.Text, sqlString)

                Dim bIsnew As Boolean
                ' The path is chosen here, but the reader stays open until the trigger dates below
                ' have been converted.
                If dr.Read Then
                    bIsnew = False
                Else
                    bIsnew = True
                End If

                ' Each trigger is a date: a valid one becomes a quoted literal, anything else
                ' becomes null, which on update clears that slot's trigger.
                If IsDate(strTrigger1) Then
                    strTrigger1 = "'" & strTrigger1 & "'"
                Else
                    strTrigger1 = "null"
                End If

                If IsDate(strTrigger2) Then
                    strTrigger2 = "'" & strTrigger2 & "'"
                Else
                    strTrigger2 = "null"
                End If

                If IsDate(strTrigger3) Then
                    strTrigger3 = "'" & strTrigger3 & "'"
                Else
                    strTrigger3 = "null"
                End If

                If IsDate(strTrigger4) Then
                    strTrigger4 = "'" & strTrigger4 & "'"
                Else
                    strTrigger4 = "null"
                End If

                If IsDate(strTrigger5) Then
                    strTrigger5 = "'" & strTrigger5 & "'"
                Else
                    strTrigger5 = "null"
                End If

                ' Closing the reader here, after the conversions and before any write, releases it
                ' before the INSERT or UPDATE runs.
                dr.Close()

                If bIsnew Then
                    Dim strInsFields, strInsVals As String
                    strInsFields = "(TaskID, SiteID, Trigger1, Recipients1, TriggerStatus1, Trigger2, Recipients2, TriggerStatus2, Trigger3, Recipients3, TriggerStatus3, Trigger4, Recipients4, TriggerStatus4, Trigger5, Recipients5, TriggerStatus5, SysReplication)"
                    ' Each slot writes its trigger, then its quote-doubled N'...' recipients, then
                    ' its status, in the order of the column list.
                    strInsVals = "(" & intTaskID.ToString() & ", " & intSiteID.ToString() & ", " & strTrigger1 & ", N'" & Replace(strRecipients1, "'", "''") & "', " & intTriggerStatus1.ToString() & ", " & strTrigger2 & ", N'" & Replace(strRecipients2, "'", "''") & "', " & intTriggerStatus2.ToString() & ", " & strTrigger3 & ", N'" & Replace(strRecipients3, "'", "''") & "', " & intTriggerStatus3.ToString() & ", " & strTrigger4 & ", N'" & Replace(strRecipients4, "'", "''") & "', " & intTriggerStatus4.ToString() & ", " & strTrigger5 & ", N'" & Replace(strRecipients5, "'", "''") & "', " & intTriggerStatus5.ToString() & ", " & intSysReplication & ")"
                    sqlString = "INSERT INTO tbl_ActionEscalations " & strInsFields & " VALUES " & strInsVals
                Else
                    ' Overwrites SiteID and all five slots; a caller sends every slot, not only
                    ' the changed ones.
                    sqlString = "UPDATE tbl_ActionEscalations Set SiteID = " & intSiteID.ToString() & ", Trigger1 = " & strTrigger1 & ", Recipients1 = N'" & Replace(strRecipients1, "'", "''") & "', TriggerStatus1 = " & intTriggerStatus1.ToString() & ", Trigger2 = " & strTrigger2 & ", Recipients2 = N'" & Replace(strRecipients2, "'", "''") & "', TriggerStatus2 = " & intTriggerStatus2.ToString() & ", Trigger3 = " & strTrigger3 & ", Recipients3 = N'" & Replace(strRecipients3, "'", "''") & "', TriggerStatus3 = " & intTriggerStatus3.ToString() & ", Trigger4 = " & strTrigger4 & ", Recipients4 = N'" & Replace(strRecipients4, "'", "''") & "', TriggerStatus4 = " & intTriggerStatus4.ToString() & ", Trigger5 = " & strTrigger5 & ", Recipients5 = N'" & Replace(strRecipients5, "'", "''") & "', TriggerStatus5 = " & intTriggerStatus5.ToString() & ", SysReplication = " & intSysReplication.ToString() & " WHERE TaskID = " & intTaskID.ToString()
                End If

                Dim I As Integer
                ' The count of affected rows decides the result.
                I = sdb.ExecuteNonQuery(CommandType.Text, sqlString)

                If I > 0 Then
                    bolSuccess = True
                End If

                sdb = Nothing

            Catch ex As Exception
                ' Any error returns False without detail.
                bolSuccess = False
            End Try

            ' Reached on success and on error; the single write either applied or did not.
            tScope.Complete()
        End Using

        ' True only when the statement affected a row.
        Return bolSuccess

    End Function

End Class
