' Holds one billing record for a call, kept in tbl_Billing, and moves it between the database and
' its private fields. Callers set ConnectionString and CallID first. GetBillingDetails then fills
' the fields from the call's row and totals TimeWorked from tbl_CallAudit. SetBillingDetails
' writes the fields back by inserting or updating that row, and GenerateAuditLogs appends a
' snapshot of the same fields to tbl_BillingAudit. The fields are the only state the three methods
' share, and each method opens its own SqlDatabase from the stored connection string.
Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Web.Security

''' <summary>
''' There is no constructor, so until a setter or GetBillingDetails runs, numbers are 0 and strings
''' are Nothing.
''' </summary>
Public Class BillingDetails1

    ''' <summary>
    ''' Read by every method to build a new SqlDatabase, so it must be set before any of them is
    ''' called.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' The key for every query here: it selects the tbl_Billing row, the tbl_CallAudit rows, and
    ''' the UPDATE target, and is inserted as a new row's CallID.
    ''' </summary>
    Private intCallID As Integer
    Private intSiteID As Integer
    Private intSysReplication As Integer
    Private intNumTransactions As Integer
    Private intCumulativeTime As Integer
    Private intEstimatedTime As Integer
    ''' <summary>
    ''' Only GetBillingDetails fills this, as a sum over tbl_CallAudit; neither save method writes
    ''' it anywhere.
    ''' </summary>
    Private intCumulativeAuditTime As Integer
    Private intBilledTo As Integer
    Private intChargeType As Integer
    ''' <summary>
    ''' Charge and Quote are written through CONVERT(money, ...), so values beyond the money type's
    ''' scale or range are handled by SQL Server, not here.
    ''' </summary>
    Private decCharge As Decimal
    Private decQuote As Decimal
    Private strChargeCompany As String
    Private strSLA As String
    Private strRefNum As String
    Private strNotes As String

    'properties
    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property

    Public Property CallID() As Integer
        Get
            Return intCallID
        End Get
        Set(ByVal Value As Integer)
            intCallID = Value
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

    'methods
    Public Function GetBillingDetails() As Boolean
        ' Returns True only when tbl_Billing has a row for the call; with no row the billing
        ' fields keep whatever they held before, but CumulativeAuditTime is still recomputed.
        Dim strSQL As String = String.Empty
        Dim DB As SqlDatabase
        Dim dr As SqlDataReader
        Dim blnResult As Boolean = False

        DB = New SqlDatabase(strConnectionString)

        blnResult = False
        ' CallID is an Integer, so its ToString form can only be digits and a sign inside the
        ' WHERE clause.
        strSQL = "SELECT SiteID, SysReplication, NumTransactions, CumulativeTime, EstimatedTime, " & _
                 "Charge, ChargeType, ChargeCompany, BilledTo, SLA, Quote, RefNum, Notes " & _
                 "FROM tbl_Billing " & _
                 "WHERE CallID = " & intCallID.ToString()
        dr = DB.ExecuteReader(CommandType.Text, strSQL)

        ' Only the first returned row is read; further rows with the same CallID are ignored.
        If dr.Read() Then
            blnResult = True

            ' Each NULL column resets its field to 0, 0D or "" instead of leaving the previous
            ' value, so a later SetBillingDetails writes these defaults back. Non-NULL values are
            ' converted implicitly from the reader's Object.
            If Not IsDBNull(dr("SiteID")) Then
                intSiteID = dr("SiteID")
            Else
                intSiteID = 0
            End If

            If Not IsDBNull(dr("SysReplication")) Then
                intSysReplication = dr("SysReplication")
            Else
                intSysReplication = 0
            End If

            If Not IsDBNull(dr("NumTransactions")) Then
                intNumTransactions = dr("NumTransactions")
            Else
                intNumTransactions = 0
            End If

            If Not IsDBNull(dr("CumulativeTime")) Then
                intCumulativeTime = dr("CumulativeTime")
            Else
                intCumulativeTime = 0
            End If

            If Not IsDBNull(dr("EstimatedTime")) Then
                intEstimatedTime = dr("EstimatedTime")
            Else
                intEstimatedTime = 0
            End If

            If Not IsDBNull(dr("Charge")) Then
                decCharge = dr("Charge")
            Else
                decCharge = 0D
            End If

            If Not IsDBNull(dr("ChargeType")) Then
                intChargeType = dr("ChargeType")
            Else
                intChargeType = 0
            End If

            If Not IsDBNull(dr("ChargeCompany")) Then
                strChargeCompany = dr("ChargeCompany")
            Else
                strChargeCompany = ""
            End If

            If Not IsDBNull(dr("BilledTo")) Then
                intBilledTo = dr("BilledTo")
            Else
                intBilledTo = 0
            End If

            If Not IsDBNull(dr("SLA")) Then
                strSLA = dr("SLA")
            Else
                strSLA = ""
            End If

            If Not IsDBNull(dr("Quote")) Then
                decQuote = dr("Quote")
            Else
                decQuote = 0D
            End If

            If Not IsDBNull(dr("RefNum")) Then
                strRefNum = dr("RefNum")
            Else
                strRefNum = ""
            End If

            If Not IsDBNull(dr("Notes")) Then
                strNotes = dr("Notes")
            Else
                strNotes = ""
            End If

        End If

        ' The first reader is closed before dr is reassigned, otherwise it would stay open.
        dr.Close()

        ' Reset before summing so repeated calls do not add onto an earlier total. For example,
        ' TimeWorked rows of 15, NULL and 30 give 45; with no audit rows the result is 0.
        intCumulativeAuditTime = 0
        strSQL = "SELECT TimeWorked FROM tbl_CallAudit WHERE CallID = " & intCallID.ToString()
        dr = DB.ExecuteReader(CommandType.Text, strSQL)

        While dr.Read()
            If Not IsDBNull(dr("TimeWorked")) Then
                ' CInt rounds each value on its own, so a fractional TimeWorked of 2.5 adds 2
                ' (banker's rounding) before it reaches the total.
                intCumulativeAuditTime += CInt(dr("TimeWorked"))
            End If
        End While

        dr.Close()
        dr = Nothing

        Return blnResult
    End Function

    ''' <summary>
    ''' Upserts the current fields. The return value tells which path ran: True means an existing
    ''' row was updated and False means a new row was inserted. It does not report success, and
    ''' database exceptions reach the caller because there is no Try.
    ''' </summary>
    Public Function SetBillingDetails() As Boolean
        Dim strFields As String = String.Empty
        Dim strValues As String = String.Empty
        Dim strSql As String = String.Empty
        Dim DB As SqlDatabase
        Dim dr As SqlDataReader
        Dim bolExists As Boolean = False

        bolExists = False

        DB = New SqlDatabase(strConnectionString)

        ' The selected column only serves to test whether a row exists; its value is never read.
        strSql = "SELECT NumTransactions " & _
                 "FROM tbl_Billing " & _
                 "WHERE CallID = " & intCallID.ToString()
        dr = DB.ExecuteReader(CommandType.Text, strSql)

        If dr.Read() Then
            bolExists = True
        End If

        dr.Close()

        ' Only the insert path writes CallID and SiteID. The UPDATE below leaves SiteID as stored,
        ' so changing SiteID on an existing call has no effect.
        If bolExists = False Then
            strFields = "(CallID, SiteID, NumTransactions, CumulativeTime, EstimatedTime, " & _
                        "Charge, ChargeType, ChargeCompany, BilledTo, SLA, Quote, RefNum, " & _
                        "Notes, SysReplication)"
            ' Text values go out as N'...' literals with each single quote doubled, so O'Neil
            ' is sent as N'O''Neil'. Decimals are written with the invariant culture and passed
            ' through CONVERT(money, ...).
            strValues = "(" & intCallID.ToString() & ", " & intSiteID.ToString() & ", " & _
                        intNumTransactions.ToString() & ", " & intCumulativeTime.ToString() & ", " & _
                        intEstimatedTime.ToString() & ", CONVERT(money, " & decCharge.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                        intChargeType.ToString() & ", N'" & Replace(strChargeCompany, "'", "''") & "', " & _
                        intBilledTo.ToString() & ", N'" & Replace(strSLA, "'", "''") & "', " & _
                        "CONVERT(money, " & decQuote.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                        "N'" & Replace(strRefNum, "'", "''") & "', " & _
                        "N'" & Replace(strNotes, "'", "''") & "', " & _
                        intSysReplication.ToString() & ")"
            strSql = "INSERT INTO tbl_Billing " & strFields & _
                     " VALUES " & strValues
        Else
            ' Every tbl_Billing row with this CallID is overwritten with the same values,
            ' including text fields that GetBillingDetails may have turned from NULL into "".
            strSql = "UPDATE tbl_Billing Set " & _
                     "NumTransactions = " & intNumTransactions.ToString() & ", " & _
                     "CumulativeTime = " & intCumulativeTime.ToString() & ", " & _
                     "EstimatedTime = " & intEstimatedTime.ToString() & ", " & _
                     "Charge = CONVERT(money, " & decCharge.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                     "ChargeType = " & intChargeType.ToString() & ", " & _
                     "ChargeCompany = N'" & Replace(strChargeCompany, "'", "''") & "', " & _
                     "BilledTo = " & intBilledTo.ToString() & ", " & _
                     "SLA = N'" & Replace(strSLA, "'", "''") & "', " & _
                     "Quote = CONVERT(money, " & decQuote.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                     "RefNum = N'" & Replace(strRefNum, "'", "''") & "', " & _
                     "Notes = N'" & Replace(strNotes, "'", "''") & "', " & _
                     "SysReplication = " & intSysReplication.ToString() & " " & _
                     "WHERE CallID = " & intCallID.ToString()
        End If

        ' Runs on the same SqlDatabase instance used for the existence check.
        DB.ExecuteNonQuery(CommandType.Text, strSql)

        DB = Nothing

        ' bolExists was captured before the write, so it reflects the state before this call.
        Return bolExists
    End Function

    ''' <summary>
    ''' Appends one row built from the current fields plus the two arguments, so the fields should
    ''' be loaded or set first. No CallID is written, so the row is tied to a call only through its
    ''' other values.
    ''' </summary>
    Public Function GenerateAuditLogs(ByVal intActionCount As Integer, ByVal intBilledTime As Integer) As Boolean
        Dim strFields As String = String.Empty
        Dim strValues As String = String.Empty
        Dim strSql As String = String.Empty
        Dim DB As SqlDatabase
        Dim bolSuccess As Boolean = True

        Try
            DB = New SqlDatabase(strConnectionString)

            ' BilledTime comes from intBilledTime, not from any field. CumulativeTime is the
            ' stored field, not CumulativeAuditTime.
            strFields = "(ActionCount, SiteID, NumTransactions, BilledTime, CumulativeTime, EstimatedTime, " & _
                        "Charge, ChargeType, ChargeCompany, BilledTo, SLA, Quote, RefNum, " & _
                        "Notes, SysReplication)"
            ' The invariant culture keeps the decimal point as '.'. Under a culture that writes
            ' 1234,5 the comma would split the value into two list items and break the column
            ' count.
            strValues = "(" & intActionCount.ToString() & ", " & intSiteID.ToString() & ", " & _
                        intNumTransactions.ToString() & ", " & intBilledTime.ToString() & ", " & _
                        intCumulativeTime.ToString() & ", " & _
                        intEstimatedTime.ToString() & ", CONVERT(money, " & decCharge.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                        intChargeType.ToString() & ", N'" & Replace(strChargeCompany, "'", "''") & "', " & _
                        intBilledTo.ToString() & ", N'" & Replace(strSLA, "'", "''") & "', " & _
                        "CONVERT(money, " & decQuote.ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & _
                        "N'" & Replace(strRefNum, "'", "''") & "', " & _
                        "N'" & Replace(strNotes, "'", "''") & "', " & _
                        intSysReplication.ToString() & ")"

            strSql = "INSERT INTO tbl_BillingAudit " & strFields & _
                     " VALUES " & strValues

            ' This is the only statement that reaches the database; a failure here or in opening
            ' the SqlDatabase is caught below.
            DB.ExecuteNonQuery(CommandType.Text, strSql)

            DB = Nothing
        Catch ex As Exception
            ' The exception is discarded, so the caller only sees False, with no detail. No row is
            ' written in that case, since the INSERT is a single statement.
            bolSuccess = False
        End Try

        Return bolSuccess
    End Function

End Class
