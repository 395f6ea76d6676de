Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Hands out new record numbers from the counter row (RecID 1) of tbl_Counters, or of
''' tbl_CountersMasterSite when master counters are used, works out due dates from the queue's
''' working hours and looks up asset types and manufacturers. Set ConnectionString first.
''' </summary>
Public Class SystemTools

    Public Property ConnectionString As String

    Public Function Get_NewCall(ByVal blnUseMasterCounters As Boolean) As Integer
        Return Get_NewCounter("CallID", blnUseMasterCounters)
    End Function

    Public Function Get_NewTask(ByVal blnUseMasterCounters As Boolean) As Integer
        Return Get_NewCounter("TaskID", blnUseMasterCounters)
    End Function

    Public Function Get_NewActionCount(ByVal blnUseMasterCounters As Boolean) As Integer
        Return Get_NewCounter("ActionCount", blnUseMasterCounters)
    End Function

    Public Function Get_NewVersaAsset() As Integer
        Return Get_NewCounter("AssetID", False)
    End Function

    ' action count under which attachments wait until their record is saved
    Public Function Get_TempAttachmentCount() As Integer
        Return Get_NewCounter("TempAttachmentCount", False)
    End Function

    ' raises the counter by one and returns its new value
    Private Function Get_NewCounter(ByVal strCounter As String, ByVal blnUseMasterCounters As Boolean) As Integer
        Dim db As SqlDatabase = New SqlDatabase(ConnectionString)
        Dim strTable As String = If(blnUseMasterCounters, "tbl_CountersMasterSite", "tbl_Counters")
        Dim strSQL As String = "UPDATE " & strTable & " SET " & strCounter & " = " & strCounter & " + 1 " & _
                               "OUTPUT INSERTED." & strCounter & " WHERE RecID = 1"
        Return CInt(db.ExecuteScalar(db.GetSqlStringCommand(strSQL)))
    End Function

    ''' <summary>
    ''' Due date of a record of the given queue and priority logged at datCallDate, from the
    ''' priority's minutes in tbl_QueueDueDates: absolute minutes (moved off weekends when the queue
    ''' works only weekdays) or minutes of the queue's working day (StartHour:StartMin to
    ''' EndHour:EndMin, Monday to Friday). Without a rule the call date itself is due. The date is
    ''' returned as text in the user's format, or in the region's format when no user is given.
    ''' </summary>
    Public Function CalcDueDate(ByVal intQueueID As Integer, ByVal intPriority As Integer, ByRef datCallDate As Date, ByVal intRegion As Integer, ByVal intUserID As Integer) As String
        Dim db As SqlDatabase = New SqlDatabase(ConnectionString)
        Dim dbCommand As Common.DbCommand
        Dim dr As SqlDataReader
        Dim datDueDate As Date = datCallDate
        Dim intStart As Integer = -1
        Dim intEnd As Integer = -1
        Dim blnOnlyWeekdays As Boolean = False
        Dim intNumMins As Integer = -1
        Dim blnAbsoluteMins As Boolean = False

        dbCommand = db.GetSqlStringCommand("SELECT StartHour, StartMin, EndHour, EndMin, OnlyWeekdays FROM tbl_Queues WHERE QueueID = @QueueID")
        db.AddInParameter(dbCommand, "QueueID", SqlDbType.Int, intQueueID)
        dr = db.ExecuteReader(dbCommand)
        If dr.Read Then
            If Not (IsDBNull(dr("StartHour")) Or IsDBNull(dr("StartMin")) Or IsDBNull(dr("EndHour")) Or IsDBNull(dr("EndMin"))) Then
                intStart = CInt(dr("StartHour")) * 60 + CInt(dr("StartMin"))
                intEnd = CInt(dr("EndHour")) * 60 + CInt(dr("EndMin"))
            End If
            If Not IsDBNull(dr("OnlyWeekdays")) Then blnOnlyWeekdays = CBool(dr("OnlyWeekdays"))
        End If
        dr.Close()

        dbCommand = db.GetSqlStringCommand("SELECT NumMins, AbsoluteMins FROM tbl_QueueDueDates WHERE PriorityID = @PriorityID AND QueueID = @QueueID")
        db.AddInParameter(dbCommand, "PriorityID", SqlDbType.Int, intPriority)
        db.AddInParameter(dbCommand, "QueueID", SqlDbType.Int, intQueueID)
        dr = db.ExecuteReader(dbCommand)
        If dr.Read Then
            If Not IsDBNull(dr("NumMins")) Then intNumMins = CInt(dr("NumMins"))
            If Not IsDBNull(dr("AbsoluteMins")) Then blnAbsoluteMins = CBool(dr("AbsoluteMins"))
        End If
        dr.Close()
        dr = Nothing

        If intNumMins <> -1 Then
            If blnAbsoluteMins Then
                datDueDate = datCallDate.AddMinutes(intNumMins)
                ' a due date on a weekend moves to the next weekday
                Do While blnOnlyWeekdays And (datDueDate.DayOfWeek = DayOfWeek.Saturday Or datDueDate.DayOfWeek = DayOfWeek.Sunday)
                    datDueDate = datDueDate.AddDays(1)
                Loop
            ElseIf intStart <> -1 And intEnd > intStart Then
                ' walk through the working days, spending the minutes left of each
                Dim intRemMins As Integer = intNumMins
                Dim datDay As Date = datCallDate.Date
                Dim intFrom As Integer = Math.Max(intStart, CInt(datCallDate.TimeOfDay.TotalMinutes))
                Do
                    If datDay.DayOfWeek <> DayOfWeek.Saturday And datDay.DayOfWeek <> DayOfWeek.Sunday And intFrom < intEnd Then
                        If intRemMins <= intEnd - intFrom Then
                            datDueDate = datDay.AddMinutes(intFrom + intRemMins)
                            Exit Do
                        End If
                        intRemMins = intRemMins - (intEnd - intFrom)
                    End If
                    datDay = datDay.AddDays(1)
                    intFrom = intStart
                Loop
            End If
        End If

        If intUserID > 0 Then
            Return New DateFormatTools(ConnectionString, intUserID).DisplayFormat(datDueDate)
        End If
        Dim oFormat As New TimezoneFormatTools
        oFormat.Region = intRegion
        Return oFormat.DisplayFormat(datDueDate)
    End Function

    ' AssetTypeID of the asset type named after an operating system; 0 when there is none
    Public Function GetAssetTypeIDByOSName(ByVal strOSName As String) As Integer
        Return GetIDByName("SELECT AssetTypeID FROM tbl_VersaAssetTypes WHERE AssetType = @Name", strOSName)
    End Function

    ' AssetManufacturerID of the named manufacturer; 0 when there is none
    Public Function GetAssetManufacturerIDByName(ByVal strManufacturer As String) As Integer
        Return GetIDByName("SELECT AssetManufacturerID FROM tbl_VersaAssetManufacturer WHERE AssetManufacturer = @Name", strManufacturer)
    End Function

    Private Function GetIDByName(ByVal strSQL As String, ByVal strName As String) As Integer
        Dim db As SqlDatabase = New SqlDatabase(ConnectionString)
        Dim dbCommand As Common.DbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(dbCommand, "Name", SqlDbType.NVarChar, strName)
        Dim objResult As Object = db.ExecuteScalar(dbCommand)
        If objResult Is Nothing OrElse IsDBNull(objResult) Then Return 0
        Return CInt(objResult)
    End Function

End Class
