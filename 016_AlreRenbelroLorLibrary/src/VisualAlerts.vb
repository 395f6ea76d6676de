' Reads the alert settings for one queue from the tbl_VisualAlerts table and exposes them as ten
' numbered alert values, each paired with a colour string. A caller sets ConnectionString and
' QueueID, then calls GetVisualAlerts. That method queries by QueueID, resets all twenty alert
' fields and fills them from the first matching row. Afterwards the Alert and AlertColour
' properties hold either the loaded values or zeros and empty strings when no row matched, and the
' Boolean result tells the two cases apart. The properties are plain read-write wrappers over the
' private fields, so values a caller sets are replaced by the next load.
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

''' <summary>
''' Summary description for VisualAlerts
''' </summary>
Public Class VisualAlerts

#Region " Private Variables "

    ''' <summary>
    ''' Passed to SqlDatabase each time GetVisualAlerts runs, so it must be set before that call;
    ''' changing it affects only later loads.
    ''' </summary>
    Private _strConnectionString As String

#End Region

#Region " Private Variables for Return Fields "

    ''' <summary>
    ''' Selects which tbl_VisualAlerts row is loaded; its integer value is written directly into the
    ''' WHERE clause, and if left at its default of 0 it queries QueueID = 0.
    ''' </summary>
    Private _intQueueID As Integer

    ''' <summary>
    ''' Numeric value of each of the ten alert slots; it is reset to 0 on every load and stays 0
    ''' when the column is NULL or no row matches.
    ''' </summary>
    Private _intAlert1 As Integer
    Private _intAlert2 As Integer
    Private _intAlert3 As Integer
    Private _intAlert4 As Integer
    Private _intAlert5 As Integer
    Private _intAlert6 As Integer
    Private _intAlert7 As Integer
    Private _intAlert8 As Integer
    Private _intAlert9 As Integer
    Private _intAlert10 As Integer

    ''' <summary>
    ''' Colour text paired with the alert of the same number; it is reset to an empty string on
    ''' every load and stays empty when the column is NULL or no row matches.
    ''' </summary>
    Private _strAlert1Colour As String
    Private _strAlert2Colour As String
    Private _strAlert3Colour As String
    Private _strAlert4Colour As String
    Private _strAlert5Colour As String
    Private _strAlert6Colour As String
    Private _strAlert7Colour As String
    Private _strAlert8Colour As String
    Private _strAlert9Colour As String
    Private _strAlert10Colour As String

#End Region

#Region " Accessor Methods for Instance Variables "

    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(value As String)
            _strConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Only stored here; GetVisualAlerts reads it when building the query, so change it before
    ''' calling to load another queue.
    ''' </summary>
    Public Property QueueID() As Integer
        Get
            Return _intQueueID
        End Get
        Set(value As Integer)
            _intQueueID = value
        End Set
    End Property

    ''' <summary>
    ''' Setting an alert here changes only this object; nothing in this class writes the values back
    ''' to the table, and the next GetVisualAlerts call overwrites them.
    ''' </summary>
    Public Property Alert1() As Integer
        Get
            Return _intAlert1
        End Get
        Set(value As Integer)
            _intAlert1 = value
        End Set
    End Property
    Public Property Alert2() As Integer
        Get
            Return _intAlert2
        End Get
        Set(value As Integer)
            _intAlert2 = value
        End Set
    End Property
    Public Property Alert3() As Integer
        Get
            Return _intAlert3
        End Get
        Set(value As Integer)
            _intAlert3 = value
        End Set
    End Property
    Public Property Alert4() As Integer
        Get
            Return _intAlert4
        End Get
        Set(value As Integer)
            _intAlert4 = value
        End Set
    End Property
    Public Property Alert5() As Integer
        Get
            Return _intAlert5
        End Get
        Set(value As Integer)
            _intAlert5 = value
        End Set
    End Property
    Public Property Alert6() As Integer
        Get
            Return _intAlert6
        End Get
        Set(value As Integer)
            _intAlert6 = value
        End Set
    End Property
    Public Property Alert7() As Integer
        Get
            Return _intAlert7
        End Get
        Set(value As Integer)
            _intAlert7 = value
        End Set
    End Property
    Public Property Alert8() As Integer
        Get
            Return _intAlert8
        End Get
        Set(value As Integer)
            _intAlert8 = value
        End Set
    End Property
    Public Property Alert9() As Integer
        Get
            Return _intAlert9
        End Get
        Set(value As Integer)
            _intAlert9 = value
        End Set
    End Property
    Public Property Alert10() As Integer
        Get
            Return _intAlert10
        End Get
        Set(value As Integer)
            _intAlert10 = value
        End Set
    End Property

    Public Property Alert1Colour() As String
        Get
            Return _strAlert1Colour
        End Get
        Set(value As String)
            _strAlert1Colour = value
        End Set
    End Property
    Public Property Alert2Colour() As String
        Get
            Return _strAlert2Colour
        End Get
        Set(value As String)
            _strAlert2Colour = value
        End Set
    End Property
    Public Property Alert3Colour() As String
        Get
            Return _strAlert3Colour
        End Get
        Set(value As String)
            _strAlert3Colour = value
        End Set
    End Property
    Public Property Alert4Colour() As String
        Get
            Return _strAlert4Colour
        End Get
        Set(value As String)
            _strAlert4Colour = value
        End Set
    End Property
    Public Property Alert5Colour() As String
        Get
            Return _strAlert5Colour
        End Get
        Set(value As String)
            _strAlert5Colour = value
        End Set
    End Property
    Public Property Alert6Colour() As String
        Get
            Return _strAlert6Colour
        End Get
        Set(value As String)
            _strAlert6Colour = value
        End Set
    End Property
    Public Property Alert7Colour() As String
        Get
            Return _strAlert7Colour
        End Get
        Set(value As String)
            _strAlert7Colour = value
        End Set
    End Property
    Public Property Alert8Colour() As String
        Get
            Return _strAlert8Colour
        End Get
        Set(value As String)
            _strAlert8Colour = value
        End Set
    End Property
    Public Property Alert9Colour() As String
        Get
            Return _strAlert9Colour
        End Get
        Set(value As String)
            _strAlert9Colour = value
        End Set
    End Property
    Public Property Alert10Colour() As String
        Get
            Return _strAlert10Colour
        End Get
        Set(value As String)
            _strAlert10Colour = value
        End Set
    End Property
#End Region

#Region " Data Access Methods "

    ''' <summary>
    ''' Loads the ten alerts and colours for the current QueueID and returns True if a row was
    ''' found, False otherwise; the results are read through the properties afterwards, not
    ''' returned.
    ''' </summary>
    Public Function GetVisualAlerts() As Boolean

        Dim blnSuccess As Boolean
        Dim strQuery As String
        Dim dbsConnection As SqlDatabase
        Dim drResults As SqlDataReader
        Dim intResultCount As Integer

        dbsConnection = New SqlDatabase(_strConnectionString)

        blnSuccess = False

        ' The select list names every column that is read below by name; dropping one here would
        ' make the matching drResults lookup throw at run time. For QueueID 7 the text ends with
        ' Where QueueID = 7.
        strQuery = "SELECT Alert1, Alert1Colour, Alert2, Alert2Colour, Alert3, Alert3Colour, Alert4, Alert4Colour, Alert5, Alert5Colour, " &
                    "Alert6, Alert6Colour, Alert7, Alert7Colour, Alert8, Alert8Colour, Alert9, Alert9Colour, Alert10, Alert10Colour " &
                    "From tbl_VisualAlerts Where QueueID = " & _intQueueID.ToString

        ' ExecuteReader returns a general data reader, which is cast to SqlDataReader to match the
        ' SQL Server database object; the reader stays open until it is closed below.
        drResults = CType(dbsConnection.ExecuteReader(CommandType.Text, strQuery), SqlDataReader)

        intResultCount = 0

        ' The reset happens before the row is read, so a missing row or a NULL column yields 0 or
        ' an empty string rather than a value left over from a previous call.
        _intAlert1 = 0
        _intAlert2 = 0
        _intAlert3 = 0
        _intAlert4 = 0
        _intAlert5 = 0
        _intAlert6 = 0
        _intAlert7 = 0
        _intAlert8 = 0
        _intAlert9 = 0
        _intAlert10 = 0

        _strAlert1Colour = ""
        _strAlert2Colour = ""
        _strAlert3Colour = ""
        _strAlert4Colour = ""
        _strAlert5Colour = ""
        _strAlert6Colour = ""
        _strAlert7Colour = ""
        _strAlert8Colour = ""
        _strAlert9Colour = ""
        _strAlert10Colour = ""

        ' Only the first row is used; if several rows share the QueueID the rest are ignored, and
        ' which one comes first is not fixed because the query has no ORDER BY.
        If drResults.Read = True Then
            blnSuccess = True
            intResultCount += 1

            ' Each column is checked for DBNull before conversion because CType on a DBNull value
            ' throws; for a row with Alert1 = 2 and Alert1Colour NULL, Alert1 becomes 2 and
            ' Alert1Colour stays empty.
            If IsDBNull(drResults("Alert1")) = False Then
                _intAlert1 = CType(drResults("Alert1"), Integer)
            End If
            If IsDBNull(drResults("Alert1Colour")) = False Then
                _strAlert1Colour = CType(drResults("Alert1Colour"), String)
            End If

            If IsDBNull(drResults("Alert2")) = False Then
                _intAlert2 = CType(drResults("Alert2"), Integer)
            End If
            If IsDBNull(drResults("Alert2Colour")) = False Then
                _strAlert2Colour = CType(drResults("Alert2Colour"), String)
            End If

            If IsDBNull(drResults("Alert3")) = False Then
                _intAlert3 = CType(drResults("Alert3"), Integer)
            End If
            If IsDBNull(drResults("Alert3Colour")) = False Then
                _strAlert3Colour = CType(drResults("Alert3Colour"), String)
            End If

            If IsDBNull(drResults("Alert4")) = False Then
                _intAlert4 = CType(drResults("Alert4"), Integer)
            End If
            If IsDBNull(drResults("Alert4Colour")) = False Then
                _strAlert4Colour = CType(drResults("Alert4Colour"), String)
            End If

            If IsDBNull(drResults("Alert5")) = False Then
                _intAlert5 = CType(drResults("Alert5"), Integer)
            End If
            If IsDBNull(drResults("Alert5Colour")) = False Then
                _strAlert5Colour = CType(drResults("Alert5Colour"), String)
            End If

            If IsDBNull(drResults("Alert6")) = False Then
                _intAlert6 = CType(drResults("Alert6"), Integer)
            End If
            If IsDBNull(drResults("Alert6Colour")) = False Then
                _strAlert6Colour = CType(drResults("Alert6Colour"), String)
            End If

            If IsDBNull(drResults("Alert7")) = False Then
                _intAlert7 = CType(drResults("Alert7"), Integer)
            End If
            If IsDBNull(drResults("Alert7Colour")) = False Then
                _strAlert7Colour = CType(drResults("Alert7Colour"), String)
            End If

            If IsDBNull(drResults("Alert8")) = False Then
                _intAlert8 = CType(drResults("Alert8"), Integer)
            End If
            If IsDBNull(drResults("Alert8Colour")) = False Then
                _strAlert8Colour = CType(drResults("Alert8Colour"), String)
            End If

            If IsDBNull(drResults("Alert9")) = False Then
                _intAlert9 = CType(drResults("Alert9"), Integer)
            End If
            If IsDBNull(drResults("Alert9Colour")) = False Then
                _strAlert9Colour = CType(drResults("Alert9Colour"), String)
            End If

            If IsDBNull(drResults("Alert10")) = False Then
                _intAlert10 = CType(drResults("Alert10"), Integer)
            End If
            If IsDBNull(drResults("Alert10Colour")) = False Then
                _strAlert10Colour = CType(drResults("Alert10Colour"), String)
            End If

        End If

        ' Closing the reader releases the open result set once all twenty columns have been
        ' copied.
        drResults.Close()
        drResults = Nothing

        ' True means the first matching row was copied into the fields; False means no row matched
        ' and every alert is 0 with an empty colour.
        Return blnSuccess

    End Function

#End Region

End Class
