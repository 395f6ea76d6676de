' Looks up one row of tbl_Timezone by its TimezoneName and copies its columns into read-only
' properties. A caller sets ConnectionString, calls GetTimezoneDetails with a standard name, and
' then reads TimezoneID, DisplayName, Offset and MinuteOffset. The properties keep the values from
' the last lookup that found a row, because a call that finds nothing leaves them unchanged.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

Public Class TimezoneDetails
    Dim strSQLQuery As String = String.Empty
    Dim _strConnectionString As String = String.Empty
    Public Property ConnectionString As String
        Get
            Return _strConnectionString
        End Get
        Set(value As String)
            _strConnectionString = value
        End Set
    End Property
    Private _intTimezoneID As Integer
    Public ReadOnly Property TimezoneID As Integer
        Get
            Return _intTimezoneID
        End Get
    End Property
    Public ReadOnly Property StandardName As String
        Get
            Return _strStandardName
        End Get
    End Property
    Public ReadOnly Property DisplayName As String
        Get
            Return _strDisplayName
        End Get
    End Property
    Public ReadOnly Property Offset As String
        Get
            Return _strOffset
        End Get
    End Property
    Public ReadOnly Property MinuteOffset As Integer
        Get
            Return _intMinuteOffset
        End Get
    End Property
    Private _strStandardName As String
    Private _strDisplayName As String
    Private _strOffset As String
    Private _intMinuteOffset As Integer

    ''' <summary>
    ''' Returns the string "True" when a row matched, because the Boolean True is converted to the
    ''' String result, and an empty string when none did; only the first row read is used.
    ''' </summary>
    Public Function GetTimezoneDetails(StandardName As String) As String
        Dim functionResult As String = String.Empty
        Dim dR As SqlClient.SqlDataReader

        strSQLQuery = "SELECT * FROM tbl_Timezone WHERE TimezoneName = @TimezoneName"

        ' Built from the connection string at call time, so ConnectionString must be set first.
        Dim dbTimezoneRead As New SqlDatabase(_strConnectionString)
        Dim cmdTimezone As System.Data.Common.DbCommand = dbTimezoneRead.GetSqlStringCommand(strSQLQuery)
        dbTimezoneRead.AddInParameter(cmdTimezone, "@TimezoneName", DbType.String, StandardName)
        dR = dbTimezoneRead.ExecuteReader(cmdTimezone)

        If dR.Read Then
            functionResult = True
            ' StandardName echoes the argument, not a column value.
            _strStandardName = StandardName
            ' Each nullable column falls back to 0 or an empty string, so a NULL never reaches the
            ' typed fields.
            If IsDBNull(dR("TimezoneID")) = False Then
                _intTimezoneID = dR("TimezoneID")
            Else
                _intTimezoneID = 0
            End If
            If IsDBNull(dR("TimezoneLabel")) = False Then
                _strDisplayName = dR("TimezoneLabel")
            Else
                _strDisplayName = ""
            End If
            If IsDBNull(dR("TimezoneOffset")) = False Then
                _strOffset = dR("TimezoneOffset")
            Else
                _strOffset = ""
            End If
            If IsDBNull(dR("TimezoneOffsetMinutes")) = False Then
                _intMinuteOffset = dR("TimezoneOffsetMinutes")
            Else
                _intMinuteOffset = 0
            End If
        End If

        dR.Close()
        dR = Nothing
        Return functionResult
    End Function
End Class
