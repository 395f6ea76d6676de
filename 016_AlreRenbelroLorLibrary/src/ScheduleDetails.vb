' Loads one row of tbl_CallSchedules into memory and exposes it through plain get/set properties.
' A caller sets ConnectionString and ScheduleID, then calls GetScheduleDetails. That method
' selects the row by ID through an Enterprise Library SqlDatabase and copies each column into the
' matching private field. Database nulls become 0, False, DateTime.MinValue or an empty string.
' Values read back after a successful call reflect the row, while fields set beforehand are
' overwritten only when a row is found. No code here writes schedule data back to the database.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

Public Class ScheduleDetails

    ''' <summary>
    ''' GetScheduleDetails builds its SqlDatabase from this field as its first step, so it must hold
    ''' a usable connection string before that call.
    ''' </summary>
    Private _strConnectionString As String
    ''' <summary>
    ''' Used as the key in the WHERE clause. It is the only row-backed field that GetScheduleDetails
    ''' reads rather than fills.
    ''' </summary>
    Private _intScheduleID As Int32
    Private _intTemplateID As Int32
    ''' <summary>
    ''' This and the following Int32 fields hold integer columns of the schedule row. A null column
    ''' is stored as 0, so after loading a null cannot be told apart from a stored 0.
    ''' </summary>
    Private _intEndDateStatus As Int32
    Private _intRepeat As Int32
    Private _intRepeatCount As Int32
    Private _intFrequency As Int32
    Private _intEvery As Int32
    Private _intDayNum As Int32
    Private _intWeekOfMonth As Int32
    Private _intDayOfWeek As Int32

    ''' <summary>
    ''' Filled from ScheduleName. A null column ends up as "" rather than Nothing, because of the
    ''' concatenation used when loading.
    ''' </summary>
    Private _strScheduleName As String

    ''' <summary>
    ''' These date fields receive DateTime.MinValue when their column is null. Callers test against
    ''' MinValue to detect an unset date.
    ''' </summary>
    Private _datDateEntered As DateTime
    Private _datStartDate As DateTime
    Private _datEndDate As DateTime
    Private _datNextDate As DateTime

    ''' <summary>
    ''' These flags receive False when their column is null, which is the same value a stored false
    ''' gives.
    ''' </summary>
    Private _blnScheduleStatus As Boolean
    Private _blnRepeatStatus As Boolean
    Private _blnWeekdays As Boolean
    Private _blnMon As Boolean
    Private _blnTue As Boolean
    Private _blnWed As Boolean
    Private _blnThu As Boolean
    Private _blnFri As Boolean
    Private _blnSat As Boolean
    Private _blnSun As Boolean

    ''' <summary>
    ''' Does nothing, so every field starts at its type default (Nothing, 0, False or
    ''' DateTime.MinValue) until it is set or loaded.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Must be assigned before GetScheduleDetails is called, since that method reads the backing
    ''' field directly.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this chooses which row the next GetScheduleDetails call loads. The load does not
    ''' change it.
    ''' </summary>
    Public Property ScheduleID() As Int32
        Get
            Return _intScheduleID
        End Get
        Set(ByVal Value As Int32)
            _intScheduleID = Value
        End Set
    End Property

    Public Property TemplateID() As Int32
        Get
            Return _intTemplateID
        End Get
        Set(ByVal Value As Int32)
            _intTemplateID = Value
        End Set
    End Property

    Public Property EndDateStatus() As Int32
        Get
            Return _intEndDateStatus
        End Get
        Set(ByVal Value As Int32)
            _intEndDateStatus = Value
        End Set
    End Property

    Public Property Repeat() As Int32
        Get
            Return _intRepeat
        End Get
        Set(ByVal Value As Int32)
            _intRepeat = Value
        End Set
    End Property

    Public Property RepeatCount() As Int32
        Get
            Return _intRepeatCount
        End Get
        Set(ByVal Value As Int32)
            _intRepeatCount = Value
        End Set
    End Property

    Public Property Frequency() As Int32
        Get
            Return _intFrequency
        End Get
        Set(ByVal Value As Int32)
            _intFrequency = Value
        End Set
    End Property

    Public Property Every() As Int32
        Get
            Return _intEvery
        End Get
        Set(ByVal Value As Int32)
            _intEvery = Value
        End Set
    End Property

    Public Property DayNum() As Int32
        Get
            Return _intDayNum
        End Get
        Set(ByVal Value As Int32)
            _intDayNum = Value
        End Set
    End Property

    Public Property WeekOfMonth() As Int32
        Get
            Return _intWeekOfMonth
        End Get
        Set(ByVal Value As Int32)
            _intWeekOfMonth = Value
        End Set
    End Property

    Public Property DayOfWeek() As Int32
        Get
            Return _intDayOfWeek
        End Get
        Set(ByVal Value As Int32)
            _intDayOfWeek = Value
        End Set
    End Property

    Public Property ScheduleName() As String
        Get
            Return _strScheduleName
        End Get
        Set(ByVal Value As String)
            _strScheduleName = Value
        End Set
    End Property

    ''' <summary>
    ''' DateEntered through NextDate return DateTime.MinValue both on a fresh object and after
    ''' loading a null column.
    ''' </summary>
    Public Property DateEntered() As DateTime
        Get
            Return _datDateEntered
        End Get
        Set(ByVal Value As DateTime)
            _datDateEntered = Value
        End Set
    End Property

    Public Property StartDate() As DateTime
        Get
            Return _datStartDate
        End Get
        Set(ByVal Value As DateTime)
            _datStartDate = Value
        End Set
    End Property

    Public Property EndDate() As DateTime
        Get
            Return _datEndDate
        End Get
        Set(ByVal Value As DateTime)
            _datEndDate = Value
        End Set
    End Property

    Public Property NextDate() As DateTime
        Get
            Return _datNextDate
        End Get
        Set(ByVal Value As DateTime)
            _datNextDate = Value
        End Set
    End Property

    Public Property ScheduleStatus() As Boolean
        Get
            Return _blnScheduleStatus
        End Get
        Set(ByVal Value As Boolean)
            _blnScheduleStatus = Value
        End Set
    End Property

    Public Property RepeatStatus() As Boolean
        Get
            Return _blnRepeatStatus
        End Get
        Set(ByVal Value As Boolean)
            _blnRepeatStatus = Value
        End Set
    End Property

    Public Property Weekdays() As Boolean
        Get
            Return _blnWeekdays
        End Get
        Set(ByVal Value As Boolean)
            _blnWeekdays = Value
        End Set
    End Property

    Public Property Mon() As Boolean
        Get
            Return _blnMon
        End Get
        Set(ByVal Value As Boolean)
            _blnMon = Value
        End Set
    End Property

    Public Property Tue() As Boolean
        Get
            Return _blnTue
        End Get
        Set(ByVal Value As Boolean)
            _blnTue = Value
        End Set
    End Property

    Public Property Wed() As Boolean
        Get
            Return _blnWed
        End Get
        Set(ByVal Value As Boolean)
            _blnWed = Value
        End Set
    End Property

    Public Property Thu() As Boolean
        Get
            Return _blnThu
        End Get
        Set(ByVal Value As Boolean)
            _blnThu = Value
        End Set
    End Property

    Public Property Fri() As Boolean
        Get
            Return _blnFri
        End Get
        Set(ByVal Value As Boolean)
            _blnFri = Value
        End Set
    End Property

    Public Property Sat() As Boolean
        Get
            Return _blnSat
        End Get
        Set(ByVal Value As Boolean)
            _blnSat = Value
        End Set
    End Property

    Public Property Sun() As Boolean
        Get
            Return _blnSun
        End Get
        Set(ByVal Value As Boolean)
            _blnSun = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when a row with the current ScheduleID was found and copied into the fields.
    ''' Returns False when no row matched, and in that case every field keeps whatever it held
    ''' before the call.
    ''' </summary>
    Public Function GetScheduleDetails() As Boolean

        Dim db As New SqlDatabase(_strConnectionString)
        Dim sdrReader As SqlDataReader
        Dim strSQL As String
        Dim blnFlag As Boolean
        Dim intRecordCounter As Int32

        blnFlag = False

        ' The ID is appended as decimal text, so a ScheduleID of 42 ends the statement with "Where
        ' ScheduleID = 42". The listed column names must match the names read below, because
        ' values are fetched by name and not by position.
        strSQL = "SELECT ScheduleName, TemplateID, DateEntered, ScheduleStatus, StartDate, EndDate, EndDateStatus, NextDate, Repeat, RepeatStatus, RepeatCount, Frequency, Every, Weekdays, Mon, Tue, Wed, Thu, Fri, Sat, Sun, DayNum, WeekOfMonth, DayOfWeek From tbl_CallSchedules Where ScheduleID = " & _intScheduleID.ToString

        ' ExecuteReader is declared to return IDataReader, so the cast is needed to reach the
        ' SqlDataReader that SqlDatabase produces.
        sdrReader = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        intRecordCounter = 0

        ' Only the first row is read, so if more than one row shared this ScheduleID, the rest
        ' would be ignored.
        If sdrReader.Read() Then

            blnFlag = True

            intRecordCounter += 1

            ' VB string concatenation treats DBNull as an empty string, so this line needs no
            ' IsDBNull test. A null ScheduleName becomes "" instead of throwing.
            _strScheduleName = "" & sdrReader("ScheduleName")

            ' Every other column follows the same pattern. IsDBNull is tested first because CInt,
            ' CDate and CBool raise InvalidCastException on DBNull, and a fixed default is used
            ' otherwise.
            If Not IsDBNull(sdrReader("TemplateID")) Then
                _intTemplateID = CInt(sdrReader("TemplateID"))
            Else
                _intTemplateID = 0
            End If

            ' A null date becomes DateTime.MinValue, matching the value a fresh object already
            ' holds.
            If Not IsDBNull(sdrReader("DateEntered")) Then
                _datDateEntered = CDate(sdrReader("DateEntered"))
            Else
                _datDateEntered = DateTime.MinValue
            End If

            If Not IsDBNull(sdrReader("StartDate")) Then
                _datStartDate = CDate(sdrReader("StartDate"))
            Else
                _datStartDate = DateTime.MinValue
            End If

            If Not IsDBNull(sdrReader("EndDate")) Then
                _datEndDate = CDate(sdrReader("EndDate"))
            Else
                _datEndDate = DateTime.MinValue
            End If

            If Not IsDBNull(sdrReader("NextDate")) Then
                _datNextDate = CDate(sdrReader("NextDate"))
            Else
                _datNextDate = DateTime.MinValue
            End If

            If Not IsDBNull(sdrReader("EndDateStatus")) Then
                _intEndDateStatus = CInt(sdrReader("EndDateStatus"))
            Else
                _intEndDateStatus = 0
            End If

            ' Repeat, RepeatCount, Frequency and Every are copied as raw integers, and no range or
            ' consistency checks are applied here.
            If Not IsDBNull(sdrReader("Repeat")) Then
                _intRepeat = CInt(sdrReader("Repeat"))
            Else
                _intRepeat = 0
            End If

            If Not IsDBNull(sdrReader("RepeatCount")) Then
                _intRepeatCount = CInt(sdrReader("RepeatCount"))
            Else
                _intRepeatCount = 0
            End If

            If Not IsDBNull(sdrReader("Frequency")) Then
                _intFrequency = CInt(sdrReader("Frequency"))
            Else
                _intFrequency = 0
            End If

            If Not IsDBNull(sdrReader("Every")) Then
                _intEvery = CInt(sdrReader("Every"))
            Else
                _intEvery = 0
            End If

            If Not IsDBNull(sdrReader("DayNum")) Then
                _intDayNum = CInt(sdrReader("DayNum"))
            Else
                _intDayNum = 0
            End If

            If Not IsDBNull(sdrReader("WeekOfMonth")) Then
                _intWeekOfMonth = CInt(sdrReader("WeekOfMonth"))
            Else
                _intWeekOfMonth = 0
            End If

            If Not IsDBNull(sdrReader("DayOfWeek")) Then
                _intDayOfWeek = CInt(sdrReader("DayOfWeek"))
            Else
                _intDayOfWeek = 0
            End If

            ' CBool converts a bit column to Boolean directly and turns any nonzero number into
            ' True. For example, a stored 1 gives True and a stored 0 gives False.
            If Not IsDBNull(sdrReader("ScheduleStatus")) Then
                _blnScheduleStatus = CBool(sdrReader("ScheduleStatus"))
            Else
                _blnScheduleStatus = False
            End If

            If Not IsDBNull(sdrReader("RepeatStatus")) Then
                _blnRepeatStatus = CBool(sdrReader("RepeatStatus"))
            Else
                _blnRepeatStatus = False
            End If

            If Not IsDBNull(sdrReader("Weekdays")) Then
                _blnWeekdays = CBool(sdrReader("Weekdays"))
            Else
                _blnWeekdays = False
            End If

            If Not IsDBNull(sdrReader("Mon")) Then
                _blnMon = CBool(sdrReader("Mon"))
            Else
                _blnMon = False
            End If

            If Not IsDBNull(sdrReader("Tue")) Then
                _blnTue = CBool(sdrReader("Tue"))
            Else
                _blnTue = False
            End If

            If Not IsDBNull(sdrReader("Wed")) Then
                _blnWed = CBool(sdrReader("Wed"))
            Else
                _blnWed = False
            End If

            If Not IsDBNull(sdrReader("Thu")) Then
                _blnThu = CBool(sdrReader("Thu"))
            Else
                _blnThu = False
            End If

            If Not IsDBNull(sdrReader("Fri")) Then
                _blnFri = CBool(sdrReader("Fri"))
            Else
                _blnFri = False
            End If

            If Not IsDBNull(sdrReader("Sat")) Then
                _blnSat = CBool(sdrReader("Sat"))
            Else
                _blnSat = False
            End If

            If Not IsDBNull(sdrReader("Sun")) Then
                _blnSun = CBool(sdrReader("Sun"))
            Else
                _blnSun = False
            End If

        End If

        ' The reader is closed before returning, so the connection it holds is released.
        sdrReader.Close()
        sdrReader = Nothing

        ' Becomes True only through the successful Read above, so it reports whether the ID
        ' matched a row.
        Return blnFlag

    End Function

End Class
