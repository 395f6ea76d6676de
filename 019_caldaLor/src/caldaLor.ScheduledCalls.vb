' Runs one pass over the call schedules. It loads every active schedule whose NextDate has come
' due and works out each one's following call date from its frequency. It then applies the
' schedule's end rule, logs a call for its template, and writes ScheduleStatus, NextDate and
' RepeatCount back in one batch. Rows are edited in an in-memory DataSet inside the loop and reach
' the database only at the UpdateDataSet call, which binds a parameterised UPDATE to the row
' columns. Calls are logged before that write, so a failed write can leave NextDate unchanged and
' the same schedules due again on the next pass.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Data.Common
Imports System.ServiceProcess

Imports versaSRS.Web.Utility

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Partial Class caldaLor

    Sub Process_ScheduledCalls()

        Dim dteCallDate As Date
        Dim dteNextCallDate As Date

        Dim strCurrentDate As String = String.Empty

        Dim dteEndDate As Date

        Dim intCounter As Integer = 0
        Dim intEvery As Integer = 0
        Dim intDayNum As Integer = 0
        Dim intEndDateStatus As Integer = 0
        Dim intRepeat As Integer = 0
        Dim intRepeatCount As Integer = 0
        Dim intWeekOfMonth As Integer = 0
        Dim intDayOfWeek As Integer = 0
        Dim intScheduleID As Integer = 0
        Dim intTemplateID As Integer = 0

        Dim blnWeekdays As Boolean = False
        Dim blnProcessCall As Boolean = False
        Dim blnCanCallLog As Boolean = False
        Dim blnScheduleStatus As Boolean = False

        Dim blnDayOfWeek(7) As Boolean

        Dim t_dsScheduledCalls As New DataSet

        ' The time is sent as a string and compared in SQL by whole minutes. DateDiff counts
        ' minute boundaries, so with the current time at 10:15:40 a NextDate of 10:15:59 gives a
        ' difference of 0 and is already treated as due.
        strCurrentDate = Format(Now(), "yyyy-MM-dd HH:mm:ss")

        strSQL = "SELECT ScheduleID, ScheduleName, TemplateID, DateEntered, ScheduleStatus, " _
            & "StartDate, EndDate, EndDateStatus, NextDate, Repeat, RepeatStatus, " _
            & "RepeatCount, Frequency, Every, Weekdays, Mon, Tue, Wed, Thu, Fri, Sat, " _
            & "Sun, DayNum, WeekOfMonth, DayOfWeek FROM tbl_CallSchedules WHERE " _
            & "((DateDiff([Minute], @CurrentDate, NextDate) <= 0) " _
            & "AND ScheduleStatus = 1) ORDER BY ScheduleID"

        Dim vdbDB As New SqlDatabase(strConnect)
        Dim vcmdDBCommand As DbCommand = vdbDB.GetSqlStringCommand(strSQL)
        vdbDB.AddInParameter(vcmdDBCommand, "@CurrentDate", DbType.String, strCurrentDate)

        t_dsScheduledCalls.AcceptChanges()
        ' The rows are loaded unchanged, so only the edits made in the loop below count as changes
        ' for the later UpdateDataSet.
        vdbDB.LoadDataSet(vcmdDBCommand, t_dsScheduledCalls, "ScheduledCalls")
        strSQL = "UPDATE tbl_CallSchedules SET ScheduleStatus = @ScheduleStatus, NextDate = @NextDate, " _
           & "RepeatCount = @RepeatCount WHERE ScheduleID = @ScheduleID"

        ' This command is only executed by UpdateDataSet at the end, once for each changed row,
        ' and it is reused for every row.
        Dim vcmdDBCmmdUpdate As DbCommand = vdbDB.GetSqlStringCommand(strSQL)
        ' Each parameter names a source column with DataRowVersion.Current, so its value is taken
        ' from the row's edited value at update time rather than from a fixed value supplied here.
        vdbDB.AddInParameter(vcmdDBCmmdUpdate, "@ScheduleStatus", DbType.Boolean, "ScheduleStatus", DataRowVersion.Current)
        vdbDB.AddInParameter(vcmdDBCmmdUpdate, "@NextDate", DbType.DateTime, "NextDate", DataRowVersion.Current)
        vdbDB.AddInParameter(vcmdDBCmmdUpdate, "@RepeatCount", DbType.Int32, "RepeatCount", DataRowVersion.Current)
        vdbDB.AddInParameter(vcmdDBCmmdUpdate, "@ScheduleID", DbType.Int32, "ScheduleID", DataRowVersion.Current)

        For intCounter = 0 To t_dsScheduledCalls.Tables("ScheduledCalls").Rows.Count - 1

            ' These values start fresh for every row. A schedule stays active and may log a call
            ' unless a later step clears them.
            blnProcessCall = True
            blnCanCallLog = False
            blnScheduleStatus = True

            intScheduleID = 0
            intRepeat = 0
            intRepeatCount = 0
            intEndDateStatus = 0
            dteNextCallDate = Nothing

            If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("ScheduleID")) Then
                intScheduleID = CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("ScheduleID"))
            End If

            'Write call info to Debug log only
            WriteToDebugLog(Now & ">> " & "Schedule ID: " & intScheduleID.ToString)

            If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("NextDate")) Then
                dteCallDate = CDate(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("NextDate"))
            End If

            If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Frequency")) Then
                ' Frequency codes 1, 2 and 3 each have a branch. Any other value matches no case,
                ' so dteNextCallDate stays at MinValue and blnCanCallLog stays False.
                Select Case CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Frequency"))

                    Case 1 'Daily

                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Every")) Then
                            intEvery = CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Every"))
                        Else
                            intEvery = 0
                        End If

                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Weekdays")) Then
                            blnWeekdays = CBool(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Weekdays"))
                        Else
                            blnWeekdays = False
                        End If

                        ' Daily is the only branch that sets blnCanCallLog itself, and it sets it
                        ' unconditionally. The weekly and monthly branches depend on their helpers
                        ' for that flag.
                        dteNextCallDate = Calculate_Daily_NextDate(dteCallDate, intEvery, blnWeekdays)
                        blnCanCallLog = True

                    Case 2 'Weekly

                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Every")) Then
                            intEvery = CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Every"))
                        Else
                            intEvery = 0
                        End If

                        ' Slot 0 is never used. Slots 1 to 7 hold Sunday to Saturday, which is the
                        ' same 1 = Sunday numbering as VB's Weekday function. They are cleared
                        ' each time so a previous weekly row's days cannot carry over.
                        blnDayOfWeek(1) = False
                        blnDayOfWeek(2) = False
                        blnDayOfWeek(3) = False
                        blnDayOfWeek(4) = False
                        blnDayOfWeek(5) = False
                        blnDayOfWeek(6) = False
                        blnDayOfWeek(7) = False

                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Sun")) Then
                            blnDayOfWeek(1) = CBool(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Sun"))
                        End If
                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Mon")) Then
                            blnDayOfWeek(2) = CBool(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Mon"))
                        End If
                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Tue")) Then
                            blnDayOfWeek(3) = CBool(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Tue"))
                        End If
                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Wed")) Then
                            blnDayOfWeek(4) = CBool(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Wed"))
                        End If
                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Thu")) Then
                            blnDayOfWeek(5) = CBool(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Thu"))
                        End If
                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Fri")) Then
                            blnDayOfWeek(6) = CBool(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Fri"))
                        End If
                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Sat")) Then
                            blnDayOfWeek(7) = CBool(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Sat"))
                        End If

                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("RepeatCount")) Then
                            intRepeatCount = CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("RepeatCount"))
                        End If

                        ' dteNextCallDate and blnCanCallLog are passed in rather than assigned
                        ' here. Whatever values they hold after this branch depend entirely on
                        ' this call.
                        Calculate_Weekly_NextDate(dteCallDate, _
                                                  dteNextCallDate, _
                                                  intEvery, _
                                                  blnDayOfWeek, _
                                                  blnCanCallLog)

                    Case 3 'Monthly

                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Every")) Then
                            intEvery = CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Every"))
                        Else
                            intEvery = 0
                        End If

                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("DayNum")) Then
                            intDayNum = CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("DayNum"))
                        Else
                            intDayNum = 0
                        End If

                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("WeekOfMonth")) Then
                            intWeekOfMonth = CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("WeekOfMonth"))
                        Else
                            intWeekOfMonth = 0
                        End If

                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("DayOfWeek")) Then
                            intDayOfWeek = CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("DayOfWeek"))
                        Else
                            intDayOfWeek = 0
                        End If

                        ' All four monthly settings are passed, each defaulting to 0 when null.
                        ' The helper alone decides which of them apply and supplies the next date
                        ' and the log flag through the passed variables.
                        Calculate_Monthly_NextDate(dteCallDate, _
                                                   dteNextCallDate, _
                                                   intWeekOfMonth, _
                                                   intDayOfWeek, _
                                                   intEvery, _
                                                   intDayNum, _
                                                   blnCanCallLog)

                End Select

                ' The end rule sits inside the Frequency check. A row with a null Frequency skips
                ' it, stays active, keeps its NextDate and logs nothing.
                If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("EndDateStatus")) Then
                    intEndDateStatus = CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("EndDateStatus"))
                End If

                Select Case intEndDateStatus

                    Case 1

                        'Never End: Continue Scheduling Till User Deactivates

                    Case 2

                        ' End mode 2 stops the schedule after a set number of calls.
                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Repeat")) Then
                            intRepeat = CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("Repeat"))
                        End If

                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("RepeatCount")) Then
                            intRepeatCount = CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("RepeatCount"))
                        End If
                        ' The count only advances when a call can be logged. Example: Repeat 5
                        ' with a stored RepeatCount of 4 becomes 5, which equals Repeat, so
                        ' ScheduleStatus is cleared. This last call is still logged and NextDate
                        ' is still advanced. Only exact equality stops the schedule. A null
                        ' RepeatCount stays at 0 and is never incremented.
                        If blnCanCallLog = True Then
                            If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("RepeatCount")) Then
                                intRepeatCount = CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("RepeatCount"))
                                intRepeatCount = intRepeatCount + 1
                            End If
                            If intRepeat = intRepeatCount Then
                                blnProcessCall = False
                            End If
                        End If

                    Case 3

                        ' End mode 3 stops the schedule at an end date.
                        dteEndDate = Nothing

                        If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("EndDate")) Then
                            dteEndDate = CDate(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("EndDate"))
                        End If

                        If Not IsNothing(dteEndDate) And Not IsNothing(dteNextCallDate) Then
                            ' If the next call falls at or after the end date, the schedule is
                            ' deactivated. The call now due is still logged unless the test below
                            ' also holds. Example: with the end two days after the due call and
                            ' the next call seven days after it, the row is deactivated, NextDate
                            ' moves forward and one more call is logged.
                            If DateDiff(Microsoft.VisualBasic.DateInterval.Minute, dteNextCallDate, dteEndDate) <= 0 Then
                                blnProcessCall = False
                                ' When the due call date is past the end date, NextDate keeps the
                                ' current call date and no call is logged.
                                If DateDiff(Microsoft.VisualBasic.DateInterval.Minute, dteCallDate, dteEndDate) < 0 Then
                                    dteNextCallDate = dteCallDate
                                    blnScheduleStatus = False
                                End If
                            End If
                        End If

                End Select

            End If
            ' Only the end rules above can clear blnProcessCall, so every other row is written
            ' back as still active.
            t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("ScheduleStatus") = blnProcessCall
            t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("RepeatCount") = intRepeatCount
            ' When no next date was produced, the stored NextDate is left as it is and no call is
            ' logged. If the row is still active, it matches the due query again on the next pass.
            If dteNextCallDate <> Date.MinValue Then
                t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("NextDate") = dteNextCallDate
                If blnScheduleStatus = True Then
                    If Not IsDBNull(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("TemplateID")) Then
                        intTemplateID = CInt(t_dsScheduledCalls.Tables("ScheduledCalls").Rows(intCounter)("TemplateID"))
                        'Write call info to Debug log only
                        WriteToDebugLog(Now & ">> " & "Template ID: " & intTemplateID.ToString)
                        ' A call is logged only when a next date exists, blnScheduleStatus is
                        ' still True and TemplateID is not null. A row with a null TemplateID
                        ' still gets its new NextDate.
                        Log_Call(intTemplateID)
                    End If
                End If
            End If
        Next

        ' Only the update command is supplied, with Nothing for insert and delete, because the
        ' loop only edits loaded rows. UpdateBehavior.Standard does not wrap the row updates in
        ' one transaction.
        vdbDB.UpdateDataSet(t_dsScheduledCalls, "ScheduledCalls", Nothing, vcmdDBCmmdUpdate, Nothing, UpdateBehavior.Standard)

        t_dsScheduledCalls.Clear()
        t_dsScheduledCalls = Nothing

        vcmdDBCmmdUpdate.Dispose()
        vcmdDBCmmdUpdate = Nothing

        vcmdDBCommand.Dispose()
        vcmdDBCommand = Nothing

        ' The date stamp is updated after the schedule rows have been written.
        Call UpdateDTStamp(filetype.ScheduledCalls)

        vdbDB = Nothing

    End Sub

End Class
