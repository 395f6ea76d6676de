' Loads, saves and snapshots the billing record of one change request in a SQL Server database
' through the Enterprise Library SqlDatabase wrapper. A caller sets ConnectionString and
' ChangeRequestID first, because every method opens its own SqlDatabase from the connection string
' and keys its queries on the ID. GetBillingDetails fills the fields from tbl_ChangeRequestBilling
' and sums worked time from tbl_ChangeRequestAudit. SetBillingDetails writes the fields back,
' inserting or updating depending on whether a row already exists, and GenerateAuditLogs copies
' the current field values into tbl_ChangeRequestBillingAudit. The fields are the only state
' shared between these calls, so whatever values the properties hold at the moment of a save or
' log are what gets written.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient

''' <summary>
''' Holds one billing row as plain fields behind pass-through properties; no property validates or
''' normalizes its value, so nulls are handled only when the methods read or write the database.
''' </summary>
Public Class ChangeRequestBillingDetails

    ''' <summary>
    ''' Read by each of the three methods to build a new SqlDatabase, so it must be set before any
    ''' of them is called.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' Key for every query and write; it is concatenated into the SQL text as a number, and on
    ''' insert SetBillingDetails also stores it as the new row's ChangeRequestID.
    ''' </summary>
    Private intChangeRequestID As Integer
    Private intSiteID As Integer
    Private intSysReplication As Integer
    Private intNumTransactions As Integer
    Private intCumulativeTime As Integer
    Private intEstimatedTime As Integer
    ''' <summary>
    ''' Computed only by GetBillingDetails as the sum of TimeWorked in tbl_ChangeRequestAudit;
    ''' neither write method stores it, so setting the property changes nothing in the database.
    ''' </summary>
    Private intCumulativeAuditTime As Integer
    Private intBilledTo As Integer
    Private intChargeType As Integer
    ''' <summary>
    ''' Both decimal amounts are passed as parameters and cast to the SQL money type in the
    ''' statements that write them.
    ''' </summary>
    Private decCharge As Decimal
    Private decQuote As Decimal
    ''' <summary>
    ''' The four string fields stay Nothing until loaded or set; the write methods store Nothing as
    ''' an empty string.
    ''' </summary>
    Private strChargeCompany As String
    Private strSLA As String
    Private strRefNum As String
    Private strNotes As String

    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal value As String)
            strConnectionString = value
        End Set
    End Property

    Public Property ChangeRequestID() As Integer
        Get
            Return intChangeRequestID
        End Get
        Set(ByVal value As Integer)
            intChangeRequestID = value
        End Set
    End Property

    Public Property SiteID() As Integer
        Get
            Return intSiteID
        End Get
        Set(ByVal value As Integer)
            intSiteID = value
        End Set
    End Property

    Public Property SysReplication() As Integer
        Get
            Return intSysReplication
        End Get
        Set(ByVal value As Integer)
            intSysReplication = value
        End Set
    End Property

    Public Property NumTransactions() As Integer
        Get
            Return intNumTransactions
        End Get
        Set(ByVal value As Integer)
            intNumTransactions = value
        End Set
    End Property

    Public Property CumulativeTime() As Integer
        Get
            Return intCumulativeTime
        End Get
        Set(ByVal value As Integer)
            intCumulativeTime = value
        End Set
    End Property

    Public Property EstimatedTime() As Integer
        Get
            Return intEstimatedTime
        End Get
        Set(ByVal value As Integer)
            intEstimatedTime = value
        End Set
    End Property

    Public Property CumulativeAuditTime() As Integer
        Get
            Return intCumulativeAuditTime
        End Get
        Set(ByVal value As Integer)
            intCumulativeAuditTime = value
        End Set
    End Property

    Public Property BilledTo() As Integer
        Get
            Return intBilledTo
        End Get
        Set(ByVal value As Integer)
            intBilledTo = value
        End Set
    End Property

    Public Property Charge() As Decimal
        Get
            Return decCharge
        End Get
        Set(ByVal value As Decimal)
            decCharge = value
        End Set
    End Property

    Public Property ChargeType() As Integer
        Get
            Return intChargeType
        End Get
        Set(ByVal value As Integer)
            intChargeType = value
        End Set
    End Property

    Public Property Quote() As Decimal
        Get
            Return decQuote
        End Get
        Set(ByVal value As Decimal)
            decQuote = value
        End Set
    End Property

    Public Property ChargeCompany() As String
        Get
            Return strChargeCompany
        End Get
        Set(ByVal value As String)
            strChargeCompany = value
        End Set
    End Property

    Public Property SLA() As String
        Get
            Return strSLA
        End Get
        Set(ByVal value As String)
            strSLA = value
        End Set
    End Property

    Public Property RefNum() As String
        Get
            Return strRefNum
        End Get
        Set(ByVal value As String)
            strRefNum = value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return strNotes
        End Get
        Set(ByVal value As String)
            strNotes = value
        End Set
    End Property


    ''' <summary>
    ''' Returns True when a billing row exists for ChangeRequestID and its values were copied into
    ''' the fields, and False when none exists. The audit-time total is computed in either case, and
    ''' database errors are not caught, so they reach the caller.
    ''' </summary>
    Public Function GetBillingDetails() As Boolean

        Dim strSQL As String = String.Empty
        Dim db As SqlDatabase
        Dim datareader As SqlDataReader

        GetBillingDetails = False

        db = New SqlDatabase(strConnectionString)
        GetBillingDetails = False
        strSQL = "SELECT SiteID, SysReplication, NumTransactions, CumulativeTime, EstimatedTime, Charge, ChargeType, ChargeCompany, BilledTo, SLA," & _
                 " Quote, RefNum, Notes FROM tbl_ChangeRequestBilling WHERE ChangeRequestID = " & intChangeRequestID.ToString
        datareader = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        ' Only the first matching row is read. With no row, the billing fields keep whatever
        ' values they held before the call rather than being cleared.
        If datareader.Read() Then
            GetBillingDetails = True
            ' Each NULL column maps to 0 or an empty string, so after a successful load these
            ' fields never hold DBNull or Nothing.
            If Not IsDBNull(datareader("SiteID")) Then intSiteID = datareader("SiteID") Else intSiteID = 0
            If Not IsDBNull(datareader("SysReplication")) Then intSysReplication = datareader("SysReplication") Else intSysReplication = 0
            If Not IsDBNull(datareader("NumTransactions")) Then intNumTransactions = datareader("NumTransactions") Else intNumTransactions = 0
            If Not IsDBNull(datareader("CumulativeTime")) Then intCumulativeTime = datareader("CumulativeTime") Else intCumulativeTime = 0
            If Not IsDBNull(datareader("EstimatedTime")) Then intEstimatedTime = datareader("EstimatedTime") Else intEstimatedTime = 0
            If Not IsDBNull(datareader("Charge")) Then decCharge = datareader("Charge") Else decCharge = 0
            If Not IsDBNull(datareader("ChargeType")) Then intChargeType = datareader("ChargeType") Else intChargeType = 0
            If Not IsDBNull(datareader("ChargeCompany")) Then strChargeCompany = datareader("ChargeCompany") Else strChargeCompany = ""
            If Not IsDBNull(datareader("BilledTo")) Then intBilledTo = datareader("BilledTo") Else intBilledTo = 0
            If Not IsDBNull(datareader("SLA")) Then strSLA = datareader("SLA") Else strSLA = ""
            If Not IsDBNull(datareader("Quote")) Then decQuote = datareader("Quote") Else decQuote = 0
            If Not IsDBNull(datareader("RefNum")) Then strRefNum = datareader("RefNum") Else strRefNum = ""
            If Not IsDBNull(datareader("Notes")) Then strNotes = datareader("Notes") Else strNotes = ""
        End If
        datareader.Close()

        ' Reset before summing so repeated calls don't accumulate, and done even when no billing
        ' row was found.
        intCumulativeAuditTime = 0
        strSQL = "SELECT TimeWorked FROM tbl_ChangeRequestAudit WHERE ChangeRequestID = " & intChangeRequestID.ToString
        datareader = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        ' Every audit row for the request is added, and rows with NULL TimeWorked are skipped. For
        ' example, TimeWorked values 30, NULL and 45 give 75, and no audit rows give 0.
        While datareader.Read()
            If Not IsDBNull(datareader("TimeWorked")) Then
                intCumulativeAuditTime = intCumulativeAuditTime + CInt(datareader("TimeWorked"))
            End If
        End While
        datareader.Close()
        datareader = Nothing

        Return GetBillingDetails

    End Function

    ''' <summary>
    ''' Saves the fields as the billing row for ChangeRequestID. The return value reports which
    ''' branch ran: True when an existing row was updated, False when a new row was inserted. It is
    ''' not a success flag, and database errors propagate.
    ''' </summary>
    Public Function SetBillingDetails() As Boolean

        Dim strColumns As String = String.Empty
        Dim strValues As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim blnRecordExists As Boolean = False
        Dim db As SqlDatabase
        Dim datareader As SqlDataReader
        Dim cmd As DbCommand

        blnRecordExists = False
        db = New SqlDatabase(strConnectionString)
        ' Existence probe: any returned row means the request already has billing data, whatever
        ' its NumTransactions value is.
        strSQL = "SELECT NumTransactions FROM tbl_ChangeRequestBilling WHERE ChangeRequestID = " & intChangeRequestID.ToString
        datareader = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)
        If datareader.Read() Then
            'if there are values then there is a record Update
            blnRecordExists = True
        End If
        datareader.Close()

        If blnRecordExists = False Then
            ' ChangeRequestID and SiteID appear only in the insert column list; the update branch
            ' sets neither, so an existing row keeps its stored SiteID even if the SiteID field
            ' changed.
            strColumns = "(ChangeRequestID, SiteID, NumTransactions, CumulativeTime, EstimatedTime, Charge, ChargeType, ChargeCompany, BilledTo, SLA," & _
                             " Quote, RefNum, Notes, SysReplication)"
            ' Integer fields are written into the SQL text directly, while the decimal and string
            ' fields go in as named parameters; the column and value lists must stay in the same
            ' order, with 14 entries each.
            strValues = "(" & intChangeRequestID.ToString & ", " & intSiteID.ToString & ", " & intNumTransactions.ToString & ", " & intCumulativeTime.ToString & ", " & intEstimatedTime.ToString & ", " & _
                            "CONVERT(money, @Charge), " & intChargeType.ToString & ", @ChargeCompany, " & intBilledTo.ToString & ", @SLA, " & _
                            "CONVERT(money, @Quote), @RefNum, @Notes, " & intSysReplication.ToString & ")"
            strSQL = "INSERT INTO tbl_ChangeRequestBilling " & strColumns & " VALUES " & strValues
        Else
            strSQL = "UPDATE tbl_ChangeRequestBilling Set NumTransactions = " & intNumTransactions.ToString & ", CumulativeTime = " & intCumulativeTime.ToString & ", EstimatedTime = " & intEstimatedTime.ToString & "," & _
                            " Charge = CONVERT(money, @Charge), ChargeType = " & intChargeType.ToString & ", ChargeCompany = @ChargeCompany, BilledTo = " & intBilledTo.ToString & "," & _
                            " SLA = @SLA, Quote = CONVERT(money, @Quote), RefNum = @RefNum, Notes = @Notes, SysReplication = " & intSysReplication.ToString & " WHERE ChangeRequestID = " & intChangeRequestID.ToString
        End If
        ' Both SQL texts use the same six parameter names, so one set of AddInParameter calls
        ' serves either branch; renaming a placeholder in one statement means changing it here
        ' too.
        cmd = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "@Charge", DbType.Decimal, decCharge)
        ' The two-argument If substitutes an empty string for Nothing, so unset text fields are
        ' stored as empty strings rather than NULL.
        db.AddInParameter(cmd, "@ChargeCompany", DbType.String, If(strChargeCompany, ""))
        db.AddInParameter(cmd, "@SLA", DbType.String, If(strSLA, ""))
        db.AddInParameter(cmd, "@Quote", DbType.Decimal, decQuote)
        db.AddInParameter(cmd, "@RefNum", DbType.String, If(strRefNum, ""))
        db.AddInParameter(cmd, "@Notes", DbType.String, If(strNotes, ""))
        db.ExecuteNonQuery(cmd)
        db = Nothing

        Return blnRecordExists

    End Function

    ''' <summary>
    ''' Inserts one row into tbl_ChangeRequestBillingAudit built from the current fields, with the
    ''' two arguments filling ActionCount and BilledTime. It returns True when the insert ran and
    ''' False when any exception occurred, so unlike the other two methods it reports failure
    ''' through its result instead of throwing.
    ''' </summary>
    Public Function GenerateAuditLogs(intActionCount As Integer, intBilledTime As Integer) As Boolean

        Dim strColumns As String = String.Empty
        Dim strValues As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim db As SqlDatabase
        Dim cmd As DbCommand
        Dim blnSuccess As Boolean = True

        Try
            db = New SqlDatabase(strConnectionString)
            strColumns = "(ActionCount, SiteID, NumTransactions, BilledTime, CumulativeTime, EstimatedTime, Charge, ChargeType, ChargeCompany, BilledTo, SLA," & _
                             " Quote, RefNum, Notes, SysReplication)"
            ' Follows the same layout as the insert in SetBillingDetails, with ActionCount in
            ' place of ChangeRequestID and BilledTime after NumTransactions; the 15 columns and 15
            ' values must line up.
            strValues = "(" & intActionCount.ToString & ", " & intSiteID.ToString & ", " & intNumTransactions.ToString & ", " & intBilledTime.ToString & ", " & intCumulativeTime.ToString & ", " & intEstimatedTime.ToString & ", " & _
                            "CONVERT(money, @Charge), " & intChargeType.ToString & ", @ChargeCompany, " & intBilledTo.ToString & ", @SLA, " & _
                            "CONVERT(money, @Quote), @RefNum, @Notes, " & intSysReplication.ToString & ")"
            strSQL = "INSERT INTO tbl_ChangeRequestBillingAudit " & strColumns & " VALUES " & strValues
            cmd = db.GetSqlStringCommand(strSQL)
            db.AddInParameter(cmd, "@Charge", DbType.Decimal, decCharge)
            db.AddInParameter(cmd, "@ChargeCompany", DbType.String, If(strChargeCompany, ""))
            db.AddInParameter(cmd, "@SLA", DbType.String, If(strSLA, ""))
            db.AddInParameter(cmd, "@Quote", DbType.Decimal, decQuote)
            db.AddInParameter(cmd, "@RefNum", DbType.String, If(strRefNum, ""))
            db.AddInParameter(cmd, "@Notes", DbType.String, If(strNotes, ""))
            db.ExecuteNonQuery(cmd)
            db = Nothing
        Catch ex As Exception
            blnSuccess = False
        End Try

        Return blnSuccess

    End Function

End Class
