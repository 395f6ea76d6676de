' Loads and saves one organization's account settings, keyed by OrganizationID: tax code, credit
' terms, credit limit, account status, discount and business number. Callers set ConnectionString
' and OrganizationID first. Get_AccountInfo then fills the fields and the three read-only lookup
' names, and Set_AccountInfo writes the writable fields back. Set_AccountInfo calls IsUpdate to
' choose between updating the existing row and inserting a new one, so each save makes two
' database round trips. All three methods build their SQL into the shared strSQL field.
Option Explicit On
Option Strict On

Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


#Region "Account Details"

Public Class AccountDetails

#Region "Class Variables"

    ''' <summary>
    ''' Every method creates a new SqlDatabase from this value, so it must be set before any load or
    ''' save.
    ''' </summary>
    Private _strConnectionString As String
    ''' <summary>
    ''' This key is used by every query. Only the insert in Set_AccountInfo treats Guid.Empty
    ''' specially.
    ''' </summary>
    Private _guidOrganizationID As Guid
    Private _intTaxCodeID As Integer
    ''' <summary>
    ''' Only Get_AccountInfo fills this name, from the joined lookup table. Changing TaxCodeID
    ''' leaves it stale until the next load, and the same holds for CreditTerms and AccountStatus.
    ''' </summary>
    Private _strTaxCode As String
    Private _intCreditTermID As Integer
    Private _strCreditTerms As String
    ''' <summary>
    ''' The limit is held as a Double here but sent to the database as SqlDbType.Money on save.
    ''' </summary>
    Private _dblCreditLimit As Double
    Private _intAccountStatusID As Integer
    Private _strAccountStatus As String
    Private _intDiscount As Integer
    ''' <summary>
    ''' It starts as an empty string, so a fresh object saves an empty business number rather than
    ''' NULL.
    ''' </summary>
    Private _strBusinessNumber As String = ""
    ''' <summary>
    ''' Each method overwrites this before executing. During Set_AccountInfo, the query built by
    ''' IsUpdate is replaced by the UPDATE or INSERT text.
    ''' </summary>
    Private strSQL As String

#End Region

#Region "Class Properties"

    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get

        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    Public Property OrganizationID() As Guid
        Get
            Return _guidOrganizationID
        End Get

        Set(ByVal Value As Guid)
            _guidOrganizationID = Value
        End Set
    End Property

    Public Property TaxCodeID() As Integer
        Get
            Return _intTaxCodeID
        End Get

        Set(ByVal Value As Integer)
            _intTaxCodeID = Value
        End Set
    End Property

    Public ReadOnly Property TaxCode() As String
        Get
            Return _strTaxCode
        End Get
    End Property

    Public Property CreditTermID() As Integer
        Get
            Return _intCreditTermID
        End Get

        Set(ByVal Value As Integer)
            _intCreditTermID = Value
        End Set
    End Property

    Public ReadOnly Property CreditTerms() As String
        Get
            Return _strCreditTerms
        End Get
    End Property

    Public Property CreditLimit() As Double
        Get
            Return _dblCreditLimit
        End Get

        Set(ByVal Value As Double)
            _dblCreditLimit = Value
        End Set
    End Property

    Public Property AccountStatusID() As Integer
        Get
            Return _intAccountStatusID
        End Get

        Set(ByVal Value As Integer)
            _intAccountStatusID = Value
        End Set
    End Property

    Public ReadOnly Property AccountStatus() As String
        Get
            Return _strAccountStatus
        End Get
    End Property

    Public Property Discount() As Integer
        Get
            Return _intDiscount
        End Get

        Set(ByVal Value As Integer)
            _intDiscount = Value
        End Set
    End Property

    Public Property BusinessNumber() As String
        Get
            Return _strBusinessNumber
        End Get

        Set(ByVal Value As String)
            _strBusinessNumber = Value
        End Set
    End Property

#End Region

#Region "Account Info Methods"

    ''' <summary>
    ''' Reads the organization's row together with its tax code, credit terms and account status
    ''' names. Returns True when a row was found and False otherwise.
    ''' </summary>
    Public Function Get_AccountInfo() As Boolean

        Dim objSQL As SqlDatabase = New SqlDatabase(_strConnectionString)
        Dim blnResults As Boolean = False

        ' The LEFT OUTER JOINs keep the account row even when a lookup ID has no match. The joined
        ' name column then comes back null, and its field is left as it was.
        strSQL = "SELECT tbl_VCRMAccountInfo.*, tbl_VCRMTaxCodes.TaxCode, tbl_VCRMCreditTerms.CreditTerms, tbl_VCRMAccountStatus.AccountStatus " & _
                "FROM tbl_VCRMAccountInfo LEFT OUTER JOIN tbl_VCRMTaxCodes " & _
                "ON tbl_VCRMTaxCodes.TaxCodeID = tbl_VCRMAccountInfo.TaxCodeID LEFT OUTER JOIN tbl_VCRMCreditTerms " & _
                "ON tbl_VCRMCreditTerms.CreditTermID = tbl_VCRMAccountInfo.CreditTermID LEFT OUTER JOIN tbl_VCRMAccountStatus " & _
                "ON tbl_VCRMAccountStatus.AccountStatusID = tbl_VCRMAccountInfo.AccountStatusID " & _
                " WHERE tbl_VCRMAccountInfo.OrganizationID = '" & _guidOrganizationID.ToString & "'"

        Dim objDR As SqlDataReader = CType(objSQL.ExecuteReader(System.Data.CommandType.Text, strSQL), SqlDataReader)


        ' Only the first row is read. Any further rows with the same OrganizationID are ignored.
        If objDR.Read Then

            blnResults = True

            ' A null column is skipped rather than reset, so the field keeps its earlier value.
            ' For example, a CreditLimit set by the caller survives when the stored CreditLimit is
            ' null.
            If Not IsDBNull(objDR.Item("TaxCodeID")) Then
                _intTaxCodeID = CInt(objDR.Item("TaxCodeID"))
            End If

            If Not IsDBNull(objDR.Item("TaxCode")) Then
                _strTaxCode = CStr(objDR.Item("TaxCode"))
            End If

            If Not IsDBNull(objDR.Item("CreditTermID")) Then
                _intCreditTermID = CInt(objDR.Item("CreditTermID"))
            End If

            If Not IsDBNull(objDR.Item("CreditTerms")) Then
                _strCreditTerms = CStr(objDR.Item("CreditTerms"))
            End If

            If Not IsDBNull(objDR.Item("CreditLimit")) Then
                _dblCreditLimit = CDbl(objDR.Item("CreditLimit"))
            End If

            If Not IsDBNull(objDR.Item("AccountStatusID")) Then
                _intAccountStatusID = CInt(objDR.Item("AccountStatusID"))
            End If

            If Not IsDBNull(objDR.Item("AccountStatus")) Then
                _strAccountStatus = CStr(objDR.Item("AccountStatus"))
            End If

            If Not IsDBNull(objDR.Item("Discount")) Then
                _intDiscount = CInt(objDR.Item("Discount"))
            End If

            If Not IsDBNull(objDR.Item("BusinessNumber")) Then
                _strBusinessNumber = CStr(objDR.Item("BusinessNumber"))
            End If

        End If

        ' When no row matched, the method reaches here with every field untouched and returns
        ' False.
        objDR.Close()
        objDR = Nothing

        Return blnResults

    End Function


    ''' <summary>
    ''' Persists the writable fields. It updates the row for OrganizationID when IsUpdate finds one
    ''' and otherwise inserts a row. The read-only name properties are never saved.
    ''' </summary>
    Public Sub Set_AccountInfo()

        Dim objSQL As SqlDatabase = New SqlDatabase(_strConnectionString)

        Dim objCommand As System.Data.Common.DbCommand

        If IsUpdate() Then

            ' The UPDATE rewrites all six fields, so any field the caller neither loaded nor set
            ' is stored as its current value. For example, an untouched Discount is written as 0.
            strSQL = "Update tbl_VCRMAccountInfo " & _
                        "Set TaxCodeID = @TaxCodeID, " & _
                        "CreditTermID = @CreditTermID, " & _
                        "AccountStatusID = @AccountStatusID, " & _
                        "Discount = @Discount, " & _
                        "BusinessNumber = @BusinessNumber, " & _
                        "CreditLimit = @CreditLimit " & _
                        " Where OrganizationID = '" & _guidOrganizationID.ToString & "'"

            objCommand = objSQL.GetSqlStringCommand(strSQL)

            objSQL.AddInParameter(objCommand, "TaxCodeID", SqlDbType.Int, _intTaxCodeID)
            objSQL.AddInParameter(objCommand, "CreditTermID", SqlDbType.Int, _intCreditTermID)
            objSQL.AddInParameter(objCommand, "AccountStatusID", SqlDbType.Int, _intAccountStatusID)
            objSQL.AddInParameter(objCommand, "Discount", SqlDbType.Int, _intDiscount)
            objSQL.AddInParameter(objCommand, "BusinessNumber", SqlDbType.NVarChar, _strBusinessNumber)
            objSQL.AddInParameter(objCommand, "CreditLimit", SqlDbType.Money, _dblCreditLimit)

        Else

            Dim strFields As String = "(TaxCodeID, CreditTermID, AccountStatusID, Discount, BusinessNumber, OrganizationID, CreditLimit)"
            Dim strValues As String = "(@TaxCodeID, @CreditTermID, @AccountStatusID, @Discount, @BusinessNumber, @OrganizationID, @CreditLimit)"

            strSQL = "Insert Into tbl_VCRMAccountInfo " & strFields & " Values " & strValues

            objCommand = objSQL.GetSqlStringCommand(strSQL)

            ' The INSERT takes the same six values as the update, plus OrganizationID as a
            ' parameter.
            objSQL.AddInParameter(objCommand, "TaxCodeID", SqlDbType.Int, _intTaxCodeID)
            objSQL.AddInParameter(objCommand, "CreditTermID", SqlDbType.Int, _intCreditTermID)
            objSQL.AddInParameter(objCommand, "AccountStatusID", SqlDbType.Int, _intAccountStatusID)
            objSQL.AddInParameter(objCommand, "Discount", SqlDbType.Int, _intDiscount)
            objSQL.AddInParameter(objCommand, "BusinessNumber", SqlDbType.NVarChar, _strBusinessNumber)

            ' Guid.Empty is stored as NULL. The update path has no such branch and always matches
            ' by the GUID's text.
            If _guidOrganizationID.Equals(Guid.Empty) Then
                objSQL.AddInParameter(objCommand, "OrganizationID", SqlDbType.UniqueIdentifier, DBNull.Value)
            Else
                objSQL.AddInParameter(objCommand, "OrganizationID", SqlDbType.UniqueIdentifier, _guidOrganizationID)
            End If

            objSQL.AddInParameter(objCommand, "CreditLimit", SqlDbType.Money, _dblCreditLimit)

        End If

        ' The affected-row count is discarded, so this method reports no result. Problems show
        ' only as exceptions from the data layer.
        objSQL.ExecuteNonQuery(objCommand)

    End Sub

    ''' <summary>
    ''' Returns True when at least one row exists for OrganizationID. Set_AccountInfo uses this to
    ''' pick UPDATE over INSERT.
    ''' </summary>
    Public Function IsUpdate() As Boolean

        Dim objSQL As SqlDatabase = New SqlDatabase(_strConnectionString)
        Dim blnReturn As Boolean = False

        strSQL = "Select OrganizationID From tbl_VCRMAccountInfo " & _
                 " Where OrganizationID = '" & _guidOrganizationID.ToString & "'"

        Dim objDR As SqlDataReader = CType(objSQL.ExecuteReader(System.Data.CommandType.Text, strSQL), SqlDataReader)

        If objDR.Read Then
            blnReturn = True
        End If

        ' Closing the reader here keeps the later save from running while this reader is still
        ' open.
        objDR.Close()

        Return blnReturn


    End Function

#End Region

End Class

#End Region
