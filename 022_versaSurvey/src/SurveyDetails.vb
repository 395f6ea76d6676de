' Loads a survey form's settings, reads back stored answers, builds the SQL text for a
' per-response report, and stores answers parsed from an XML payload. Instance fields carry state
' between calls: FormID, ResponseID, ResponseGUID and InstanceID select the rows the read methods
' look at, and ConnectionString must be set first because every database method builds a new
' SqlDatabase from it. Writing is driven by XMLResponseCreation, which asks GetNextInstanceID for
' a fresh instance number for each Form element and then calls SaveQuestionResponse once per
' Question child. Answers live in tbl_VSCTResponses, keyed by an integer ResponseID, or in
' tbl_VSCTResponsesGUID, keyed by a GUID.
Imports System.Web
Imports System.Xml
Imports Microsoft.VisualBasic
Imports AlreRen.belroLor.Library
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Public Class SurveyDetails

#Region "Properties"
    ''' <summary>
    ''' Read by GetFormDetails and both response lookups. GenerateReport ignores it and uses its own
    ''' FormID argument instead.
    ''' </summary>
    Private _intFormID As Integer
    Property FormID() As Integer
        Get
            Return _intFormID
        End Get
        Set(ByVal Value As Integer)
            _intFormID = Value
        End Set
    End Property

    Private _strFormName As String
    Property FormName() As String
        Get
            Return _strFormName
        End Get
        Set(ByVal Value As String)
            _strFormName = Value
        End Set
    End Property

    Private _strFormDescription As String
    Property FormDescription() As String
        Get
            Return _strFormDescription
        End Get
        Set(ByVal Value As String)
            _strFormDescription = Value
        End Set
    End Property

    Private _strNotes As String
    Property Notes() As String
        Get
            Return _strNotes
        End Get
        Set(ByVal Value As String)
            _strNotes = Value
        End Set
    End Property

    Private _strHeaderTemplate As String
    Property HeaderTemplate() As String
        Get
            Return _strHeaderTemplate
        End Get
        Set(ByVal Value As String)
            _strHeaderTemplate = Value
        End Set
    End Property

    Private _strFooterTemplate As String
    Property FooterTemplate() As String
        Get
            Return _strFooterTemplate
        End Get
        Set(ByVal Value As String)
            _strFooterTemplate = Value
        End Set
    End Property

    Private _intCreatedBy As Integer
    Property CreatedBy() As Integer
        Get
            Return _intCreatedBy
        End Get
        Set(ByVal Value As Integer)
            _intCreatedBy = Value
        End Set
    End Property

    Private _intUpdatedBy As Integer
    Property UpdatedBy() As Integer
        Get
            Return _intUpdatedBy
        End Get
        Set(ByVal Value As Integer)
            _intUpdatedBy = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Date.MinValue and keeps its earlier value when GetFormDetails reads a null
    ''' DateEntered.
    ''' </summary>
    Private _datDateEntered As Date = Nothing
    Property DateEntered() As Date
        Get
            Return _datDateEntered
        End Get
        Set(ByVal Value As Date)
            _datDateEntered = Value
        End Set
    End Property

    ''' <summary>
    ''' Like DateEntered, this is left unchanged when the stored LastUpdated is null.
    ''' </summary>
    Private _datLastUpdated As Date = Nothing
    Property LastUpdated() As Date
        Get
            Return _datLastUpdated
        End Get
        Set(ByVal Value As Date)
            _datLastUpdated = Value
        End Set
    End Property

    Private _blnShowUsernameInResults As Boolean
    Property ShowUsernameInResults() As Boolean
        Get
            Return _blnShowUsernameInResults
        End Get
        Set(ByVal Value As Boolean)
            _blnShowUsernameInResults = Value
        End Set
    End Property

    Private _blnAllowMultipleResponses As Boolean
    Property AllowMultipleResponses() As Boolean
        Get
            Return _blnAllowMultipleResponses
        End Get
        Set(ByVal Value As Boolean)
            _blnAllowMultipleResponses = Value
        End Set
    End Property

    Private _blnSecure As Boolean = False
    Property Secure() As Boolean
        Get
            Return _blnSecure
        End Get
        Set(ByVal Value As Boolean)
            _blnSecure = Value
        End Set
    End Property

    Private _blnPublish As Boolean
    Property Publish() As Boolean
        Get
            Return _blnPublish
        End Get
        Set(ByVal Value As Boolean)
            _blnPublish = Value
        End Set
    End Property

    ''' <summary>
    ''' GetQuestionResponseByID filters on this only while ResponseGUID is Guid.Empty.
    ''' </summary>
    Private _intResponseID As Integer
    Property ResponseID() As Integer
        Get
            Return _intResponseID
        End Get
        Set(ByVal Value As Integer)
            _intResponseID = Value
        End Set
    End Property

    ''' <summary>
    ''' Guid.Empty by default. Any other value makes GetQuestionResponseByID match on the GUID
    ''' instead of ResponseID, and GetQuestionResponseByGUID always filters on it.
    ''' </summary>
    Private _guidResponseGUID As Guid
    Property ResponseGUID() As Guid
        Get
            Return _guidResponseGUID
        End Get
        Set(ByVal Value As Guid)
            _guidResponseGUID = Value
        End Set
    End Property

    Private _intQuestionID As Integer
    Property QuestionID() As Integer
        Get
            Return _intQuestionID
        End Get
        Set(ByVal Value As Integer)
            _intQuestionID = Value
        End Set
    End Property

    ''' <summary>
    ''' The lookups add an InstanceID filter only when this is above zero. Zero or less lets any
    ''' instance of the answer match.
    ''' </summary>
    Private _intInstanceID As Integer
    Property InstanceID() As Integer
        Get
            Return _intInstanceID
        End Get
        Set(ByVal Value As Integer)
            _intInstanceID = Value
        End Set
    End Property

    ''' <summary>
    ''' Both lookup methods overwrite this, so it holds the last answer read and is also their
    ''' return value.
    ''' </summary>
    Private _strResponse As String
    Property Response() As String
        Get
            Return _strResponse
        End Get
        Set(ByVal Value As String)
            _strResponse = Value
        End Set
    End Property

    ''' <summary>
    ''' Every method that touches the database passes this to a new SqlDatabase, so it must be set
    ''' before any of them is called.
    ''' </summary>
    Private strConnect As String = String.Empty
    Public Property ConnectionString() As String
        Get
            Return strConnect
        End Get
        Set(ByVal Value As String)
            strConnect = Value
        End Set
    End Property

    ''' <summary>
    ''' Scratch text shared by all methods, holding the SQL of the last statement built. Each call
    ''' replaces it.
    ''' </summary>
    Private strSQL As String
#End Region

#Region "Form Methods"
    ''' <summary>
    ''' Reads the first tbl_VSCTForms row for FormID into the fields and returns True only if such a
    ''' row exists. When there is none, every field keeps its previous value. Null text columns
    ''' become "", Secure falls back to False, and Publish, DateEntered and LastUpdated keep their
    ''' old values when null.
    ''' </summary>
    Public Function GetFormDetails() As Boolean
        Dim blnSuccess As Boolean = False
        Dim objversaSurveyDB As New SqlDatabase(strConnect)
        strSQL = "Select * From tbl_VSCTForms Where FormID = " & _intFormID
        Dim srdReader As SqlDataReader = objversaSurveyDB.ExecuteReader(CommandType.Text, strSQL)
        ' Only the first row is read, so at most one form record is applied.
        If srdReader.Read Then
            blnSuccess = True
            If Not IsDBNull(srdReader.Item("FormName")) Then
                _strFormName = srdReader.Item("FormName")
            Else
                _strFormName = ""
            End If
            If Not IsDBNull(srdReader.Item("FormDescription")) Then
                _strFormDescription = srdReader.Item("FormDescription")
            Else
                _strFormDescription = ""
            End If
            If Not IsDBNull(srdReader.Item("Notes")) Then
                _strNotes = srdReader.Item("Notes")
            Else
                _strNotes = ""
            End If
            If Not IsDBNull(srdReader.Item("HeaderTemplate")) Then
                _strHeaderTemplate = srdReader.Item("HeaderTemplate")
            Else
                _strHeaderTemplate = ""
            End If
            If Not IsDBNull(srdReader.Item("FooterTemplate")) Then
                _strFooterTemplate = srdReader.Item("FooterTemplate")
            Else
                _strFooterTemplate = ""
            End If
            If Not IsDBNull(srdReader.Item("Notes")) Then
                _strNotes = srdReader.Item("Notes")
            Else
                _strNotes = ""
            End If
            ' There is no Else here, so a null Publish leaves whatever a previous load or the
            ' property setter stored.
            If Not IsDBNull(srdReader.Item("Publish")) Then
                _blnPublish = srdReader.Item("Publish")
            End If
            If Not IsDBNull(srdReader.Item("Secure")) Then
                _blnSecure = srdReader.Item("Secure")
            Else
                _blnSecure = False
            End If
            If Not IsDBNull(srdReader.Item("DateEntered")) Then
                _datDateEntered = srdReader.Item("DateEntered")
            End If
            If Not IsDBNull(srdReader.Item("LastUpdated")) Then
                _datLastUpdated = srdReader.Item("LastUpdated")
            End If
        End If
        srdReader.Close()
        srdReader = Nothing

        Return blnSuccess
    End Function
#End Region

#Region "Responses Methods"

    ''' <summary>
    ''' Returns one stored answer from tbl_VSCTResponses for the current FormID and the QuestionID
    ''' argument, which shadows the QuestionID property. The respondent key is chosen by
    ''' ResponseGUID: Guid.Empty means match the integer ResponseID, otherwise match the GUID text.
    ''' A missing row or a null Response gives "".
    ''' </summary>
    Public Function GetQuestionResponseByID(ByVal QuestionID As Integer) As String
        Dim objversaSurveyDB As New SqlDatabase(strConnect)

        strSQL = "Select Response From tbl_VSCTResponses WHERE FormID = " & _intFormID & _
                    " AND QuestionID = " & QuestionID
        If _guidResponseGUID.Equals(Guid.Empty) Then
            strSQL = strSQL & " AND ResponseID = " & _intResponseID
        Else
            strSQL = strSQL & " AND ResponseGUID = '" & _guidResponseGUID.ToString & "'"
        End If


        ' Without an instance filter, several instances can match, and the first row the server
        ' returns is the one used.
        If Me.InstanceID > 0 Then
            strSQL = strSQL & " AND InstanceID = " & _intInstanceID
        End If


        Dim srdReader As SqlDataReader
        srdReader = objversaSurveyDB.ExecuteReader(CommandType.Text, strSQL)
        ' Cleared before reading so that a miss returns "" rather than the previous call's answer.
        _strResponse = ""
        If srdReader.Read Then
            If Not IsDBNull(srdReader.Item("Response")) Then
                _strResponse = srdReader.Item("Response")
            End If
        End If
        srdReader.Close()
        srdReader = Nothing

        Return _strResponse
    End Function

    ''' <summary>
    ''' Same lookup as GetQuestionResponseByID, but against tbl_VSCTResponsesGUID and always keyed
    ''' by ResponseGUID. ResponseID plays no part here.
    ''' </summary>
    Public Function GetQuestionResponseByGUID(ByVal QuestionID As Integer) As String
        _strResponse = ""
        Dim objversaSurveyDB As New SqlDatabase(strConnect)

        strSQL = "Select Response From tbl_VSCTResponsesGUID WHERE " & _
                    "FormID = " & _intFormID & " AND QuestionID = " & QuestionID & _
                    " AND ResponseGUID = '" & _guidResponseGUID.ToString & "'"

        If Me.InstanceID > 0 Then
            strSQL = strSQL & " AND InstanceID = " & _intInstanceID
        End If

        Dim srdReader As SqlDataReader
        srdReader = objversaSurveyDB.ExecuteReader(CommandType.Text, strSQL)
        If srdReader.Read Then
            If Not IsDBNull(srdReader.Item("Response")) Then
                _strResponse = srdReader.Item("Response")
            End If
        End If
        srdReader.Close()
        srdReader = Nothing
        objversaSurveyDB = Nothing

        Return _strResponse
    End Function

    ''' <summary>
    ''' Builds and returns, without running, a SELECT that gives one row per response with one or
    ''' more columns per question of the given form. Only the question list is read here. Questions
    ''' come in SeqOrder, and those with ResponseTypeID 1 are left out. Each included question gets
    ''' a column number starting at 1, used in the aliases, e.g. [Response3] for the third. Returns
    ''' "" when the form has no included questions.
    ''' </summary>
    Public Function GenerateReport(ByVal FormID As Integer) As String
        Dim strSQLFields As String = ""
        Dim i As Integer
        Dim intResponseTypeID As Integer

        Dim objversaSurveyDB As New SqlDatabase(strConnect)
        strSQL = "Select * From tbl_VSCTQuestions Where FormID = " & FormID.ToString & " AND ResponseTypeID <> 1 Order By SeqOrder"
        'Build Dataset Columns
        Dim Question As String = ""
        ' The starting value is always replaced by the first row read before it is used.
        Dim intQuestionID As Integer = 1
        Dim strChoices As String()
        Dim strChoiceFormat As String = ""
        Dim blnAdditionalField As Boolean = False

        Dim QuestionReader As SqlDataReader = objversaSurveyDB.ExecuteReader(CommandType.Text, strSQL)

        Dim strColumDef As String = String.Empty
        Dim intColID As Integer = 0
        While QuestionReader.Read
            Question = QuestionReader("Question")
            intQuestionID = QuestionReader("QuestionID")
            intResponseTypeID = QuestionReader("ResponseTypeID")

            ' Numbering follows the included questions only, so skipped type-1 questions leave no
            ' gaps.
            intColID = intColID + 1

            strColumDef = strColumDef & "<column visible=""true"" id=""" & intColID.ToString & """>" & Question & "</column>"

            ' Each branch adds a subquery that picks the answer matching the outer row A by
            ' FormID, ResponseID, InstanceID and question. The type decides the cast: 5 Decimal, 6
            ' Money, 7 DateTime, 8 Bit, everything else Nvarchar(4000). Type 4 depends on
            ' ChoiceFormat.
            Select Case intResponseTypeID
                Case 4 'Multiple Choice
                    ' Choices may be separated by pipes or line breaks. Line breaks are turned
                    ' into pipes before splitting, so "Red|Blue" + CRLF + "Green" gives Red, Blue,
                    ' Green. Single quotes are doubled so that each label can sit inside a SQL
                    ' string literal.
                    strChoices = Split(Replace(Replace(QuestionReader("Choices"), "'", "''"), vbCrLf, "|"), "|")
                    strChoiceFormat = QuestionReader("ChoiceFormat")

                    If Not IsDBNull(QuestionReader("AdditionalField")) Then
                        blnAdditionalField = QuestionReader("AdditionalField")
                    Else
                        blnAdditionalField = False
                    End If

                    ' For checkboxes, ResponseIndex is a bit mask, and choice i (counted from 0)
                    ' is ticked when bit 2^i is set. Each choice yields a label column and a Bit
                    ' column, suffixed _col_n with n = i + 1. With three choices and ResponseIndex
                    ' 5 (binary 101), choices 1 and 3 read as 1 and choice 2 as 0. The alias
                    ' prefix is the ChoiceFormat text exactly as stored.
                    If String.Compare(strChoiceFormat, "CHECKBOX", True) = 0 Then
                        For i = 0 To strChoices.Length - 1
                            strSQLFields = strSQLFields & vbCrLf & "'" & strChoices(i) & "'" & "  " & "As [" & strChoiceFormat & "_" & intColID.ToString & "_" & i + 1 & "], " & "(SELECT CASE WHEN POWER(2," & i & ") & ResponseIndex = 0 THEN CAST(0 As Bit) ELSE CAST(1 As Bit) END FROM tbl_VSCTResponses WHERE FormID = " & FormID & " AND ResponseID = A.ResponseID AND QuestionID = " & intQuestionID & " And InstanceID = A.InstanceID" & ") As [" & strChoiceFormat & "_Picked_" & intColID.ToString & "_" & i + 1 & "], "
                        Next
                        ' The "Others" option takes the bit just past the last choice. With three
                        ' choices, it tests POWER(2,3) = 8 and gets suffix 4.
                        If blnAdditionalField Then
                            strSQLFields = strSQLFields & vbCrLf & "'Others'" & "  " & "As [" & strChoiceFormat & "_" & intColID.ToString & "_" & strChoices.Length + 1 & "], " & "(SELECT CASE WHEN POWER(2," & strChoices.Length & ") & ResponseIndex = 0 THEN CAST(0 As Bit) ELSE CAST(1 As Bit) END FROM tbl_VSCTResponses WHERE FormID = " & FormID & " AND ResponseID = A.ResponseID AND ResponseGUID = A.ResponseGUID AND QuestionID = " & intQuestionID & " And InstanceID = A.InstanceID" & ") As [" & strChoiceFormat & "_Picked_" & intColID.ToString & "_" & strChoices.Length + 1 & "], "
                        End If
                    Else
                        ' Other choice formats store the chosen text itself, so one column returns
                        ' it, cut to 1000 characters.
                        strSQLFields = strSQLFields & vbCrLf & "(Select CAST(Response As Nvarchar(1000)) FROM tbl_VSCTResponses WHERE FormID = " & FormID & " AND ResponseID = A.ResponseID AND ResponseGUID = A.ResponseGUID AND QuestionID = " & intQuestionID & " And InstanceID = A.InstanceID) As [Response" & intColID.ToString & "], "
                    End If
                Case 5
                    ' The answer is narrowed to 20 characters and then cast to Decimal, so the
                    ' stored text must be a number for the cast to succeed.
                    strSQLFields = strSQLFields & vbCrLf & "(Select CAST(CAST(Response As Nvarchar(20)) As Decimal) From tbl_VSCTResponses WHERE FormID = " & FormID & " AND ResponseID = A.ResponseID AND ResponseGUID = A.ResponseGUID AND QuestionID = " & intQuestionID & " And InstanceID = A.InstanceID) As [Response" & intColID.ToString & "], "
                Case 6
                    strSQLFields = strSQLFields & vbCrLf & "(Select CAST(Response As Money) From tbl_VSCTResponses WHERE FormID = " & FormID & " AND ResponseID = A.ResponseID AND ResponseGUID = A.ResponseGUID AND QuestionID = " & intQuestionID & " And InstanceID = A.InstanceID) As [Response" & intColID.ToString & "], "
                Case 7
                    strSQLFields = strSQLFields & vbCrLf & "(Select CAST(Response As DateTime) From tbl_VSCTResponses WHERE FormID = " & FormID & " AND ResponseID = A.ResponseID AND ResponseGUID = A.ResponseGUID AND QuestionID = " & intQuestionID & " And InstanceID = A.InstanceID) As [Response" & intColID.ToString & "], "
                Case 8
                    ' Only the first character is kept before the Bit cast, so "1…" gives 1 and
                    ' "0…" gives 0.
                    strSQLFields = strSQLFields & vbCrLf & "(Select CAST(CAST(Response As varchar(1)) As Bit) From tbl_VSCTResponses WHERE FormID = " & FormID & " AND ResponseID = A.ResponseID AND ResponseGUID = A.ResponseGUID AND QuestionID = " & intQuestionID & " And InstanceID = A.InstanceID) As [Response" & intColID.ToString & "], "
                Case Else
                    strSQLFields = strSQLFields & vbCrLf & "(Select CAST(Response As Nvarchar(4000)) From tbl_VSCTResponses WHERE FormID = " & FormID & " AND ResponseID = A.ResponseID AND ResponseGUID = A.ResponseGUID AND QuestionID = " & intQuestionID & " And InstanceID = A.InstanceID) As [Response" & intColID.ToString & "], "
            End Select

        End While

        QuestionReader.Close()
        QuestionReader = Nothing

        If strSQLFields <> "" Then
            ' Every fragment ends in ", ", and cutting two characters removes the final comma so
            ' the field list stays valid.
            strSQLFields = Left(strSQLFields, Len(strSQLFields) - 2) 'Chop the last two characters off

            ' A holds one row per answered question, so one response appears several times in the
            ' join. DISTINCT folds those repeats, since the correlated columns are the same for
            ' each. The newest LastUpdated comes first.
            strSQLFields = "Select DISTINCT " & strSQLFields & ", DateEntered, LastUpdated FROM tbl_VSCTResponses A" & vbCrLf &
            "INNER JOIN tbl_VSCTFormStatus ON tbl_VSCTFormStatus.ResponseID = A.ResponseID AND tbl_VSCTFormStatus.ResponseGUID = A.ResponseGUID " &
            " WHERE A.FormID = " & FormID.ToString & vbCrLf &
            " Order By LastUpdated DESC" & vbCrLf

        End If

        Return strSQLFields
    End Function
#End Region


#Region "XML Processing"
    ''' <summary>
    ''' Expects an element named versaSCT whose Form children carry useguid, formid, responseid and
    ''' instanceid attributes, matched without regard to case. Each Form holds Question elements
    ''' with a questionid attribute. Attribute text is converted implicitly, so formid and
    ''' instanceid must be integer text and useguid must convert to Boolean, e.g. "True". Children
    ''' with other names are skipped.
    ''' </summary>
    Public Sub XMLResponseCreation(ByVal RawXMLData As String)
        Dim xmlDoc As New XmlDocument
        ' Without a resolver, the parser does not fetch external DTDs or entities referenced by
        ' the payload.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(RawXMLData)

        ' Uses the first versaSCT element found anywhere in the document. If there is none,
        ' Item(0) is Nothing and reading ChildNodes throws.
        Dim elementsToProcess As XmlNodeList = xmlDoc.GetElementsByTagName("versaSCT").Item(0).ChildNodes
        For Each node As XmlNode In elementsToProcess
            If String.Compare(node.Name, "Form", True) = 0 Then
                ' Declared inside the loop, so each Form starts from defaults. intQuestionID is
                ' not reset per Question, though, so a Question without questionid is saved under
                ' the previous question's ID, or 0 if it is the first.
                Dim UseGUID As Boolean = False
                Dim intFormID As Integer = 0
                Dim strResponseID As String = ""
                Dim intInstanceID As Integer = 0
                Dim intQuestionID As Integer = 0
                Dim strResponse As String = ""

                Dim att As XmlAttribute
                Dim atts As XmlAttributeCollection = node.Attributes
                For Each att In atts
                    If String.Compare(att.Name, "useguid", True) = 0 Then
                        UseGUID = att.InnerText
                    End If
                    If String.Compare(att.Name, "formid", True) = 0 Then
                        intFormID = att.InnerText
                    End If
                    If String.Compare(att.Name, "responseid", True) = 0 Then
                        strResponseID = att.InnerText
                    End If
                    If String.Compare(att.Name, "instanceid", True) = 0 Then
                        intInstanceID = att.InnerText
                    End If
                Next

                ' The instanceid attribute is an offset added to the next free number. With a
                ' stored maximum of 3, an attribute of 0 gives 4 and an attribute of 2 gives 6.
                ' With no stored rows and no attribute, the result is 1.
                Dim QuestionNodes As XmlNodeList = node.ChildNodes
                'Get new instanceID by looking up previous max instanceID
                intInstanceID = GetNextInstanceID(intFormID, strResponseID, UseGUID) + intInstanceID

                ' Every Question of one Form is saved with the same instance number, which groups
                ' them as one submission.
                For Each QuestionNode As XmlNode In QuestionNodes
                    If String.Compare(QuestionNode.Name, "Question", True) = 0 Then
                        Dim att2 As XmlAttribute
                        Dim atts2 As XmlAttributeCollection = QuestionNode.Attributes
                        For Each att2 In atts2
                            If String.Compare(att2.Name, "questionid", True) = 0 Then
                                intQuestionID = att2.InnerText
                            End If
                        Next

                        ' InnerXml keeps markup and escapes, so an answer "A & B" is stored as "A
                        ' &amp; B", and child elements are stored as tags.
                        strResponse = QuestionNode.InnerXml
                        ' Each answer is written with its own INSERT, in document order.
                        SaveQuestionResponse(intFormID, strResponseID, intQuestionID, intInstanceID, strResponse, UseGUID)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Inserts one answer row. UseGUID picks both the table and how ResponseID is read: as a GUID
    ''' string for tbl_VSCTResponsesGUID, or as integer text for tbl_VSCTResponses. A string in the
    ''' wrong form throws before anything is sent. All values go in as command parameters, and
    ''' Response is sent as NText.
    ''' </summary>
    Function SaveQuestionResponse(ByVal FormID As Integer, ByVal ResponseID As String, ByVal QuestionID As Integer, _
                                  ByVal InstanceID As Integer, ByVal Response As String, Optional ByVal UseGUID As Boolean = False) As Boolean
        Dim strFields As String
        Dim strValues As String

        Dim objversaSurveyDB As New SqlDatabase(strConnect)

        Dim objversaSurveyDBCommand As System.Data.Common.DbCommand

        If UseGUID Then
            strFields = "(FormID, ResponseGUID, QuestionID, InstanceID, Response)"
            strValues = "(@FormID, @ResponseGUID, @QuestionID, @InstanceID, @Response)"
            strSQL = "INSERT INTO tbl_VSCTResponsesGUID " & strFields & " Values " & strValues
            objversaSurveyDBCommand = objversaSurveyDB.GetSqlStringCommand(strSQL)
            objversaSurveyDB.AddInParameter(objversaSurveyDBCommand, "FormID", SqlDbType.Int, FormID)
            ' New Guid throws FormatException unless ResponseID is in a recognised GUID format.
            objversaSurveyDB.AddInParameter(objversaSurveyDBCommand, "ResponseGUID", SqlDbType.UniqueIdentifier, New Guid(ResponseID))
            objversaSurveyDB.AddInParameter(objversaSurveyDBCommand, "QuestionID", SqlDbType.Int, QuestionID)
            objversaSurveyDB.AddInParameter(objversaSurveyDBCommand, "InstanceID", SqlDbType.Int, InstanceID)
            objversaSurveyDB.AddInParameter(objversaSurveyDBCommand, "Response", SqlDbType.NText, Response)
        Else
            strFields = "(FormID, ResponseID, QuestionID, InstanceID, Response)"
            strValues = "(@FormID, @ResponseID, @QuestionID, @InstanceID, @Response)"
            strSQL = "INSERT INTO tbl_VSCTResponses " & strFields & " Values " & strValues
            objversaSurveyDBCommand = objversaSurveyDB.GetSqlStringCommand(strSQL)
            objversaSurveyDB.AddInParameter(objversaSurveyDBCommand, "FormID", SqlDbType.Int, FormID)
            ' CType throws InvalidCastException when ResponseID is not numeric text.
            objversaSurveyDB.AddInParameter(objversaSurveyDBCommand, "ResponseID", SqlDbType.Int, CType(ResponseID, Integer))
            objversaSurveyDB.AddInParameter(objversaSurveyDBCommand, "QuestionID", SqlDbType.Int, QuestionID)
            objversaSurveyDB.AddInParameter(objversaSurveyDBCommand, "InstanceID", SqlDbType.Int, InstanceID)
            objversaSurveyDB.AddInParameter(objversaSurveyDBCommand, "Response", SqlDbType.NText, Response)
        End If

        ' Only inserts, never updates, so saving the same keys twice adds a second row. This is
        ' why XMLResponseCreation moves every submission to a new InstanceID.
        objversaSurveyDB.ExecuteNonQuery(objversaSurveyDBCommand)

        objversaSurveyDBCommand.Dispose()
        objversaSurveyDBCommand = Nothing
        objversaSurveyDB = Nothing
    End Function

    ''' <summary>
    ''' Looks in the same table that SaveQuestionResponse will write to for the same blnUseGUID
    ''' value, so the numbering counts the rows the next inserts join. ResponseID is sent as
    ''' NVarChar text and compared with the integer or GUID key column.
    ''' </summary>
    Public Function GetNextInstanceID(ByVal FormID As Integer, ByVal ResponseID As String, Optional ByVal blnUseGUID As Boolean = False) As Integer
        ' Stays 1 when the respondent has no rows for this form, because MAX returns NULL then.
        ' Otherwise this is one more than the highest stored InstanceID.
        Dim NextInstanceID As Integer = 1

        Dim objversaSurveyDB As New SqlDatabase(strConnect)
        Dim objversaSurveyDBCommand As System.Data.Common.DbCommand

        If blnUseGUID Then
            strSQL = "Select MAX(InstanceID) As NumRec From tbl_VSCTResponsesGUID Where FormID = " & FormID.ToString & " AND ResponseGUID = @ResponseID"
        Else
            strSQL = "Select MAX(InstanceID) As NumRec From tbl_VSCTResponses Where FormID = " & FormID.ToString & " AND ResponseID = @ResponseID"
        End If
        objversaSurveyDBCommand = objversaSurveyDB.GetSqlStringCommand(strSQL)
        objversaSurveyDB.AddInParameter(objversaSurveyDBCommand, "ResponseID", SqlDbType.NVarChar, ResponseID)

        Dim srdReader As SqlDataReader = objversaSurveyDB.ExecuteReader(objversaSurveyDBCommand)
        ' MAX returns one row even when nothing matches, so the null check is what decides the
        ' case. AndAlso skips that check if no row comes back.
        If srdReader.Read AndAlso Not IsDBNull(srdReader.Item("NumRec")) Then
            ' With stored instances 1, 2 and 3, NumRec is 3 and this returns 4.
            NextInstanceID = CInt(srdReader.Item("NumRec")) + 1
        End If
        srdReader.Close()
        srdReader = Nothing
        objversaSurveyDBCommand.Dispose()
        objversaSurveyDBCommand = Nothing
        objversaSurveyDB = Nothing

        Return NextInstanceID
    End Function

#End Region

End Class
