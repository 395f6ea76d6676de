' Picks a call template for an incoming email by reading the active tag routing rules from the
' database in their configured order and searching the email body for each rule's tag. Each rule
' stores XML, and the first CallTag element in it gives the tag text and a template ID. The first
' rule whose tag is found and whose template loads copies that template's fields into the caller's
' CallDetails object, and the scan stops there. The rule name, rule data and open-confirmation
' flag go back to the caller through ByRef parameters as rows are read. Debug log lines record
' each check, each detection and each failure.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports AlreRen.belroLor.Library
Imports MailBee.Html.Nodes
Imports MailBee
Imports MailBee.ErrorReport
Imports MailBee.Global
Imports MailBee.SmartInspector
Imports MailBee.Mime
Imports MailBee.MimeMail
Imports MailBee.ImapMail
Imports MailBee.Html

Partial Public Class dalvaRia

    ''' <summary>
    ''' Returns True once any rule's tag is found in EmailBody. The caller must pass a non-null
    ''' oNewCallDetails, because a match writes into it. The ByRef outputs are overwritten row by
    ''' row. With no match, they end up holding values from the last rows read rather than being
    ''' cleared.
    ''' </summary>
    Function ApplyTagRoutingRules(EmailBody As String, FirstName As String, LastName As String, Email As String, ByRef strTagRouteRuleName As String, ByRef strTagRouteRuleData As String, ByRef blnOpenConfirmation As Boolean, ByRef oNewCallDetails As CallDetails) As Boolean
        Dim ds As New DataSet
        Dim i As Integer = 0
        Dim res As Boolean = False
        Dim strSQL As String = String.Empty

        Try

            ' Sorting on TagRoutingOrder decides precedence. When two rules' tags both appear in
            ' one email, only the earlier rule is applied.
            strSQL = "SELECT * FROM tbl_TagRoutingRules WHERE TagRoutingStatus = 1 ORDER BY TagRoutingOrder "

            ds = New SqlDatabase(strConnect).ExecuteDataSet(CommandType.Text, strSQL)
            Dim check As Boolean = False
            ' check and res are not reset per row. check is reassigned on each rule that parses,
            ' and res, once True, stays True.
            For i = 0 To ds.Tables(0).Rows.Count - 1

                If Not IsDBNull(ds.Tables(0).Rows(i).Item("TagRoutingName")) Then
                    strTagRouteRuleName = ds.Tables(0).Rows(i).Item("TagRoutingName")
                Else
                    strTagRouteRuleName = ""
                End If

                If strTagRouteRuleName <> "" Then
                    If Not IsDBNull(ds.Tables(0).Rows(i).Item("TagRoutingData")) Then
                        If Not IsDBNull(ds.Tables(0).Rows(i).Item("OpenConfirmation")) Then
                            ' The flag is only assigned when the column is non-null. A null here
                            ' leaves whatever value an earlier row or the caller set.
                            blnOpenConfirmation = ds.Tables(0).Rows(i).Item("OpenConfirmation")
                        End If

                        ' This inner Try keeps one bad rule from stopping the scan. A malformed
                        ' XML string, or a failure while filling oNewCallDetails, is logged and
                        ' the loop moves to the next rule.
                        Try

                            strTagRouteRuleData = ds.Tables(0).Rows(i).Item("TagRoutingData")
                            Dim xmlDoc As New Xml.XmlDocument()
                            xmlDoc.LoadXml(strTagRouteRuleData)
                            Dim nodeCallTagList As Xml.XmlNodeList
                            Dim nodeCallTag As Xml.XmlNode
                            Dim child As Xml.XmlNode
                            Dim strTag As String = String.Empty
                            Dim lngTemplateID As Integer = 0


                            ' Call Tag
                            nodeCallTagList = xmlDoc.GetElementsByTagName("CallTag")
                            ' Item(0) yields Nothing when the XML has no CallTag element. strTag
                            ' then stays empty, so the rule can never match.
                            nodeCallTag = nodeCallTagList.Item(0)
                            If Not nodeCallTag Is Nothing Then
                                ' Tag
                                child = nodeCallTag.SelectSingleNode("Tag")
                                If Not child Is Nothing Then
                                    strTag = child.InnerText
                                End If

                                ' Call Template ID
                                child = nodeCallTag.SelectSingleNode("CallTemplate")
                                If Not child Is Nothing Then
                                    ' A missing or non-numeric CallTemplate leaves lngTemplateID
                                    ' at 0. CInt rounds a decimal text, so "12.7" becomes 13.
                                    If IsNumeric(child.InnerText) Then
                                        lngTemplateID = CInt(child.InnerText)
                                    End If
                                End If
                            End If

                            WriteToDebugLog(Now & " >> Checking email for Call Tag")

                            ' CompareMethod.Text makes the search case-insensitive, so the tag
                            ' "[HW]" matches the body "printer broken [hw]". InStr returns a
                            ' 1-based position, or 0 when the tag is absent.
                            If strTag <> "" AndAlso InStr(EmailBody, strTag, CompareMethod.Text) > 0 Then
                                check = True
                                WriteToDebugLog(Now & " >> Call Tag detected")
                            Else
                                check = False
                            End If

                            If check = True Then
                                ' res is set before the template is looked up. If
                                ' GetCallTemplateDetails returns False, the function still reports
                                ' a match, Exit For is skipped, and later rules keep being
                                ' checked.
                                res = True

                                Dim oCTD As New CallTemplateDetails
                                oCTD.ConnectionString = strConnect
                                oCTD.TemplateID = lngTemplateID
                                If oCTD.GetCallTemplateDetails = True Then
                                    oNewCallDetails.Problem = oCTD.Problem
                                    ' The full email body becomes the call description, while the
                                    ' problem summary comes from the template.
                                    oNewCallDetails.Description = EmailBody
                                    oNewCallDetails.CallStatusID = 1
                                    oNewCallDetails.HDUserID = 1
                                    oNewCallDetails.CallTypeID = oCTD.CallTypeID
                                    oNewCallDetails.ReceivedByID = oCTD.ReceivedByID
                                    oNewCallDetails.QueueID = oCTD.QueueID
                                    oNewCallDetails.SkillGroupID = oCTD.SkillGroupID
                                    oNewCallDetails.UserID = oCTD.UserID
                                    oNewCallDetails.UrgencyID = oCTD.UrgencyID
                                    oNewCallDetails.RiskID = oCTD.RiskID
                                    oNewCallDetails.Key1 = oCTD.Key1
                                    oNewCallDetails.Key2 = oCTD.Key2
                                    oNewCallDetails.Key3 = oCTD.Key3
                                    oNewCallDetails.PriorityID = oCTD.PriorityID
                                    oNewCallDetails.ProductTypeID = oCTD.ProductTypeID
                                    oNewCallDetails.ProductID = oCTD.ProductID
                                    oNewCallDetails.ImpactID = oCTD.ImpactID
                                    oNewCallDetails.ServiceAreaID = oCTD.ServiceAreaID
                                    oNewCallDetails.SymptomCodeID = oCTD.SymptomCodeID
                                    oNewCallDetails.CauseCodeID = oCTD.CauseCodeID

                                    oNewCallDetails.ReqCompanyID = oCTD.ReqCompanyID
                                    oNewCallDetails.ReqCompanyIDGUID = oCTD.ReqCompanyIDGUID
                                    oNewCallDetails.ReqContactID = oCTD.ReqContactID
                                    oNewCallDetails.ReqContactIDGUID = oCTD.ReqContactIDGUID
                                    oNewCallDetails.ReqCompanyName = oCTD.ReqCompanyName
                                    oNewCallDetails.ReqFirstName = oCTD.ReqFirstName
                                    oNewCallDetails.ReqLastName = oCTD.ReqLastName
                                    oNewCallDetails.ReqEmail = oCTD.ReqEmail
                                    oNewCallDetails.ReqPhone = oCTD.ReqPhone
                                    oNewCallDetails.ReqLocation = oCTD.ReqLocation
                                    oNewCallDetails.ReqDepartment = oCTD.ReqDepartment
                                    oNewCallDetails.ReqDivision = oCTD.ReqDivision
                                    oNewCallDetails.ReqComputer = oCTD.ReqComputer
                                    oNewCallDetails.ReqUsername = oCTD.ReqUsername

                                    ' Leaving the loop here keeps this rule's name and data in the
                                    ' ByRef outputs for the caller.
                                    Exit For
                                End If

                            End If
                        Catch ex As Exception
                            WriteToDebugLog(Now & " >> Invalid XML in ApplyTagRoutingRules for """ & strTagRouteRuleName & """: " & ex.Source & " - " & ex.Message)
                        End Try
                    Else
                        ' A rule with a name but null data is skipped entirely, and its data
                        ' output is blanked.
                        strTagRouteRuleData = ""
                    End If

                End If


            Next

        Catch ex As Exception
            ' A failure to query the rules table, or to read its rows, reports no match even if an
            ' earlier row had already matched.
            res = False
            WriteToDebugLog(Now & " >> Error in ApplyTagRoutingRules: " & ex.Source & " - " & ex.Message)
        End Try

        Return res
    End Function


End Class
