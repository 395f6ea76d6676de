Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' One knowledge-base article (tbl_kbarticles) as kbview shows it, and the readers' votes on it
''' (tbl_kblog: 1 = ArticleYes, 2 = ArticleNo, 3 = ArticleMaybe).
''' </summary>
Public Class KnowledgeBase

    Public Property ConnectionString As String = String.Empty
    Public Property KBBaseURL As String = String.Empty
    Public Property ArticleID As Integer = 0
    Public Property Region As Integer = 0

    Public Property ArticleNum As String = String.Empty
    Public Property ArticleTitle As String = String.Empty
    Public Property ArticleDate As String = String.Empty
    Public Property ArticleUpdate As String = String.Empty
    Public Property CategoryID As Integer = 0
    Public Property EnablePublicAccess As Boolean = False
    Public Property ArticleGroup1 As String = String.Empty
    Public Property ArticleGroup2 As String = String.Empty
    Public Property ArticleGroup3 As String = String.Empty
    Public Property ArticleGroup4 As String = String.Empty
    Public Property ArticleGroup5 As String = String.Empty
    Public Property Section1 As String = String.Empty
    Public Property Section2 As String = String.Empty
    Public Property Section3 As String = String.Empty
    Public Property Section4 As String = String.Empty
    Public Property Section5 As String = String.Empty
    Public Property Section6 As String = String.Empty
    Public Property Section7 As String = String.Empty
    Public Property PublishSection1 As Boolean = False
    Public Property PublishSection2 As Boolean = False
    Public Property PublishSection3 As Boolean = False
    Public Property PublishSection4 As Boolean = False
    Public Property PublishSection5 As Boolean = False
    Public Property PublishSection6 As Boolean = False
    Public Property PublishSection7 As Boolean = False

    ''' <summary>
    ''' Loads the article ArticleID. Returns False when there is none.
    ''' </summary>
    Public Function GetKnowledgeBaseArticle() As Boolean
        Dim db As New SqlDatabase(ConnectionString)
        Dim cmd As DbCommand = db.GetSqlStringCommand("SELECT * FROM dbo.tbl_kbarticles WHERE ArticleID = @ArticleID")
        db.AddInParameter(cmd, "ArticleID", DbType.Int32, ArticleID)
        Dim ds As DataSet = db.ExecuteDataSet(cmd)
        If ds.Tables(0).Rows.Count = 0 Then Return False

        Dim row As DataRow = ds.Tables(0).Rows(0)
        ArticleNum = row("ArticleNum").ToString
        ArticleTitle = row("ArticleTitle").ToString
        ArticleDate = row("ArticleDate").ToString
        ArticleUpdate = row("ArticleUpdate").ToString
        CategoryID = CInt(If(IsDBNull(row("CategoryID")), 0, row("CategoryID")))
        EnablePublicAccess = CBool(If(IsDBNull(row("EnablePublicAccess")), False, row("EnablePublicAccess")))
        ArticleGroup1 = row("ArticleGroup1").ToString
        ArticleGroup2 = row("ArticleGroup2").ToString
        ArticleGroup3 = row("ArticleGroup3").ToString
        ArticleGroup4 = row("ArticleGroup4").ToString
        ArticleGroup5 = row("ArticleGroup5").ToString
        Section1 = row("Section1").ToString
        Section2 = row("Section2").ToString
        Section3 = row("Section3").ToString
        Section4 = row("Section4").ToString
        Section5 = row("Section5").ToString
        Section6 = row("Section6").ToString
        Section7 = row("Section7").ToString
        PublishSection1 = CBool(If(IsDBNull(row("PublishSection1")), False, row("PublishSection1")))
        PublishSection2 = CBool(If(IsDBNull(row("PublishSection2")), False, row("PublishSection2")))
        PublishSection3 = CBool(If(IsDBNull(row("PublishSection3")), False, row("PublishSection3")))
        PublishSection4 = CBool(If(IsDBNull(row("PublishSection4")), False, row("PublishSection4")))
        PublishSection5 = CBool(If(IsDBNull(row("PublishSection5")), False, row("PublishSection5")))
        PublishSection6 = CBool(If(IsDBNull(row("PublishSection6")), False, row("PublishSection6")))
        PublishSection7 = CBool(If(IsDBNull(row("PublishSection7")), False, row("PublishSection7")))
        Return True
    End Function

    ''' <summary>
    ''' Counts a reader's vote on an article: 1 yes, 2 no, 3 maybe; any other value only makes sure
    ''' the article has its tbl_kblog row.
    ''' </summary>
    Public Sub SetFeedback(ByVal intArticleID As Integer, ByVal intFeedback As Integer)
        Dim strColumn As String = ""
        Select Case intFeedback
            Case 1 : strColumn = "ArticleYes"
            Case 2 : strColumn = "ArticleNo"
            Case 3 : strColumn = "ArticleMaybe"
        End Select

        Dim db As New SqlDatabase(ConnectionString)
        Dim strSQL As String = "IF NOT EXISTS (SELECT 1 FROM dbo.tbl_kblog WHERE ArticleID = @ArticleID) " &
            "INSERT INTO dbo.tbl_kblog (ArticleID, ArticleYes, ArticleNo, ArticleMaybe) VALUES (@ArticleID, 0, 0, 0)"
        If strColumn <> "" Then
            strSQL &= "; UPDATE dbo.tbl_kblog SET " & strColumn & " = " & strColumn & " + 1 WHERE ArticleID = @ArticleID"
        End If
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        db.AddInParameter(cmd, "ArticleID", DbType.Int32, intArticleID)
        db.ExecuteNonQuery(cmd)
    End Sub

End Class
