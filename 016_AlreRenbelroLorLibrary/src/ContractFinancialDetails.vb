' Loads, saves and numbers one contract financial transaction row, keyed by the TransactionID
' field. A caller sets ConnectionString and TransactionID first. Get_ContractFinancials reads the
' row, with its account code, tax code and user names joined in, into the private fields that the
' properties expose. Set_ContractFinancials writes the fields back, asking IsUpdate whether a row
' with that TransactionID already exists to choose between UPDATE and INSERT.
' Get_Next_TransactionID reserves a number from a counter table; since the insert writes
' TransactionID explicitly, that number can be assigned to TransactionID before saving a new row.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class ContractFinancialDetails
    'Database Vars
    Private _strConnectionString As String

    'Local Vars
    Private _intTransactionID As Integer
    ''' <summary>
    ''' Sent by both the insert and the update, and read back by Get_ContractFinancials without a
    ''' DBNull check, unlike the fields below it.
    ''' </summary>
    Private _intContractID As Integer
    ''' <summary>
    ''' Only Get_ContractFinancials assigns this; the insert stamps the database column with the
    ''' current time instead, and the update leaves the column untouched.
    ''' </summary>
    Private _datDateEntered As Date
    Private _datLastUpdated As Date
    Private _intCreatedBy As Integer
    ''' <summary>
    ''' Filled only from the query's user-name subqueries and never written back, so changing
    ''' CreatedBy does not refresh it until the row is loaded again.
    ''' </summary>
    Private _strCreatedByName As String
    Private _intLastUpdatedBy As Integer
    Private _strLastUpdatedByName As String
    ''' <summary>
    ''' The default Date value (0001-01-01) marks "no transaction date": both save branches turn it
    ''' into a database NULL, and a NULL read back becomes that default again.
    ''' </summary>
    Private _datTransactionDate As Date
    Private _strTransactionName As String
    Private _strDescription As String
    Private _intAccountCodeID As Integer
    ''' <summary>
    ''' Read-only text taken from the joined account code table; it reflects the AccountCodeID that
    ''' was stored when the row was last loaded.
    ''' </summary>
    Private _strAccountCode As String
    ''' <summary>
    ''' Held as Double here but sent to the database as Money parameters by both save branches.
    ''' </summary>
    Private _dblCredit As Double
    Private _dblDebit As Double
    Private _intTaxCodeID As Integer
    ''' <summary>
    ''' Like AccountCode, this comes only from the left join at load time and becomes empty text
    ''' when no tax code row matches.
    ''' </summary>
    Private _strTaxCode As String
    Private _dblHours As Double
    Private _strNotes As String

    'Default Constructor
    Sub New()

    End Sub

    'Database Properties
    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(value As String)
            _strConnectionString = value
        End Set
    End Property

    'Public Properties
    Public Property TransactionID() As Integer
        Get
            Return _intTransactionID
        End Get
        Set(value As Integer)
            _intTransactionID = value
        End Set
    End Property

    Public Property ContractID() As Integer
        Get
            Return _intContractID
        End Get
        Set(value As Integer)
            _intContractID = value
        End Set
    End Property

    ''' <summary>
    ''' Has no setter because the value originates in the database and is only ever read back from
    ''' it.
    ''' </summary>
    Public ReadOnly Property DateEntered() As Date
        Get
            Return _datDateEntered
        End Get
    End Property

    Public ReadOnly Property LastUpdated() As Date
        Get
            Return _datLastUpdated
        End Get
    End Property

    ''' <summary>
    ''' Used only by the insert branch, so setting it on a row that already exists has no effect on
    ''' the stored creator.
    ''' </summary>
    Public Property CreatedBy() As Integer
        Get
            Return _intCreatedBy
        End Get
        Set(value As Integer)
            _intCreatedBy = value
        End Set
    End Property

    Public ReadOnly Property CreatedByName() As String
        Get
            Return _strCreatedByName
        End Get
    End Property

    ''' <summary>
    ''' Sent by both branches, so the caller should set it before every save to record who made the
    ''' change.
    ''' </summary>
    Public Property LastUpdatedBy() As Integer
        Get
            Return _intLastUpdatedBy
        End Get
        Set(value As Integer)
            _intLastUpdatedBy = value
        End Set
    End Property

    Public ReadOnly Property LastUpdatedByName() As String
        Get
            Return _strLastUpdatedByName
        End Get
    End Property

    Public Property TransactionDate() As Date
        Get
            Return _datTransactionDate
        End Get
        Set(value As Date)
            _datTransactionDate = value
        End Set
    End Property

    Public Property TransactionName() As String
        Get
            Return _strTransactionName
        End Get
        Set(value As String)
            _strTransactionName = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _strDescription
        End Get
        Set(value As String)
            _strDescription = value
        End Set
    End Property

    Public Property AccountCodeID() As Integer
        Get
            Return _intAccountCodeID
        End Get
        Set(value As Integer)
            _intAccountCodeID = value
        End Set
    End Property

    ''' <summary>
    ''' Not recalculated when AccountCodeID changes; call Get_ContractFinancials again to see the
    ''' code text for a new ID.
    ''' </summary>
    Public ReadOnly Property AccountCode() As String
        Get
            Return _strAccountCode
        End Get
    End Property

    Public Property Credit() As Double
        Get
            Return _dblCredit
        End Get
        Set(value As Double)
            _dblCredit = value
        End Set
    End Property

    Public Property Debit() As Double
        Get
            Return _dblDebit
        End Get
        Set(value As Double)
            _dblDebit = value
        End Set
    End Property

    Public Property TaxCodeID() As Integer
        Get
            Return _intTaxCodeID
        End Get
        Set(value As Integer)
            _intTaxCodeID = value
        End Set
    End Property

    ''' <summary>
    ''' Same behaviour as AccountCode: it shows the tax code text from the last load, not the
    ''' current TaxCodeID.
    ''' </summary>
    Public ReadOnly Property TaxCode() As String
        Get
            Return _strTaxCode
        End Get
    End Property

    Public Property Hours() As Double
        Get
            Return _dblHours
        End Get
        Set(value As Double)
            _dblHours = value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return _strNotes
        End Get
        Set(value As String)
            _strNotes = value
        End Set
    End Property

    'SQL Methods
    Public Function Get_ContractFinancials() As Boolean
        ' Stays False when no row has this TransactionID; in that case every field keeps whatever
        ' value it held before the call.
        Dim blnResult As Boolean = False

        'Get sql recordset
        Dim strSQL As String = "SELECT tbl_VCRMContractFinancials.*, tbl_VCRMAccountCodes.AccountCodeID, tbl_VCRMAccountCodes.AccountCode, tbl_VCRMTaxCodes.TaxCode, (SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContractFinancials.CreatedBy) As CreatedByName, (SELECT tbl_Users.FirstName + ' ' + tbl_Users.LastName FROM tbl_Users WHERE tbl_Users.UserID = tbl_VCRMContractFinancials.LastUpdatedBy) As LastUpdatedByName " & _
                               "FROM tbl_VCRMContractFinancials " & _
                               "LEFT OUTER JOIN tbl_VCRMAccountCodes ON tbl_VCRMAccountCodes.AccountCodeID = tbl_VCRMContractFinancials.AccountCodeID " & _
                               "LEFT OUTER JOIN tbl_VCRMTaxCodes ON tbl_VCRMTaxCodes.TaxCodeID = tbl_VCRMContractFinancials.TaxCodeID " & _
                               "WHERE tbl_VCRMContractFinancials.TransactionID = " & _intTransactionID

        ' The left outer joins keep the financial row even when its account or tax code is
        ' missing, which yields NULL AccountCode and TaxCode columns and empty strings below.
        Dim db As New SqlDatabase(_strConnectionString)
        Dim dbDataReader As SqlDataReader = db.ExecuteReader(CommandType.Text, strSQL)

        'Populate local vars
        If dbDataReader.Read() Then
            blnResult = True

            ' A NULL ContractID would fail the conversion here, because this column alone is
            ' assigned without an IsDBNull test.
            _intContractID = dbDataReader("ContractID")

            If Not IsDBNull(dbDataReader("DateEntered")) Then
                _datDateEntered = dbDataReader("DateEntered")
            Else
                ' Nothing for a Date gives 0001-01-01 00:00:00, the same sentinel the save methods
                ' test for.
                _datDateEntered = Nothing
            End If

            If Not IsDBNull(dbDataReader("LastUpdated")) Then
                _datLastUpdated = dbDataReader("LastUpdated")
            Else
                _datLastUpdated = Nothing
            End If

            If Not IsDBNull(dbDataReader("CreatedBy")) Then
                _intCreatedBy = dbDataReader("CreatedBy")
            Else
                _intCreatedBy = 0
            End If

            ' The subquery joins first and last name with +, so a missing user or a NULL name part
            ' gives NULL here under SQL Server's default NULL concatenation, and the name becomes
            ' empty text.
            If Not IsDBNull(dbDataReader("CreatedByName")) Then
                _strCreatedByName = dbDataReader("CreatedByName")
            Else
                _strCreatedByName = ""
            End If


            If Not IsDBNull(dbDataReader("LastUpdatedBy")) Then
                _intLastUpdatedBy = dbDataReader("LastUpdatedBy")
            Else
                _intLastUpdatedBy = 0
            End If

            If Not IsDBNull(dbDataReader("LastUpdatedByName")) Then
                _strLastUpdatedByName = dbDataReader("LastUpdatedByName")
            Else
                _strLastUpdatedByName = ""
            End If


            If Not IsDBNull(dbDataReader("TransactionDate")) Then
                _datTransactionDate = dbDataReader("TransactionDate")
            Else
                _datTransactionDate = Nothing
            End If


            If Not IsDBNull(dbDataReader("TransactionName")) Then
                _strTransactionName = dbDataReader("TransactionName")
            Else
                _strTransactionName = ""
            End If

            If Not IsDBNull(dbDataReader("Description")) Then
                _strDescription = dbDataReader("Description")
            Else
                _strDescription = ""
            End If


            ' Numeric columns fall back to 0 on NULL, so a loaded 0 cannot be told apart from a
            ' stored NULL.
            If Not IsDBNull(dbDataReader("AccountCodeID")) Then
                _intAccountCodeID = dbDataReader("AccountCodeID")
            Else
                _intAccountCodeID = 0
            End If

            If Not IsDBNull(dbDataReader("AccountCode")) Then
                _strAccountCode = dbDataReader("AccountCode")
            Else
                _strAccountCode = ""
            End If


            If Not IsDBNull(dbDataReader("Credit")) Then
                _dblCredit = dbDataReader("Credit")
            Else
                _dblCredit = 0
            End If

            If Not IsDBNull(dbDataReader("Debit")) Then
                _dblDebit = dbDataReader("Debit")
            Else
                _dblDebit = 0
            End If


            If Not IsDBNull(dbDataReader("TaxCodeID")) Then
                _intTaxCodeID = dbDataReader("TaxCodeID")
            Else
                _intTaxCodeID = 0
            End If

            If Not IsDBNull(dbDataReader("TaxCode")) Then
                _strTaxCode = dbDataReader("TaxCode")
            Else
                _strTaxCode = ""
            End If


            If Not IsDBNull(dbDataReader("Hours")) Then
                _dblHours = dbDataReader("Hours")
            Else
                _dblHours = 0
            End If

            If Not IsDBNull(dbDataReader("Notes")) Then
                _strNotes = dbDataReader("Notes")
            Else
                _strNotes = ""
            End If

        End If

        'Close sql reader
        dbDataReader.Close()
        ' The reader is closed whether or not a row was found, before the result is returned.
        dbDataReader = Nothing

        'Return result
        Return blnResult
    End Function

    ''' <summary>
    ''' Returns nothing; the affected row count from ExecuteNonQuery is discarded, so an update
    ''' matching no row goes unnoticed by the caller.
    ''' </summary>
    Public Sub Set_ContractFinancials()
        Dim db As New SqlDatabase(_strConnectionString)
        Dim dbCommandWrapper As DbCommand
        Dim strSQL As String

        'Determine if add or update 
        If IsUpdate() = True Then
            'Allocate the update sql statement
            strSQL = "Update tbl_VCRMContractFinancials Set " & _
                     "ContractID = @ContractID, TransactionDate = @TransactionDate, TransactionName = @TransactionName, Description = @Description, AccountCodeID = @AccountCodeID, Credit = @Credit, Debit = @Debit, TaxCodeID = @TaxCodeID, Hours = @Hours, " & _
                     "Notes = @Notes, LastUpdated = @LastUpdated, LastUpdatedBy = @LastUpdatedBy " & _
                     " Where TransactionID = " & _intTransactionID

            ' The WHERE clause uses the same TransactionID that IsUpdate just found, and
            ' DateEntered and CreatedBy are left out so they keep their inserted values.
            dbCommandWrapper = db.GetSqlStringCommand(strSQL)
            db.AddInParameter(dbCommandWrapper, "ContractID", SqlDbType.Int, _intContractID)
            ' Only the default Date formats as 0001-01-01; any date that has been set is sent as
            ' text in yyyy/MM/dd HH:mm:ss form, which drops fractions of a second.
            If Format(_datTransactionDate, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(dbCommandWrapper, "TransactionDate", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(dbCommandWrapper, "TransactionDate", SqlDbType.DateTime, Format(_datTransactionDate, "yyyy/MM/dd HH:mm:ss"))
            End If
            db.AddInParameter(dbCommandWrapper, "TransactionName", SqlDbType.NVarChar, _strTransactionName)
            db.AddInParameter(dbCommandWrapper, "Description", SqlDbType.NVarChar, _strDescription)
            db.AddInParameter(dbCommandWrapper, "AccountCodeID", SqlDbType.Int, _intAccountCodeID)
            db.AddInParameter(dbCommandWrapper, "Credit", SqlDbType.Money, _dblCredit)
            db.AddInParameter(dbCommandWrapper, "Debit", SqlDbType.Money, _dblDebit)
            db.AddInParameter(dbCommandWrapper, "TaxCodeID", SqlDbType.Int, _intTaxCodeID)
            db.AddInParameter(dbCommandWrapper, "Hours", SqlDbType.Float, _dblHours)
            db.AddInParameter(dbCommandWrapper, "Notes", SqlDbType.NVarChar, _strNotes)
            ' LastUpdated is stamped from the local clock at save time rather than from the field,
            ' so the LastUpdated property shows the new value only after a reload.
            db.AddInParameter(dbCommandWrapper, "LastUpdated", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(dbCommandWrapper, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
        Else
            'Allocate the insert sql statement
            Dim strFields As String = "(TransactionID, ContractID, TransactionDate, TransactionName, Description, AccountCodeID, Credit, Debit, TaxCodeID, Hours, Notes, LastUpdated, LastUpdatedBy, DateEntered, CreatedBy)"

            ' Parameter names match the field list one for one; a column added to one string must
            ' also be added to the other and given an AddInParameter call below.
            Dim strValues As String = "(@TransactionID, @ContractID, @TransactionDate, @TransactionName, @Description, @AccountCodeID, @Credit, @Debit, @TaxCodeID, @Hours, @Notes, @LastUpdated, @LastUpdatedBy, @DateEntered, @CreatedBy)"

            strSQL = "Insert Into tbl_VCRMContractFinancials " + strFields + " Values " + strValues


            dbCommandWrapper = db.GetSqlStringCommand(strSQL)

            ' TransactionID is written explicitly, so the value must be unique before insert;
            ' Get_Next_TransactionID supplies one.
            db.AddInParameter(dbCommandWrapper, "TransactionID", SqlDbType.Int, _intTransactionID)
            db.AddInParameter(dbCommandWrapper, "ContractID", SqlDbType.Int, _intContractID)
            If Format(_datTransactionDate, "yyyy-MM-dd") = "0001-01-01" Then
                db.AddInParameter(dbCommandWrapper, "TransactionDate", SqlDbType.DateTime, DBNull.Value)
            Else
                db.AddInParameter(dbCommandWrapper, "TransactionDate", SqlDbType.DateTime, Format(_datTransactionDate, "yyyy/MM/dd HH:mm:ss"))
            End If
            db.AddInParameter(dbCommandWrapper, "TransactionName", SqlDbType.NVarChar, _strTransactionName)
            db.AddInParameter(dbCommandWrapper, "Description", SqlDbType.NVarChar, _strDescription)
            db.AddInParameter(dbCommandWrapper, "AccountCodeID", SqlDbType.Int, _intAccountCodeID)
            db.AddInParameter(dbCommandWrapper, "Credit", SqlDbType.Money, _dblCredit)
            db.AddInParameter(dbCommandWrapper, "Debit", SqlDbType.Money, _dblDebit)
            db.AddInParameter(dbCommandWrapper, "TaxCodeID", SqlDbType.Int, _intTaxCodeID)
            db.AddInParameter(dbCommandWrapper, "Hours", SqlDbType.Float, _dblHours)
            db.AddInParameter(dbCommandWrapper, "Notes", SqlDbType.NVarChar, _strNotes)
            db.AddInParameter(dbCommandWrapper, "LastUpdated", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(dbCommandWrapper, "LastUpdatedBy", SqlDbType.Int, _intLastUpdatedBy)
            ' DateEntered and LastUpdated each take a separate reading of Now, so on a new row
            ' they normally match to the second.
            db.AddInParameter(dbCommandWrapper, "DateEntered", SqlDbType.DateTime, Format(Now, "yyyy/MM/dd HH:mm:ss"))
            db.AddInParameter(dbCommandWrapper, "CreatedBy", SqlDbType.Int, _intCreatedBy)

        End If

        'Execute SQL statement
        db.ExecuteNonQuery(dbCommandWrapper)
    End Sub

    ''' <summary>
    ''' Reports True when any row with the current TransactionID exists; Set_ContractFinancials
    ''' relies on this check, made in a separate round trip before it writes.
    ''' </summary>
    Public Function IsUpdate() As Boolean
        Dim blnResult As Boolean = False

        'Get Sql Recordset
        Dim strSQL As String = "SELECT TransactionID FROM tbl_VCRMContractFinancials WHERE TransactionID = " & _intTransactionID

        Dim db As New SqlDatabase(_strConnectionString)
        Dim dbDataReader As SqlDataReader = db.ExecuteReader(CommandType.Text, strSQL)

        'Populate local vars
        If dbDataReader.Read() Then
            blnResult = True
        End If

        'Close sql reader
        dbDataReader.Close()

        'Return result
        Return blnResult
    End Function

    ''' <summary>
    ''' Uses only the connection string and does not store the reserved number in TransactionID; the
    ''' caller has to assign it.
    ''' </summary>
    Public Function Get_Next_TransactionID() As Integer
        Dim intID As Integer = 0
        ' The increment and the capture of the new value happen in one UPDATE statement, so the
        ' number returned is the one just reserved. For example, a counter holding 41 becomes 42
        ' and 42 is returned. If no counter row has RecID 1, nothing is read and the function
        ' returns 0.
        Dim strSQL As String = "Update tbl_VCRMCounters SET TransactionID = TransactionID + 1 OUTPUT INSERTED.TransactionID WHERE RecID = 1"

        'Get Sql Recordset
        Dim db As New SqlDatabase(_strConnectionString)
        Dim dbDataReader As SqlDataReader = db.ExecuteReader(CommandType.Text, strSQL)

        'Populate local vars
        If dbDataReader.Read() Then
            ' The value is the one the increment wrote to the counter row.
            intID = dbDataReader("TransactionID")
        End If

        'Close sql reader
        dbDataReader.Close()
        dbDataReader = Nothing

        'Return result
        Return intID
    End Function



End Class
