''' <summary>
''' Holds one routing rule's settings in memory and moves them to and from a SQL Server database
''' through the Enterprise Library SqlDatabase wrapper. A caller sets ConnectionString and RuleID,
''' then calls Get_RouteDetails to fill the fields from one tbl_RoutingRules row and up to three
''' tbl_RoutingRuleTypeData rows. To save, the caller fills the properties and calls
''' Set_RouteDetails, which inserts or updates the rule and rewrites its type-data rows; on insert
''' it replaces RuleID and RuleOrder with newly computed values. Both methods read and write the
''' private fields directly, and DBBoolean turns the two flags into 1/0 text for the SQL they build.
''' </summary>
Public Class RoutingRule
    ''' <summary>
    ''' Must be set before either database method runs, because each one builds its own SqlDatabase
    ''' from this string.
    ''' </summary>
    Private _strConnectionString As String
    ''' <summary>
    ''' Key for every query in this class; Set_RouteDetails overwrites it with the next free id when
    ''' no row with this id exists.
    ''' </summary>
    Private _intRuleID As Integer
    Private _strRuleName As String
    ''' <summary>
    ''' Given a value by Set_RouteDetails only when it inserts; the UPDATE it builds leaves the
    ''' stored RuleOrder column unchanged.
    ''' </summary>
    Private _intRuleOrder As Integer
    ''' <summary>
    ''' Set to DateTime.MinValue by Get_RouteDetails when the column is null; Set_RouteDetails never
    ''' reads it and writes the current time instead.
    ''' </summary>
    Private _datDateEntered As DateTime
    Private _datLastUpdated As DateTime
    Private _intTemplateID As Integer
    Private _intQueueID As Integer
    Private _intGroupID As Integer
    Private _intUserID As Integer
    Private _intKey1 As Integer
    Private _intKey2 As Integer
    Private _intKey3 As Integer
    Private _intCallTypeID As Integer
    Private _intPriorityID As Integer
    Private _intUrgencyID As Integer
    Private _intRiskID As Integer
    Private _intProductTypeID As Integer
    Private _intProductID As Integer
    Private _intImpactID As Integer
    Private _intServiceAreaID As Integer
    Private _intSymptomCodeID As Integer
    Private _intCauseCodeID As Integer
    ''' <summary>
    ''' Filled only by Get_RouteDetails and only when the matching row has a non-zero RecID;
    ''' Set_RouteDetails ignores these and rewrites the rows by RuleID and RuleTypeID.
    ''' </summary>
    Private _intRule1RecID As Integer
    Private _intRule2RecID As Integer
    Private _intRule3RecID As Integer
    ''' <summary>
    ''' Slots for RuleTypeID 1 to 3; an empty or Nothing value means that type gets no row in
    ''' tbl_RoutingRuleTypeData when saved.
    ''' </summary>
    Private _strRule1Data As String
    Private _strRule2Data As String
    Private _strRule3Data As String
    Private _blnOpenConfirmation As Boolean
    ''' <summary>
    ''' Maps to the Status column; Set_RouteDetails forces it to False before saving when all three
    ''' RuleNData slots are empty.
    ''' </summary>
    Private _blnRouteStatus As Boolean

    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(value As String)
            _strConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' After Set_RouteDetails inserts, this returns the newly assigned id rather than the value the
    ''' caller set.
    ''' </summary>
    Public Property RuleID() As Integer
        Get
            Return _intRuleID
        End Get
        Set(value As Integer)
            _intRuleID = value
        End Set
    End Property

    Public Property RuleName() As String
        Get
            Return _strRuleName
        End Get
        Set(value As String)
            _strRuleName = value
        End Set
    End Property

    Public Property RuleOrder() As Integer
        Get
            Return _intRuleOrder
        End Get
        Set(value As Integer)
            _intRuleOrder = value
        End Set
    End Property

    Public Property DateEntered() As DateTime
        Get
            Return _datDateEntered
        End Get
        Set(value As DateTime)
            _datDateEntered = value
        End Set
    End Property

    Public Property LastUpdated() As DateTime
        Get
            Return _datLastUpdated
        End Get
        Set(value As DateTime)
            _datLastUpdated = value
        End Set
    End Property

    Public Property TemplateID() As Integer
        Get
            Return _intTemplateID
        End Get
        Set(value As Integer)
            _intTemplateID = value
        End Set
    End Property

    Public Property QueueID() As Integer
        Get
            Return _intQueueID
        End Get
        Set(value As Integer)
            _intQueueID = value
        End Set
    End Property

    Public Property GroupID() As Integer
        Get
            Return _intGroupID
        End Get
        Set(value As Integer)
            _intGroupID = value
        End Set
    End Property

    Public Property UserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(value As Integer)
            _intUserID = value
        End Set
    End Property

    Public Property Key1() As Integer
        Get
            Return _intKey1
        End Get
        Set(value As Integer)
            _intKey1 = value
        End Set
    End Property

    Public Property Key2() As Integer
        Get
            Return _intKey2
        End Get
        Set(value As Integer)
            _intKey2 = value
        End Set
    End Property

    Public Property Key3() As Integer
        Get
            Return _intKey3
        End Get
        Set(value As Integer)
            _intKey3 = value
        End Set
    End Property

    Public Property CallTypeID() As Integer
        Get
            Return _intCallTypeID
        End Get
        Set(value As Integer)
            _intCallTypeID = value
        End Set
    End Property

    Public Property PriorityID() As Integer
        Get
            Return _intPriorityID
        End Get
        Set(value As Integer)
            _intPriorityID = value
        End Set
    End Property

    Public Property UrgencyID() As Integer
        Get
            Return _intUrgencyID
        End Get
        Set(value As Integer)
            _intUrgencyID = value
        End Set
    End Property

    Public Property RiskID() As Integer
        Get
            Return _intRiskID
        End Get
        Set(value As Integer)
            _intRiskID = value
        End Set
    End Property

    Public Property ProductTypeID() As Integer
        Get
            Return _intProductTypeID
        End Get
        Set(value As Integer)
            _intProductTypeID = value
        End Set
    End Property

    Public Property ProductID() As Integer
        Get
            Return _intProductID
        End Get
        Set(value As Integer)
            _intProductID = value
        End Set
    End Property

    Public Property ImpactID() As Integer
        Get
            Return _intImpactID
        End Get
        Set(value As Integer)
            _intImpactID = value
        End Set
    End Property

    Public Property ServiceAreaID() As Integer
        Get
            Return _intServiceAreaID
        End Get
        Set(value As Integer)
            _intServiceAreaID = value
        End Set
    End Property

    Public Property SymptomCodeID() As Integer
        Get
            Return _intSymptomCodeID
        End Get
        Set(value As Integer)
            _intSymptomCodeID = value
        End Set
    End Property

    Public Property CauseCodeID() As Integer
        Get
            Return _intCauseCodeID
        End Get
        Set(value As Integer)
            _intCauseCodeID = value
        End Set
    End Property

    Public Property OpenConfirmation() As Boolean
        Get
            Return _blnOpenConfirmation
        End Get
        Set(value As Boolean)
            _blnOpenConfirmation = value
        End Set
    End Property

    ''' <summary>
    ''' Changed by Set_RouteDetails itself when every rule data slot is empty, so callers can see
    ''' the saved status here afterward.
    ''' </summary>
    Public Property RouteStatus() As Boolean
        Get
            Return _blnRouteStatus
        End Get
        Set(value As Boolean)
            _blnRouteStatus = value
        End Set
    End Property

    Public Property Rule1RecID() As Integer
        Get
            Return _intRule1RecID
        End Get
        Set(value As Integer)
            _intRule1RecID = value
        End Set
    End Property

    Public Property Rule2RecID() As Integer
        Get
            Return _intRule2RecID
        End Get
        Set(value As Integer)
            _intRule2RecID = value
        End Set
    End Property

    Public Property Rule3RecID() As Integer
        Get
            Return _intRule3RecID
        End Get
        Set(value As Integer)
            _intRule3RecID = value
        End Set
    End Property

    ''' <summary>
    ''' Tested with the VB = and &lt;&gt; operators, which treat Nothing the same as an empty
    ''' string, so either value counts as no data.
    ''' </summary>
    Public Property Rule1Data() As String
        Get
            Return _strRule1Data
        End Get
        Set(value As String)
            _strRule1Data = value
        End Set
    End Property

    Public Property Rule2Data() As String
        Get
            Return _strRule2Data
        End Get
        Set(value As String)
            _strRule2Data = value
        End Set
    End Property

    Public Property Rule3Data() As String
        Get
            Return _strRule3Data
        End Get
        Set(value As String)
            _strRule3Data = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when a tbl_RoutingRules row exists for RuleID. When none is found every
    ''' field stays as it was and the type-data queries are skipped. Null columns become 0, an empty
    ''' string, False or DateTime.MinValue.
    ''' </summary>
    Public Function Get_RouteDetails() As Boolean
        Dim blnDataSet As Boolean = False
        Dim strSQL As String = ""
        Dim objDA As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(_strConnectionString)
        Dim sdrData As System.Data.SqlClient.SqlDataReader

        blnDataSet = False
        ' RuleID is appended as integer text, so RuleID 7 yields "WHERE RuleID = 7"; the Status
        ' column feeds _blnRouteStatus.
        strSQL = "SELECT DateEntered, LastUpdated, RuleOrder, RuleName, TemplateID, QueueID, GroupID, UserID, Key1, Key2, Key3, CallTypeID, PriorityID, UrgencyID, RiskID, ProductTypeID, ProductID, ImpactID, ServiceAreaID, SymptomCodeID, CauseCodeID, OpenConfirmation, Status FROM tbl_RoutingRules WHERE RuleID = " & _intRuleID.ToString

        ' ExecuteReader returns an IDataReader, so it is cast to SqlDataReader; the reader keeps
        ' its connection busy until Close is called.
        sdrData = CType(objDA.ExecuteReader(System.Data.CommandType.Text, strSQL), System.Data.SqlClient.SqlDataReader)

        ' Only the first row is read, so a RuleID matching more than one row loads just one of
        ' them.
        If sdrData.Read Then
            blnDataSet = True

            If Not (IsDBNull(sdrData("DateEntered"))) Then
                ' Object values from the reader are assigned without explicit conversion, which
                ' relies on late-bound conversion with Option Strict Off; a column of an
                ' incompatible type fails here at run time.
                _datDateEntered = sdrData("DateEntered")
            Else
                _datDateEntered = System.DateTime.MinValue
            End If

            If Not (IsDBNull(sdrData("LastUpdated"))) Then
                _datLastUpdated = sdrData("LastUpdated")
            Else
                _datLastUpdated = System.DateTime.MinValue
            End If

            If Not (IsDBNull(sdrData("RuleName"))) Then
                _strRuleName = sdrData("RuleName")
            Else
                _strRuleName = ""
            End If

            If Not (IsDBNull(sdrData("RuleOrder"))) Then
                _intRuleOrder = sdrData("RuleOrder")
            Else
                _intRuleOrder = 0
            End If

            If Not (IsDBNull(sdrData("TemplateID"))) Then
                _intTemplateID = sdrData("TemplateID")
            Else
                _intTemplateID = 0
            End If

            If Not (IsDBNull(sdrData("QueueID"))) Then
                _intQueueID = sdrData("QueueID")
            Else
                _intQueueID = 0
            End If

            If Not (IsDBNull(sdrData("GroupID"))) Then
                _intGroupID = sdrData("GroupID")
            Else
                _intGroupID = 0
            End If

            If Not (IsDBNull(sdrData("UserID"))) Then
                _intUserID = sdrData("UserID")
            Else
                _intUserID = 0
            End If

            If Not (IsDBNull(sdrData("Key1"))) Then
                _intKey1 = sdrData("Key1")
            Else
                _intKey1 = 0
            End If

            If Not (IsDBNull(sdrData("Key2"))) Then
                _intKey2 = sdrData("Key2")
            Else
                _intKey2 = 0
            End If

            If Not (IsDBNull(sdrData("Key3"))) Then
                _intKey3 = sdrData("Key3")
            Else
                _intKey3 = 0
            End If

            If Not (IsDBNull(sdrData("CallTypeID"))) Then
                _intCallTypeID = sdrData("CallTypeID")
            Else
                _intCallTypeID = 0
            End If

            If Not (IsDBNull(sdrData("PriorityID"))) Then
                _intPriorityID = sdrData("PriorityID")
            Else
                _intPriorityID = 0
            End If

            If Not (IsDBNull(sdrData("UrgencyID"))) Then
                _intUrgencyID = sdrData("UrgencyID")
            Else
                _intUrgencyID = 0
            End If

            If Not (IsDBNull(sdrData("RiskID"))) Then
                _intRiskID = sdrData("RiskID")
            Else
                _intRiskID = 0
            End If

            If Not (IsDBNull(sdrData("ProductTypeID"))) Then
                _intProductTypeID = sdrData("ProductTypeID")
            Else
                _intProductTypeID = 0
            End If

            If Not (IsDBNull(sdrData("ProductID"))) Then
                _intProductID = sdrData("ProductID")
            Else
                _intProductID = 0
            End If

            If Not (IsDBNull(sdrData("ImpactID"))) Then
                _intImpactID = sdrData("ImpactID")
            Else
                _intImpactID = 0
            End If

            If Not (IsDBNull(sdrData("ServiceAreaID"))) Then
                _intServiceAreaID = sdrData("ServiceAreaID")
            Else
                _intServiceAreaID = 0
            End If

            If Not (IsDBNull(sdrData("SymptomCodeID"))) Then
                _intSymptomCodeID = sdrData("SymptomCodeID")
            Else
                _intSymptomCodeID = 0
            End If

            If Not (IsDBNull(sdrData("CauseCodeID"))) Then
                _intCauseCodeID = sdrData("CauseCodeID")
            Else
                _intCauseCodeID = 0
            End If

            If Not (IsDBNull(sdrData("OpenConfirmation"))) Then
                _blnOpenConfirmation = sdrData("OpenConfirmation")
            Else
                _blnOpenConfirmation = False
            End If

            If Not (IsDBNull(sdrData("Status"))) Then
                _blnRouteStatus = sdrData("Status")
            Else
                _blnRouteStatus = False
            End If
        End If

        ' Type data is fetched only after the main row was found, one query per RuleTypeID from 1
        ' to 3.
        If blnDataSet Then
            Dim intLoop As Integer = 0
            Dim intRecID As Integer = 0
            Dim strData As String = ""

            For intLoop = 1 To 3 Step 1
                ' Each pass closes the previous reader before opening the next; the first pass
                ' closes the reader on the main rule row.
                sdrData.Close()

                strSQL = "SELECT RecID, RuleData FROM tbl_RoutingRuleTypeData WHERE RuleID = " & _intRuleID.ToString & " AND RuleTypeID = " & intLoop.ToString
                sdrData = CType(objDA.ExecuteReader(System.Data.CommandType.Text, strSQL), System.Data.SqlClient.SqlDataReader)

                ' Only the first row for each RuleTypeID is used; a type with no row is skipped.
                If sdrData.Read Then
                    If Not (IsDBNull(sdrData("RecID"))) Then
                        intRecID = sdrData("RecID")
                    Else
                        intRecID = 0
                    End If

                    If Not (IsDBNull(sdrData("RuleData"))) Then
                        strData = sdrData("RuleData")
                    Else
                        strData = ""
                    End If

                    ' A null or zero RecID is treated as no entry, so that slot keeps whatever
                    ' RecID and data the object already held, for example from an earlier load on
                    ' the same instance.
                    If intRecID <> 0 Then
                        Select Case intLoop
                            Case 1
                                _intRule1RecID = intRecID
                                _strRule1Data = strData
                            Case 2
                                _intRule2RecID = intRecID
                                _strRule2Data = strData
                            Case 3
                                _intRule3RecID = intRecID
                                _strRule3Data = strData
                        End Select
                    End If
                End If
            Next
        End If

        ' Closes whichever reader is still open: the main one when no rule was found, otherwise
        ' the one from the RuleTypeID 3 query.
        sdrData.Close()
        sdrData = Nothing
        objDA = Nothing

        ' True means the fields now reflect the stored rule; False means RuleID matched nothing.
        Get_RouteDetails = blnDataSet
    End Function

    ''' <summary>
    ''' Chooses insert or update by counting tbl_RoutingRules rows with the current RuleID, writes
    ''' the rule, and then replaces its type-data rows. Returns the RuleID that was written, which
    ''' is a new id when it inserts.
    ''' </summary>
    Public Function Set_RouteDetails() As Integer
        Dim strFields As String = ""
        Dim strValues As String = ""
        Dim strSQL As String = ""
        Dim intNumRules As Integer = 0
        Dim intNewRuleID As Integer = 0
        Dim intNewOrderID As Integer = 0
        Dim blnAddMode As Boolean = False
        Dim sdrData As System.Data.SqlClient.SqlDataReader
        Dim cmdData As System.Data.Common.DbCommand
        Dim objDA As New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(_strConnectionString)

        ' A single query returns the match count plus the table-wide maximum RuleID and RuleOrder.
        ' Aggregates without GROUP BY always return one row, even when the count is 0. Example:
        ' stored RuleIDs 3 and 9, highest order 4, and RuleID 0 give NumRec 0, MaxRuleID 9 and
        ' MaxRuleOrder 4.
        strSQL = "SELECT COUNT(RuleID) AS NumRec, " & _
            "(select Max(RuleID) from tbl_RoutingRules) AS MaxRuleID, " & _
            "(select Max(RuleOrder) from tbl_RoutingRules) AS MaxRuleOrder " & _
            "FROM tbl_RoutingRules WHERE RuleID = " & _intRuleID.ToString

        sdrData = CType(objDA.ExecuteReader(System.Data.CommandType.Text, strSQL), System.Data.SqlClient.SqlDataReader)

        intNumRules = 0

        If sdrData.Read Then
            intNumRules = sdrData("NumRec")

            ' MAX is null only when the table has no rows, leaving intNewRuleID at 0.
            If Not (IsDBNull(sdrData("MaxRuleID"))) Then
                intNewRuleID = CInt(sdrData("MaxRuleID")) + 1
            End If

            If Not (IsDBNull(sdrData("MaxRuleOrder"))) Then
                ' In the example above this gives a new order of 5; if every stored RuleOrder is
                ' null, it stays 0.
                intNewOrderID = CInt(sdrData("MaxRuleOrder")) + 1
            End If
        End If

        ' Any matching row means update mode, and the caller's RuleID and RuleOrder are kept.
        If intNumRules <> 0 Then
            blnAddMode = False
        Else
            blnAddMode = True

            ' An empty table starts numbering at RuleID 1 and order 1; otherwise the example above
            ' gives RuleID 10 and order 5.
            If intNewRuleID = 0 Then
                _intRuleID = 1
                _intRuleOrder = 1
            Else
                _intRuleID = intNewRuleID
                _intRuleOrder = intNewOrderID
            End If
        End If

        ' The reader is closed before any write runs on the same database object.
        sdrData.Close()
        sdrData = Nothing

        ' Uses the property getters, so Nothing slots count as empty, and the forced False is what
        ' gets written as Status.
        If (Rule1Data = "") And (Rule2Data = "") And (Rule3Data = "") Then
            RouteStatus = False
        End If

        If blnAddMode Then
            ' The column order here must match the value order built in strValues below, one value
            ' per column.
            strFields = "(RuleID, " & _
                "DateEntered, " & _
                "LastUpdated, " & _
                "RuleOrder, " & _
                "RuleName, " & _
                "TemplateID, " & _
                "QueueID, " & _
                "GroupID, " & _
                "UserID, " & _
                "Key1, " & _
                "Key2, " & _
                "Key3, " & _
                "CallTypeID, " & _
                    "PriorityID, " & _
                    "UrgencyID, " & _
                    "RiskID, " & _
                    "ProductTypeID, " & _
                    "ProductID, " & _
                    "ImpactID, " & _
                    "ServiceAreaID, " & _
                    "SymptomCodeID, " & _
                    "CauseCodeID, " & _
                    "OpenConfirmation, " & _
                    "Status)"

            ' Both timestamps call Now separately. They are written in the unseparated yyyyMMdd
            ' form with the invariant culture, so the literal does not depend on the thread
            ' culture.
            strValues = "(" & _intRuleID.ToString & ", " & _
                "'" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                "'" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                _intRuleOrder.ToString & ", " & _
                "@RuleName, " & _
                _intTemplateID.ToString & ", " & _
                _intQueueID.ToString & ", " & _
                _intGroupID.ToString & ", " & _
                _intUserID.ToString & ", " & _
                _intKey1.ToString & ", " & _
                _intKey2.ToString & ", " & _
                _intKey3.ToString & ", " & _
                _intCallTypeID.ToString & ", " & _
                _intPriorityID.ToString & ", " & _
                _intUrgencyID.ToString & ", " & _
                _intRiskID.ToString & ", " & _
                _intProductTypeID.ToString & ", " & _
                _intProductID.ToString & ", " & _
                _intImpactID.ToString & ", " & _
                _intServiceAreaID.ToString & ", " & _
                _intSymptomCodeID.ToString & ", " & _
                _intCauseCodeID.ToString & ", " & _
                DBBoolean(_blnOpenConfirmation) & ", " & _
                DBBoolean(_blnRouteStatus) & ")"

            ' Assembles the INSERT from the column and value lists; @RuleName is bound later as a
            ' parameter.
            strSQL = "INSERT INTO tbl_RoutingRules " & _
                strFields & " VALUES " & _
                strValues
        Else
            ' Updates by RuleID and leaves DateEntered and RuleOrder untouched, so only
            ' LastUpdated gets a new timestamp.
            strSQL = "UPDATE tbl_RoutingRules Set LastUpdated = '" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                "RuleName = @RuleName, " & _
                "TemplateID = " & _intTemplateID.ToString & ", " & _
                "QueueID = " & _intQueueID.ToString & ", " & _
                "GroupID = " & _intGroupID.ToString & ", " & _
                "UserID = " & _intUserID.ToString & ", " & _
                "Key1 = " & _intKey1.ToString & ", " & _
                "Key2 = " & _intKey2.ToString & ", " & _
                "Key3 = " & _intKey3.ToString & ", " & _
                "CallTypeID = " & _intCallTypeID.ToString & ", " & _
                "PriorityID = " & _intPriorityID.ToString & ", " & _
                "UrgencyID = " & _intUrgencyID.ToString & ", " & _
                "RiskID = " & _intRiskID.ToString & ", " & _
                "ProductTypeID = " & _intProductTypeID.ToString & ", " & _
                "ProductID = " & _intProductID.ToString & ", " & _
                "ImpactID = " & _intImpactID.ToString & ", " & _
                "ServiceAreaID = " & _intServiceAreaID.ToString & ", " & _
                "SymptomCodeID = " & _intSymptomCodeID.ToString & ", " & _
                "CauseCodeID = " & _intCauseCodeID.ToString & ", " & _
                "OpenConfirmation = " & DBBoolean(_blnOpenConfirmation) & ", " & _
                "Status = " & DBBoolean(_blnRouteStatus) & " " & _
                "WHERE RuleID = " & _intRuleID.ToString
        End If

        ' RuleName travels as a parameter for both the INSERT and the UPDATE, since both
        ' statements reference @RuleName.
        cmdData = objDA.GetSqlStringCommand(strSQL)
        ' A Nothing rule name is sent as an empty string.
        objDA.AddInParameter(cmdData, "@RuleName", System.Data.DbType.String, If(_strRuleName, ""))

        ' Type data is rewritten only when the main statement affected at least one row; otherwise
        ' the existing type rows stay as they are.
        If (objDA.ExecuteNonQuery(cmdData)) > 0 Then
            ' All type rows for the rule are deleted first, so clearing a RuleNData slot removes
            ' that type from storage on the next save.
            strSQL = "DELETE FROM tbl_RoutingRuleTypeData WHERE RuleID = " & _intRuleID.ToString
            objDA.ExecuteNonQuery(System.Data.CommandType.Text, strSQL)

            Dim intLoop As Integer = 0
            Dim strData As String = ""

            For intLoop = 1 To 3 Step 1
                ' Reset on each pass so a previous type's data is not written again under the next
                ' RuleTypeID.
                strData = ""

                Select Case intLoop
                    Case 1
                        If Rule1Data <> "" Then
                            strData = Rule1Data
                        End If
                    Case 2
                        If Rule2Data <> "" Then
                            strData = Rule2Data
                        End If
                    Case 3
                        If Rule3Data <> "" Then
                            strData = Rule3Data
                        End If
                End Select

                ' Only non-empty slots get a row, and RuleTypeID is the loop index 1 to 3, which
                ' matches the numbering Get_RouteDetails reads back.
                If strData <> "" Then
                    strFields = "(RuleID, " & _
                        "RuleTypeID, " & _
                        "RuleData)"

                    strValues = "(" & _intRuleID.ToString & ", " & _
                        intLoop.ToString & ", " & _
                        "@RuleData)"

                    strSQL = "INSERT INTO tbl_RoutingRuleTypeData " & _
                        strFields & " VALUES " & _
                        strValues

                    ' A fresh command is built for each row, so each one carries its own @RuleData
                    ' parameter.
                    cmdData = objDA.GetSqlStringCommand(strSQL)
                    objDA.AddInParameter(cmdData, "@RuleData", System.Data.DbType.String, strData)
                    objDA.ExecuteNonQuery(cmdData)
                End If
            Next
        End If

        objDA = Nothing

        ' Callers should use this return value or RuleID after the call, since an insert changes
        ' the id.
        Set_RouteDetails = _intRuleID
    End Function

    ''' <summary>
    ''' Converts a flag to the SQL literal text "1" for True and "0" for False, for splicing into
    ''' the INSERT and UPDATE statements.
    ''' </summary>
    Private Function DBBoolean(ByVal blnIn As Boolean) As String
        Dim strTemp As String

        If blnIn Then
            strTemp = "1"
        Else
            strTemp = "0"
        End If

        DBBoolean = strTemp
    End Function
End Class
