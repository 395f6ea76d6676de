' Loads and saves one row of billing data per call action in tbl_ActionBilling, keyed by
' CallActionID. The private fields hold the state that the properties and both methods share.
' Callers set ConnectionString and CallActionID first. GetBillingDetails then copies the row's
' columns into the fields, turning database nulls into zero or empty strings. SetBillingDetails
' first checks whether a row exists, then inserts or updates it from the current field values,
' each time through a SqlDatabase built fresh from the connection string.
Imports System.Data.Common

Public Class CallActionBillingDetails

#Region "Properties"
    ''' <summary>
    ''' Must be set before either method is called, because each method builds a new SqlDatabase
    ''' from this string.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' Key for the SELECT in both methods and for the INSERT or the UPDATE's WHERE clause; no
    ''' method loads it from the database.
    ''' </summary>
    Private intCallActionID As Integer
    Private intSiteID As Integer
    Private intSysReplication As Integer
    Private intNumTransactions As Integer
    Private intCumulativeTime As Integer
    Private intEstimatedTime As Integer
    ''' <summary>
    ''' Has no column in any query here: GetBillingDetails resets it to 0 after every load and
    ''' SetBillingDetails never writes it.
    ''' </summary>
    Private intCumulativeAuditTime As Integer
    Private intBilledTo As Integer
    Private intChargeType As Integer
    Private decCharge As Decimal
    Private decQuote As Decimal
    Private strChargeCompany As String
    Private strSLA As String
    Private strRefNum As String
    Private strNotes As String
    
    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property

    Public Property CallActionID() As Integer
        Get
            Return intCallActionID
        End Get
        Set(ByVal Value As Integer)
            intCallActionID = Value
        End Set
    End Property

    Public Property SiteID() As Integer
        Get
            Return intSiteID
        End Get
        Set(ByVal Value As Integer)
            intSiteID = Value
        End Set
    End Property

    Public Property SysReplication() As Integer
        Get
            Return intSysReplication
        End Get
        Set(ByVal Value As Integer)
            intSysReplication = Value
        End Set
    End Property

    Public Property NumTransactions() As Integer
        Get
            Return intNumTransactions
        End Get
        Set(ByVal Value As Integer)
            intNumTransactions = Value
        End Set
    End Property

    Public Property CumulativeTime() As Integer
        Get
            Return intCumulativeTime
        End Get
        Set(ByVal Value As Integer)
            intCumulativeTime = Value
        End Set
    End Property

    Public Property EstimatedTime() As Integer
        Get
            Return intEstimatedTime
        End Get
        Set(ByVal Value As Integer)
            intEstimatedTime = Value
        End Set
    End Property

    Public Property CumulativeAuditTime() As Integer
        Get
            Return intCumulativeAuditTime
        End Get
        Set(ByVal Value As Integer)
            intCumulativeAuditTime = Value
        End Set
    End Property

    Public Property BilledTo() As Integer
        Get
            Return intBilledTo
        End Get
        Set(ByVal Value As Integer)
            intBilledTo = Value
        End Set
    End Property

    Public Property Charge() As Decimal
        Get
            Return decCharge
        End Get
        Set(ByVal Value As Decimal)
            decCharge = Value
        End Set
    End Property

    Public Property ChargeType() As Integer
        Get
            Return intChargeType
        End Get
        Set(ByVal Value As Integer)
            intChargeType = Value
        End Set
    End Property

    Public Property Quote() As Decimal
        Get
            Return decQuote
        End Get
        Set(ByVal Value As Decimal)
            decQuote = Value
        End Set
    End Property

    Public Property ChargeCompany() As String
        Get
            Return strChargeCompany
        End Get
        Set(ByVal Value As String)
            strChargeCompany = Value
        End Set
    End Property

    Public Property SLA() As String
        Get
            Return strSLA
        End Get
        Set(ByVal Value As String)
            strSLA = Value
        End Set
    End Property

    Public Property RefNum() As String
        Get
            Return strRefNum
        End Get
        Set(ByVal Value As String)
            strRefNum = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return strNotes
        End Get
        Set(ByVal Value As String)
            strNotes = Value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns True only when a row for CallActionID was read. If no row matches, the other fields
    ''' keep whatever values they held before the call. If several rows match, only the first one
    ''' read is used.
    ''' </summary>
    Public Function GetBillingDetails() As Boolean

        Dim objDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnectionString)
        Dim blnSuccess As Boolean = False

        ' The explicit Return at the end decides the result, so this assignment only sets the
        ' default before any query runs.
        GetBillingDetails = False

        Dim rdrUser As SqlClient.SqlDataReader
        Dim cmdSelect As DbCommand
        Dim strSQL As String = ""

        '' **************************************** Get Action Details ************************************************
        strSQL = "SELECT SiteID, SysReplication, NumTransactions, CumulativeTime, EstimatedTime, Charge, ChargeType, ChargeCompany, BilledTo, SLA, Quote, RefNum, Notes FROM tbl_ActionBilling WHERE CallActionID = @CallActionID"

        cmdSelect = objDatabase.GetSqlStringCommand(strSQL)
        ' CallActionID goes in as a typed parameter rather than being joined into the SQL text, so
        ' the query string stays fixed.
        objDatabase.AddInParameter(cmdSelect, "@CallActionID", DbType.Int32, intCallActionID)

        ' The cast expects the returned reader to be a SqlDataReader; any other reader type makes
        ' CType throw InvalidCastException before any field is changed.
        rdrUser = CType(objDatabase.ExecuteReader(cmdSelect), SqlClient.SqlDataReader)

        If rdrUser.Read Then
            blnSuccess = True
            ' Every column follows the same pattern: DBNull becomes 0 for numbers and "" for text.
            ' After loading, a stored NULL and a stored 0 or empty string cannot be told apart.
            If Not IsDBNull(rdrUser("SiteID")) Then
                intSiteID = CType(rdrUser("SiteID"), Integer)
            Else
                intSiteID = 0
            End If
            If Not IsDBNull(rdrUser("SysReplication")) Then
                intSysReplication = CType(rdrUser("SysReplication"), Integer)
            Else
                intSysReplication = 0
            End If
            If Not IsDBNull(rdrUser("NumTransactions")) Then
                intNumTransactions = CType(rdrUser("NumTransactions"), Integer)
            Else
                intNumTransactions = 0
            End If
            If Not IsDBNull(rdrUser("CumulativeTime")) Then
                intCumulativeTime = CType(rdrUser("CumulativeTime"), Integer)
            Else
                intCumulativeTime = 0
            End If
            If Not IsDBNull(rdrUser("EstimatedTime")) Then
                intEstimatedTime = CType(rdrUser("EstimatedTime"), Integer)
            Else
                intEstimatedTime = 0
            End If
            ' Charge and Quote are saved through CONVERT(money, ...), so they come back with
            ' money's four decimal places, for example 12.5 reads back as 12.5000.
            If Not IsDBNull(rdrUser("Charge")) Then
                decCharge = CType(rdrUser("Charge"), Decimal)
            Else
                decCharge = 0
            End If
            If Not IsDBNull(rdrUser("ChargeType")) Then
                intChargeType = CType(rdrUser("ChargeType"), Integer)
            Else
                intChargeType = 0
            End If
            ' Text columns are read with CType to String, so after a load these fields are never
            ' Nothing, even for a row whose values are NULL.
            If Not IsDBNull(rdrUser("ChargeCompany")) Then
                strChargeCompany = CType(rdrUser("ChargeCompany"), String)
            Else
                strChargeCompany = ""
            End If
            If Not IsDBNull(rdrUser("BilledTo")) Then
                intBilledTo = CType(rdrUser("BilledTo"), Integer)
            Else
                intBilledTo = 0
            End If
            If Not IsDBNull(rdrUser("SLA")) Then
                strSLA = CType(rdrUser("SLA"), String)
            Else
                strSLA = ""
            End If
            If Not IsDBNull(rdrUser("Quote")) Then
                decQuote = CType(rdrUser("Quote"), Decimal)
            Else
                decQuote = 0
            End If
            If Not IsDBNull(rdrUser("RefNum")) Then
                strRefNum = CType(rdrUser("RefNum"), String)
            Else
                strRefNum = ""
            End If
            If Not IsDBNull(rdrUser("Notes")) Then
                strNotes = CType(rdrUser("Notes"), String)
            Else
                strNotes = ""
            End If
        End If
        rdrUser.Close()

        ' Runs whether or not a row was found, so any audit time set before the call is always
        ' lost after GetBillingDetails.
        intCumulativeAuditTime = 0

        rdrUser.Close()
        rdrUser = Nothing

        objDatabase = Nothing

        Return blnSuccess

    End Function

    ''' <summary>
    ''' The result tells whether a row for CallActionID existed before the save: True means the
    ''' UPDATE ran and False means the INSERT ran. It does not report whether the write changed
    ''' anything. Database errors surface as exceptions rather than as False.
    ''' </summary>
    Public Function SetBillingDetails() As Boolean
        '' *************** Variables *************
        Dim objDatabase As Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase
        Dim rdrTemp As SqlClient.SqlDataReader
        Dim cmdCheck As DbCommand
        Dim cmdSave As DbCommand
        Dim strFields As String = ""
        Dim strValues As String = ""
        Dim strSQL As String = ""
        Dim intRowsAffected As Integer = 0
        Dim blnActionExists As Boolean = False

        SetBillingDetails = False

        blnActionExists = False

        objDatabase = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnectionString)

        ' Check to see if the Action already exists in the DB
        strSQL = "SELECT NumTransactions FROM tbl_ActionBilling WHERE CallActionID = @CallActionID"

        ' Only the existence of a row matters here; the selected NumTransactions value is never
        ' read.
        cmdCheck = objDatabase.GetSqlStringCommand(strSQL)
        objDatabase.AddInParameter(cmdCheck, "@CallActionID", DbType.Int32, intCallActionID)

        ' The reader is closed before the save command runs, so the check and the write execute
        ' one after the other.
        rdrTemp = CType(objDatabase.ExecuteReader(cmdCheck), SqlClient.SqlDataReader)

        '' *** If Record Exists, Set the Exists Flag
        If rdrTemp.Read Then
            blnActionExists = True
        End If

        rdrTemp.Close()
        rdrTemp = Nothing

        ' If the Action doesn't already exist in the DB, INSERT it into the DB
        If Not blnActionExists Then
            ' The INSERT writes every field, SiteID included, into a new row keyed by
            ' CallActionID.
            strFields = "(CallActionID, SiteID, NumTransactions, CumulativeTime, EstimatedTime, Charge, ChargeType, ChargeCompany, BilledTo, SLA, Quote, RefNum, Notes, SysReplication)"
            ' Charge and Quote go through CONVERT(money, ...) so the stored values take the
            ' column's money precision whatever the parameter's exact type.
            strValues = "(@CallActionID, @SiteID, @NumTransactions, @CumulativeTime, @EstimatedTime, CONVERT(money, @Charge), @ChargeType, @ChargeCompany, @BilledTo, @SLA, CONVERT(money, @Quote), @RefNum, @Notes, @SysReplication)"
            strSQL = "INSERT INTO tbl_ActionBilling " & strFields & " VALUES " & strValues
        Else
            ' The UPDATE sets every column except SiteID and CallActionID, so a SiteID changed on
            ' an existing row is not saved; only the INSERT path writes SiteID.
            strSQL = "UPDATE tbl_ActionBilling Set NumTransactions = @NumTransactions, CumulativeTime = @CumulativeTime, EstimatedTime = @EstimatedTime, Charge = CONVERT(money, @Charge), ChargeType = @ChargeType, ChargeCompany = @ChargeCompany, BilledTo = @BilledTo, SLA = @SLA, Quote = CONVERT(money, @Quote), RefNum = @RefNum, Notes = @Notes, SysReplication = @SysReplication WHERE CallActionID = @CallActionID"
        End If

        ' Both statements get the same parameter list; @SiteID is added for the UPDATE too, even
        ' though only the INSERT text refers to it.
        cmdSave = objDatabase.GetSqlStringCommand(strSQL)
        objDatabase.AddInParameter(cmdSave, "@CallActionID", DbType.Int32, intCallActionID)
        objDatabase.AddInParameter(cmdSave, "@SiteID", DbType.Int32, intSiteID)
        objDatabase.AddInParameter(cmdSave, "@NumTransactions", DbType.Int32, intNumTransactions)
        objDatabase.AddInParameter(cmdSave, "@CumulativeTime", DbType.Int32, intCumulativeTime)
        objDatabase.AddInParameter(cmdSave, "@EstimatedTime", DbType.Int32, intEstimatedTime)
        ' Currency matches the CONVERT(money, ...) in the SQL; a value beyond money's range fails
        ' at the database rather than being clipped.
        objDatabase.AddInParameter(cmdSave, "@Charge", DbType.Currency, decCharge)
        objDatabase.AddInParameter(cmdSave, "@ChargeType", DbType.Int32, intChargeType)
        ' If(x, "") sends "" instead of NULL when a text field was never set, for example a new
        ' instance whose ChargeCompany is Nothing stores "". Loading then gives the same "" back,
        ' because GetBillingDetails also maps NULL to "".
        objDatabase.AddInParameter(cmdSave, "@ChargeCompany", DbType.String, If(strChargeCompany, ""))
        objDatabase.AddInParameter(cmdSave, "@BilledTo", DbType.Int32, intBilledTo)
        objDatabase.AddInParameter(cmdSave, "@SLA", DbType.String, If(strSLA, ""))
        objDatabase.AddInParameter(cmdSave, "@Quote", DbType.Currency, decQuote)
        objDatabase.AddInParameter(cmdSave, "@RefNum", DbType.String, If(strRefNum, ""))
        objDatabase.AddInParameter(cmdSave, "@Notes", DbType.String, If(strNotes, ""))
        objDatabase.AddInParameter(cmdSave, "@SysReplication", DbType.Int32, intSysReplication)

        ' The count of rows affected is kept in intRowsAffected but does not change the method's
        ' result.
        intRowsAffected = objDatabase.ExecuteNonQuery(cmdSave)

        objDatabase = Nothing

        ' This reports the state found by the earlier check, not the outcome of the INSERT or
        ' UPDATE.
        Return blnActionExists
    End Function


#End Region

End Class
