' Holds the billing record for one problem and moves it between these fields and the
' tbl_ProblemBilling table, along with a time total read from tbl_ProblemAudit and snapshot rows
' written to tbl_ProblemBillingAudit. Callers set ConnectionString and ProblemID first, because
' every query is built from those two fields. GetBillingDetails fills the fields from the
' database. SetBillingDetails writes them back as an insert or an update, depending on whether a
' row for the problem already exists. GenerateAuditLogs appends a copy of the current fields
' together with two values supplied by the caller. SetBillingDetails and GenerateAuditLogs both
' pass the decimal and string fields through AddBillingParameters, so their SQL must use exactly
' those parameter names.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class ProblemBillingDetails

    ''' <summary>
    ''' Each of the three database methods builds a new SqlDatabase from this value, so it must be
    ''' set before any of them is called.
    ''' </summary>
    Private strConnectionString As String

    ''' <summary>
    ''' This is the key in every WHERE clause and the ProblemID value on insert, so it must be set
    ''' before loading or saving.
    ''' </summary>
    Private intProblemID As Integer
    Private intSiteID As Integer
    Private intSysReplication As Integer
    Private intNumTransactions As Integer
    Private intCumulativeTime As Integer
    Private intEstimatedTime As Integer
    ''' <summary>
    ''' GetBillingDetails recomputes this total from tbl_ProblemAudit. SetBillingDetails and
    ''' GenerateAuditLogs never write it to the database.
    ''' </summary>
    Private intCumulativeAuditTime As Integer
    ''' <summary>
    ''' GetBillingDetails stores 0 here when the column is NULL, so 0 also covers a missing value.
    ''' </summary>
    Private intBilledTo As Integer 'if BilledTo > 0, then BilledTo (Partner) vs BilledBy (vendor)
    Private intChargeType As Integer
    Private decCharge As Decimal
    Private decQuote As Decimal
    Private strChargeCompany As String 'if BilledTo > 0, then BilledTo (Partner) vs BilledBy (vendor)
    Private strSLA As String
    Private strRefNum As String
    Private strNotes As String

    Public Sub New()

    End Sub

    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property

    Public Property ProblemID() As Integer
        Get
            Return intProblemID
        End Get
        Set(ByVal Value As Integer)
            intProblemID = Value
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

    ''' <summary>
    ''' Loads the tbl_ProblemBilling row for intProblemID into the fields and returns True only if
    ''' such a row was found. When no row exists, the billing fields keep whatever values they held
    ''' before the call. The audit time total is recomputed in both cases.
    ''' </summary>
    Public Function GetBillingDetails() As Boolean
        Dim sqlDB As SqlDatabase
        Dim sqlReader As SqlClient.SqlDataReader
        Dim strSQL As String
        Dim blnBillingInfoExists As Boolean

        'get billing info from tbl_ProblemBilling
        sqlDB = New SqlDatabase(strConnectionString)
        ' Stays False unless the first Read below returns a row. That False is what the caller
        ' sees when the problem has no billing row yet.
        blnBillingInfoExists = False
        strSQL = "SELECT SiteID, SysReplication, NumTransactions, CumulativeTime, EstimatedTime, Charge, ChargeType, ChargeCompany, BilledTo," & _
                    " SLA, Quote, RefNum, Notes" & _
                    " FROM tbl_ProblemBilling" & _
                    " WHERE ProblemID = " & intProblemID.ToString

        sqlReader = sqlDB.ExecuteReader(CommandType.Text, strSQL)

        ' Only the first row is read. Any further rows with the same ProblemID are ignored.
        If sqlReader.Read Then
            blnBillingInfoExists = True

            ' Every column follows the same pattern: NULL becomes 0 for numbers and "" for
            ' strings, so the string properties return "" rather than Nothing after a successful
            ' load. A stored value that CType cannot convert, such as one outside the Integer
            ' range, raises an exception out of this method.
            If Not IsDBNull(sqlReader.Item("SiteID")) Then
                intSiteID = CType(sqlReader.Item("SiteID"), Integer)
            Else
                intSiteID = 0
            End If

            If Not IsDBNull(sqlReader.Item("SysReplication")) Then
                intSysReplication = CType(sqlReader.Item("SysReplication"), Integer)
            Else
                intSysReplication = 0
            End If

            If Not IsDBNull(sqlReader.Item("NumTransactions")) Then
                intNumTransactions = CType(sqlReader.Item("NumTransactions"), Integer)
            Else
                intNumTransactions = 0
            End If

            If Not IsDBNull(sqlReader.Item("CumulativeTime")) Then
                intCumulativeTime = CType(sqlReader.Item("CumulativeTime"), Integer)
            Else
                intCumulativeTime = 0
            End If

            If Not IsDBNull(sqlReader.Item("EstimatedTime")) Then
                intEstimatedTime = CType(sqlReader.Item("EstimatedTime"), Integer)
            Else
                intEstimatedTime = 0
            End If

            If Not IsDBNull(sqlReader.Item("Charge")) Then
                decCharge = CType(sqlReader.Item("Charge"), Decimal)
            Else
                decCharge = 0
            End If

            If Not IsDBNull(sqlReader.Item("ChargeType")) Then
                intChargeType = CType(sqlReader.Item("ChargeType"), Integer)
            Else
                intChargeType = 0
            End If

            If Not IsDBNull(sqlReader.Item("ChargeCompany")) Then
                strChargeCompany = CType(sqlReader.Item("ChargeCompany"), String)
            Else
                strChargeCompany = ""
            End If

            If Not IsDBNull(sqlReader.Item("BilledTo")) Then
                intBilledTo = CType(sqlReader.Item("BilledTo"), Integer)
            Else
                intBilledTo = 0
            End If

            If Not IsDBNull(sqlReader.Item("SLA")) Then
                strSLA = CType(sqlReader.Item("SLA"), String)
            Else
                strSLA = ""
            End If

            If Not IsDBNull(sqlReader.Item("Quote")) Then
                decQuote = CType(sqlReader.Item("Quote"), Decimal)
            Else
                decQuote = 0
            End If

            If Not IsDBNull(sqlReader.Item("RefNum")) Then
                strRefNum = CType(sqlReader.Item("RefNum"), String)
            Else
                strRefNum = ""
            End If

            If Not IsDBNull(sqlReader.Item("Notes")) Then
                strNotes = CType(sqlReader.Item("Notes"), String)
            Else
                strNotes = ""
            End If
        End If

        ' The reader is closed before the variable is reused for the second query on the same
        ' SqlDatabase.
        sqlReader.Close()

        'get billing time from tbl_ProblemAudit
        intCumulativeAuditTime = 0
        ' The total starts at 0 and each non-NULL TimeWorked is added to it. For example, rows 30,
        ' NULL and 45 give 75, and no rows give 0. A sum above Integer.MaxValue raises an
        ' OverflowException.
        strSQL = "SELECT TimeWorked" & _
                    " FROM tbl_ProblemAudit" & _
                    " WHERE ProblemID = " & intProblemID.ToString

        sqlReader = sqlDB.ExecuteReader(CommandType.Text, strSQL)

        Do While sqlReader.Read
            If Not IsDBNull(sqlReader.Item("TimeWorked")) Then
                intCumulativeAuditTime = intCumulativeAuditTime + CType(sqlReader.Item("TimeWorked"), Integer)
            End If
        Loop

        sqlReader.Close()
        sqlReader = Nothing

        'return
        Return blnBillingInfoExists
    End Function

    ''' <summary>
    ''' Saves every field except CumulativeAuditTime for intProblemID. It checks for an existing row
    ''' first, then runs either an INSERT or an UPDATE. The return value tells which path ran: True
    ''' means an existing row was updated and False means a new row was inserted. It does not report
    ''' success, and database errors propagate to the caller.
    ''' </summary>
    Public Function SetBillingDetails() As Boolean
        Dim strInsertColumnList As String
        Dim strInsertValueList As String
        Dim strSQL As String
        Dim sqlDB As SqlDatabase
        Dim sqlReader As SqlClient.SqlDataReader
        Dim sqlCommand As DbCommand
        Dim blnBillingInfoExists As Boolean

        blnBillingInfoExists = False
        sqlDB = New SqlDatabase(strConnectionString)
        ' Only the existence of a row matters here, so a single column is selected and never read.
        strSQL = "SELECT NumTransactions" & _
                 " FROM tbl_ProblemBilling" & _
                 " WHERE ProblemID = " & intProblemID.ToString

        sqlReader = sqlDB.ExecuteReader(CommandType.Text, strSQL)

        If sqlReader.Read Then
            blnBillingInfoExists = True
        End If

        sqlReader.Close()

        ' The INSERT column and value lists must stay in the same order: fourteen columns, ending
        ' with SysReplication.
        If Not blnBillingInfoExists Then
            strInsertColumnList = "(ProblemID, SiteID, NumTransactions, CumulativeTime, EstimatedTime, Charge, ChargeType, ChargeCompany, BilledTo, SLA, Quote, RefNum, Notes, SysReplication)"
            ' Integer fields are written into the SQL text with ToString, while Charge, Quote and
            ' the four strings go in as parameters. CONVERT(money, ...) turns each decimal
            ' parameter into the SQL Server money type.
            strInsertValueList = "(" & intProblemID.ToString & ", " & intSiteID.ToString & ", " & intNumTransactions.ToString & ", " & intCumulativeTime.ToString & ", " & intEstimatedTime.ToString & ", CONVERT(money, @Charge), " & intChargeType.ToString & ", " & "@ChargeCompany, " & intBilledTo.ToString & ", " & "@SLA, " & "CONVERT(money, @Quote), @RefNum, @Notes, " & intSysReplication.ToString & ")"

            strSQL = "INSERT INTO tbl_ProblemBilling " & strInsertColumnList & " VALUES " & strInsertValueList
        Else
            ' Unlike the INSERT, the UPDATE leaves SiteID unchanged, so a changed SiteID is saved
            ' only when the row is first created. Every row matching ProblemID receives the same
            ' values.
            strSQL = "UPDATE tbl_ProblemBilling" & _
               " Set NumTransactions = " & intNumTransactions.ToString & ", " & _
                  "CumulativeTime = " & intCumulativeTime.ToString & ", " & _
                  "EstimatedTime = " & intEstimatedTime.ToString & ", " & _
                  "Charge = CONVERT(money, @Charge), " & _
                  "ChargeType = " & intChargeType.ToString & ", " & _
                  "ChargeCompany = @ChargeCompany, " & _
                  "BilledTo = " & intBilledTo.ToString & ", " & _
                  "SLA = @SLA, " & _
                  "Quote = CONVERT(money, @Quote), " & _
                  "RefNum = @RefNum, " & _
                  "Notes = @Notes, " & _
                  "SysReplication = " & intSysReplication.ToString & _
               " WHERE ProblemID = " & intProblemID.ToString
        End If

        ' Both branches use the same six parameter names, so a single AddBillingParameters call
        ' serves either statement. It must come after the command is created and before it runs.
        sqlCommand = sqlDB.GetSqlStringCommand(strSQL)
        AddBillingParameters(sqlDB, sqlCommand)
        sqlDB.ExecuteNonQuery(sqlCommand)
        sqlDB = Nothing

        Return blnBillingInfoExists
    End Function

    ''' <summary>
    ''' Inserts one snapshot row into tbl_ProblemBillingAudit, copying the current fields plus
    ''' intActionCount and intBilledTime. The row is built from the fields as they are in memory, so
    ''' values loaded or set earlier are what get recorded. Any exception is caught and reported
    ''' only as a False return; True means the insert ran without throwing.
    ''' </summary>
    Public Function GenerateAuditLogs(ByVal intActionCount As Integer, ByVal intBilledTime As Integer) As Boolean
        Dim strInsertColumnList As String
        Dim strInsertValueList As String
        Dim strSQL As String
        Dim sqlDB As SqlDatabase
        Dim sqlCommand As DbCommand
        Dim blnSuccess As Boolean

        blnSuccess = True

        Try
            sqlDB = New SqlDatabase(strConnectionString)
            ' BilledTime takes the argument while CumulativeTime takes the field, so each row
            ' records both figures side by side.
            strInsertColumnList = "(ActionCount, SiteID, NumTransactions, BilledTime, CumulativeTime, EstimatedTime, Charge, ChargeType, ChargeCompany, BilledTo, SLA, Quote, RefNum, Notes, SysReplication)"
            strInsertValueList = "(" & intActionCount.ToString & ", " & intSiteID.ToString & ", " & intNumTransactions.ToString & ", " & intBilledTime.ToString & ", " & intCumulativeTime.ToString & ", " & intEstimatedTime.ToString & ", CONVERT(money, @Charge), " & intChargeType.ToString & ", " & "@ChargeCompany, " & intBilledTo.ToString & ", " & "@SLA, " & "CONVERT(money, @Quote), @RefNum, @Notes, " & intSysReplication.ToString & ")"

            ' The same two-step pattern as SetBillingDetails: build the SQL text, then attach the
            ' shared parameters before executing.
            strSQL = "INSERT INTO tbl_ProblemBillingAudit " & strInsertColumnList & " VALUES " & strInsertValueList
            sqlCommand = sqlDB.GetSqlStringCommand(strSQL)
            AddBillingParameters(sqlDB, sqlCommand)
            sqlDB.ExecuteNonQuery(sqlCommand)
            sqlDB = Nothing
        Catch ex As Exception
            ' Connection, SQL and parameter failures all end up here, and the exception detail is
            ' discarded.
            blnSuccess = False
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Adds the six input parameters that both the billing SQL and the audit SQL reference by name.
    ''' Renaming one here means renaming its placeholder in all three statements. String fields that
    ''' are Nothing are sent as "", so a record that was never loaded still supplies a value for
    ''' every parameter.
    ''' </summary>
    Private Sub AddBillingParameters(ByVal sqlDB As SqlDatabase, ByVal sqlCommand As DbCommand)
        ' This is sent as DbType.Decimal, and the SQL converts it to money on the server side. The
        ' same applies to @Quote.
        sqlDB.AddInParameter(sqlCommand, "@Charge", DbType.Decimal, decCharge)
        sqlDB.AddInParameter(sqlCommand, "@ChargeCompany", DbType.String, If(strChargeCompany, ""))
        sqlDB.AddInParameter(sqlCommand, "@SLA", DbType.String, If(strSLA, ""))
        sqlDB.AddInParameter(sqlCommand, "@Quote", DbType.Decimal, decQuote)
        sqlDB.AddInParameter(sqlCommand, "@RefNum", DbType.String, If(strRefNum, ""))
        sqlDB.AddInParameter(sqlCommand, "@Notes", DbType.String, If(strNotes, ""))
    End Sub

End Class
