' Writes email-driven updates to a SQL Server database through the Enterprise Library SqlDatabase
' class: attachment rows, record status, due dates with escalation resets, and per-service
' heartbeat stamps. It also provides two string helpers for cleaning filenames and requester
' names. Every write picks its table from the record type (call, task, problem or change request)
' and stores SysReplication as 2 raised to the site ID, one bit per site. Each method opens its
' own SqlDatabase from the shared strConnect field and logs progress through WriteToDebugLog.
' Failures are mostly caught and reported through a zero count or False rather than rethrown.
' Add_Attachment and UpdateRecordDueDate build their text in the class-level strSQL field, while
' the other methods use a local of that name.
Imports AlreRen.belroLor
Imports AlreRen.belroLor.Library
Imports System.Net.Mail
Imports xmcdonald.POP3
Imports xmcdonald.IMAP4
Imports SSLNET
Imports iHeart.MailParser
Imports MailBee
Imports MailBee.Mime
Imports MailBee.ImapMail
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Exchange.WebServices

Partial Public Class dalvaRia

    ''' <summary>
    ''' Inserts one attachment row into the audit-attach table for the record type and returns the
    ''' rows affected: 1 on success, 0 if the insert threw.
    ''' </summary>
    Public Function Add_Attachment(ByVal intSiteID As Integer, ByVal strFilename As String, ByVal intFileLen As Integer, ByVal byteArray As System.Array, ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intActionCount As Integer, ByVal intSeqNum As Integer, ByVal strUpdateGUID As String) As Integer

        'Summary: Takes the information provided and adds it in byte form to the database
        Dim intResult As Integer
        Dim intBinarySysRep As Integer

        WriteToDebugLog(Now & " >> Proceed to add the attachment")

        intResult = 0
        ' The SysReplication value computed next is 2 ^ siteID, so site 3 gives 8. The Double
        ' result is converted to Integer outside the Try, so a site ID of 31 or more cannot fit in
        ' an Integer and raises an overflow to the caller.
        intBinarySysRep = 0

        'Calculate the BINARY SysRep
        intBinarySysRep = 2 ^ intSiteID

        Try
            'Create a new database instance
            Dim objDataLib As SqlDatabase
            ' A fresh SqlDatabase is built from strConnect on every call, so nothing is held open
            ' between attachments.
            objDataLib = New SqlDatabase(strConnect)
            'Create a new SQL command 
            Dim objCommand As DbCommand

            ' The SQL text is written to the shared Me.strSQL field rather than a local. For a
            ' type not listed here, whatever text the field already held is used.
            Select Case intRecordTypeID

                Case RECORDTYPE.Call
                    Dim campos As String = "(CallID, ActionCount, SeqNum, FileName, FileSize, FileObject, UpdateGUID, SiteID, SysReplication)"
                    Dim valores As String = "(@CallID, @ActionCount, @SeqNum, @FileName, @FileSize, @FileObject, @UpdateGUID, @SiteID, @SysReplication)"
                    Me.strSQL = "INSERT INTO tbl_CallAuditAttach " & campos & " VALUES " & valores

                Case RECORDTYPE.Task
                    Dim campos As String = "(TaskID, ActionCount, SeqNum, FileName, FileSize, FileObject, UpdateGUID, SiteID, SysReplication)"
                    Dim valores As String = "(@TaskID, @ActionCount, @SeqNum, @FileName, @FileSize, @FileObject, @UpdateGUID, @SiteID, @SysReplication)"
                    Me.strSQL = "INSERT INTO tbl_ActionAuditAttach " & campos & " VALUES " & valores

                Case RECORDTYPE.Problem
                    Dim campos As String = "(ProblemID, ActionCount, SeqNum, FileName, FileSize, FileObject, UpdateGUID, SiteID, SysReplication)"
                    Dim valores As String = "(@ProblemID, @ActionCount, @SeqNum, @FileName, @FileSize, @FileObject, @UpdateGUID, @SiteID, @SysReplication)"
                    Me.strSQL = "INSERT INTO tbl_ProblemAuditAttach " & campos & " VALUES " & valores

                Case RECORDTYPE.ChangeRequest
                    Dim campos As String = "(ChangeRequestID, ActionCount, SeqNum, FileName, FileSize, FileObject, UpdateGUID, SiteID, SysReplication)"
                    Dim valores As String = "(@ChangeRequestID, @ActionCount, @SeqNum, @FileName, @FileSize, @FileObject, @UpdateGUID, @SiteID, @SysReplication)"
                    Me.strSQL = "INSERT INTO tbl_ChangeRequestAuditAttach " & campos & " VALUES " & valores

                Case 3

            End Select

            'Assign the command text (eg: SQL Statement or Stored Procedure)
            objCommand = objDataLib.GetSqlStringCommand(Me.strSQL)

            ' Must stay in step with the first Select Case, because each record-ID parameter name
            ' has to match the placeholder placed in that branch's VALUES list.
            Select Case intRecordTypeID

                Case RECORDTYPE.Call
                    objDataLib.AddInParameter(objCommand, "@CallID", SqlDbType.Int, intRecordID)
                Case RECORDTYPE.Task
                    objDataLib.AddInParameter(objCommand, "@TaskID", SqlDbType.Int, intRecordID)
                Case RECORDTYPE.Problem
                    objDataLib.AddInParameter(objCommand, "@ProblemID", SqlDbType.Int, intRecordID)
                Case RECORDTYPE.ChangeRequest
                    objDataLib.AddInParameter(objCommand, "@ChangeRequestID", SqlDbType.Int, intRecordID)
                Case 3

            End Select

            ' Parameters are bound by name, so their order here does not matter. FileSize is taken
            ' from intFileLen as passed, not measured from byteArray.
            objDataLib.AddInParameter(objCommand, "@ActionCount", SqlDbType.Int, intActionCount)
            objDataLib.AddInParameter(objCommand, "@SeqNum", SqlDbType.Int, intSeqNum)
            objDataLib.AddInParameter(objCommand, "@FileName", SqlDbType.NVarChar, strFilename)
            objDataLib.AddInParameter(objCommand, "@FileSize", SqlDbType.Int, intFileLen)
            objDataLib.AddInParameter(objCommand, "@FileObject", SqlDbType.VarBinary, byteArray)
            objDataLib.AddInParameter(objCommand, "@UpdateGUID", SqlDbType.NVarChar, strUpdateGUID)
            objDataLib.AddInParameter(objCommand, "@SiteID", SqlDbType.Int, intSiteID)
            objDataLib.AddInParameter(objCommand, "@SysReplication", SqlDbType.Int, intBinarySysRep)

            'Excecute the query and store the result
            intResult = objDataLib.ExecuteNonQuery(objCommand)

            'Dispose any open resources and release the allocated memory
            objCommand.Dispose()
            ' Only the command is disposed. The SqlDatabase object itself holds no open connection
            ' after ExecuteNonQuery, so dropping the reference is enough.
            objCommand = Nothing
            objDataLib = Nothing

        Catch e As Exception
            ' On any failure intResult keeps its initial 0, which is how callers can tell the
            ' insert did not happen.
            WriteToDebugLog(Now & " >> Unable to Add_Attachment to database: " & e.Source & " - " & e.Message)
        End Try

        WriteToDebugLog(Now & " >> Finished adding the attachment")

        Return intResult

    End Function

    ''' <summary>
    ''' Removes the nine characters / \ : * ? " &lt; &gt; | wherever they occur, so "re: a/b?.txt"
    ''' becomes "re ab.txt". A name made only of these characters comes back empty.
    ''' </summary>
    Public Function Correct_Filename(ByVal strFilename As String) As String

        'Summary: Removes special characters from the passed filename
        WriteToDebugLog(Now & " >> Remove special characters from the filename")

        strFilename = Replace(strFilename, "/", "")
        strFilename = Replace(strFilename, "\", "")
        strFilename = Replace(strFilename, ":", "")
        strFilename = Replace(strFilename, "*", "")
        strFilename = Replace(strFilename, "?", "")
        ' Chr(34) is the double-quote character, which cannot be written directly inside a string
        ' literal.
        strFilename = Replace(strFilename, Chr(34), "")
        strFilename = Replace(strFilename, "<", "")
        strFilename = Replace(strFilename, ">", "")
        strFilename = Replace(strFilename, "|", "")

        Return strFilename

    End Function

    ''' <summary>
    ''' Sets the status column and stamps SysReplication and LastUpdated on one record. It returns
    ''' True when at least one row changed. Task and unknown types build no statement, so execution
    ''' fails inside the Try and the method returns False.
    ''' </summary>
    Public Function Update_RecordStatus(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intSiteID As Integer, ByVal intCallStatusID As Integer) As Boolean

        Dim blnResult As Boolean
        Dim intBinarySysRep As Integer
        Dim strSQL As String
        Dim intResults As Integer

        WriteToDebugLog(Now & " >> Update the Record Status")

        'Initialise Method Variables
        blnResult = False
        intBinarySysRep = 0
        strSQL = String.Empty
        intResults = 0

        'Calculate the BINARY SysRep
        intBinarySysRep = 2 ^ intSiteID

        'Update the Record
        Select Case intRecordTypeID
            Case RECORDTYPE.Call
                ' All values except the date are Integers converted with ToString, so the
                ' concatenated text contains only numeric literals. The dates are quoted in the
                ' format DBTools.DBDateWriteFormat produces.
                strSQL = "UPDATE tbl_Calls SET CallStatusID = " & intCallStatusID.ToString & ", SysReplication = " & intBinarySysRep.ToString & ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now) & "' WHERE CallID = " & intRecordID.ToString

            Case RECORDTYPE.Problem
                strSQL = "UPDATE tbl_Problems SET ProblemStatusID = " & intCallStatusID.ToString & ", SysReplication = " & intBinarySysRep.ToString & ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now) & "' WHERE ProblemID = " & intRecordID.ToString

            Case RECORDTYPE.ChangeRequest
                strSQL = "UPDATE tbl_ChangeRequests SET ChangeRequestStatusID = " & intCallStatusID.ToString & ", SysReplication = " & intBinarySysRep.ToString & ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now) & "' WHERE ChangeRequestID = " & intRecordID.ToString

        End Select

        Try
            intResults = (New SqlDatabase(strConnect)).ExecuteNonQuery(CommandType.Text, strSQL)
        Catch e As Exception
            WriteToDebugLog(Now & " >> Update_RecordStatus Failed: " & e.Source & " - " & e.Message)
        End Try

        ' A record ID that matches no row gives 0 rows and therefore False, the same result as an
        ' exception.
        If intResults > 0 Then blnResult = True

        Return blnResult

    End Function

    ''' <summary>
    ''' Returns the display title for a status ID, or an empty string when no row matches. There is
    ''' no Try here, so database errors reach the caller.
    ''' </summary>
    Public Function Get_RecordStatus(ByVal intRecordStatusID As Integer, ByVal intRecordTypeID As Integer) As String

        Dim strSQL As String
        Dim strStatus As String
        Dim dbrStatus As SqlClient.SqlDataReader

        WriteToDebugLog(Now & " >> Determining the Record Status Title")

        'Initialise Method Variables
        strSQL = String.Empty
        strStatus = String.Empty

        Select Case intRecordTypeID
            Case RECORDTYPE.Call
                strSQL = "SELECT CallStatusTitle AS RecordStatusTitle FROM tbl_CallStatus WHERE CallStatusID = " & intRecordStatusID.ToString
            Case RECORDTYPE.Problem
                strSQL = "SELECT ProblemStatusTitle AS RecordStatusTitle FROM tbl_ProblemStatus WHERE ProblemStatusID = " & intRecordStatusID.ToString
            Case RECORDTYPE.ChangeRequest
                strSQL = "SELECT ChangeRequestStatusTitle AS RecordStatusTitle FROM tbl_ChangeRequestStatus WHERE ChangeRequestStatusID = " & intRecordStatusID.ToString
        End Select

        dbrStatus = (New SqlDatabase(strConnect)).ExecuteReader(CommandType.Text, strSQL)
        ' Only the first row is read. Concatenating with "" turns a DBNull title into an empty
        ' string instead of throwing.
        If dbrStatus.Read Then strStatus = "" & dbrStatus("RecordStatusTitle")
        dbrStatus.Close()
        dbrStatus = Nothing

        Return strStatus

    End Function

    ''' <summary>
    ''' Rewrites both ByRef names from the raw first-name text. It cuts everything from the first
    ''' "(", then "[", then "\", and trims the rest. A comma is then read as "Last, First"; failing
    ''' that, a space is read as "First Last". For example, "Smith, John (IT)" becomes "Smith,
    ''' John", giving first name "John" and last name "Smith".
    ''' </summary>
    Public Sub ProcessReqName(ByRef strFirstName As String, ByRef strLastName As String)

        'Summary: Strip out any incorrectly formatted requestor information, parenthesis
        '         '(', '[' or '\' and commas (,) etc...
        Dim strTmp As String
        Dim intStrPosition As Integer

        WriteToDebugLog(Now & " >> Process the requestor's name appropriately")

        ' Both ByRef arguments are changed only in the comma or space branch. With neither
        ' present, strFirstName keeps its original untrimmed text, including any bracketed part.
        strTmp = strFirstName

        If Len(strTmp) <> 0 Then

            intStrPosition = InStr(strTmp, "(")
            If intStrPosition <> 0 Then
                ' Keeps the characters before the bracket, so a name that starts with "(" becomes
                ' empty.
                strTmp = Mid(strTmp, 1, intStrPosition - 1)
            End If

            intStrPosition = InStr(strTmp, "[")
            If intStrPosition <> 0 Then
                strTmp = Mid(strTmp, 1, intStrPosition - 1)
            End If

            intStrPosition = InStr(strTmp, "\")
            If intStrPosition <> 0 Then
                strTmp = Mid(strTmp, 1, intStrPosition - 1)
            End If

            strTmp = Trim(strTmp)

            'CHECK FOR COMMAS AND SPACES
            intStrPosition = InStr(strTmp, ",")
            If intStrPosition <> 0 Then
                ' Mid from the character after the comma, for Len - position characters, takes the
                ' remainder of the string: "Smith, John" gives "John".
                strFirstName = Trim(Mid(strTmp, intStrPosition + 1, Len(strTmp) - intStrPosition))
                strLastName = Trim(Mid(strTmp, 1, intStrPosition - 1))
            Else
                ' Only the first space splits the name, so "Mary Ann Lee" gives first name "Mary"
                ' and last name "Ann Lee".
                intStrPosition = InStr(strTmp, " ")
                If intStrPosition <> 0 Then
                    strLastName = Trim(Mid(strTmp, intStrPosition + 1, Len(strTmp) - intStrPosition))
                    strFirstName = Trim(Mid(strTmp, 1, intStrPosition - 1))
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Runs two updates on the shared Me.strSQL field. The first sets the due date and clears
    ''' DueDateNotification. The second zeroes the ten escalation triggers. It returns True only
    ''' when the combined row count is exactly 2.
    ''' </summary>
    Public Function UpdateRecordDueDate(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intSiteID As Integer, ByVal datDueDate As DateTime) As Boolean

        Dim objDataLib As SqlDatabase
        Dim intBinarySysRep As Integer
        Dim intResults As Integer
        Dim blnStatus As Boolean

        'Initialise Method Variables
        intResults = 0
        blnStatus = False

        'Calculate the BINARY SysRep
        intBinarySysRep = 2 ^ intSiteID

        ' The due-date statement also resets DueDateNotification to 0, so a notification can be
        ' raised again for the new date.
        Select Case intRecordTypeID

            Case RECORDTYPE.Call
                strSQL = "UPDATE tbl_Calls SET DueDateNotification = 0, DueDate = '" & DBTools.DBDateWriteFormat(datDueDate) & "', SysReplication = " & intBinarySysRep.ToString & ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now) & "' WHERE CallID=" & intRecordID.ToString
            Case RECORDTYPE.Problem
                strSQL = "UPDATE tbl_Problems SET DueDateNotification = 0, DueDate = '" & DBTools.DBDateWriteFormat(datDueDate) & "', SysReplication = " & intBinarySysRep.ToString & ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now) & "' WHERE ProblemID=" & intRecordID.ToString
            Case RECORDTYPE.ChangeRequest
                strSQL = "UPDATE tbl_ChangeRequests SET DueDateNotification = 0, DueDate = '" & DBTools.DBDateWriteFormat(datDueDate) & "', SysReplication = " & intBinarySysRep.ToString & ", LastUpdated = '" & DBTools.DBDateWriteFormat(Now) & "' WHERE ChangeRequestID=" & intRecordID.ToString

        End Select

        'Create a new database instance
        objDataLib = New SqlDatabase(strConnect)

        ' A failure here leaves intResults at 0 but does not stop the escalation reset below,
        ' which always runs.
        Try
            intResults = objDataLib.ExecuteNonQuery(CommandType.Text, strSQL)
            If intResults = 1 Then
                blnStatus = True
            Else
                blnStatus = False
            End If
        Catch ex As Exception
            WriteToDebugLog(Now & " >> Failed to update Record Due Date: " & ex.Source & " - " & ex.Message)
        End Try

        'If we failed to update the DueDateNotification field
        If blnStatus = False Then
            ' The full statement text is logged so a failed update can be reproduced by hand.
            WriteToDebugLog(Now & " >> Failed to update Record Due Date: SQL = " & strSQL)
        End If

        'Reset the triggers
        Select Case intRecordTypeID
            Case RECORDTYPE.Call
                strSQL = "UPDATE tbl_CallEscalations SET Trigger1 = 0, Trigger2 = 0, Trigger3 = 0, Trigger4 = 0, Trigger5 = 0, Trigger6 = 0, Trigger7 = 0, Trigger8 = 0, Trigger9 = 0, Trigger10 = 0, SysReplication = " & intBinarySysRep.ToString & " WHERE CallID=" & intRecordID.ToString
            Case RECORDTYPE.Problem
                strSQL = "UPDATE tbl_ProblemEscalations SET Trigger1 = 0, Trigger2 = 0, Trigger3 = 0, Trigger4 = 0, Trigger5 = 0, Trigger6 = 0, Trigger7 = 0, Trigger8 = 0, Trigger9 = 0, Trigger10 = 0, SysReplication = " & intBinarySysRep.ToString & " WHERE ProblemID=" & intRecordID.ToString
            Case RECORDTYPE.ChangeRequest
                strSQL = "UPDATE tbl_ChangeRequestEscalations SET Trigger1 = 0, Trigger2 = 0, Trigger3 = 0, Trigger4 = 0, Trigger5 = 0, Trigger6 = 0, Trigger7 = 0, Trigger8 = 0, Trigger9 = 0, Trigger10 = 0, SysReplication = " & intBinarySysRep.ToString & " WHERE ChangeRequestID=" & intRecordID.ToString

        End Select

        Try
            ' Counts accumulate across both statements. A record with no escalation row gives 1 +
            ' 0 = 1, so the method returns False even though the due date was saved.
            intResults = intResults + objDataLib.ExecuteNonQuery(CommandType.Text, strSQL)
            If intResults = 2 Then
                blnStatus = True
            Else
                blnStatus = False
            End If
        Catch ex As Exception
            WriteToDebugLog(Now & " >> Failed to reset Record Escalations: " & ex.Source & " - " & ex.Message)
        End Try

        'If we failed to reset the escalation triggers
        If blnStatus = False Then
            WriteToDebugLog(Now & " >> Failed to reset Record Escalations: SQL = " & strSQL)
        End If

        objDataLib = Nothing

        ' Assigning to the function name sets the return value, so the result reflects only the
        ' combined check after the second update.
        UpdateRecordDueDate = blnStatus

    End Function

    ''' <summary>
    ''' Writes the current time into one column of the single tbl_ServiceState row (RecID = 1),
    ''' chosen by service ID 1 to 4. It returns the rows affected.
    ''' </summary>
    Public Function UpdateDTStamp(ByVal intServiceID As Integer) As Integer

        Dim strSQL As String = ""
        Dim intQueryResult As Integer = 0

        WriteToDebugLog(Now & " >> About To update Date / Time Stamp For Service ID: " & intServiceID.ToString)

        'Execute The Query And Store The Result
        intQueryResult = 0

        'Update the date time stamp field in the database
        Try

            Select Case intServiceID
                Case 1
                    strSQL = "UPDATE tbl_ServiceState SET DalvaRia = '" & DBTools.DBDateWriteFormat(Now) & "' WHERE RecID = 1"
                Case 2
                    strSQL = "UPDATE tbl_ServiceState SET ObnoTia = '" & DBTools.DBDateWriteFormat(Now) & "' WHERE RecID = 1"
                Case 3
                    strSQL = "UPDATE tbl_ServiceState SET CaldaLor = '" & DBTools.DBDateWriteFormat(Now) & "' WHERE RecID = 1"
                Case 4
                    strSQL = "UPDATE tbl_ServiceState SET VersaSRSReplication = '" & DBTools.DBDateWriteFormat(Now) & "' WHERE RecID = 1"
            End Select


            ' Any service ID outside 1 to 4 leaves strSQL empty, so the database is not touched
            ' and 0 is returned.
            If strSQL <> "" Then
                'Create a new database instance
                Dim objDataLib As SqlDatabase
                objDataLib = New SqlDatabase(strConnect)

                'Excecute the query and store the result
                intQueryResult = objDataLib.ExecuteNonQuery(CommandType.Text, strSQL)

                objDataLib = Nothing

                WriteToDebugLog(Now & " >> Date/Time Stamp Updated")
            End If

        Catch e As Exception
            ' Only a fixed message is logged here, without the exception details, and the method
            ' returns 0.
            WriteToDebugLog(Now & " >> Failed to update Service Date/Time Stamp")
        End Try

        Return intQueryResult

    End Function

End Class
