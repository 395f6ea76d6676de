' Stores an XML blob of custom free-text fields for one record, identified by a record type and a
' record ID, and logs field-level changes to that record's audit trail. GetCustomFreeTextDetails
' loads the stored text into CustomData and into a parsed XmlDocument. SetCustomFreeTextDetails
' counts existing rows to choose INSERT or UPDATE, then refreshes the XmlDocument after a write
' that touched a row. GenerateAuditLogs compares two such documents field by field and writes one
' audit entry per changed field, through the action class for the record type. RecordTypeID and
' RecordID must be set before loading or saving; SiteID is used only in audit entries.
Option Explicit On
Option Strict On

Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Xml


#Region "Custom Free Text Details"

Public Class CustomFreeTextDetails

#Region "Class Variables"

    Private strConnectionString As String
    Private intRecordTypeID As Integer
    Private intRecordID As Integer
    Private intSiteID As Integer
    Private strCustomData As String
    ''' <summary>
    ''' The document is created empty with the object. A load that finds null CustomData sets it to
    ''' Nothing, and both load and save recreate it before parsing.
    ''' </summary>
    Private xmlCustomData As New XmlDocument

#End Region

#Region "Class Properties"

    Public Overloads Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get

        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property

    Public Overloads Property RecordTypeID() As Integer
        Get
            Return intRecordTypeID
        End Get

        Set(ByVal Value As Integer)
            intRecordTypeID = Value
        End Set
    End Property

    Public Overloads Property RecordID() As Integer
        Get
            Return intRecordID
        End Get

        Set(ByVal Value As Integer)
            intRecordID = Value
        End Set
    End Property

    Public Overloads Property SiteID() As Integer
        Get
            Return intSiteID
        End Get

        Set(ByVal Value As Integer)
            intSiteID = Value
        End Set
    End Property

    Public Overloads Property CustomData() As String
        Get
            Return strCustomData
        End Get

        Set(ByVal Value As String)
            strCustomData = Value
        End Set
    End Property

    ''' <summary>
    ''' This can return Nothing after a load that found null CustomData, so callers should check
    ''' before use.
    ''' </summary>
    Public ReadOnly Property CustomDataXml() As XmlDocument
        Get
            Return xmlCustomData
        End Get
    End Property


#End Region

#Region "Custom Free Text Methods"

    ''' <summary>
    ''' This function clear all user property values
    ''' </summary>
    Public Function Clear() As Boolean

        ' Resets the key and text fields but leaves xmlCustomData and the connection string alone.
        ' CustomDataXml therefore still returns the last parsed document.
        intRecordTypeID = 0
        intRecordID = 0
        intSiteID = 0
        strCustomData = ""

    End Function

    ''' <summary>
    ''' This description gets details for the specific record id and type
    ''' </summary>
    Public Function GetCustomFreeTextDetails() As Boolean

        Dim objSQL As SqlDatabase = New SqlDatabase(strConnectionString)
        Dim blnResults As Boolean = False

        ' Both keys are Integers written straight into the text. For example, type 2 and record 15
        ' give WHERE RecordTypeID = 2 AND RecordID = 15.
        Dim strSQL As String = "SELECT RecordTypeID, RecordID, CustomData FROM tbl_CustomFreeText WHERE RecordTypeID = " & intRecordTypeID.ToString & " AND RecordID = " & intRecordID.ToString
        Dim objDR As SqlDataReader = CType(objSQL.ExecuteReader(System.Data.CommandType.Text, strSQL), SqlDataReader)

        Try

        ' When no row matches, the method returns False and leaves every field as it was.
        If objDR.Read Then

            blnResults = True

            If Not IsDBNull(objDR.Item("RecordTypeID")) Then
                intRecordTypeID = CInt(objDR.Item("RecordTypeID"))
            Else
                intRecordTypeID = 0
            End If

            If Not IsDBNull(objDR.Item("RecordID")) Then
                intRecordID = CInt(objDR.Item("RecordID"))
            Else
                intRecordID = 0
            End If

            If Not IsDBNull(objDR.Item("CustomData")) Then
                strCustomData = CStr(objDR.Item("CustomData"))
                If xmlCustomData Is Nothing Then xmlCustomData = New XmlDocument
                ' LoadXml throws on text that is not well-formed XML. strCustomData has already
                ' taken the new value by then, and the Finally block still closes the reader.
                xmlCustomData.LoadXml(strCustomData)
            Else
                strCustomData = ""
                ' After this, CustomDataXml returns Nothing until the next load or save that
                ' recreates the document.
                xmlCustomData = Nothing
            End If

        End If

        Finally
            objDR.Close()
        End Try

        Return blnResults

    End Function

    ''' <summary>
    ''' Saves CustomData for the current RecordTypeID and RecordID. Returns True when the database
    ''' reports at least one affected row.
    ''' </summary>
    Public Function SetCustomFreeTextDetails() As Boolean

        Dim blnComplete As Boolean = False
        Dim blnInsert As Boolean = True

        Dim objSQL As SqlDatabase = New SqlDatabase(strConnectionString)

        ' The count decides the branch. A count of 0 means insert, and any other count means
        ' update, which rewrites every matching row.
        Dim strSQL As String = "SELECT COUNT(RecordID) AS NumRec FROM tbl_CustomFreeText WHERE RecordTypeID = " & intRecordTypeID.ToString & " AND RecordID = " & intRecordID.ToString
        Dim objDR As SqlDataReader = CType(objSQL.ExecuteReader(System.Data.CommandType.Text, strSQL), SqlDataReader)

        Dim intRecordCount As Integer = 0

        If objDR.Read Then

            intRecordCount = CInt(objDR.Item("NumRec"))

        End If

        If intRecordCount <> 0 Then

            blnInsert = False

        End If

        objDR.Close()
        objDR = Nothing

        Dim objCommand As System.Data.Common.DbCommand

        If blnInsert Then

            Dim strFields As String = "(RecordTypeID, RecordID, CustomData)"
            Dim strValues As String = "(@RecordTypeID, @RecordID, @CustomData)"
            strSQL = "INSERT INTO tbl_CustomFreeText " & strFields & " VALUES " & strValues
            objCommand = objSQL.GetSqlStringCommand(strSQL)

            objSQL.AddInParameter(objCommand, "RecordTypeID", SqlDbType.Int, intRecordTypeID)
            objSQL.AddInParameter(objCommand, "RecordID", SqlDbType.Int, intRecordID)
            ' The value is sent as SqlDbType.Xml, so the text must be acceptable to the server's
            ' xml type.
            objSQL.AddInParameter(objCommand, "CustomData", SqlDbType.Xml, strCustomData)

        Else

            ' Only CustomData changes; the key pair stays in the WHERE clause as literal numbers.
            strSQL = "UPDATE tbl_CustomFreeText SET CustomData = @CustomData WHERE RecordTypeID = " & intRecordTypeID.ToString & " AND RecordID = " & intRecordID.ToString
            objCommand = objSQL.GetSqlStringCommand(strSQL)

            objSQL.AddInParameter(objCommand, "CustomData", SqlDbType.Xml, strCustomData)

        End If

        ' The document is refreshed only after a write that touched a row, so it matches what was
        ' stored. An empty CustomData clears the document instead of being parsed, because LoadXml
        ' rejects empty text. With zero affected rows the method returns False and leaves the
        ' document unchanged.
        If objSQL.ExecuteNonQuery(objCommand) <> 0 Then
            blnComplete = True
            If xmlCustomData Is Nothing Then xmlCustomData = New XmlDocument
            If strCustomData = "" Then
                xmlCustomData.RemoveAll()
            Else
                xmlCustomData.LoadXml(strCustomData)
            End If
        End If

        objSQL = Nothing

        Return blnComplete

    End Function

    ''' <summary>
    ''' Writes an audit entry for each of the 20 custom fields whose text differs between the old
    ''' and new documents, and always returns True. Both documents must be non-Nothing, because each
    ''' is searched by tag name.
    ''' </summary>
    Public Function GenerateAuditLogs(ByVal intHDUserID As Integer, ByVal Subject As String, ByVal oXmlCustomFreeTextOld As XmlDocument, ByVal oXmlCustomFreeTextNew As XmlDocument, ByVal oGlobalSettings As GlobalSettings, Optional ByVal strGeoLocation As String = "") As Boolean

        Dim strLabel As String = String.Empty
        Dim strCustomFreeTextOldValue As String = String.Empty
        Dim strCustomFreeTextNewValue As String = String.Empty
        Dim strLabelValue As String = String.Empty
        Dim iCount As Integer = 1

        ' iCount runs from 1 to 20. For iCount = 3, the label comes from the SysLabels key
        ' SysLabel503 and the compared element is Custom3.
        Do Until iCount > 20

            strLabel = CStr(oGlobalSettings.SysLabels("SysLabel" & (500 + iCount).ToString))

            ' Only the first element with that tag name is compared. A missing element counts as
            ' empty text, so adding a field with an empty value logs nothing.
            If oXmlCustomFreeTextOld.GetElementsByTagName("Custom" & iCount.ToString).Count > 0 Then
                strCustomFreeTextOldValue = oXmlCustomFreeTextOld.GetElementsByTagName("Custom" & iCount.ToString).Item(0).InnerText
            Else
                strCustomFreeTextOldValue = ""
            End If

            If oXmlCustomFreeTextNew.GetElementsByTagName("Custom" & iCount.ToString).Count > 0 Then
                strCustomFreeTextNewValue = oXmlCustomFreeTextNew.GetElementsByTagName("Custom" & iCount.ToString).Item(0).InnerText
            Else
                strCustomFreeTextNewValue = ""
            End If

            If strCustomFreeTextOldValue <> strCustomFreeTextNewValue Then

                ' For example, label Region with old text East and new text West gives: Region
                ' updated from "East" to "West".
                strLabelValue = strLabel & " updated from """ & strCustomFreeTextOldValue & """ to """ & strCustomFreeTextNewValue & """"

                ' Record types other than Incident, Problem and ChangeRequest log nothing,
                ' although the loop still runs through all 20 fields.
                Select Case intRecordTypeID
                    Case ModuleEnums.Record.Incident
                        Dim objActionDetails As New ActionDetails
                        objActionDetails.ConnectionString = strConnectionString
                        objActionDetails.CallID = intRecordID
                        ' The record ID is set on the action object as CallID, or as ProblemID or
                        ' ChangeRequestID below, and is also passed as the first argument.
                        objActionDetails.Update_AuditLog(RecordID, 0, intSiteID, ModuleEnums.ActionType.CustomFreeTextUpdated, intHDUserID, strLabelValue, "", "", "", "", Subject, "", "", 0, 0, 1, 1, strGeoLocation)
                    Case ModuleEnums.Record.Problem
                        Dim objProblemActionDetails As New ProblemActionDetails
                        objProblemActionDetails.ConnectionString = strConnectionString
                        objProblemActionDetails.ProblemID = intRecordID
                        objProblemActionDetails.Update_AuditLog(RecordID, 0, intSiteID, ModuleEnums.ActionType.CustomFreeTextUpdated, intHDUserID, strLabelValue, "", "", "", "", Subject, "", "", 0, 0, 1, 1, strGeoLocation)
                    Case ModuleEnums.Record.ChangeRequest
                        Dim objChangeRequestActionDetails As New ChangeRequestActionDetails
                        objChangeRequestActionDetails.ConnectionString = strConnectionString
                        objChangeRequestActionDetails.ChangeRequestID = intRecordID
                        objChangeRequestActionDetails.Update_AuditLog(RecordID, 0, intSiteID, ModuleEnums.ActionType.CustomFreeTextUpdated, intHDUserID, strLabelValue, "", "", "", "", Subject, "", "", 0, 0, 1, 1, strGeoLocation)
                End Select

            End If

            iCount = iCount + 1

        Loop

        Return True

    End Function

#End Region

End Class

#End Region
