' Loads, saves and audits the billing record of one task, kept in tbl_ActionBilling and keyed by
' TaskID. A caller sets ConnectionString and TaskID first. It can then call GetBillingDetails to
' fill the fields from the matching row. Or it can set the fields itself and call
' SetBillingDetails, which inserts a row when none exists for the task and updates the row
' otherwise. GenerateAuditLogs writes the current field values as a new row in
' tbl_ActionBillingAudit, together with an action count and billed time from the caller.
' SetBillingDetails and GenerateAuditLogs both use AddBillingParameters, so both statements bind
' the same field values under the same parameter names.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Holds one task's billing values in plain fields, and the database methods read and write those
''' fields directly rather than through the properties.
''' </summary>
Public Class TaskBillingDetails
    ''' <summary>
    ''' Each database method builds a new SqlDatabase from this value, so it must be set before any
    ''' of them is called.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' This is the key that picks the row in tbl_ActionBilling. It is bound or concatenated by the
    ''' read and save methods, but it is never written to the audit table.
    ''' </summary>
    Private intTaskID As Integer
    Private intSiteID As Integer
    Private intSysReplication As Integer
    Private intNumTransactions As Integer
    Private intCumulativeTime As Integer 'Measured in minutes
    Private intEstimatedTime As Integer 'Measured in minutes
    ''' <summary>
    ''' GetBillingDetails resets this to 0, and none of the write methods sends it to the database.
    ''' </summary>
    Private intCumulativeAuditTime As Integer 'Measured in minutes
    Private intBilledTo As Integer
    Private intChargeType As Integer '0 = Fixed rate; 1 = Hourly rate
    ''' <summary>
    ''' Sent as DbType.Decimal, then turned into the money type by CONVERT inside the SQL text, as
    ''' is decQuote.
    ''' </summary>
    Private decCharge As Decimal
    Private decQuote As Decimal
    ''' <summary>
    ''' This and the other string fields may be Nothing until set, and AddBillingParameters writes
    ''' Nothing as an empty string.
    ''' </summary>
    Private strChargeCompany As String
    Private strSLA As String 'Measured in hours (if fixed rate charge type is specified)
    Private strRefNum As String
    Private strNotes As String

    Public Sub New()
    End Sub

    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal value As String)
            strConnectionString = value
        End Set
    End Property

    Public Property TaskID() As Integer
        Get
            Return intTaskID
        End Get
        Set(ByVal value As Integer)
            intTaskID = value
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
    ''' Returns True only when a row with the current TaskID was read. When no row exists, every
    ''' field keeps the value it had before the call, except intCumulativeAuditTime, which becomes 0
    ''' either way.
    ''' </summary>
    Public Function GetBillingDetails() As Boolean
        Dim strSQL As String = String.Empty
        Dim blnRecordFound As Boolean = False
        Dim DB As SqlDatabase
        Dim Reader As SqlClient.SqlDataReader

        DB = New SqlDatabase(strConnectionString)
        blnRecordFound = False
        ' intTaskID is an Integer, so the text appended is only digits. For example, 42 gives
        ' "WHERE TaskID = 42".
        strSQL = "SELECT SiteID, SysReplication, NumTransactions, CumulativeTime, EstimatedTime, Charge, ChargeType, ChargeCompany, BilledTo, SLA, Quote, RefNum, Notes FROM tbl_ActionBilling WHERE TaskID = " & intTaskID.ToString()

        Reader = DB.ExecuteReader(CommandType.Text, strSQL)

        'There should normally be one and only one action associated with this tasking. However,
        'for the sake of keeping this code clean, the program will support charging per-action.

        If Reader.Read Then
            ' Only the first row returned is read, and any further rows for the same TaskID are
            ' ignored.
            blnRecordFound = True

            ' Every column is checked for DBNull before it is assigned, and the value is converted
            ' to the field's type. NULL numbers become 0 and NULL strings become "", so a row with
            ' Charge NULL and Quote 150 leaves decCharge = 0 and decQuote = 150.
            If IsDBNull(Reader("SiteID")) = False Then
                intSiteID = Reader("SiteID")
            Else
                intSiteID = 0
            End If

            If IsDBNull(Reader("SysReplication")) = False Then
                intSysReplication = Reader("SysReplication")
            Else
                intSysReplication = 0
            End If

            If IsDBNull(Reader("NumTransactions")) = False Then
                intNumTransactions = Reader("NumTransactions")
            Else
                intNumTransactions = 0
            End If

            If IsDBNull(Reader("CumulativeTime")) = False Then
                intCumulativeTime = Reader("CumulativeTime")
            Else
                intCumulativeTime = 0
            End If

            If IsDBNull(Reader("EstimatedTime")) = False Then
                intEstimatedTime = Reader("EstimatedTime")
            Else
                intEstimatedTime = 0
            End If

            If IsDBNull(Reader("Charge")) = False Then
                decCharge = Reader("Charge")
            Else
                decCharge = 0
            End If

            ' A NULL ChargeType falls back to 0, the fixed-rate value named on the field.
            If IsDBNull(Reader("ChargeType")) = False Then
                intChargeType = Reader("ChargeType")
            Else
                intChargeType = 0
            End If

            If IsDBNull(Reader("ChargeCompany")) = False Then
                strChargeCompany = Reader("ChargeCompany")
            Else
                strChargeCompany = ""
            End If

            If IsDBNull(Reader("BilledTo")) = False Then
                intBilledTo = Reader("BilledTo")
            Else
                intBilledTo = 0
            End If

            If IsDBNull(Reader("SLA")) = False Then
                strSLA = Reader("SLA")
            Else
                strSLA = ""
            End If

            If IsDBNull(Reader("Quote")) = False Then
                decQuote = Reader("Quote")
            Else
                decQuote = 0
            End If

            If IsDBNull(Reader("RefNum")) = False Then
                strRefNum = Reader("RefNum")
            Else
                strRefNum = ""
            End If

            If IsDBNull(Reader("Notes")) = False Then
                strNotes = Reader("Notes")
            Else
                strNotes = ""
            End If
        End If

        Reader.Close()

        ' Runs whether or not a row was found, so this field always reads 0 after a load.
        intCumulativeAuditTime = 0

        Reader.Close()
        Reader = Nothing

        Return blnRecordFound
    End Function

    ''' <summary>
    ''' The return value tells which path was taken, not whether the write worked. True means an
    ''' existing row was updated, and False means a new row was inserted. There is no Try block
    ''' here, so a database error propagates to the caller.
    ''' </summary>
    Public Function SetBillingDetails() As Boolean
        Dim strInsertColumns As String = String.Empty
        Dim strInsertValues As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim blnRecordFound As Boolean = False
        Dim DB As SqlDatabase
        Dim Reader As SqlClient.SqlDataReader
        Dim Cmd As DbCommand

        blnRecordFound = False
        DB = New SqlDatabase(strConnectionString)
        ' Only the existence of a row matters here, and the NumTransactions value it returns is
        ' never used.
        strSQL = "SELECT NumTransactions FROM tbl_ActionBilling WHERE TaskID = " & intTaskID.ToString()

        Reader = DB.ExecuteReader(CommandType.Text, strSQL)

        'There should normally be one and only one action associated with this tasking. However,
        'for the sake of keeping this code clean, the program will support charging per-action.

        If Reader.Read Then
            blnRecordFound = True
        End If

        ' The lookup reader is closed before the write command runs on the same database object.
        Reader.Close()

        If blnRecordFound = False Then
            ' TaskID is in this column list, so a new row gets its key. The column list and the
            ' value list must stay in the same order.
            strInsertColumns = "(TaskID, SiteID, NumTransactions, CumulativeTime, EstimatedTime, Charge, ChargeType, " & _
            "ChargeCompany, BilledTo, SLA, Quote, RefNum, Notes, SysReplication)"

            strInsertValues = "(@TaskID, @SiteID, @NumTransactions, @CumulativeTime, " & _
                               "@EstimatedTime, CONVERT(money, @Charge), @ChargeType, " & _
                               "@ChargeCompany, @BilledTo, @SLA, " & _
                               "CONVERT(money, @Quote), @RefNum, @Notes, @SysReplication)"


            strSQL = "INSERT INTO tbl_ActionBilling " & strInsertColumns & " VALUES " & strInsertValues
        Else
            ' SiteID is absent from the SET list, so a changed intSiteID reaches the database only
            ' when the row is first inserted.
            strSQL = "UPDATE tbl_ActionBilling Set NumTransactions = @NumTransactions, " & _
                     "CumulativeTime = @CumulativeTime, " & _
                     "EstimatedTime = @EstimatedTime, " & _
                     "Charge = CONVERT(money, @Charge), " & _
                     "ChargeType = @ChargeType, " & _
                     "ChargeCompany = @ChargeCompany, " & _
                     "BilledTo = @BilledTo, " & _
                     "SLA = @SLA, " & _
                     "Quote = CONVERT(money, @Quote), " & _
                     "RefNum = @RefNum, " & _
                     "Notes = @Notes, " & _
                     "SysReplication = @SysReplication" & _
                     " WHERE TaskID = @TaskID"
        End If

        ' @TaskID is bound here because only this statement uses it, while AddBillingParameters
        ' binds the remaining field values under the names used in both SQL texts.
        Cmd = DB.GetSqlStringCommand(strSQL)
        DB.AddInParameter(Cmd, "@TaskID", DbType.Int32, intTaskID)
        AddBillingParameters(DB, Cmd)
        DB.ExecuteNonQuery(Cmd)

        DB = Nothing

        Return blnRecordFound
    End Function

    ''' <summary>
    ''' Returns True when the insert ran without an exception. Any exception, including a bad
    ''' connection string or a failed conversion, is caught and reported only as False. The audit
    ''' row takes ActionCount and BilledTime from the arguments and does not store TaskID.
    ''' </summary>
    Public Function GenerateAuditLogs(ByVal intActionCount As Integer, ByVal intBilledTime As Integer) As Boolean
        Dim strInsertColumns As String = String.Empty
        Dim strInsertValues As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim blnSuccess As Boolean = True

        Try
            Dim DB As SqlDatabase
            DB = New SqlDatabase(strConnectionString)

            ' Each column here must line up with the same position in strInsertValues, where
            ' ActionCount and BilledTime come before the shared billing values.
            strInsertColumns = "(ActionCount, SiteID, NumTransactions, BilledTime, CumulativeTime, EstimatedTime, Charge, " & _
            "ChargeType, ChargeCompany, BilledTo, SLA, Quote, RefNum, Notes, SysReplication)"

            strInsertValues = "(@ActionCount, @SiteID, " & _
                               "@NumTransactions, @BilledTime, @CumulativeTime, " & _
                               "@EstimatedTime, CONVERT(money, @Charge), @ChargeType, " & _
                               "@ChargeCompany, @BilledTo, @SLA, " & _
                               "CONVERT(money, @Quote), @RefNum, @Notes, @SysReplication)"


            strSQL = "INSERT INTO tbl_ActionBillingAudit " & strInsertColumns & " VALUES " & strInsertValues
            Dim Cmd As DbCommand = DB.GetSqlStringCommand(strSQL)
            ' The two caller-supplied values are bound before the shared billing parameters, and
            ' their names match the placeholders above.
            DB.AddInParameter(Cmd, "@ActionCount", DbType.Int32, intActionCount)
            DB.AddInParameter(Cmd, "@BilledTime", DbType.Int32, intBilledTime)
            AddBillingParameters(DB, Cmd)
            DB.ExecuteNonQuery(Cmd)

            DB = Nothing
        Catch expError As Exception
            blnSuccess = False
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Binds the thirteen field values that both the tbl_ActionBilling statements and the audit
    ''' insert use. Each name must match a placeholder in the SQL text, and the caller adds the
    ''' parameters that are specific to its statement before calling this.
    ''' </summary>
    Private Sub AddBillingParameters(ByVal DB As SqlDatabase, ByVal Cmd As DbCommand)
        DB.AddInParameter(Cmd, "@SiteID", DbType.Int32, intSiteID)
        DB.AddInParameter(Cmd, "@NumTransactions", DbType.Int32, intNumTransactions)
        DB.AddInParameter(Cmd, "@CumulativeTime", DbType.Int32, intCumulativeTime)
        DB.AddInParameter(Cmd, "@EstimatedTime", DbType.Int32, intEstimatedTime)
        DB.AddInParameter(Cmd, "@Charge", DbType.Decimal, decCharge)
        DB.AddInParameter(Cmd, "@ChargeType", DbType.Int32, intChargeType)
        ' If(x, "") replaces Nothing with an empty string, so an unset string field is written the
        ' same way that GetBillingDetails reads a NULL string back.
        DB.AddInParameter(Cmd, "@ChargeCompany", DbType.String, If(strChargeCompany, ""))
        DB.AddInParameter(Cmd, "@BilledTo", DbType.Int32, intBilledTo)
        DB.AddInParameter(Cmd, "@SLA", DbType.String, If(strSLA, ""))
        DB.AddInParameter(Cmd, "@Quote", DbType.Decimal, decQuote)
        DB.AddInParameter(Cmd, "@RefNum", DbType.String, If(strRefNum, ""))
        DB.AddInParameter(Cmd, "@Notes", DbType.String, If(strNotes, ""))
        DB.AddInParameter(Cmd, "@SysReplication", DbType.Int32, intSysReplication)
    End Sub
End Class
