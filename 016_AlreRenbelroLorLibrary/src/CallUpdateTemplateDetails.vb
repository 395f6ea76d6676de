' Holds one row of tbl_CallUpdateTemplates in memory and moves it between its private fields and
' SQL Server through the Enterprise Library SqlDatabase. A caller sets ConnectionString first. To
' load a template, the caller then sets TemplateID and calls GetCallUpdateTemplateDetails, which
' copies every column into the fields. To save, the caller fills the fields and calls
' SetCallTemplateDetails, which builds literal SQL text: TemplateID 0 inserts a new row and reads
' back its key, and any other value updates that row. Both methods share the same fields, so a
' load followed by a save writes back what was read, plus any property changes made in between.
Imports System
Imports System.Data ' ADO data functionality
Imports System.Data.SqlClient ' SQL database functionality
Imports Microsoft.VisualBasic
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

'
' CallUpdateTemplateDetails class
Public Class CallUpdateTemplateDetails
    ''' <summary>
    ''' Passed to a new SqlDatabase by both database methods, so it must be set before either is
    ''' called.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' Zero tells SetCallTemplateDetails to insert a new row, and after a successful insert this
    ''' holds the new key. GetCallUpdateTemplateDetails reads it as the row to load.
    ''' </summary>
    Private intTemplateID As Integer
    Private strTemplateName As String
    ''' <summary>
    ''' Filled only by GetCallUpdateTemplateDetails. SetCallTemplateDetails never writes these two
    ''' values and stamps the columns from Now instead.
    ''' </summary>
    Private datDateEntered As Date
    Private datLastUpdated As Date

    Private strMailTo As String
    Private strMailCc As String
    Private strMailBcc As String
    Private strSubject As String
    Private strBody As String
    Private intUpdateTypeID As Integer
    Private intCallStatusID As Integer
    Private intSignatureID As Integer
    Private intCommentsToSolution As Integer
    Private blnClosedConfirmation As Boolean
    Private intClosureTypeID As Integer

    '
    ' CallUpdateTemplateDetails class properties
    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal Value As String)
            strConnectionString = Value
        End Set
    End Property
    Public Property TemplateID() As Integer
        Get
            Return intTemplateID
        End Get
        Set(ByVal Value As Integer)
            intTemplateID = Value
        End Set
    End Property

    Public Property TemplateName() As String
        Get
            Return strTemplateName
        End Get
        Set(ByVal Value As String)
            strTemplateName = Value
        End Set
    End Property

    Public Property MailTo() As String
        Get
            Return strMailTo
        End Get
        Set(ByVal Value As String)
            strMailTo = Value
        End Set
    End Property
    Public Property MailCc() As String
        Get
            Return strMailCc
        End Get
        Set(ByVal Value As String)
            strMailCc = Value
        End Set
    End Property
    Public Property MailBcc() As String
        Get
            Return strMailBcc
        End Get
        Set(ByVal Value As String)
            strMailBcc = Value
        End Set
    End Property
    Public Property Subject() As String
        Get
            Return strSubject
        End Get
        Set(ByVal Value As String)
            strSubject = Value
        End Set
    End Property
    Public Property Body() As String
        Get
            Return strBody
        End Get
        Set(ByVal Value As String)
            strBody = Value
        End Set
    End Property
    Public Property UpdateTypeID() As Integer
        Get
            Return intUpdateTypeID
        End Get
        Set(ByVal Value As Integer)
            intUpdateTypeID = Value
        End Set
    End Property
    Public Property CallStatusID() As Integer
        Get
            Return intCallStatusID
        End Get
        Set(ByVal Value As Integer)
            intCallStatusID = Value
        End Set
    End Property
    Public Property SignatureID() As Integer
        Get
            Return intSignatureID
        End Get
        Set(ByVal Value As Integer)
            intSignatureID = Value
        End Set
    End Property
    Public Property CommentsToSolution() As Integer
        Get
            Return intCommentsToSolution
        End Get
        Set(ByVal Value As Integer)
            intCommentsToSolution = Value
        End Set
    End Property
    Public Property ClosedConfirmation() As Boolean
        Get
            Return blnClosedConfirmation
        End Get
        Set(ByVal Value As Boolean)
            blnClosedConfirmation = Value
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
    Public Property ClosureTypeID() As Integer
        Get
            Return intClosureTypeID
        End Get
        Set(ByVal Value As Integer)
            intClosureTypeID = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds an INSERT or UPDATE from the fields, runs it and returns the template's key. The
    ''' returned key is also kept in TemplateID, so a second call after an insert updates that row
    ''' instead of inserting another.
    ''' </summary>
    Public Function SetCallTemplateDetails() As Integer
        Dim strDBColumns As String = ""
        Dim strDBValues As String = ""
        Dim sqlCommand As String = ""

        ' A nonzero ID that matches no row still takes the UPDATE path, which then changes nothing
        ' and returns the ID as it was.
        If intTemplateID = 0 Then
            ' New template
            strDBColumns = "(TemplateName, DateEntered, LastUpdated, UpdateTypeID, CallStatusID, MailTo, MailCc, MailBcc, " & _
                            "Subject, Body, SignatureID, CommentsToSolution, ClosedConfirmation, ClosureTypeID)"
            ' Apostrophes in each text value are doubled so the value stays inside its N'...'
            ' literal. A field never set is Nothing; Replace returns Nothing for it, and the
            ' concatenation writes that as an empty string. Both time columns get the local time,
            ' formatted with the invariant culture so the separators are slashes and colons
            ' whatever the thread's culture.
            strDBValues = "(N'" & Replace(strTemplateName, "'", "''") & "', " & _
                            "'" & Now().ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                            "'" & Now().ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                             intUpdateTypeID.ToString & ", " & intCallStatusID.ToString & ", " & _
                                "N'" & Replace(strMailTo, "'", "''") & "', " & _
                                "N'" & Replace(strMailCc, "'", "''") & "', " & _
                                "N'" & Replace(strMailBcc, "'", "''") & "', " & _
                                "N'" & Replace(strSubject, "'", "''") & "', " & _
                                "N'" & Replace(strBody, "'", "''") & "', " & _
                                intSignatureID.ToString & ", " & _
                                intCommentsToSolution.ToString & ", "
            ' The Boolean is written as a 1 or 0 literal.
            If blnClosedConfirmation Then strDBValues &= "1" Else strDBValues &= "0"

            strDBValues &= ", " & intClosureTypeID & ")"
            ' The SELECT after the INSERT runs in the same batch and returns the row whose
            ' TemplateID equals @@IDENTITY, which gives the reader the new key.
            sqlCommand = "INSERT INTO tbl_CallUpdateTemplates " & _
                            strDBColumns & " VALUES " & strDBValues & "; SELECT TemplateID FROM tbl_CallUpdateTemplates WHERE (TemplateID = @@IDENTITY)"
        Else
            ' Update template details
            sqlCommand = "UPDATE tbl_CallUpdateTemplates " & _
                             "Set TemplateName = N'" & Replace(strTemplateName, "'", "''") & "', " & _
                                "LastUpdated = '" & Now().ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                                "UpdateTypeID = " & intUpdateTypeID.ToString & ", " & _
                                "CallStatusID = " & intCallStatusID.ToString & ", " & _
                                "MailTo = N'" & Replace(strMailTo, "'", "''") & "', " & _
                                "MailCc = N'" & Replace(strMailCc, "'", "''") & "', " & _
                                "MailBcc = N'" & Replace(strMailBcc, "'", "''") & "', " & _
                                "Subject = N'" & Replace(strSubject, "'", "''") & "', " & _
                                "Body = N'" & Replace(strBody, "'", "''") & "', " & _
                                "SignatureID = " & intSignatureID.ToString & ", " & _
                                "CommentsToSolution = " & intCommentsToSolution & ", "

            ' DateEntered is not in this SET list, so an update keeps the creation time and only
            ' LastUpdated moves to the current time.
            If blnClosedConfirmation Then sqlCommand &= "ClosedConfirmation = 1, " Else sqlCommand &= "ClosedConfirmation = 0, "
            sqlCommand &= "ClosureTypeID = " & intClosureTypeID
            ' This WHERE limits the update to one template. An UPDATE returns no rows, so the read
            ' below finds nothing and the existing TemplateID is returned.
            sqlCommand &= " WHERE TemplateID = " & intTemplateID.ToString()
        End If

        ' *** Now execute the query as SQL query
        Dim objSQLqry As New SqlDatabase(strConnectionString)
        Dim objResult As System.Data.SqlClient.SqlDataReader
        ' Both paths use ExecuteReader so that the trailing SELECT of the insert can be read.
        objResult = objSQLqry.ExecuteReader(CommandType.Text, sqlCommand)
        ' The column value is assigned to the Integer field by late conversion. If no row comes
        ' back, the field keeps its old value, so an insert whose key is not read returns 0.
        If objResult.Read Then intTemplateID = objResult.Item("TemplateID")
        objResult.Close()
        objResult = Nothing

        Return intTemplateID
    End Function

    ''' <summary>
    ''' Loads the row keyed by TemplateID into the fields and returns True. If no row matches, it
    ''' returns False and every field keeps its old value. Only the first row read is used.
    ''' </summary>
    Public Function GetCallUpdateTemplateDetails() As Boolean
        Dim objSQLqry As New SqlDatabase(strConnectionString)
        Dim objResult As System.Data.SqlClient.SqlDataReader
        Dim sqlCommand As String = ""
        Dim blnCallTemplate As Boolean = False

        sqlCommand = "SELECT TemplateName, DateEntered, LastUpdated, UpdateTypeID, CallStatusID, MailTo, MailCc, " & _
                            "MailBcc, Subject, Body, SignatureID, CommentsToSolution, ClosedConfirmation, " & _
                            "ClosureTypeID " & _
                       "FROM tbl_CallUpdateTemplates " & _
                       "WHERE TemplateID = " & intTemplateID.ToString()
        objResult = objSQLqry.ExecuteReader(CommandType.Text, sqlCommand)

        If objResult.Read Then
            blnCallTemplate = True

            ' Each column is tested for DBNull first, because converting DBNull to a String,
            ' Integer, Date or Boolean field throws. Nulls become an empty string, 0 or False, and
            ' for the two dates Nothing, which for a Date is its minimum value.
            If Not IsDBNull(objResult.Item("TemplateName")) Then
                strTemplateName = objResult.Item("TemplateName")
            Else
                strTemplateName = ""
            End If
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
            If Not IsDBNull(objResult.Item("UpdateTypeID")) Then
                intUpdateTypeID = objResult.Item("UpdateTypeID")
            Else
                intUpdateTypeID = 0
            End If
            If Not IsDBNull(objResult.Item("CallStatusID")) Then
                intCallStatusID = objResult.Item("CallStatusID")
            Else
                intCallStatusID = 0
            End If
            If Not IsDBNull(objResult.Item("MailTo")) Then
                strMailTo = objResult.Item("MailTo")
            Else
                strMailTo = ""
            End If
            If Not IsDBNull(objResult.Item("MailCc")) Then
                strMailCc = objResult.Item("MailCc")
            Else
                strMailCc = ""
            End If
            If Not IsDBNull(objResult.Item("MailBcc")) Then
                strMailBcc = objResult.Item("MailBcc")
            Else
                strMailBcc = ""
            End If
            If Not IsDBNull(objResult.Item("Subject")) Then
                strSubject = objResult.Item("Subject")
            Else
                strSubject = ""
            End If
            If Not IsDBNull(objResult.Item("Body")) Then
                strBody = objResult.Item("Body")
            Else
                strBody = ""
            End If
            If Not IsDBNull(objResult.Item("SignatureID")) Then
                intSignatureID = objResult.Item("SignatureID")
            Else
                intSignatureID = 0
            End If
            If Not IsDBNull(objResult.Item("CommentsToSolution")) Then
                intCommentsToSolution = objResult.Item("CommentsToSolution")
            Else
                intCommentsToSolution = 0
            End If
            If Not IsDBNull(objResult.Item("ClosedConfirmation")) Then
                ' The bit column is converted to Boolean by late binding.
                blnClosedConfirmation = objResult.Item("ClosedConfirmation")
            Else
                blnClosedConfirmation = False
            End If
            If Not IsDBNull(objResult.Item("ClosureTypeID")) Then
                intClosureTypeID = objResult.Item("ClosureTypeID")
            Else
                intClosureTypeID = 0
            End If
        End If
        '  Close the recordset
        objResult.Close()
        objResult = Nothing

        Return blnCallTemplate
    End Function

End Class
