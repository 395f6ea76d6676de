' Builds an editable block of custom fields inside an HTML table for one organization or contact,
' and saves what the user posts back. The hosting page sets ConnectionString, ParentTypeID,
' CustomTabID and the matching ContactID or OrganizationID before Load. On postback, Page_Load
' first calls SaveControlData, which calls DeleteData and then inserts one row per active field
' from Request.Form; on every request it then calls LoadControlData to rebuild the inputs from the
' field definitions and stored values. LookupTableExists fills a list, radio group or checkbox
' group from a lookup table named in the field definition. The IDs and names given to inputs when
' loading are rebuilt, with the client prefix worked out on postback, to find the posted values
' when saving.
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient

Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data

Partial Class CustomControl
    Inherits obsaTix.ModuleControl

    ' Declarations
    Dim _intRegion As Integer
    ''' <summary>
    ''' Passed to each SqlDatabase created in this class; it must be set before Load because
    ''' Page_Load runs both the save and the load queries.
    ''' </summary>
    Dim _strConnectionString As String = ""
    ''' <summary>
    ''' Selects which parent the fields belong to: 1 uses OrganizationID, 2 uses ContactID; with any
    ''' other value Page_Load neither saves nor loads.
    ''' </summary>
    Dim _intParentTypeID As Integer = 0
    Dim _intCustomTabID As Integer = 0
    ''' <summary>
    ''' Guid.Empty means no contact is selected, and Page_Load then skips saving and loading when
    ''' ParentTypeID is 2.
    ''' </summary>
    Dim _guidContactID As Guid = Guid.Empty
    ''' <summary>
    ''' Guid.Empty means no organization is selected, and Page_Load then skips saving and loading
    ''' when ParentTypeID is 1.
    ''' </summary>
    Dim _guidOrganizationID As Guid = Guid.Empty

    ' Strings
    Dim strSQL As String = ""

    ''' <summary>
    ''' Given the current region at the start of each Page_Load.
    ''' </summary>
    Dim objDateFormat As DateFormat = New DateFormat()

    ''' <summary>
    ''' Form-key prefix of this control's naming container, ending in the ID separator; set only on
    ''' postback in Page_Load and read by SaveControlData to find posted values.
    ''' </summary>
    Dim strClientPrefix As String = ""

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region


    '****************************************************************
    '
    ' PUBLIC INTERFACE
    '
    '****************************************************************

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' CODEGEN: This method call is required by the Web Form Designer
        ' Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Public Property Region() As Integer
        ' Used to define the current region for this user
        Get
            Return _intRegion
        End Get
        Set(ByVal Value As Integer)
            _intRegion = Value
        End Set
    End Property

    Public Property ConnectionString() As String
        ' Used to store the database connection
        Get
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    Public Property ParentTypeID() As Integer
        Get
            Return _intParentTypeID
        End Get
        Set(ByVal Value As Integer)
            _intParentTypeID = Value
        End Set
    End Property

    ''' <summary>
    ''' Selects which tab's fields are loaded, saved and deleted; every query filters on it.
    ''' </summary>
    Public Property CustomTabID() As Integer
        ' Used to store the current selected CustomTabID for the Custom Control
        Get
            Return _intCustomTabID
        End Get
        Set(ByVal Value As Integer)
            _intCustomTabID = Value
        End Set
    End Property

    Public Property ContactID() As Guid
        ' Used to store the current selected Contact
        Get
            Return _guidContactID
        End Get
        Set(ByVal Value As Guid)
            _guidContactID = Value
        End Set
    End Property

    Public Property OrganizationID() As Guid
        ' Used to store the current selected Organization
        Get
            Return _guidOrganizationID
        End Get
        Set(ByVal Value As Guid)
            _guidOrganizationID = Value
        End Set
    End Property

    ''' <summary>
    ''' Saving runs before loading so that the table rebuilt by LoadControlData shows the values
    ''' just stored. The inputs are created in code during this same handler, so at save time they
    ''' do not exist yet and SaveControlData reads the raw posted form instead.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set the Region
        objDateFormat.Region = _intRegion

        ' Determine if the page is a Postback
        If Page.IsPostBack Then
            ' As this is a Postback, let's see if we have to save the updated data
            strClientPrefix = Replace(tblCustomControl.ClientID, "tblCustomControl", "")
            ' Removing the table's own ID from its ClientID leaves the container's client prefix
            ' with a trailing separator; Left drops that character and IdSeparator is appended so
            ' the prefix matches posted form keys. Example: "ctl00_Custom1_tblCustomControl"
            ' becomes "ctl00_Custom1_", then "ctl00_Custom1", then "ctl00$Custom1$" when
            ' IdSeparator is "$".
            strClientPrefix = Left(strClientPrefix, strClientPrefix.Length - 1) & Me.IdSeparator.ToString()
            ' A save needs a selected parent of the matching type; with Guid.Empty nothing is
            ' deleted or written.
            Select Case _intParentTypeID
                Case 1
                    ' Organization
                    If Not _guidOrganizationID.Equals(Guid.Empty) Then SaveControlData()
                Case 2
                    ' Contact
                    If Not _guidContactID.Equals(Guid.Empty) Then SaveControlData()
            End Select
        End If     ' End postback
        ' Runs on first visits and postbacks alike, because the inputs are created in code and are
        ' not kept between requests.
        Select Case _intParentTypeID
            Case 1
                ' Organization
                If Not _guidOrganizationID.Equals(Guid.Empty) Then LoadControlData()
            Case 2
                ' Contact
                If Not _guidContactID.Equals(Guid.Empty) Then LoadControlData()
        End Select
        ' No binding expression stands in this control, and Mono's HtmlSelect.DataBind empties the
        ' drop-downs built above even without a data source: they are not data-bound.
    End Sub

    ''' <summary>
    ''' Fills HtmlControl from a lookup table whose key and display columns are named by FieldID and
    ''' FieldName: list items when ControlID is 3, radio rows when 4, checkbox rows when 5. The
    ''' entry whose key matches CustomControlData, ignoring case, is marked. Returns True only when
    ''' the query returned at least one row, so callers fall back to the field's fixed choices when
    ''' the table is empty or a name is blank. HtmlControl is late-bound, so it must have Items or
    ''' Rows to suit the ControlID given.
    ''' </summary>
    Public Function LookupTableExists(ByRef HtmlControl As Object, ByVal ControlID As Integer, ByVal CustomControlData As String, ByVal TableName As String, ByVal FieldID As String, ByVal FieldName As String) As Boolean
        Dim boolExists As Boolean = False
        Dim strSQL As String = ""

        ' All three names must be non-empty before any query is built; otherwise the function
        ' returns False without touching HtmlControl.
        If TableName <> "" And FieldID <> "" And FieldName <> "" Then
            ' Aliases the key and display columns as FieldValue and FieldName so the loop below
            ' reads any lookup table the same way, sorted by display text.
            strSQL = "SELECT " & FieldID & " As FieldValue, " & FieldName & " As FieldName FROM " & TableName & " ORDER BY " & TableName & "." & FieldName
            Dim objDatabase As SqlDatabase = New SqlDatabase(_strConnectionString)
            Dim sdr As SqlDataReader = objDatabase.ExecuteReader(CommandType.Text, strSQL)
            ' Index of the item just added, used to select it; it stays in step because the select
            ' starts empty and the placeholder is inserted only after the loop.
            Dim intLstIndex As Integer = 0
            Dim ctlRadio As HtmlInputRadioButton
            Dim ctlCheck As HtmlInputCheckBox
            Dim ctlSpan As HtmlGenericControl
            ' Each row of the lookup table becomes one choice; boolExists turns True on the first
            ' row.
            Do While sdr.Read()
                boolExists = True
                Select Case ControlID
                    Case 3
                        ' List Box
                        HtmlControl.Items.Add(New System.Web.UI.WebControls.ListItem(sdr("FieldName"), sdr("FieldValue")))

                        ' An empty stored value selects nothing; otherwise the stored value is
                        ' compared with the trimmed key, ignoring case.
                        If CustomControlData <> "" Then
                            If String.Compare(CustomControlData, Trim(sdr("FieldValue")), True) = 0 Then
                                HtmlControl.Items(intLstIndex).Selected = True
                            End If
                        End If
                        intLstIndex = intLstIndex + 1

                    Case 4
                        ' Radio Button
                        ctlRadio = New HtmlInputRadioButton
                        ' All radios of one lookup share the name "rad" plus the table name, which
                        ' makes them one group and is the form key SaveControlData reads for field
                        ' type 4.
                        ctlRadio.Name = "rad" & TableName
                        ' The key is appended so IDs stay unique within the group, e.g. table
                        ' "Colours" with key 7 gives "radColours_7".
                        ctlRadio.ID = "rad" & TableName & "_" & sdr("FieldValue")
                        ' The group posts the checked radio's key, so the key is what gets stored.
                        ctlRadio.Value = sdr("FieldValue")
                        If CustomControlData <> "" Then
                            If String.Compare(CustomControlData, Trim(sdr("FieldValue")), True) = 0 Then
                                ctlRadio.Checked = True
                            End If
                        End If
                        HtmlControl.Rows.Add(New HtmlTableRow)
                        HtmlControl.Rows(HtmlControl.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                        HtmlControl.Rows(HtmlControl.Rows.Count - 1).Cells(0).Align = "left"
                        HtmlControl.Rows(HtmlControl.Rows.Count - 1).Cells(0).VAlign = "middle"
                        HtmlControl.Rows(HtmlControl.Rows.Count - 1).Cells(0).NoWrap = True
                        HtmlControl.Rows(HtmlControl.Rows.Count - 1).Cells(0).Controls.Add(ctlRadio)
                        ctlSpan = New HtmlGenericControl
                        ctlSpan.TagName = "label"
                        ctlSpan.Attributes("class") = "style1"
                        ' Points the label at the radio's rendered ID, which is this control's
                        ' ClientID, the separator and the radio's ID, so clicking the text selects
                        ' the radio.
                        ctlSpan.Attributes("for") = Me.ClientID & Me.ClientIDSeparator & ctlRadio.ID
                        ctlSpan.InnerHtml = sdr("FieldName")
                        HtmlControl.Rows(HtmlControl.Rows.Count - 1).Cells(0).Controls.Add(ctlSpan)

                    Case 5
                        ' CheckBox
                        ctlCheck = New HtmlInputCheckBox
                        ' SaveControlData rebuilds exactly this ID from the same lookup query,
                        ' prefixed with strClientPrefix, to test which boxes were posted.
                        ctlCheck.ID = "chk" & TableName & "_" & sdr("FieldValue")
                        ' Setting Value makes a checked box post its key, which SaveControlData
                        ' then stores.
                        ctlCheck.Value = sdr("FieldValue")
                        If CustomControlData <> "" Then
                            If String.Compare(CustomControlData, Trim(sdr("FieldValue")), True) = 0 Then
                                ctlCheck.Checked = True
                            End If
                        End If

                        HtmlControl.Rows.Add(New HtmlTableRow)
                        HtmlControl.Rows(HtmlControl.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                        HtmlControl.Rows(HtmlControl.Rows.Count - 1).Cells(0).Align = "left"
                        HtmlControl.Rows(HtmlControl.Rows.Count - 1).Cells(0).VAlign = "middle"
                        HtmlControl.Rows(HtmlControl.Rows.Count - 1).Cells(0).NoWrap = True
                        HtmlControl.Rows(HtmlControl.Rows.Count - 1).Cells(0).Controls.Add(ctlCheck)

                        ctlSpan = New HtmlGenericControl
                        ctlSpan.TagName = "label"
                        ctlSpan.Attributes("class") = "style1"
                        ctlSpan.Attributes("for") = Me.ClientID & Me.ClientIDSeparator & ctlCheck.ID
                        ctlSpan.InnerHtml = sdr("FieldName")
                        HtmlControl.Rows(HtmlControl.Rows.Count - 1).Cells(0).Controls.Add(ctlSpan)

                End Select
            Loop

            ' The "{ Select Below }" placeholder with value "0" is added only after the loop and
            ' only when rows were found, so the selection indices above stay aligned and an empty
            ' lookup leaves the list empty for the caller's fallback.
            If boolExists And ControlID = 3 Then
                HtmlControl.Items.Insert(0, New System.Web.UI.WebControls.ListItem("{ Select Below }", "0"))
            End If

            'Close the connection
            sdr.Close()
            sdr = Nothing
        End If

        Return boolExists
    End Function


    '****************************************************************
    '
    ' DATABASE RETRIEVAL AND UPDATE METHODS
    '
    '****************************************************************

    Public Sub LoadControlData()
        ' Setup Variables
        Dim intColumn As Integer = 0
        ' Stays 1 unless a row supplies TabBodyNumCols; only the first row's value sets the column
        ' span.
        Dim intNumOfColumns As Integer = 1
        ' Keeps its last value when TableLookup is null, and is overwritten by the result of
        ' LookupTableExists so an empty lookup falls back to FieldChoices.
        Dim boolTableLookup As Boolean = False
        Dim sdr As SqlDataReader
        Dim ctl As Object
        Dim ctlDiv As HtmlGenericControl
        Dim ctlLabel As System.Web.UI.WebControls.Label

        '
        ' Resolve the SQL Statement
        '
        If _intParentTypeID = 1 Then
            ' Organization
            strSQL = "SELECT tbl_CustomControlFields.*, tbl_CustomControls.TabBodyName, tbl_CustomControls.TabBodyNumCols, tbl_CustomControlData.CustomData FROM tbl_CustomControlFields INNER JOIN tbl_CustomControls ON tbl_CustomControls.TabID = tbl_CustomControlFields.CustomTabID AND tbl_CustomControls.ParentTypeID = tbl_CustomControlFields.ParentTypeID  LEFT OUTER JOIN tbl_CustomControlData ON tbl_CustomControlData.CustomFieldID = tbl_CustomControlFields.FieldID AND tbl_CustomControlData.ParentID = '" & _guidOrganizationID.ToString() & "'  WHERE tbl_CustomControls.Status = 1 AND tbl_CustomControlFields.FieldStatus = 1 AND tbl_CustomControls.TabID = " & _intCustomTabID & " AND tbl_CustomControlFields.ParentTypeID = " & _intParentTypeID & " ORDER BY tbl_CustomControlFields.FieldSeqOrder"
        Else
            ' Both queries return each active field of the active tab in FieldSeqOrder. The LEFT
            ' OUTER JOIN keeps fields with no saved value; their CustomData comes back null and is
            ' treated as an empty string.
            If _intParentTypeID = 2 Then
                ' Contact
                strSQL = "SELECT tbl_CustomControlFields.*, tbl_CustomControls.TabBodyName, tbl_CustomControls.TabBodyNumCols, tbl_CustomControlData.CustomData FROM tbl_CustomControlFields INNER JOIN tbl_CustomControls ON tbl_CustomControls.TabID = tbl_CustomControlFields.CustomTabID AND tbl_CustomControls.ParentTypeID = tbl_CustomControlFields.ParentTypeID  LEFT OUTER JOIN tbl_CustomControlData ON tbl_CustomControlData.CustomFieldID = tbl_CustomControlFields.FieldID AND tbl_CustomControlData.ParentID = '" & _guidContactID.ToString() & "'  WHERE tbl_CustomControls.Status = 1 AND tbl_CustomControlFields.FieldStatus = 1 AND tbl_CustomControls.TabID = " & _intCustomTabID & " AND tbl_CustomControlFields.ParentTypeID = " & _intParentTypeID & " ORDER BY tbl_CustomControlFields.FieldSeqOrder"
            End If
        End If

        Dim objDatabase As SqlDatabase = New SqlDatabase(_strConnectionString)
        ' The reader stays open for the whole loop and is closed after it.
        sdr = objDatabase.ExecuteReader(CommandType.Text, strSQL)

        Dim intColSpan As Integer = 0
        Dim intCustomFieldType As Integer = 0
        Dim strCustomData As String = ""
        Dim intRecordCount As Integer = 0


        Do While sdr.Read()
            '
            ' Get the Number of Columns
            '
            If Not IsDBNull(sdr("TabBodyNumCols")) Then intNumOfColumns = sdr("TabBodyNumCols")

            '
            '   Get the Custom Data
            '
            If Not IsDBNull(sdr("CustomData")) Then strCustomData = sdr("CustomData") Else strCustomData = ""

            ' Header rows are added only for the first field, so a tab with no active fields
            ' renders nothing. The span is two cells per column (label and input) plus one spacer
            ' cell: 2 columns give 5.
            If intRecordCount = 0 Then
                ' Initialise the ColSpan Variable
                intColSpan = intNumOfColumns * 2 + 1

                ' Add a new row for the Header
                tblCustomControl.Rows.Add(New HtmlTableRow)
                ctlLabel = New System.Web.UI.WebControls.Label
                ctlLabel.CssClass = "bold1"
                ctlLabel.Text = sdr("TabBodyName")
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(0).Align = "left"
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(0).VAlign = "middle"
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(0).ColSpan = intColSpan
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(0).Controls.Add(ctlLabel)

                ctlDiv = New HtmlGenericControl
                ctlDiv.TagName = "HR"
                tblCustomControl.Rows.Add(New HtmlTableRow)
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(0).Align = "left"
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(0).VAlign = "middle"
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(0).ColSpan = intColSpan
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(0).Controls.Add(ctlDiv)

            End If
            ' With a span of 5, field 1 starts a row at column 0 and fills cells 0 and 1. Field 2
            ' fills cells 2 and 3, and the spacer takes cell 4, leaving intColumn at 5. Field 3
            ' then gets 5 Mod 5 = 0 and starts a new row.
            If intColumn Mod intColSpan = 0 Then
                intColumn = 0
                ' Add a new row
                tblCustomControl.Rows.Add(New HtmlTableRow)
            End If

            '
            '   Get the CustomFieldType
            '
            If Not IsDBNull(sdr("FieldType")) Then intCustomFieldType = sdr("FieldType")

            '
            '   Get the FieldLookup
            '
            If Not IsDBNull(sdr("TableLookup")) Then boolTableLookup = sdr("TableLookup")

            ' The label takes the cell at intColumn; cells are appended in order, so that index
            ' equals the number of cells already in the row.
            ctlLabel = New System.Web.UI.WebControls.Label
            ctlLabel.CssClass = "style1"
            ctlLabel.Text = sdr("FieldLabel")
            tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells.Add(New HtmlTableCell)
            tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Align = "left"
            tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).VAlign = "top"
            tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).NoWrap = True
            tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Width = 80
            tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Controls.Add(ctlLabel)
            intColumn = intColumn + 1

            ' Each input's ID is a type prefix plus FieldName, and SaveControlData rebuilds the
            ' same key to read the posted value, so the prefixes here and there must match.
            Select Case intCustomFieldType

                Case 1
                    ' Add a new TextBox based on the type of data
                    ctl = New HtmlInputText
                    ' Read back as strClientPrefix & "txt" & FieldName; text inputs and text areas
                    ' share the "txt" prefix, so a FieldName must not repeat between them within a
                    ' tab.
                    ctl.ID = "txt" & sdr("FieldName")
                    If Not IsDBNull(sdr("FieldDataType")) Then
                        ' The data type only adds client script: types 1 and 2 call the page's
                        ' calendar picker with a last argument of 1 or 0, and type 3 filters key
                        ' presses. The stored value is plain text either way.
                        If sdr("FieldDataType") = 1 Then
                            ' Date Field
                            ctl.Attributes("onclick") = "CmdOpenCalendar(this, this.id, 1);"
                        End If

                        If sdr("FieldDataType") = 2 Then
                            ' Time Field
                            ctl.Attributes("onclick") = "CmdOpenCalendar(this, this.id, 0);"
                        End If

                        If sdr("FieldDataType") = 3 Then
                            ' Money Field
                            ctl.Attributes("onkeypress") = "return Check_Nums2();"
                        End If
                    End If

                    ' FieldCssStyle is copied unchanged as the inline style.
                    If Not IsDBNull(sdr("FieldCssStyle")) Then
                        ctl.Attributes("style") = CStr(sdr("FieldCssStyle"))
                    End If
                    If strCustomData <> "" Then
                        ctl.Value = strCustomData
                    End If

                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Align = "left"
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).VAlign = "top"
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).NoWrap = True
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Width = 200
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Controls.Add(ctl)

                Case 2
                    ' Add a new Text Area
                    ctl = New HtmlTextArea
                    ctl.ID = "txt" & sdr("FieldName")
                    If Not IsDBNull(sdr("FieldCssStyle")) Then
                        ctl.Attributes("style") = CStr(sdr("FieldCssStyle"))
                    End If
                    If strCustomData <> "" Then
                        ctl.Value = strCustomData
                    End If

                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Align = "left"
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).VAlign = "top"
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).NoWrap = True
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Width = 200
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Controls.Add(ctl)

                Case 3
                    ' Add a new Dropdown List
                    ctl = New HtmlSelect
                    ' Read back as "lst" & FieldName; the posted value is the selected item's
                    ' value, which is either the lookup key or the choice text.
                    ctl.id = "lst" & sdr("FieldName")
                    If Not IsDBNull(sdr("FieldCssStyle")) Then
                        ctl.Attributes("style") = CStr(sdr("FieldCssStyle"))
                    End If
                    ' Check if we have to populate a Table Lookup
                    If boolTableLookup Then
                        ' A lookup with no rows returns False here, which sends the field to the
                        ' FieldChoices branch below.
                        boolTableLookup = LookupTableExists(ctl, 3, strCustomData, sdr("LookupTable"), sdr("LookupFieldID"), sdr("LookupFieldName"))
                    End If
                    If boolTableLookup = False Then
                        ' FieldChoices is a semicolon-separated list; each entry is trimmed and
                        ' used as both text and value, e.g. "Red; Blue" gives the items Red and
                        ' Blue.
                        Dim arrValues() As String = Split(sdr("FieldChoices"), ";")
                        Dim i As Integer = 0
                        Do While i <= UBound(arrValues)
                            ctl.Items.Add(New System.Web.UI.WebControls.ListItem(Trim(arrValues(i)), Trim(arrValues(i))))
                            If strCustomData <> "" Then
                                If String.Compare(strCustomData, Trim(arrValues(i)), True) = 0 Then
                                    ' Index i matches the item just added because the list is
                                    ' empty before the loop and the placeholder is inserted only
                                    ' afterwards.
                                    ctl.Items(i).Selected = True
                                End If
                            End If
                            i = i + 1
                        Loop
                        ' The placeholder's value "0" is what posts back when the user chooses
                        ' nothing.
                        ctl.Items.Insert(0, New System.Web.UI.WebControls.ListItem("{ Select Below }", "0"))
                    End If

                    ' Add the control to the column
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Align = "left"
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).VAlign = "top"
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).NoWrap = True
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Width = 200
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Controls.Add(ctl)

                Case 4
                    ' Add radio buttons into a table
                    ctl = New HtmlTable
                    ' This is only a wrapper table; the radios inside are read back by their group
                    ' name, not by this ID.
                    ctl.ID = "tbl" & sdr("FieldName")
                    ctl.Border = "0"
                    ctl.CellSpacing = "0"
                    ctl.CellPadding = "3"
                    ctl.Attributes("style") = "padding-left: 0; padding-top: 0;"

                    ' Check if we have to populate a Table Lookup
                    If boolTableLookup Then
                        boolTableLookup = LookupTableExists(ctl, 4, strCustomData, sdr("LookupTable"), sdr("LookupFieldID"), sdr("LookupFieldName"))
                    End If
                    If boolTableLookup = False Then
                        Dim ctlRadio As HtmlInputRadioButton
                        Dim arrValues() As String = Split(sdr("FieldChoices"), ";")
                        Dim i As Integer = 0
                        Do While i <= UBound(arrValues)
                            ctlRadio = New HtmlInputRadioButton
                            ' The group name uses LookupTable even without a lookup, because
                            ' SaveControlData reads field type 4 as "rad" & LookupTable in both
                            ' cases.
                            ctlRadio.Name = "rad" & sdr("LookupTable")
                            ' Spaces become underscores, so a choice such as "Not sure" gives the
                            ' ID "radNot_sure".
                            ctlRadio.ID = "rad" & Replace(Trim(arrValues(i)), " ", "_")
                            ctlRadio.Value = Trim(arrValues(i))
                            If strCustomData <> "" Then
                                If String.Compare(strCustomData, Trim(arrValues(i)), True) = 0 Then
                                    ctlRadio.Checked = True
                                End If
                            End If
                            ctl.Rows.Add(New HtmlTableRow)
                            ctl.Rows(ctl.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                            ctl.Rows(ctl.Rows.Count - 1).Cells(0).Align = "left"
                            ctl.Rows(ctl.Rows.Count - 1).Cells(0).VAlign = "middle"
                            ctl.Rows(ctl.Rows.Count - 1).Cells(0).NoWrap = True
                            ctl.Rows(ctl.Rows.Count - 1).Cells(0).Controls.Add(ctlRadio)
                            ctlDiv = New HtmlGenericControl
                            ctlDiv.TagName = "label"
                            ctlDiv.Attributes("class") = "style1"
                            ctlDiv.Attributes("for") = Me.ClientID & Me.ClientIDSeparator & ctlRadio.ID
                            ctlDiv.InnerHtml = Trim(arrValues(i))
                            ctl.Rows(ctl.Rows.Count - 1).Cells(0).Controls.Add(ctlDiv)
                            i = i + 1
                        Loop
                    End If
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Align = "left"
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).VAlign = "top"
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).NoWrap = True
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Width = 200
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Controls.Add(ctl)

                Case 5
                    ' Add checkboxes into a table
                    ctl = New HtmlTable
                    ctl.ID = "tbl" & sdr("FieldName")
                    ctl.Border = "0"
                    ctl.CellSpacing = "0"
                    ctl.CellPadding = "3"
                    ctl.Attributes("style") = "padding-left: 0; padding-top: 0;"

                    ' Check if we have to populate a Table Lookup
                    If boolTableLookup Then
                        boolTableLookup = LookupTableExists(ctl, 5, strCustomData, sdr("LookupTable"), sdr("LookupFieldID"), sdr("LookupFieldName"))
                    End If

                    If boolTableLookup = False Then
                        Dim ctlCheck As HtmlInputCheckBox
                        Dim arrValues() As String = Split(sdr("FieldChoices"), ";")
                        Dim i As Integer = 0
                        Do While i <= UBound(arrValues)
                            ctlCheck = New HtmlInputCheckBox
                            ' No Value is set here, so a checked box posts the browser's default
                            ' value. SaveControlData rebuilds this ID from the same choice text
                            ' and stores that text instead of the posted value.
                            ctlCheck.ID = "chk" & Replace(Trim(arrValues(i)), " ", "_")
                            If strCustomData <> "" Then
                                If String.Compare(strCustomData, Trim(arrValues(i)), True) = 0 Then
                                    ctlCheck.Checked = True
                                End If
                            End If
                            ctl.Rows.Add(New HtmlTableRow)
                            ctl.Rows(ctl.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                            ctl.Rows(ctl.Rows.Count - 1).Cells(0).Align = "left"
                            ctl.Rows(ctl.Rows.Count - 1).Cells(0).VAlign = "middle"
                            ctl.Rows(ctl.Rows.Count - 1).Cells(0).NoWrap = True
                            ctl.Rows(ctl.Rows.Count - 1).Cells(0).Controls.Add(ctlCheck)
                            ctlDiv = New HtmlGenericControl
                            ctlDiv.TagName = "label"
                            ctlDiv.Attributes("class") = "style1"
                            ctlDiv.Attributes("for") = Me.ClientID & Me.ClientIDSeparator & ctlCheck.ID
                            ctlDiv.InnerHtml = Trim(arrValues(i))
                            ctl.Rows(ctl.Rows.Count - 1).Cells(0).Controls.Add(ctlDiv)

                            i = i + 1
                        Loop
                    End If

                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Align = "left"
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).VAlign = "top"
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).NoWrap = True
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Width = 200
                    tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Controls.Add(ctl)
            End Select
            ' Counts the input cell, so every field moves intColumn forward by two.
            intColumn = intColumn + 1
            ' Reached only after the last field pair of a row, e.g. at 4 when the span is 5. The
            ' spacer cell takes up the rest of the width, and the extra step makes the next Mod
            ' test start a new row.
            If intColumn = intColSpan - 1 Then
                ' Add a blank column in the last row that provides the remaining spacing required
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Align = "left"
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).VAlign = "top"
                tblCustomControl.Rows(tblCustomControl.Rows.Count - 1).Cells(intColumn).Width = "100%"
                intColumn = intColumn + 1
            End If
            ' Only used to tell the first field from the rest.
            intRecordCount = intRecordCount + 1
        Loop

        'Close the connection
        sdr.Close()
        sdr = Nothing
    End Sub

    ''' <summary>
    ''' Replaces all stored values of the current parent and tab. DeleteData removes them, then one
    ''' row per active field is inserted with whatever the form posted for it. strClientPrefix must
    ''' already be set, which Page_Load does on postback.
    ''' </summary>
    Public Sub SaveControlData()
        ' Setup Variables
        Dim intIndex As Integer
        Dim intColumn As Integer = 0
        Dim intType As Integer = 0
        Dim intFieldID As Integer = 0
        Dim strLabel As String = ""
        Dim strData As String = ""
        Dim boolLookupTable As Boolean = False
        Dim strLookupTable As String = ""
        Dim strLookupFieldID As String = ""
        Dim strLookupFieldName As String = ""
        Dim arrValues() As String = Nothing
        Dim ctl As Object
        Dim intRowsAffected As Integer
        ' This SqlDatabase serves the definition query and every insert; DeleteData and the
        ' checkbox lookups create their own.
        Dim objDatabase As SqlDatabase = New SqlDatabase(_strConnectionString)
        Dim dtsCustomData As DataSet
        Dim strFields As String = ""
        Dim strValues As String = ""
        Dim strInsertSQL As String = ""

        '
        ' Delete any previously entered data
        '
        Call DeleteData()

        '
        '   Resolve the SQL Statement for the SELECT
        '
        strSQL = "SELECT tbl_CustomControlFields.FieldID, tbl_CustomControlFields.FieldType, tbl_CustomControlFields.FieldName, tbl_CustomControlFields.FieldChoices, tbl_CustomControlFields.TableLookup, LookupTable, LookupFieldID, LookupFieldName FROM tbl_CustomControlFields INNER JOIN tbl_CustomControls ON tbl_CustomControls.TabID = tbl_CustomControlFields.CustomTabID AND tbl_CustomControls.ParentTypeID = tbl_CustomControlFields.ParentTypeID  WHERE tbl_CustomControls.Status = 1 AND tbl_CustomControlFields.FieldStatus = 1 AND tbl_CustomControls.TabID = " & _intCustomTabID & " AND tbl_CustomControls.ParentTypeID = " & _intParentTypeID & " ORDER BY tbl_CustomControlFields.FieldSeqOrder"

        ' The definitions are read fully into a DataSet, so no reader over them is open while the
        ' inserts run.
        dtsCustomData = objDatabase.ExecuteDataSet(CommandType.Text, strSQL)

        ' Resolve the SQL Statement for the INSERT
        strFields = "(ParentID, ParentTypeID, CustomTabID, CustomFieldID, CustomData)"
        ' The values are bound by AddInParameter below, with one command per field.
        strValues = "(@ParentID, @ParentTypeID, @CustomTabID, @CustomFieldID, @CustomData)"
        strInsertSQL = "INSERT INTO tbl_CustomControlData " & strFields & " Values " & strValues

        ' Loop through the DataSet   
        For intIndex = 0 To dtsCustomData.Tables(0).Rows.Count - 1
            ' FieldType, FieldID and FieldName are read without null checks, so each active field
            ' must have them set.
            intType = dtsCustomData.Tables(0).Rows(intIndex)("FieldType")
            intFieldID = dtsCustomData.Tables(0).Rows(intIndex)("FieldID")
            strLabel = dtsCustomData.Tables(0).Rows(intIndex)("FieldName")
            If Not IsDBNull(dtsCustomData.Tables(0).Rows(intIndex)("TableLookup")) Then
                boolLookupTable = dtsCustomData.Tables(0).Rows(intIndex)("TableLookup")
            Else
                boolLookupTable = False
            End If
            If Not IsDBNull(dtsCustomData.Tables(0).Rows(intIndex)("LookupTable")) Then
                strLookupTable = dtsCustomData.Tables(0).Rows(intIndex)("LookupTable")
            Else
                strLookupTable = ""
            End If
            If Not IsDBNull(dtsCustomData.Tables(0).Rows(intIndex)("LookupFieldID")) Then
                strLookupFieldID = dtsCustomData.Tables(0).Rows(intIndex)("LookupFieldID")
            Else
                strLookupFieldID = ""
            End If
            If Not IsDBNull(dtsCustomData.Tables(0).Rows(intIndex)("LookupFieldName")) Then
                strLookupFieldName = dtsCustomData.Tables(0).Rows(intIndex)("LookupFieldName")
            Else
                strLookupFieldName = ""
            End If

            If Not IsDBNull(dtsCustomData.Tables(0).Rows(intIndex)("FieldChoices")) Then
                arrValues = Split(dtsCustomData.Tables(0).Rows(intIndex)("FieldChoices"), ";")
            End If
            ' The form keys here mirror the IDs and names LoadControlData gives; renaming one side
            ' without the other loses the data.
            Select Case intType
                Case 1
                    ' Text inputs and text areas both post under "txt" & FieldName.
                    strData = Request.Form(strClientPrefix & "txt" & strLabel)
                Case 2
                    strData = Request.Form(strClientPrefix & "txt" & strLabel)
                Case 3
                    ' A drop-down posts its selected value, so an untouched list stores "0".
                    strData = Request.Form(strClientPrefix & "lst" & strLabel)
                Case 4
                    ' All radios of the field share this name, so the form holds only the checked
                    ' radio's value.
                    strData = Request.Form(strClientPrefix & "rad" & strLookupTable)
                    ' Mono renders the group name as set, without the container prefix.
                    If strData Is Nothing Then strData = Request.Form("rad" & strLookupTable)
                ' A checkbox group keeps one value: each checked box found overwrites strData, so
                ' the last checked box in query or choice order wins, and if none is checked an
                ' empty string is stored.
                Case 5
                    strData = ""
                    If boolLookupTable Then
                        Dim sdr As SqlDataReader
                        ' Same query as in LookupTableExists, so the keys walked here are the ones
                        ' the checkboxes were built from.
                        Dim strSQL As String = "SELECT " & strLookupFieldID & " As FieldValue, " & strLookupFieldName & " As FieldName FROM " & strLookupTable & " ORDER BY " & strLookupTable & "." & strLookupFieldName
                        Dim objDatabase1 As SqlDatabase = New SqlDatabase(_strConnectionString)
                        sdr = objDatabase1.ExecuteReader(CommandType.Text, strSQL)
                        Do While sdr.Read()
                            ctl = New HtmlInputCheckBox
                            ctl = Me.FindControl("chk" & strLookupTable & "_" & sdr("FieldValue"))
                            ' A checkbox's key appears in the form only when the box is checked; a
                            ' missing key means unchecked.
                            If Request.Form(strClientPrefix & "chk" & strLookupTable & "_" & sdr("FieldValue")) IsNot Nothing Then
                                strData = Request.Form(strClientPrefix & "chk" & strLookupTable & "_" & sdr("FieldValue"))
                            End If
                        Loop
                        'Close the connection
                        sdr.Close()
                        sdr = Nothing
                    Else
                        For intColumn = 0 To UBound(arrValues)
                            ctl = New HtmlInputCheckBox
                            ctl = Me.FindControl("chk" & Replace(Trim(arrValues(intColumn)), " ", "_"))
                            If Request.Form(strClientPrefix & "chk" & Replace(Trim(arrValues(intColumn)), " ", "_")) IsNot Nothing Then
                                ' Stores the trimmed choice text, not the posted value, since
                                ' these boxes were built without a Value.
                                strData = Trim(arrValues(intColumn))
                            End If
                        Next
                    End If
            End Select

            ' Insert the data into the Database
            Dim cmdCommand As Data.Common.DbCommand
            cmdCommand = objDatabase.GetSqlStringCommand(strInsertSQL)
            ' Any ParentTypeID other than 2 binds OrganizationID.
            If _intParentTypeID = 2 Then
                objDatabase.AddInParameter(cmdCommand, "ParentID", SqlDbType.UniqueIdentifier, _guidContactID)
            Else
                objDatabase.AddInParameter(cmdCommand, "ParentID", SqlDbType.UniqueIdentifier, _guidOrganizationID)
            End If
            objDatabase.AddInParameter(cmdCommand, "ParentTypeID", SqlDbType.Int, _intParentTypeID)
            objDatabase.AddInParameter(cmdCommand, "CustomTabID", SqlDbType.Int, _intCustomTabID)
            objDatabase.AddInParameter(cmdCommand, "CustomFieldID", SqlDbType.Int, intFieldID)
            ' Stored as NText whatever the field type.
            objDatabase.AddInParameter(cmdCommand, "CustomData", SqlDbType.NText, strData)
            intRowsAffected = objDatabase.ExecuteNonQuery(cmdCommand)
            cmdCommand.Dispose()
            cmdCommand = Nothing

        Next
        objDatabase = Nothing
    End Sub

    ''' <summary>
    ''' Removes every stored value for the current parent and tab; SaveControlData calls it before
    ''' inserting so that each field ends up with one row.
    ''' </summary>
    Public Sub DeleteData()
        Dim boolSuccess As Boolean = False
        Dim intRowsAffected As Integer

        ' Setup the SQL Statement
        If _intParentTypeID = 1 Then
            ' ParentID is compared with the GUID's quoted string form.
            strSQL = "DELETE FROM tbl_CustomControlData WHERE ParentID = '" & _guidOrganizationID.ToString() & "' AND ParentTypeID = " & _intParentTypeID & " AND CustomTabID = " & _intCustomTabID
        Else
            If _intParentTypeID = 2 Then
                strSQL = "DELETE FROM tbl_CustomControlData WHERE ParentID = '" & _guidContactID.ToString() & "' AND ParentTypeID = " & _intParentTypeID & " AND CustomTabID = " & _intCustomTabID
            End If
        End If

        Dim objDatabase As SqlDatabase = New SqlDatabase(_strConnectionString)
        intRowsAffected = objDatabase.ExecuteNonQuery(CommandType.Text, strSQL)
    End Sub
End Class
