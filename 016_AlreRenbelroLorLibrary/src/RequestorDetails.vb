Option Strict On
Option Explicit On

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

''' <summary>
''' Holds the primary and secondary requester contact details of one call or problem. Pri
''' properties are filled from the unprefixed columns and Sec properties from the Req columns.
''' ConnectionString must be set before any load method is called.
''' </summary>
Public Class RequestorDetails
    ''' <summary>
    ''' Read only when SetRequestorDetailsByRecordID builds its SqlDatabase, so changing it does not
    ''' touch the details already held.
    ''' </summary>
    Private _strConnectionString As String
    'Primary Requestor
    Private _strPriFirstName As String
    ''' <summary>
    ''' Like every Pri and Sec field, this stays Nothing until a setter or a successful load assigns
    ''' it. After a load it is never Nothing, because NULL columns become empty strings.
    ''' </summary>
    Private _strPriLastName As String
    Private _strPriEmail As String
    Private _strPriUsername As String
    Private _strPriPhone As String
    Private _strPriDivision As String
    Private _strPriDepartment As String
    Private _strPriLocation As String
    Private _strPriComputer As String
    'Secondary Requestor
    Private _strSecFirstName As String
    ''' <summary>
    ''' Filled from the column with the Req prefix, so SecLastName holds ReqLastName, not LastName.
    ''' </summary>
    Private _strSecLastName As String
    Private _strSecEmail As String
    Private _strSecUsername As String
    Private _strSecPhone As String
    Private _strSecDivision As String
    Private _strSecDepartment As String
    Private _strSecLocation As String
    Private _strSecComputer As String

    ''' <summary>
    ''' Sets no field, so a new instance has ConnectionString and all eighteen detail fields as
    ''' Nothing until they are assigned or loaded.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Stored as given with no check. An empty or wrong value shows up only when a load method
    ''' opens the database.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(value As String)
            _strConnectionString = value
        End Set
    End Property

    'Primary Requestor
    Public Property PriFirstName() As String
        Get
            Return _strPriFirstName
        End Get
        Set(value As String)
            _strPriFirstName = value
        End Set
    End Property

    ''' <summary>
    ''' The Pri and Sec setters store the value unchanged and write nothing back to the database. A
    ''' later successful load replaces whatever was set through them.
    ''' </summary>
    Public Property PriLastName() As String
        Get
            Return _strPriLastName
        End Get
        Set(value As String)
            _strPriLastName = value
        End Set
    End Property

    Public Property PriEmail() As String
        Get
            Return _strPriEmail
        End Get
        Set(value As String)
            _strPriEmail = value
        End Set
    End Property

    Public Property PriUsername() As String
        Get
            Return _strPriUsername
        End Get
        Set(value As String)
            _strPriUsername = value
        End Set
    End Property

    Public Property PriPhone() As String
        Get
            Return _strPriPhone
        End Get
        Set(value As String)
            _strPriPhone = value
        End Set
    End Property

    Public Property PriDivision() As String
        Get
            Return _strPriDivision
        End Get
        Set(value As String)
            _strPriDivision = value
        End Set
    End Property

    Public Property PriDepartment() As String
        Get
            Return _strPriDepartment
        End Get
        Set(value As String)
            _strPriDepartment = value
        End Set
    End Property

    Public Property PriLocation() As String
        Get
            Return _strPriLocation
        End Get
        Set(value As String)
            _strPriLocation = value
        End Set
    End Property

    Public Property PriComputer() As String
        Get
            Return _strPriComputer
        End Get
        Set(value As String)
            _strPriComputer = value
        End Set
    End Property

    'Secondary Requestor
    Public Property SecFirstName() As String
        Get
            Return _strSecFirstName
        End Get
        Set(value As String)
            _strSecFirstName = value
        End Set
    End Property

    ''' <summary>
    ''' The Sec values come from the same row as the Pri values, so after a load that completes,
    ''' both halves describe one record.
    ''' </summary>
    Public Property SecLastName() As String
        Get
            Return _strSecLastName
        End Get
        Set(value As String)
            _strSecLastName = value
        End Set
    End Property

    Public Property SecEmail() As String
        Get
            Return _strSecEmail
        End Get
        Set(value As String)
            _strSecEmail = value
        End Set
    End Property

    Public Property SecUsername() As String
        Get
            Return _strSecUsername
        End Get
        Set(value As String)
            _strSecUsername = value
        End Set
    End Property

    Public Property SecPhone() As String
        Get
            Return _strSecPhone
        End Get
        Set(value As String)
            _strSecPhone = value
        End Set
    End Property

    Public Property SecDivision() As String
        Get
            Return _strSecDivision
        End Get
        Set(value As String)
            _strSecDivision = value
        End Set
    End Property

    Public Property SecDepartment() As String
        Get
            Return _strSecDepartment
        End Get
        Set(value As String)
            _strSecDepartment = value
        End Set
    End Property

    Public Property SecLocation() As String
        Get
            Return _strSecLocation
        End Get
        Set(value As String)
            _strSecLocation = value
        End Set
    End Property

    Public Property SecComputer() As String
        Get
            Return _strSecComputer
        End Get
        Set(value As String)
            _strSecComputer = value
        End Set
    End Property

    ''' <summary>
    ''' Reads tbl_Calls, because record type 1 selects calls in SetRequestorDetailsByRecordID.
    ''' </summary>
    Public Function SetRequestorDetailsByCallID(intCallID As Integer) As Boolean
        ' Returns the loader's result unchanged, so False means no call row has this ID and the
        ' details are left from before.
        Return SetRequestorDetailsByRecordID(intCallID, 1)
    End Function

    ''' <summary>
    ''' Reads tbl_Problems, because record type 4 selects problems in
    ''' SetRequestorDetailsByRecordID.
    ''' </summary>
    Public Function SetRequestorDetailsByProblemID(intProblemID As Integer) As Boolean
        ' Same contract as SetRequestorDetailsByCallID, but the ID is matched against ProblemID in
        ' tbl_Problems.
        Return SetRequestorDetailsByRecordID(intProblemID, 4)
    End Function

    ''' <summary>
    ''' Fills all eighteen fields from the matching row and returns True. It returns False when
    ''' no row matches, and every field then keeps its previous value. intRecordTypeID must be 1
    ''' or 4.
    ''' </summary>
    Public Function SetRequestorDetailsByRecordID(intRecordID As Integer, intRecordTypeID As Integer) As Boolean
        ' A new SqlDatabase is built on every call from the current ConnectionString, and nothing
        ' is kept between loads, so a changed connection string applies from the next load on.
        Dim objDatabase As SqlDatabase = New SqlDatabase(_strConnectionString)
        Dim objDataReader As SqlDataReader
        ' False is the result on the not-found path; only finding a row changes it.
        Dim blnReturn As Boolean = False
        Dim strQuery As String = String.Empty, intCount As Integer = 0

        blnReturn = False

        ' Any other record type leaves strQuery empty, and it is still passed to
        ' ExecuteReader, so the command goes out with empty text instead of the method
        ' returning False.
        Select Case intRecordTypeID
            ' intRecordTypeID is compared with ModuleEnums.Record.Incident, so the call wrapper
            ' works only while that member equals the value SetRequestorDetailsByCallID passes.
            Case ModuleEnums.Record.Incident 'Calls
                ' Both queries select the same eighteen columns under the same names, so the
                ' reads below work for either table.
                strQuery = "SELECT FirstName, LastName, Email, Username, Phone, Division, Department, Location, Computer, ReqFirstName, ReqLastName, ReqEmail, ReqUsername, ReqPhone, ReqDivision, ReqDepartment, ReqLocation, ReqComputer FROM tbl_Calls WHERE CallID = " & intRecordID.ToString

            Case ModuleEnums.Record.Problem 'Problems
                ' The ID is an Integer, so its text is a plain number added to the WHERE clause;
                ' for example, intRecordID 42 gives "WHERE ProblemID = 42". The problem branch
                ' differs from the call branch only in table and key column.
                strQuery = "SELECT FirstName, LastName, Email, Username, Phone, Division, Department, Location, Computer, ReqFirstName, ReqLastName, ReqEmail, ReqUsername, ReqPhone, ReqDivision, ReqDepartment, ReqLocation, ReqComputer FROM tbl_Problems WHERE ProblemID = " & intRecordID.ToString

        End Select
        ' ExecuteReader runs before the Try, so if it throws, the exception goes straight to the
        ' caller and there is no reader to close. DirectCast also throws if the reader returned is
        ' not a SqlDataReader.
        objDataReader = DirectCast(objDatabase.ExecuteReader(CommandType.Text, strQuery), SqlDataReader)
        Try
        intCount = 0
        ' Only the first matching row is read.
        If objDataReader.Read Then
            ' The flag is set before any column is read. If a later column read throws, the
            ' exception leaves through Finally and True is never returned, but the fields already
            ' assigned keep their new values while the rest keep the old ones, leaving a mix of
            ' two records.
            blnReturn = True
            intCount += 1

            ' Each NULL column becomes "", so after a successful load no property is Nothing.
            ' An empty value cannot be told apart from a NULL one.
            If Not IsDBNull(objDataReader("FirstName")) Then
                ' CType converts the column value to String, so a column whose value cannot be
                ' converted raises an exception partway through the fill.
                _strPriFirstName = CType(objDataReader("FirstName"), String)
            Else
                _strPriFirstName = ""
            End If

            ' Each column is looked up by name twice, once for the NULL test and once for the
            ' value. These names must stay identical to the query's column list, or the
            ' SqlDataReader indexer throws IndexOutOfRangeException.
            If Not IsDBNull(objDataReader("LastName")) Then
                _strPriLastName = CType(objDataReader("LastName"), String)
            Else
                _strPriLastName = ""
            End If

            If Not IsDBNull(objDataReader("Email")) Then
                _strPriEmail = CType(objDataReader("Email"), String)
            Else
                _strPriEmail = ""
            End If

            If Not IsDBNull(objDataReader("Username")) Then
                _strPriUsername = CType(objDataReader("Username"), String)
            Else
                _strPriUsername = ""
            End If

            If Not IsDBNull(objDataReader("Phone")) Then
                _strPriPhone = CType(objDataReader("Phone"), String)
            Else
                _strPriPhone = ""
            End If

            If Not IsDBNull(objDataReader("Division")) Then
                _strPriDivision = CType(objDataReader("Division"), String)
            Else
                _strPriDivision = ""
            End If

            If Not IsDBNull(objDataReader("Department")) Then
                _strPriDepartment = CType(objDataReader("Department"), String)
            Else
                _strPriDepartment = ""
            End If

            If Not IsDBNull(objDataReader("Location")) Then
                _strPriLocation = CType(objDataReader("Location"), String)
            Else
                _strPriLocation = ""
            End If

            If Not IsDBNull(objDataReader("Computer")) Then
                _strPriComputer = CType(objDataReader("Computer"), String)
            Else
                _strPriComputer = ""
            End If

            ' The Req columns hold the secondary requester and fill the Sec fields, not the
            ' Pri ones.
            If Not IsDBNull(objDataReader("ReqFirstName")) Then
                ' For example, if ReqEmail is NULL and Email holds a value, PriEmail gets that
                ' value and SecEmail becomes "". Neither half is ever copied into the other.
                _strSecFirstName = CType(objDataReader("ReqFirstName"), String)
            Else
                _strSecFirstName = ""
            End If

            If Not IsDBNull(objDataReader("ReqLastName")) Then
                _strSecLastName = CType(objDataReader("ReqLastName"), String)
            Else
                _strSecLastName = ""
            End If

            If Not IsDBNull(objDataReader("ReqEmail")) Then
                _strSecEmail = CType(objDataReader("ReqEmail"), String)
            Else
                _strSecEmail = ""
            End If

            If Not IsDBNull(objDataReader("ReqUsername")) Then
                _strSecUsername = CType(objDataReader("ReqUsername"), String)
            Else
                _strSecUsername = ""
            End If

            If Not IsDBNull(objDataReader("ReqPhone")) Then
                _strSecPhone = CType(objDataReader("ReqPhone"), String)
            Else
                _strSecPhone = ""
            End If

            If Not IsDBNull(objDataReader("ReqDivision")) Then
                _strSecDivision = CType(objDataReader("ReqDivision"), String)
            Else
                _strSecDivision = ""
            End If

            If Not IsDBNull(objDataReader("ReqDepartment")) Then
                _strSecDepartment = CType(objDataReader("ReqDepartment"), String)
            Else
                _strSecDepartment = ""
            End If

            If Not IsDBNull(objDataReader("ReqLocation")) Then
                _strSecLocation = CType(objDataReader("ReqLocation"), String)
            Else
                _strSecLocation = ""
            End If

            If Not IsDBNull(objDataReader("ReqComputer")) Then
                _strSecComputer = CType(objDataReader("ReqComputer"), String)
            Else
                _strSecComputer = ""
            End If
        End If
        Finally
            ' The reader is closed on both the found and the not-found path before returning.
            objDataReader.Close()
            ' Setting these locals to Nothing only drops the references, because Close has already
            ' released the reader.
            objDataReader = Nothing
            objDatabase = Nothing
        End Try

        ' Trace: for SetRequestorDetailsByCallID(7) with no row 7, Read returns False and
        ' blnReturn stays False. An instance that earlier loaded call 5 then still reports call
        ' 5's names, so callers must check this result before trusting the properties.
        Return blnReturn
    End Function

End Class
