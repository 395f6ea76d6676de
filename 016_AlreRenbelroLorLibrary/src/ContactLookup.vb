' Runs caller-supplied SQL against SQL Server through the Enterprise Library SqlDatabase and
' copies columns of the returned rows into string properties. A caller sets ConnectionString and
' either ContactLookupQuery or DomainLookupQuery, calls LookupContact or LookupDomain, then reads
' the Boolean result, NumRecords, ErrorMsg and the GUID and CField properties. Both lookups write
' the same result fields, so each call blanks them first and a later call replaces what an earlier
' one returned. Database failures never escape either method; they show up as a False result with
' ErrorMsg filled in.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Net.Mail
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Web.Services
Imports System.Web.Services.Protocols

Public Class ContactLookup

    ' Declare private members.
    '
    Private _strConnectionString As String
    ''' <summary>
    ''' Full SQL text that LookupContact runs as-is. Columns named CompanyIDGUID, ContactIDGUID and
    ''' CField1 to CField11 fill the matching properties, and any other column is ignored.
    ''' </summary>
    Private _strContactLookupQuery As String
    ''' <summary>
    ''' SQL text run by LookupDomain, of which only the CompanyIDGUID and CField1 columns are read.
    ''' </summary>
    Private _strDomainLookupQuery As String
    ''' <summary>
    ''' Holds the exception's Source and Message after a failed lookup, and is cleared at the start
    ''' of each lookup.
    ''' </summary>
    Private _strErrorMsg As String
    ''' <summary>
    ''' Holds the Guid's string form, or stays empty when the column is absent, null or not a Guid.
    ''' </summary>
    Private _strCompanyIDGUID As String
    Private _strContactIDGUID As String
    Private _strCField1 As String
    Private _strCField2 As String
    Private _strCField3 As String
    Private _strCField4 As String
    Private _strCField5 As String
    Private _strCField6 As String
    Private _strCField7 As String
    Private _strCField8 As String
    Private _strCField9 As String
    Private _strCField10 As String
    Private _strCField11 As String
    ''' <summary>
    ''' Counts rows the last lookup read, which can be one more than the rows copied into the fields
    ''' (see the row limit in LookupContact).
    ''' </summary>
    Private _intNumRecords As Integer

    ''' <summary>
    ''' Passed to a new SqlDatabase on every lookup, so a change takes effect on the next call.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return (_strConnectionString)
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    Public Property ContactLookupQuery() As String
        Get
            Return (_strContactLookupQuery)
        End Get
        Set(ByVal Value As String)
            _strContactLookupQuery = Value
        End Set
    End Property
    Public Property DomainLookupQuery() As String
        Get
            Return (_strDomainLookupQuery)
        End Get
        Set(ByVal Value As String)
            _strDomainLookupQuery = Value
        End Set
    End Property

    Public Property ErrorMsg() As String
        Get
            Return (_strErrorMsg)
        End Get
        Set(ByVal Value As String)
            _strErrorMsg = Value
        End Set
    End Property

    Public Property CompanyIDGUID() As String
        Get
            Return (_strCompanyIDGUID)
        End Get
        Set(ByVal Value As String)
            _strCompanyIDGUID = Value
        End Set
    End Property

    Public Property ContactIDGUID() As String
        Get
            Return (_strContactIDGUID)
        End Get
        Set(ByVal Value As String)
            _strContactIDGUID = Value
        End Set
    End Property

    Public Property CField1() As String
        Get
            Return (_strCField1)
        End Get
        Set(ByVal Value As String)
            _strCField1 = Value
        End Set
    End Property

    Public Property CField2() As String
        Get
            Return (_strCField2)
        End Get
        Set(ByVal Value As String)
            _strCField2 = Value
        End Set
    End Property

    Public Property CField3() As String
        Get
            Return (_strCField3)
        End Get
        Set(ByVal Value As String)
            _strCField3 = Value
        End Set
    End Property

    Public Property CField4() As String
        Get
            Return (_strCField4)
        End Get
        Set(ByVal Value As String)
            _strCField4 = Value
        End Set
    End Property

    Public Property CField5() As String
        Get
            Return (_strCField5)
        End Get
        Set(ByVal Value As String)
            _strCField5 = Value
        End Set
    End Property

    Public Property CField6() As String
        Get
            Return (_strCField6)
        End Get
        Set(ByVal Value As String)
            _strCField6 = Value
        End Set
    End Property

    Public Property CField7() As String
        Get
            Return (_strCField7)
        End Get
        Set(ByVal Value As String)
            _strCField7 = Value
        End Set
    End Property

    Public Property CField8() As String
        Get
            Return (_strCField8)
        End Get
        Set(ByVal Value As String)
            _strCField8 = Value
        End Set
    End Property

    Public Property CField9() As String
        Get
            Return (_strCField9)
        End Get
        Set(ByVal Value As String)
            _strCField9 = Value
        End Set
    End Property

    Public Property CField10() As String
        Get
            Return (_strCField10)
        End Get
        Set(ByVal Value As String)
            _strCField10 = Value
        End Set
    End Property

    Public Property CField11() As String
        Get
            Return (_strCField11)
        End Get
        Set(ByVal Value As String)
            _strCField11 = Value
        End Set
    End Property

    ''' <summary>
    ''' Each lookup overwrites this, so a value assigned here lasts only until the next call.
    ''' </summary>
    Public Property NumRecords() As Integer
        Get
            Return (_intNumRecords)
        End Get
        Set(ByVal Value As Integer)
            _intNumRecords = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns True when the query yields at least one row and nothing throws while reading; the
    ''' properties then hold the last row processed, at most the fifth.
    ''' </summary>
    Public Function LookupContact() As Boolean

        ' Declare and initialize variables.
        '
        _strErrorMsg = ""
        ' Every result field is reset, so values from an earlier call of either lookup never carry
        ' into this result.
        _strCompanyIDGUID = ""
        _strContactIDGUID = ""
        _strCField1 = ""
        _strCField2 = ""
        _strCField3 = ""
        _strCField4 = ""
        _strCField5 = ""
        _strCField6 = ""
        _strCField7 = ""
        _strCField8 = ""
        _strCField9 = ""
        _strCField10 = ""
        _strCField11 = ""
        Dim blnResult As Boolean = False
        Dim strSQL As String = ""
        Dim intRecCount As Integer = 0

        Dim strConnectionString As String = _strConnectionString


        Try

            ' Execute the query and use a DataReader to receive the results.
            '
            Dim db As New SqlDatabase(strConnectionString)
            Dim myDR As System.Data.SqlClient.SqlDataReader
            blnResult = False

            strSQL = _strContactLookupQuery
            ' The reader is created before the inner Try, so if ExecuteReader throws there is no
            ' reader to close and control passes straight to the outer Catch.
            myDR = db.ExecuteReader(CommandType.Text, strSQL)
            Try

            ' Each row overwrites the same fields, so with several rows only the last one read
            ' stays visible to the caller.
            While myDR.Read()
                blnResult = True
                intRecCount = intRecCount + 1
                ' On a sixth row the count reaches 6 and the loop exits before copying it, so
                ' NumRecords reports 6 while the fields still hold the fifth row.
                If intRecCount > 5 Then
                    Exit While
                End If

                ' Each column has its own empty Catch, so a missing column or failed cast skips
                ' only that field and leaves it at the previous row's value, or at the blank set
                ' above on the first row.
                Try
                    ' CType to Guid throws on a null or non-uniqueidentifier value, and the empty
                    ' Catch absorbs it.
                    _strCompanyIDGUID = CType(myDR("CompanyIDGUID"), Guid).ToString & ""
                Catch ex As Exception
                End Try

                Try
                    _strContactIDGUID = CType(myDR("ContactIDGUID"), Guid).ToString & ""
                Catch ex As Exception
                End Try

                Try
                    ' Prefixing an empty string makes the & operator turn a DBNull column into an
                    ' empty string and any other value into its string form.
                    _strCField1 = "" & myDR("CField1")
                Catch ex As Exception
                End Try

                Try
                    _strCField2 = "" & myDR("CField2")
                Catch ex As Exception
                End Try

                Try
                    _strCField3 = "" & myDR("CField3")
                Catch ex As Exception
                End Try

                Try
                    _strCField4 = "" & myDR("CField4")
                Catch ex As Exception
                End Try

                Try
                    _strCField5 = "" & myDR("CField5")
                Catch ex As Exception
                End Try

                Try
                    _strCField6 = "" & myDR("CField6")
                Catch ex As Exception
                End Try

                Try
                    _strCField7 = "" & myDR("CField7")
                Catch ex As Exception
                End Try

                Try
                    _strCField8 = "" & myDR("CField8")
                Catch ex As Exception
                End Try

                Try
                    _strCField9 = "" & myDR("CField9")
                Catch ex As Exception
                End Try

                Try
                    _strCField10 = "" & myDR("CField10")
                Catch ex As Exception
                End Try

                Try
                    _strCField11 = "" & myDR("CField11")
                Catch ex As Exception
                End Try

            End While

            Finally
                ' Closing in Finally releases the reader even when reading throws, before the
                ' outer Catch records the error.
                myDR.Close()
            End Try
            myDR = Nothing

        Catch ex As Exception
            ' A failure after some rows were read still returns False, but fields already copied
            ' from those rows keep their values.
            blnResult = False
            _strErrorMsg = ex.Source & " - " & ex.Message

        Finally
        End Try

        ' Assigned after the Try, so the number of rows read before a failure is still reported.
        _intNumRecords = intRecCount
        LookupContact = blnResult

    End Function

    ''' <summary>
    ''' Follows the same flow and five-row limit as LookupContact, but runs DomainLookupQuery and
    ''' copies only CompanyIDGUID and CField1. ContactIDGUID and CField2 to CField11 stay blank
    ''' after the reset below.
    ''' </summary>
    Public Function LookupDomain() As Boolean

        ' Declare and initialize variables.
        '
        _strErrorMsg = ""
        _strCompanyIDGUID = ""
        _strContactIDGUID = ""
        _strCField1 = ""
        _strCField2 = ""
        _strCField3 = ""
        _strCField4 = ""
        _strCField5 = ""
        _strCField6 = ""
        _strCField7 = ""
        _strCField8 = ""
        _strCField9 = ""
        _strCField10 = ""
        _strCField11 = ""
        Dim blnResult As Boolean = False
        Dim strSQL As String = ""
        Dim intRecCount As Integer = 0

        Dim strConnectionString As String = _strConnectionString


        Try

            ' Execute the query and use a DataReader to receive the results.
            '
            Dim db As New SqlDatabase(strConnectionString)
            Dim myDR As System.Data.SqlClient.SqlDataReader
            blnResult = False

            strSQL = _strDomainLookupQuery
            myDR = db.ExecuteReader(CommandType.Text, strSQL)
            Try

            While myDR.Read()
                blnResult = True
                intRecCount = intRecCount + 1
                If intRecCount > 5 Then
                    Exit While
                End If

                Try
                    ' A null or non-Guid value leaves CompanyIDGUID empty on the first row, or at
                    ' the prior row's value on later rows.
                    _strCompanyIDGUID = CType(myDR("CompanyIDGUID"), Guid).ToString & ""
                Catch ex As Exception
                End Try

                Try
                    _strCField1 = "" & myDR("CField1")
                Catch ex As Exception
                End Try

            End While

            Finally
                myDR.Close()
            End Try
            myDR = Nothing

        Catch ex As Exception
            blnResult = False
            _strErrorMsg = ex.Source & " - " & ex.Message

        Finally
        End Try

        _intNumRecords = intRecCount
        LookupDomain = blnResult

    End Function

End Class
