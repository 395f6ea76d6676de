' Builds a row of tabs and their content panels at page load from the active rows of
' tbl_CustomControls, optionally narrowed to one ParentTypeID. Setup_Additional_Tabs loads each
' row's user control when its file exists, pushes page values into its properties by name through
' reflection, then adds a tab cell to tblTopTabs and wraps the control in a div inside
' ContentsLayer1. The shared counter intMaxTopTabs numbers both, so tab cell "tabsN" pairs with
' div "layerN", and N is the argument of that tab's CmdOnTabChange(N) click handler.
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class TestForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Number of tabs built so far; it rises only for rows whose control file exists, so the
    ''' numbers in tab and div IDs stay contiguous (1, 2, 3…) even when rows are skipped.
    ''' </summary>
    Public intMaxTopTabs As Integer = 0

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Setup_Additional_Tabs()

    End Sub

    Public Sub Setup_Additional_Tabs()
        Dim intTableColum As Integer = 0
        Dim intControlCount As Integer
        Dim intTabID As Integer
        Dim intParentTypeID As Integer = 0
        Dim cntMyControl As ModuleControl
        Dim ThisControl As ModuleSettings
        Dim PropInfo As System.Reflection.PropertyInfo
        Dim myProperties() As System.Reflection.PropertyInfo
        Dim objCustomTabs As DataSet
        Dim db As SqlDatabase
        Dim sqlQuery As String = ""
        ' Read once and reused both for the query and as the value given to any control that
        ' exposes a ConnectionString property.
        Dim strConnectionString As String = ConfigurationManager.ConnectionStrings("SqlConnectionString").ConnectionString

        '-- Get tabs for parent tab, if we are displaying an additional tab within a tab
        ' ELSE Get all top level tabs
        If IsNumeric(Request.QueryString("ParentTypeID")) Then
            ' IsNumeric guards this conversion; intParentTypeID stays 0 when the query string
            ' value is missing or not numeric, and that 0 is what controls later receive as
            ' ParentTypeID.
            intParentTypeID = CInt(Request.QueryString("ParentTypeID"))
            sqlQuery = "SELECT * FROM tbl_CustomControls WHERE ParentTypeID = " & intParentTypeID & " AND Status = 1 ORDER BY TabID"
        Else
            sqlQuery = "SELECT * FROM tbl_CustomControls  WHERE Status = 1 ORDER BY TabID"
        End If

        db = New SqlDatabase(strConnectionString)
        objCustomTabs = db.ExecuteDataSet(CommandType.Text, sqlQuery)

        intControlCount = 0
        intTabID = 0

        If objCustomTabs.Tables(0).Rows.Count > 0 Then
            ' intControlCount is the row index, so TabName for the tab cell is read from the same
            ' row as the control.
            For intControlCount = 0 To objCustomTabs.Tables(0).Rows.Count - 1
                '-- Get Tab ID
                intTabID = CInt(objCustomTabs.Tables(0).Rows(intControlCount)("TabID"))

                ThisControl = New ModuleSettings

                '-- Add control
                ThisControl.ControlID = objCustomTabs.Tables(0).Rows(intControlCount)("ControlID")
                ThisControl.ControlPath = objCustomTabs.Tables(0).Rows(intControlCount)("ControlPath")

                ' Stripping "~/" leaves a path that MapPath resolves against the current request;
                ' when the file is absent the row is skipped without creating a tab or a div.
                If System.IO.File.Exists(Server.MapPath(Replace(ThisControl.ControlPath, "~/", ""))) Then
                    '-- Increment Control Count
                    intMaxTopTabs += 1
                    '-- Setup Table cell
                    If intMaxTopTabs > 1 Then
                        ' Gives 2N-2: tab 1 goes in column 0, tab 2 in column 2, tab 3 in column
                        ' 4, leaving the odd columns for spacer cells.
                        intTableColum = intMaxTopTabs + (intMaxTopTabs - 2)
                    Else
                        intTableColum = 0
                    End If

                    '-- Load controls
                    cntMyControl = Page.LoadControl(ThisControl.ControlPath)
                    '-- Pass module settings
                    cntMyControl.ModuleConfiguration = ThisControl

                    '-- Set Properties of controls
                    myProperties = cntMyControl.GetType.GetProperties

                    ' Every public property is checked against a fixed list of names, and only
                    ' matching ones are set. Any failure, such as a property of a different type,
                    ' one without a setter, or a hidden field that is not a valid Guid, is
                    ' swallowed, so that control simply misses that value.
                    For Each PropInfo In myProperties
                        Try
                            '-- Load existing values into control
                            If String.Compare(PropInfo.Name, "ContactID") = 0 Then
                                If Me.hdnContactID.Value <> "" Then
                                    PropInfo.SetValue(cntMyControl, New Guid(Me.hdnContactID.Value), Nothing)
                                End If
                            ElseIf String.Compare(PropInfo.Name, "OrganizationID") = 0 Then
                                If Me.hdnOrganizationID.Value <> "" Then
                                    PropInfo.SetValue(cntMyControl, New Guid(Me.hdnOrganizationID.Value), Nothing)
                                End If
                            ElseIf String.Compare(PropInfo.Name, "ParentID") = 0 Then
                                ' ParentID is filled from the same hidden contact field as
                                ' ContactID.
                                If Me.hdnContactID.Value <> "" Then
                                    PropInfo.SetValue(cntMyControl, New Guid(Me.hdnContactID.Value), Nothing)
                                End If
                            ElseIf String.Compare(PropInfo.Name, "ParentTypeID") = 0 Then
                                PropInfo.SetValue(cntMyControl, intParentTypeID, Nothing)
                            ElseIf String.Compare(PropInfo.Name, "CustomTabID") = 0 Then
                                PropInfo.SetValue(cntMyControl, intTabID, Nothing)
                            ElseIf String.Compare(PropInfo.Name, "ConnectionString") = 0 Then
                                PropInfo.SetValue(cntMyControl, strConnectionString, Nothing)
                            ElseIf String.Compare(PropInfo.Name, "Region") = 0 Then
                                PropInfo.SetValue(cntMyControl, 0, Nothing)
                            End If
                        Catch
                            '-- Do nothing, those controls without the variables will be left out
                        End Try
                    Next

                    '-- Add tab infomation
                    If intMaxTopTabs = 1 Then
                        ' Only the first tab creates a row; every later tab appends to that last
                        ' row, so all tabs share one row.
                        tblTopTabs.Rows.Add(New HtmlTableRow)
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells(intTableColum).ID = "tabs" & intMaxTopTabs
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells(intTableColum).Attributes("class") = "taboff"
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells(intTableColum).Attributes("onclick") = "CmdOnTabChange(" & intMaxTopTabs & ");"
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells(intTableColum).NoWrap = True
                        ' The title attribute gets the HTML-decoded TabName, while the cell text
                        ' below gets the stored value unchanged.
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells(intTableColum).Attributes("title") = Server.HtmlDecode(objCustomTabs.Tables(0).Rows(intControlCount)("TabName"))
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells(intTableColum).InnerHtml = objCustomTabs.Tables(0).Rows(intControlCount)("TabName")
                    Else
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                        ' The spacer must be added before the tab cell so the indexes line up.
                        ' With the second tab, the row has one cell at index 0, so the spacer
                        ' becomes index 1 and the tab index 2.
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells.Item(intTableColum - 1).Attributes("class") = "tabspacer"
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells.Item(intTableColum - 1).Width = "1"
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells.Item(intTableColum - 1).NoWrap = True
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells.Item(intTableColum - 1).InnerHtml = "<div class=""tabdivspacer""></div>"
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells(intTableColum).ID = "tabs" & intMaxTopTabs
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells(intTableColum).Attributes("class") = "taboff"
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells(intTableColum).Attributes("onclick") = "CmdOnTabChange(" & intMaxTopTabs & ");"
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells(intTableColum).NoWrap = True
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells(intTableColum).Attributes("title") = Server.HtmlDecode(objCustomTabs.Tables(0).Rows(intControlCount)("TabName"))
                        tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells(intTableColum).InnerHtml = objCustomTabs.Tables(0).Rows(intControlCount)("TabName")
                    End If

                    '-- Generate a holder div
                    Dim objNewDiv As New HtmlControls.HtmlGenericControl
                    ' Same N as the tab cell's "tabsN" ID, which keeps each tab paired with its
                    ' content div.
                    objNewDiv.ID = "layer" & intMaxTopTabs
                    objNewDiv.Attributes("style") = " LEFT: 0px; POSITION: relative; TOP: 0px;"
                    objNewDiv.Controls.Add(cntMyControl)
                    Me.ContentsLayer1.Controls.Add(objNewDiv)

                End If
            Next

            '-- Add table cell that stop contents of the table from over writting the cell
            If intMaxTopTabs > 0 Then
                ' intTableColum still holds the column of the last tab added, so the filler lands
                ' right after it; with three tabs the last tab is at 4 and the filler at 5. Its
                ' 100% width takes up the rest of the row.
                tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells.Add(New HtmlTableCell)
                tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells.Item(intTableColum + 1).Attributes("class") = "mditabnone"
                tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells.Item(intTableColum + 1).Align = "left"
                tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells.Item(intTableColum + 1).VAlign = "top"
                tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells.Item(intTableColum + 1).Width = "100%"
                tblTopTabs.Rows(tblTopTabs.Rows.Count - 1).Cells.Item(intTableColum + 1).InnerHtml = "&nbsp;"
            End If
        End If

        ' The data set is released only after the loop, because the TabName values are read from
        ' it while the cells are built.
        objCustomTabs.Dispose()
        objCustomTabs = Nothing
        db = Nothing
    End Sub
End Class
