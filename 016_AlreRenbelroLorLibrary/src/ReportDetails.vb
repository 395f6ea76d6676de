' Maps one row of tbl_Reports, keyed by ReportID, to a set of properties and moves it to and from
' SQL Server through the Enterprise Library SqlDatabase. A caller sets ConnectionString and ID
' first, because both data methods build their SQL from them. GetReportDetails fills the remaining
' fields from the matching row. SetReportDetails writes the fields back, inserting a row when none
' has that ID and updating the row otherwise. The properties are plain field wrappers, so values
' loaded by one method are what the other writes unless the caller changes them in between.
Option Strict On
Option Explicit On

Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class ReportDetails
    Private strConnectionString As String           ' Holds the connection string
    ''' <summary>
    ''' Key for the SELECT in GetReportDetails and for the existence check and UPDATE in
    ''' SetReportDetails; neither method changes it, so after an insert it still holds the value the
    ''' caller set.
    ''' </summary>
    Private intID As Integer                        ' Holds the ReportID
    Private intSecurity As Integer                  ' Holds the Security Level
    Private strName As String                       ' Holds the Report Name
    Private strDescription As String                ' Holds the Report Description
    Private strReport As String                     ' Holds the Report Query
    Private intTypeID As Integer                    ' Holds the Report Type ID
    ''' <summary>
    ''' Written to the database as the literal 1 or 0 rather than as a parameter.
    ''' </summary>
    Private blnStatus As Boolean                    ' Holds the Report Status
    Private datDateEntered As Date                  ' Holds the Date that Report was Entered
    Private datLastUpdated As Date                  ' Holds the Date that Report was Last Updated

    Public Sub New()
    End Sub

    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(Value As String)
            strConnectionString = Value
        End Set
    End Property

    Public Property ID() As Integer
        Get
            Return intID
        End Get
        Set(value As Integer)
            intID = value
        End Set
    End Property

    Public Property Security() As Integer
        Get
            Return intSecurity
        End Get
        Set(value As Integer)
            intSecurity = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return strName
        End Get
        Set(value As String)
            strName = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return strDescription
        End Get
        Set(value As String)
            strDescription = value
        End Set
    End Property

    Public Property Report() As String
        Get
            Return strReport
        End Get
        Set(value As String)
            strReport = value
        End Set
    End Property

    Public Property TypeID() As Integer
        Get
            Return intTypeID
        End Get
        Set(value As Integer)
            intTypeID = value
        End Set
    End Property

    Public Property Status() As Boolean
        Get
            Return blnStatus
        End Get
        Set(value As Boolean)
            blnStatus = value
        End Set
    End Property

    Public Property DateEntered() As DateTime
        Get
            Return datDateEntered
        End Get
        Set(value As DateTime)
            datDateEntered = value
        End Set
    End Property

    Public Property LastUpdated() As DateTime
        Get
            Return datLastUpdated
        End Get
        Set(value As DateTime)
            datLastUpdated = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when a row with ReportID equal to intID exists. When none does, no field
    ''' is touched, so the object keeps the values it had before the call.
    ''' </summary>
    Public Function GetReportDetails() As Boolean
        Dim objDatabase As SqlDatabase = New SqlDatabase(strConnectionString)
        Dim objDataReader As SqlDataReader
        Dim blnReturn As Boolean = False
        Dim strQuery As String

        ' For ID = 7 the query ends in WHERE ReportID = 7.
        strQuery = "SELECT ReportID, ReportTypeID, DateEntered, LastUpdated, ReportName, Description, Report, Security, Status FROM tbl_Reports WHERE ReportID = " & intID.ToString
        objDataReader = DirectCast(objDatabase.ExecuteReader(CommandType.Text, strQuery), SqlDataReader)

        ' Only the first row is read, and ReportID is not copied back because the row was selected
        ' by it.
        If objDataReader.Read Then
            blnReturn = True

            If Not IsDBNull(objDataReader("DateEntered")) Then
                datDateEntered = CType(objDataReader("DateEntered"), Date)
            Else
                ' A NULL date becomes Nothing, which for a Date is DateTime.MinValue rather than a
                ' null value.
                datDateEntered = Nothing
            End If

            If Not IsDBNull(objDataReader("LastUpdated")) Then
                datLastUpdated = CType(objDataReader("LastUpdated"), Date)
            Else
                datLastUpdated = Nothing
            End If

            If Not IsDBNull(objDataReader("ReportName")) Then
                strName = CType(objDataReader("ReportName"), String)
            Else
                ' NULL text columns become empty strings, so after a successful load Name,
                ' Description and Report are never Nothing.
                strName = ""
            End If

            If Not IsDBNull(objDataReader("Description")) Then
                strDescription = CType(objDataReader("Description"), String)
            Else
                strDescription = ""
            End If

            If Not IsDBNull(objDataReader("Report")) Then
                strReport = CType(objDataReader("Report"), String)
            Else
                strReport = ""
            End If

            If Not IsDBNull(objDataReader("Security")) Then
                intSecurity = CType(objDataReader("Security"), Integer)
            Else
                ' NULL numeric columns become 0, and a NULL Status below becomes False.
                intSecurity = 0
            End If

            If Not IsDBNull(objDataReader("ReportTypeID")) Then
                intTypeID = CType(objDataReader("ReportTypeID"), Integer)
            Else
                intTypeID = 0
            End If

            If Not IsDBNull(objDataReader("Status")) Then
                blnStatus = CType(objDataReader("Status"), Boolean)
            Else
                blnStatus = False
            End If

        End If
        ' The reader is closed on both the found and the not-found path.
        objDataReader.Close()
        objDataReader = Nothing

        Return blnReturn
    End Function

    ''' <summary>
    ''' Returns True when the row already existed and was updated, and False when a new row was
    ''' inserted; the result does not report how many rows the write affected.
    ''' </summary>
    Public Function SetReportDetails() As Boolean
        Dim objDatabase As SqlDatabase = New SqlDatabase(strConnectionString)
        Dim objDataReader As SqlDataReader
        Dim objCommand As DbCommand
        Dim blnReturn As Boolean = False
        Dim strQuery As String, strCol As String, strVal As String

        ' The existence check uses the same ID; its reader is closed before the write command is
        ' built and run.
        strQuery = "SELECT ReportID FROM tbl_Reports WHERE ReportID = " & intID.ToString
        objDataReader = DirectCast(objDatabase.ExecuteReader(CommandType.Text, strQuery), SqlDataReader)

        If objDataReader.Read Then
            blnReturn = True
        End If
        objDataReader.Close()

        If Not blnReturn Then
            ' The insert lists no ReportID column, so the new row's key is not taken from intID.
            strCol = "(ReportName, ReportTypeID, DateEntered, LastUpdated, Description, Report, Security, Status)"
            ' DateEntered and LastUpdated both come from the client clock. Now is read twice,
            ' so the two values may differ by a second. They are written in the unseparated
            ' yyyyMMdd form with the invariant culture, which SQL Server reads the same under any
            ' culture or date order.
            strVal = "(@ReportName, " & intTypeID & ", '" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', @Description, @Report, " & intSecurity.ToString & ", "

            ' Status is appended as a bare 1 or 0, closing the VALUES list that the next step ends
            ' with a parenthesis.
            If blnStatus Then
                strVal &= "1"
            Else
                strVal &= "0"
            End If

            strVal &= ")"

            strQuery = "INSERT INTO tbl_Reports " & strCol & " VALUES " & strVal
        Else
            ' The update refreshes LastUpdated from the client clock and leaves DateEntered as it
            ' is. With intTypeID = 2, intSecurity = 3, blnStatus True and intID = 7, the statement
            ' reads ReportTypeID = 2, then Security = 3, Status = 1 WHERE ReportID = 7.
            strQuery = "UPDATE tbl_Reports Set ReportName = @ReportName, ReportTypeID = " & intTypeID & ", LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', Description = @Description, Report = @Report, Security = " & intSecurity.ToString & ", "

            If blnStatus Then
                strQuery &= "Status = 1"
            Else
                strQuery &= "Status = 0"
            End If

            strQuery = strQuery & " WHERE ReportID = " & intID.ToString
        End If

        ' Both branches use the same three named text parameters, so one set of AddInParameter
        ' calls serves INSERT and UPDATE.
        objCommand = objDatabase.GetSqlStringCommand(strQuery)
        ' Nothing values are sent as empty strings, so these three columns never receive NULL from
        ' this method.
        objDatabase.AddInParameter(objCommand, "@ReportName", DbType.String, If(strName, ""))
        objDatabase.AddInParameter(objCommand, "@Description", DbType.String, If(strDescription, ""))
        objDatabase.AddInParameter(objCommand, "@Report", DbType.String, If(strReport, ""))
        objDatabase.ExecuteNonQuery(objCommand)
        objDatabase = Nothing
        Return blnReturn
    End Function

End Class
