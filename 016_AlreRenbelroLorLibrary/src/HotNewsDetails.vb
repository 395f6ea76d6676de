' Holds one hot news item and moves it to and from tbl_HotNews. GetHotNewsItem loads the row for
' NewsID, resolves the category title and queue name through subqueries, and replaces NULLs with
' "", 0, Nothing or False. SetHotNewsItem first counts the rows that have the current NewsID to
' choose between an insert and an update. An insert stamps both DateEntered and LastEdit with the
' current time and writes the new identity back into NewsID, while an update stamps only LastEdit.
' ConnectionString and NewsID must be set before either call, and SetHotNewsItem returns the
' resulting NewsID.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Collections

#Region " HotNewsDetails "
Public Class HotNewsDetails

    ' local variables
    Dim strConnectionString As String
    Dim intRegionID, intNewsID, intNewsColour, intQueueID, intCategoryID As Integer
    ''' <summary>
    ''' Nothing, which is DateTime.MinValue, stands for "no date" here. The load stores it for NULL
    ''' columns, and the save turns it back into NULL.
    ''' </summary>
    Dim datDateEntered, datLastEdit, datNewsStartDate, datNewsEndDate As DateTime
    ''' <summary>
    ''' strQueue and strCategory are display names filled only by the load from the lookup tables.
    ''' The save writes only QueueID and CategoryID.
    ''' </summary>
    Dim strQueue, strCategory, strNewsTitle, strNewsItem As String
    Dim blnEnablePublicAccess, blnNewsPublish As Boolean

    ' properties
    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property

    Public Property NewsID() As Integer
        Get
            Return intNewsID
        End Get
        Set(ByVal Value As Integer)
            intNewsID = Value
        End Set
    End Property

    Public Property NewsColour() As Integer
        Get
            Return intNewsColour
        End Get
        Set(ByVal Value As Integer)
            intNewsColour = Value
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

    Public Property DateEntered() As DateTime
        Get
            Return datDateEntered
        End Get
        Set(ByVal Value As DateTime)
            datDateEntered = Value
        End Set
    End Property

    Public Property LastEdit() As DateTime
        Get
            Return datLastEdit
        End Get
        Set(ByVal Value As DateTime)
            datLastEdit = Value
        End Set
    End Property

    Public Property NewsStartDate() As DateTime
        Get
            Return datNewsStartDate
        End Get
        Set(ByVal Value As DateTime)
            datNewsStartDate = Value
        End Set
    End Property

    Public Property NewsEndDate() As DateTime
        Get
            Return datNewsEndDate
        End Get
        Set(ByVal Value As DateTime)
            datNewsEndDate = Value
        End Set
    End Property

    Public Property NewsTitle() As String
        Get
            Return strNewsTitle
        End Get
        Set(ByVal Value As String)
            strNewsTitle = Value
        End Set
    End Property

    Public Property NewsItem() As String
        Get
            Return strNewsItem
        End Get
        Set(ByVal Value As String)
            strNewsItem = Value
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

    Public Property EnablePublicAccess() As Boolean
        Get
            Return blnEnablePublicAccess
        End Get
        Set(ByVal Value As Boolean)
            blnEnablePublicAccess = Value
        End Set
    End Property

    Public Property NewsPublish() As Boolean
        Get
            Return blnNewsPublish
        End Get
        Set(ByVal Value As Boolean)
            blnNewsPublish = Value
        End Set
    End Property

    ' get hot news item
    Public Function GetHotNewsItem() As Boolean
        Dim db As SqlDatabase = New SqlDatabase(strConnectionString)
        Dim blnSuccess As Boolean = False
        Dim strSQL As String
        Dim dr As SqlDataReader

        ' Each subquery yields NULL when its ID has no match in the lookup table, and the null
        ' checks below then turn that into an empty name.
        strSQL = "SELECT tbl_HotNews.DateEntered, tbl_HotNews.LastEdit, tbl_HotNews.NewsStartDate, " _
               & "tbl_HotNews.NewsEndDate, tbl_HotNews.NewsTitle, tbl_HotNews.QueueID, tbl_HotNews.CategoryID, " _
               & "tbl_HotNews.NewsItem, tbl_HotNews.NewsColour, tbl_HotNews.EnablePublicAccess, " _
               & "tbl_HotNews.NewsPublish, (Select CategoryTitle From tbl_HotNewsCategories Where CategoryID = tbl_HotNews.CategoryID) AS CategoryTitle, " _
               & "(Select QueueName From tbl_Queues Where QueueID = tbl_HotNews.QueueID) AS QueueName " _
               & "FROM tbl_HotNews WHERE tbl_HotNews.NewsID = " & intNewsID.ToString
        dr = db.ExecuteReader(CommandType.Text, strSQL)
        ' Only the first row is used. With no row the method returns False and every field keeps
        ' its previous value.
        If dr.Read Then
            blnSuccess = True
            ' news title
            If Not IsDBNull(dr.Item("NewsTitle")) Then
                strNewsTitle = dr.Item("NewsTitle")
            Else
                strNewsTitle = ""
            End If
            ' news item
            If Not IsDBNull(dr.Item("NewsItem")) Then
                strNewsItem = dr.Item("NewsItem")
            Else
                strNewsItem = ""
            End If
            ' queue
            If Not IsDBNull(dr.Item("QueueName")) Then
                strQueue = dr.Item("QueueName")
            Else
                strQueue = ""
            End If
            ' queue id
            If Not IsDBNull(dr.Item("QueueID")) Then
                ' dr.Item returns Object, and this assignment relies on VB's implicit conversion
                ' to Integer. The same holds for the other typed assignments below.
                intQueueID = dr.Item("QueueID")
            Else
                intQueueID = 0
            End If
            ' category
            If Not IsDBNull(dr.Item("CategoryTitle")) Then
                strCategory = dr.Item("CategoryTitle")
            Else
                strCategory = ""
            End If
            ' category id
            If Not IsDBNull(dr.Item("CategoryID")) Then
                intCategoryID = dr.Item("CategoryID")
            Else
                intCategoryID = 0
            End If
            ' colour
            If Not IsDBNull(dr.Item("NewsColour")) Then
                intNewsColour = dr.Item("NewsColour")
            Else
                intNewsColour = 0
            End If
            ' date entered
            If Not IsDBNull(dr.Item("DateEntered")) Then
                datDateEntered = dr.Item("DateEntered")
            Else
                ' Assigning Nothing to a DateTime gives DateTime.MinValue, which SetHotNewsItem
                ' later recognises and saves as NULL.
                datDateEntered = Nothing
            End If
            ' last edit
            If Not IsDBNull(dr.Item("LastEdit")) Then
                datLastEdit = dr.Item("LastEdit")
            Else
                datLastEdit = Nothing
            End If
            ' start date
            If Not IsDBNull(dr.Item("NewsStartDate")) Then
                datNewsStartDate = dr.Item("NewsStartDate")
            Else
                datNewsStartDate = Nothing
            End If
            ' end date
            If Not IsDBNull(dr.Item("NewsEndDate")) Then
                datNewsEndDate = dr.Item("NewsEndDate")
            Else
                datNewsEndDate = Nothing
            End If
            ' enable public access
            If Not IsDBNull(dr.Item("EnablePublicAccess")) Then
                blnEnablePublicAccess = dr.Item("EnablePublicAccess")
            Else
                blnEnablePublicAccess = False
            End If
            ' news publish
            If Not IsDBNull(dr.Item("NewsPublish")) Then
                blnNewsPublish = dr.Item("NewsPublish")
            Else
                blnNewsPublish = False
            End If
        End If
        ' The reader is closed whether or not a row was found.
        dr.Close()
        dr = Nothing

        Return blnSuccess
    End Function

    ' sets hot news item
    Public Function SetHotNewsItem() As Integer
        Dim strFields As String = ""
        Dim strValues As String = ""
        Dim strSQL As String = ""
        Dim db As SqlDatabase = New SqlDatabase(strConnectionString)
        Dim dr As SqlDataReader
        Dim intNumRec As Integer = 0
        Dim blnNewNews As Boolean = False

        ' newsid = 0, create
        ' newsid <> 0, update
        blnNewNews = True

        strSQL = "SELECT COUNT(NewsID) AS NumRec FROM tbl_HotNews WHERE NewsID = " & intNewsID.ToString
        dr = db.ExecuteReader(CommandType.Text, strSQL)
        intNumRec = 0
        If dr.Read Then
            intNumRec = dr.Item("NumRec")
        End If
        If intNumRec <> 0 Then
            blnNewNews = False
        End If
        ' The count reader is closed before the insert or update runs its own command.
        dr.Close()

        If blnNewNews Then
            ' add new news item
            strFields = "(DateEntered, LastEdit, NewsStartDate, NewsEndDate, NewsTitle, QueueID, CategoryID, NewsColour, NewsItem, EnablePublicAccess, NewsPublish)"
            ' Both timestamps get the current time in yyyyMMdd HH:mm:ss with the invariant
            ' culture. SQL Server parses this unseparated form the same way under any language
            ' setting.
            strValues = "('" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "

            ' news start date
            If datNewsStartDate = Nothing Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datNewsStartDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' news end date
            If datNewsEndDate = Nothing Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & datNewsEndDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If

            ' news title
            strValues = strValues & "N'" & Replace(strNewsTitle, "'", "''") & "', " & intQueueID.ToString & ", " & intCategoryID.ToString & ", " & intNewsColour.ToString & ", N'" & Replace(strNewsItem, "'", "''") & "', "

            ' enable public access
            If blnEnablePublicAccess Then
                strValues = strValues & "1, "
            Else
                strValues = strValues & "0, "
            End If

            ' news published
            If blnNewsPublish Then
                strValues = strValues & "1"
            Else
                strValues = strValues & "0"
            End If
            strValues = strValues & ")"

            ' The SELECT in the same batch reads back the row matching @@IDENTITY, which puts the
            ' newly created ID into intNewsID. If no row comes back, NewsID keeps its earlier
            ' value.
            strSQL = "INSERT INTO tbl_HotNews " & strFields & " VALUES " & strValues & "; SELECT NewsID FROM tbl_HotNews WHERE (NewsID = @@IDENTITY)"
            dr = db.ExecuteReader(CommandType.Text, strSQL)
            If dr.Read Then
                intNewsID = dr.Item("NewsID")
            End If
            dr.Close()
        Else
            ' update news item
            strSQL = "UPDATE tbl_HotNews Set NewsTitle = N'" & Replace(strNewsTitle, "'", "''") & "', " & _
            "QueueID = " & intQueueID.ToString & ", " & _
            "CategoryID = " & intCategoryID.ToString & ", " & _
            "NewsColour = " & intNewsColour.ToString & ", " & _
            "NewsItem = N'" & Replace(strNewsItem, "'", "''") & "', " & _
             "LastEdit = '" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            ' news start date
            If datNewsStartDate = Nothing Then
                ' As in the insert branch, a date equal to Nothing clears the column to NULL.
                strSQL = strSQL & "NewsStartDate = NULL, "
            Else
                strSQL = strSQL & "NewsStartDate = '" & datNewsStartDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            ' news end date
            If datNewsEndDate = Nothing Then
                strSQL = strSQL & "NewsEndDate = NULL, "
            Else
                strSQL = strSQL & "NewsEndDate = '" & datNewsEndDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', "
            End If
            ' enable public access
            If blnEnablePublicAccess Then
                strSQL = strSQL & "EnablePublicAccess = 1, "
            Else
                strSQL = strSQL & "EnablePublicAccess = 0, "
            End If
            ' news published
            If blnNewsPublish Then
                ' The last SET item has no trailing comma, so the WHERE clause can follow
                ' directly.
                strSQL = strSQL & "NewsPublish = 1 "
            Else
                strSQL = strSQL & "NewsPublish = 0 "
            End If
            ' where clause
            strSQL = strSQL & "WHERE NewsID = " & intNewsID.ToString
            ' An update changes no ID, so the method returns the NewsID the caller supplied.
            db.ExecuteNonQuery(CommandType.Text, strSQL)
        End If
        dr = Nothing
        db = Nothing

        ' After an insert this is the new identity value; after an update it is the unchanged ID.
        Return intNewsID

    End Function
End Class
#End Region
