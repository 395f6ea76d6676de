' Turns stored report filter values into readable text and loads the XML chart settings for a
' dashboard chart control. ParameterTextLookup picks a one-column lookup query from the pair of
' report type and parameter slot. It runs that query against the database in strConnect with the
' value bound as @ParamValue, and returns the text of the first matching row or an empty string.
' LoadChartSettings fills xmlChartSettings from a named settings file, falls back to the default
' ChartSettings.xml, and writes a failure of the default into the page response rather than
' throwing.
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Web.Security
Imports System.Net.Mail
Imports System.Xml
Imports SRSConnect.SharedFunctions
Imports AlreRen.belroLor.Library
Imports AlreRen.versaMenuDN4
Imports quasaTor

Partial Public Class ReportingDashboardChart
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' ParamIndex chooses the filter slot and ReportTypeID chooses which table backs that slot. For
    ''' example, ReportTypeID 101 with ParamIndex 2 reads tbl_VCRMOrganizationSecondaryCategory,
    ''' while ReportTypeID 1 with the same slot falls to Case Else and reads tbl_Groups. Every query
    ''' aliases its column as ParamText, so the same reading code below serves all of them.
    ''' </summary>
    Public Function ParameterTextLookup(ByVal ReportTypeID As Integer, ByVal ParamIndex As Integer, ByVal ParamValue As String) As String

        ' Holds the SQL text, not the result; it stays empty when no case matches, which skips the
        ' database call entirely.
        Dim ParamText As String = String.Empty


        Dim db As SqlDatabase = New SqlDatabase(strConnect)
        Dim strParameterText As String = String.Empty

        ' Slots 1 to 9 depend on the report type, and slots 10 to 18 use one table whatever the
        ' report type. Any other ParamIndex leaves the query empty, so the function returns an
        ' empty string.
        Select Case ParamIndex
            Case 1 ' Primary Category

                Select Case ReportTypeID
                    Case 101 ' Organizations
                        ParamText = "SELECT PrimaryCategory As ParamText FROM tbl_VCRMOrganizationPrimaryCategory WHERE PrimaryCategoryID = @ParamValue"

                    Case 102 ' Contacts
                        ParamText = "SELECT PrimaryCategory As ParamText FROM tbl_VCRMContactPrimaryCategory WHERE PrimaryCategoryID = @ParamValue"

                    Case Else ' Default to Client, Tickets, or Changes
                        ParamText = "SELECT QueueName As ParamText FROM tbl_Queues WHERE QueueID = @ParamValue"
                End Select

            Case 2 ' Secondary Category


                Select Case ReportTypeID
                    Case 101 ' Organizations
                        ParamText = "SELECT SecondaryCategory As ParamText FROM tbl_VCRMOrganizationSecondaryCategory WHERE SecondaryCategoryID = @ParamValue"

                    Case 102 ' Contacts
                        ParamText = "SELECT SecondaryCategory As ParamText FROM tbl_VCRMContactSecondaryCategory WHERE SecondaryCategoryID = @ParamValue"

                    Case Else ' Default to Client, Tickets, or Changes
                        ParamText = "SELECT GroupName As ParamText FROM tbl_Groups WHERE GroupID = @ParamValue"
                End Select


            Case 3 ' Owner

                Select Case ReportTypeID
                    Case 103 ' Leads/Opportunities
                        ParamText = "SELECT Name1 As ParamText FROM tbl_VCRMOrganization WHERE OrganizationID = @ParamValue"

                    Case Else
                        ParamText = "SELECT CONVERT(nvarchar(255), FirstName + ' ' + LastName) As ParamText FROM tbl_Users WHERE UserID = @ParamValue"
                End Select

            ' Unlike most slots this one has no Case Else, so report types other than 1, 4, 8 and
            ' 103 get no query and an empty result.
            Case 4 ' Type

                Select Case ReportTypeID
                    Case 1 ' Tickets
                        ParamText = "SELECT CallTypeTitle As ParamText FROM tbl_CallType WHERE CallTypeID = @ParamValue"

                    Case 4 ' Problem Management
                        ParamText = "SELECT ProblemTypeTitle As ParamText FROM tbl_ProblemType WHERE ProblemTypeID = @ParamValue"

                    Case 8 ' Change Management
                        ParamText = "SELECT ChangeRequestTypeTitle As ParamText FROM tbl_ChangeRequestType WHERE ChangeRequestTypeID = @ParamValue"

                    ' For report type 103 this slot looks up a user's full name in tbl_Users,
                    ' built as first name, a space and last name, converted to nvarchar(255).
                    Case 103 ' LTM - Not Available Separately
                        ParamText = "SELECT CONVERT(nvarchar(255), FirstName + ' ' + LastName) As ParamText FROM tbl_Users WHERE UserID = @ParamValue"

                End Select


            ' As with the Type slot, only report types 1, 4, 8 and 103 produce a query here; any
            ' other report type returns an empty string.
            Case 5 ' Status

                Select Case ReportTypeID
                    Case 1 ' Tickets
                        ParamText = "SELECT CallStatusTitle As ParamText FROM tbl_CallStatus WHERE CallStatusID = @ParamValue"

                    Case 4 ' Problem Management
                        ParamText = "SELECT ProblemStatusTitle As ParamText FROM tbl_ProblemStatus WHERE ProblemStatusID = @ParamValue"

                    Case 8 ' Change Management
                        ParamText = "SELECT ChangeRequestStatusTitle As ParamText FROM tbl_ChangeRequestStatus WHERE ChangeRequestStatusID = @ParamValue"

                    Case 103 ' LTM
                        ParamText = "SELECT OrganizationType As ParamText FROM tbl_VCRMOrganizationType WHERE OrganizationTypeID = @ParamValue"

                End Select

            Case 6 ' Received or Referred

                Select Case ReportTypeID
                    Case 103 ' LTM
                        ParamText = "SELECT LeadSource As ParamText FROM tbl_VCRMLeadSource WHERE LeadSourceID = @ParamValue"

                    Case Else
                        ParamText = "SELECT ReceivedByTitle As ParamText FROM tbl_ReceivedBy WHERE ReceivedByID = @ParamValue"
                End Select


            Case 7 ' Urgency or Contact Type

                Select Case ReportTypeID
                    Case 103 ' LTM
                        ParamText = "SELECT ContactType As ParamText FROM tbl_VCRMContactType WHERE ContactTypeID = @ParamValue"

                    Case Else
                        ParamText = "SELECT Urgency As ParamText FROM tbl_Urgency WHERE UrgencyID = @ParamValue"
                End Select

            Case 8 ' Product Type or Industry

                Select Case ReportTypeID
                    Case 103 ' LTM
                        ParamText = "SELECT Industry As ParamText FROM tbl_VCRMIndustry WHERE IndustryID = @ParamValue"

                    Case Else
                        ParamText = "SELECT ProductType As ParamText FROM tbl_ProductType WHERE ProductTypeID = @ParamValue"
                End Select

            Case 9 ' Risk or Rating

                Select Case ReportTypeID
                    Case 103 ' LTM
                        ParamText = "SELECT Rating As ParamText FROM tbl_VCRMRating WHERE RatingID = @ParamValue"

                    Case Else
                        ParamText = "SELECT Risk As ParamText FROM tbl_Risk WHERE RiskID = @ParamValue"
                End Select

            Case 10 ' Product
                ParamText = "SELECT Product As ParamText FROM tbl_Product WHERE ProductID = @ParamValue"

            ' The query returns PriorityID itself, so the text is the stored value when a matching
            ' row exists and empty otherwise.
            Case 11 ' Priority
                ParamText = "SELECT PriorityID As ParamText FROM tbl_Priority WHERE PriorityID = @ParamValue"

            Case 12 ' Impact
                ParamText = "SELECT Impact As ParamText FROM tbl_Impact WHERE ImpactID = @ParamValue"

            Case 13 ' Primary Key
                ParamText = "SELECT PrimaryKey As ParamText FROM tbl_PrimaryKey WHERE PrimaryKeyID = @ParamValue"

            Case 14 ' Service Area
                ParamText = "SELECT ServiceArea As ParamText FROM tbl_ServiceArea WHERE ServiceAreaID = @ParamValue"

            Case 15 ' Secondary Key
                ParamText = "SELECT SecondaryKey As ParamText FROM tbl_SecondaryKey WHERE SecondaryKeyID = @ParamValue"

            Case 16 ' Symptom Code
                ParamText = "SELECT SymptomCode As ParamText FROM tbl_SymptomCode WHERE SymptomCodeID = @ParamValue"

            Case 17 ' Tertiary Key
                ParamText = "SELECT TertiaryKey As ParamText FROM tbl_TertiaryKey WHERE TertiaryKeyID = @ParamValue"

            Case 18 ' Cause Code
                ParamText = "SELECT CauseCode As ParamText FROM tbl_CauseCode WHERE CauseCodeID = @ParamValue"

        End Select

        ' Queries only when a case above supplied SQL; the value always goes in as a bound
        ' parameter rather than being joined into the statement.
        If String.IsNullOrEmpty(ParamText) = False Then

            strParameterText = ""

            Dim cmdParamText As DbCommand = db.GetSqlStringCommand(ParamText)
            ' The value is bound as a string whatever the column type, so ParamValue "3" is sent
            ' as text and the database compares it with the ID column.
            db.AddInParameter(cmdParamText, "@ParamValue", DbType.String, ParamValue)

            Dim drParamText As SqlDataReader = db.ExecuteReader(cmdParamText)
            ' The Finally block closes the reader even if reading or converting the column throws.
            Try

            ' Only the first row is used; if several rows match the ID the rest are ignored, and
            ' if no row matches the result stays an empty string.
            If drParamText.Read Then
                ' A NULL column is treated like a missing row and yields an empty string instead
                ' of failing the conversion to String below.
                If Not IsDBNull(drParamText("ParamText")) Then
                    strParameterText = drParamText("ParamText")
                End If
            End If

            Finally
            drParamText.Close()
            drParamText = Nothing
            End Try

        End If

        Return strParameterText

    End Function


#Region "Load Chart Settings"
    ''' <summary>
    ''' ChartSettings names a file inside the ChartSettings folder under
    ''' ~/Controls/ReportingDashboard. When it is empty, the default ChartSettings.xml one level up
    ''' is loaded directly.
    ''' </summary>
    Public Sub LoadChartSettings()

        If ChartSettings <> "" Then
            Try
                ' A missing or malformed named file throws here, which sends control to the
                ' default file in the Catch below.
                xmlChartSettings.Load(Web.HttpContext.Current.Server.MapPath("~/Controls/ReportingDashboard/ChartSettings/" & ChartSettings))
            Catch ex As Exception
                ' IF there is a problem loading teh chart settings specified,
                ' then revert to the one called ChartSettings.xml
                Try
                    ' If the default also fails, the error source and message are written into the
                    ' response and the method returns normally without throwing.
                    xmlChartSettings.Load(Web.HttpContext.Current.Server.MapPath("~/Controls/ReportingDashboard/ChartSettings.xml"))
                Catch ex2 As Exception
                    ' Problem loading teh settings from the ChartSettings.xml
                    Response.Write("Failed to load Default Chart Settings: " & ex2.Source & " - " & ex2.Message)
                End Try
            End Try
        Else
            Try
                xmlChartSettings.Load(Web.HttpContext.Current.Server.MapPath("~/Controls/ReportingDashboard/ChartSettings.xml"))
            Catch ex As Exception
                Response.Write("Failed to load Default Chart Settings: " & ex.Source & " - " & ex.Message)
            End Try
        End If

    End Sub
#End Region

End Class
