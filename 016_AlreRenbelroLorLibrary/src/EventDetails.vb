' Holds one tbl_Events row in memory, plus the queue name and category title looked up for it, and
' moves it between the fields and SQL Server. A caller sets ConnectionString and EventID, then
' either calls GetEvent to load the row or fills the fields and calls SetEvent to save them.
' SetEvent first counts the rows that have that EventID, then either inserts a row and reads back
' its new key or updates the existing row. Queue and Category are filled only by GetEvent;
' SetEvent writes only the IDs.
Imports System
Imports System.Data ' ADO data functionality
Imports System.Data.SqlClient ' SQL database functionality
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

'
' EventDetails class
Public Class EventDetails
    ''' <summary>
    ''' Passed to a new SqlDatabase by GetEvent and SetEvent, so it must be set before either is
    ''' called.
    ''' </summary>
    Private strConnectionString As String

    Private intRegionID As Integer
    ''' <summary>
    ''' The key both methods look up. SetEvent replaces it with the new identity after an insert.
    ''' </summary>
    Private intEventID As Integer
    Private intQueueID As Integer
    Private intCategoryID As Integer
    Private datDateEntered As Date
    Private datLastUpdated As Date
    ''' <summary>
    ''' A value equal to Nothing, the Date minimum, is written by SetEvent as SQL NULL. GetEvent
    ''' loads NULL back as Nothing, so an unset date survives a save and reload.
    ''' </summary>
    Private datEventStartDate As Date
    Private datEventEndDate As Date
    ''' <summary>
    ''' Display names filled from subqueries in GetEvent. SetEvent never writes them.
    ''' </summary>
    Private strQueue As String
    Private strCategory As String
    Private strEventTitle As String
    Private strEventItem As String
    Private blnEventPublish As Boolean


    ' EventDetails class properties
    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property

    Public Property EventID() As Integer
        Get
            Return intEventID
        End Get
        Set(ByVal Value As Integer)
            intEventID = Value
        End Set
    End Property

    Public Property QueueID() As Integer
        Get
            Return intQueueID
        End Get
        Set(ByVal Value As Integer)
            intQueueID = Value
        End Set
    End Property

    Public Property CategoryID() As Integer
        Get
            Return intCategoryID
        End Get
        Set(ByVal Value As Integer)
            intCategoryID = Value
        End Set
    End Property

    Public Property Region() As Integer
        Get
            Return intRegionID
        End Get
        Set(ByVal Value As Integer)
            intRegionID = Value
        End Set
    End Property

    Public Property DateEntered() As Date
        Get
            Return datDateEntered
        End Get
        Set(ByVal Value As Date)
            datDateEntered = Value
        End Set
    End Property

    Public Property LastUpdated() As Date
        Get
            Return datLastUpdated
        End Get
        Set(ByVal Value As Date)
            datLastUpdated = Value
        End Set
    End Property

    Public Property EventStartDate() As Date
        Get
            Return datEventStartDate
        End Get
        Set(ByVal Value As Date)
            datEventStartDate = Value
        End Set
    End Property

    Public Property EventEndDate() As Date
        Get
            Return datEventEndDate
        End Get
        Set(ByVal Value As Date)
            datEventEndDate = Value
        End Set
    End Property

    Public Property Category() As String
        Get
            Return strCategory
        End Get
        Set(ByVal Value As String)
            strCategory = Value
        End Set
    End Property

    Public Property Queue() As String
        Get
            Return strQueue
        End Get
        Set(ByVal Value As String)
            strQueue = Value
        End Set
    End Property

    Public Property EventTitle() As String
        Get
            Return strEventTitle
        End Get
        Set(ByVal Value As String)
            strEventTitle = Value
        End Set
    End Property
    Public Property EventItem() As String
        Get
            Return strEventItem
        End Get
        Set(ByVal Value As String)
            strEventItem = Value
        End Set
    End Property

    Public Property EventPublish() As Boolean
        Get
            Return blnEventPublish
        End Get
        Set(ByVal Value As Boolean)
            blnEventPublish = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads the event keyed by EventID and returns True. If no row matches, it returns False and
    ''' all fields stay as they were.
    ''' </summary>
    Public Function GetEvent() As Boolean
        Dim objSQLqry As New SqlDatabase(strConnectionString)
        Dim objResult As System.Data.SqlClient.SqlDataReader
        Dim sqlCommand As String = ""
        Dim blnEvent As Boolean = False

        ' SQL command to retrieve the details
        sqlCommand = "SELECT tbl_Events.DateEntered, tbl_Events.LastUpdated, tbl_Events.EventStartDate, " & _
                            "tbl_Events.EventEndDate, tbl_Events.EventTitle, tbl_Events.QueueID, " & _
                            "tbl_Events.CategoryID, tbl_Events.EventItem, tbl_Events.EventPublish, " & _
                            "(Select CategoryTitle From tbl_EventCategories Where CategoryID = tbl_Events.CategoryID) AS CategoryTitle, " & _
                            "(Select QueueName From tbl_Queues Where QueueID = tbl_Events.QueueID) AS QueueName " & _
                    "FROM tbl_Events " & _
                    "WHERE tbl_Events.EventID = " & intEventID.ToString()
        ' Execute the SQL command 
        objResult = objSQLqry.ExecuteReader(CommandType.Text, sqlCommand)

        ' The queue name and category title come from correlated subqueries. If the queue or
        ' category row is missing, the name is NULL and loads as an empty string, while the ID
        ' column is still kept.
        If objResult.Read Then
            blnEvent = True
            '-- Check for DB Nulls and load local variable if not
            If Not IsDBNull(objResult.Item("EventTitle")) Then
                strEventTitle = objResult.Item("EventTitle")
            Else
                strEventTitle = ""
            End If
            If Not IsDBNull(objResult.Item("EventItem")) Then
                strEventItem = objResult.Item("EventItem")
            Else
                strEventItem = ""
            End If
            If Not IsDBNull(objResult.Item("QueueName")) Then
                strQueue = objResult.Item("QueueName")
            Else
                strQueue = ""
            End If
            If Not IsDBNull(objResult.Item("QueueID")) Then
                intQueueID = objResult.Item("QueueID")
            Else
                intQueueID = 0
            End If
            If Not IsDBNull(objResult.Item("CategoryTitle")) Then
                strCategory = objResult.Item("CategoryTitle")
            Else
                strCategory = ""
            End If
            If Not IsDBNull(objResult.Item("CategoryID")) Then
                intCategoryID = objResult.Item("CategoryID")
            Else
                intCategoryID = 0
            End If
            ' NULL dates become Nothing, which SetEvent treats as "no date" and writes back as
            ' NULL.
            If Not IsDBNull(objResult.Item("DateEntered")) Then
                datDateEntered = objResult.Item("DateEntered")
            Else
                datDateEntered = Nothing
            End If
            If Not IsDBNull(objResult.Item("LastUpdated")) Then
                datLastUpdated = objResult.Item("LastUpdated")
            Else
                datLastUpdated = Nothing
            End If
            If Not IsDBNull(objResult.Item("EventStartDate")) Then
                datEventStartDate = objResult.Item("EventStartDate")
            Else
                datEventStartDate = Nothing
            End If
            If Not IsDBNull(objResult.Item("EventEndDate")) Then
                datEventEndDate = objResult.Item("EventEndDate")
            Else
                datEventEndDate = Nothing
            End If
            If Not IsDBNull(objResult.Item("EventPublish")) Then
                ' The bit column is converted to Boolean by late binding, and NULL is read as
                ' False.
                blnEventPublish = objResult.Item("EventPublish")
            Else
                blnEventPublish = False
            End If
        End If
        '  Close the recordset
        objResult.Close()
        objResult = Nothing

        Return blnEvent
    End Function

    ''' <summary>
    ''' Saves the fields as an event and returns its EventID. An ID that has a row is updated; any
    ''' other ID leads to an insert, and the new key is read back. The returned ID is also stored,
    ''' so a second call updates the row just inserted.
    ''' </summary>
    Public Function SetEvent() As Integer
        Dim strDBColumns As String = ""
        Dim strDBValues As String = ""
        Dim sqlCommand As String = ""
        Dim intCount As Integer = 0
        Dim blnNewEvent As Boolean = False

        '--- Check if this is a new or existing event
        blnNewEvent = True

        ' Check whether we have already created this event
        Dim objSQLqry As New SqlDatabase(strConnectionString)
        Dim objResult As System.Data.SqlClient.SqlDataReader

        ' COUNT always returns exactly one row, so the read below succeeds. A count of 0 means the
        ' ID has no row, as with the 0 a new object starts with, and that case takes the insert
        ' path.
        sqlCommand = "SELECT COUNT(EventID) AS NumRec " & _
                      "FROM tbl_Events " & _
                      "WHERE EventID = " & intEventID.ToString
        objResult = objSQLqry.ExecuteReader(CommandType.Text, sqlCommand)

        intCount = 0
        If objResult.Read Then
            ' NumRec is assigned to the Integer by late conversion.
            intCount = objResult.Item("NumRec")
        End If
        If intCount <> 0 Then
            blnNewEvent = False
        End If
        '  Close the recordset
        objResult.Close()

        ' The reader was closed just above, so the same SqlDatabase can run the next command.
        If blnNewEvent = True Then
            ' New event
            strDBColumns = "(DateEntered, LastUpdated, EventStartDate, EventEndDate, EventTitle, QueueID, CategoryID, " & _
                            "EventItem, EventPublish)"
            ' Every date this class writes uses the compact yyyyMMdd HH:mm:ss pattern with the
            ' invariant culture. Both the creation and update columns get the same local time.
            strDBValues = "('" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                            "'" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "

            ' Comparing with Nothing tests for the Date default, its minimum value. An unset start
            ' date is therefore stored as NULL, not as that minimum.
            If datEventStartDate = Nothing Then
                strDBValues &= "NULL, "
            Else
                strDBValues &= "'" & datEventStartDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            If datEventEndDate = Nothing Then
                strDBValues &= "NULL, "
            Else
                strDBValues &= "'" & datEventEndDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' Apostrophes are doubled so each text stays inside its N'...' literal. A Nothing
            ' field comes out of Replace as Nothing and is written as an empty string.
            strDBValues &= "N'" & Replace(strEventTitle, "'", "''") & "', " & _
                                intQueueID.ToString() & ", " & _
                                intCategoryID.ToString & ", " & _
                                "N'" & Replace(strEventItem, "'", "''") & "', "
            ' The publish flag goes in as a 1 or 0 literal, the last value before the closing
            ' parenthesis.
            If blnEventPublish Then strDBValues &= "1" Else strDBValues &= "0"

            strDBValues &= ")"
            ' The SELECT after the INSERT runs in the same batch and returns the row whose EventID
            ' equals @@IDENTITY.
            sqlCommand = "INSERT INTO tbl_Events " & _
                            strDBColumns & " VALUES " & strDBValues & "; SELECT EventID FROM tbl_Events WHERE (EventID = @@IDENTITY)"

            ' Execute the command, and populate the select fields with the added 
            objResult = objSQLqry.ExecuteReader(CommandType.Text, sqlCommand)
            ' If no row comes back, EventID keeps its old value and that value is returned.
            If objResult.Read Then intEventID = objResult.Item("EventID")
            objResult.Close()
        Else
            ' Update event details
            sqlCommand = "UPDATE tbl_Events " & _
                            "Set EventTitle = N'" & Replace(strEventTitle, "'", "''") & "', " & _
                                "QueueID = " & intQueueID.ToString & ", " & _
                                "CategoryID = " & intCategoryID.ToString & ", " & _
                                "EventItem = N'" & Replace(strEventItem, "'", "''") & "', " & _
                                "LastUpdated = '" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            ' The update rewrites title, queue, category, item, LastUpdated, both dates and the
            ' publish flag, but never DateEntered.
            If datEventStartDate = Nothing Then
                sqlCommand &= "EventStartDate = NULL, "
            Else
                sqlCommand &= "EventStartDate = '" & datEventStartDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            If datEventEndDate = Nothing Then
                sqlCommand &= "EventEndDate = NULL, "
            Else
                sqlCommand &= "EventEndDate = '" & datEventEndDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            ' No comma follows the publish clause because it is the last SET item before WHERE.
            If blnEventPublish Then sqlCommand &= "EventPublish = 1 " Else sqlCommand &= "EventPublish = 0 "
            sqlCommand &= "WHERE EventID = " & intEventID.ToString()
            ' An UPDATE gives nothing to read, so ExecuteNonQuery is used. EventID is returned
            ' unchanged whether or not the update matched a row.
            objSQLqry.ExecuteNonQuery(CommandType.Text, sqlCommand)
        End If
        objResult = Nothing
        objSQLqry = Nothing

        ' Return the integer
        Return intEventID
    End Function

End Class
