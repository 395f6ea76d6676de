Imports Microsoft.VisualBasic
Imports System.Web
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports System.Web.UI.WebControls

''' <summary>
''' Page helpers that fill list controls from SQL, close browser windows and show the shared status
''' message. ConnectionString must be set before any list is filled.
''' </summary>
Public Class SystemWebTools
    Private _strConnectionString As String

    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Binds the query's first result table to the list box and can add a "{ Select Below }" item
    ''' with value "0" at the top. It then selects the item whose value equals intListValue; 0 keeps
    ''' the default selection, and a value not in the list is ignored. Database errors are not
    ''' caught and reach the caller; otherwise the method returns True.
    ''' </summary>
    Public Function Set_ListBox(ByVal oListControl As System.Web.UI.WebControls.ListBox, ByVal strQuery As String, ByVal strValueField As String, ByVal strTextField As String, ByVal blnSelectBelow As Boolean, ByVal intListValue As Integer) As Boolean
        ' ***********************************************************************************************************************
        ' Routine:  Set_ListBox
        ' Inputs :  oListControl, list box control
        '           strQuery, the SQL statement for populating the list
        '           strValueField, the query data for the list's values
        '           strTextField, the query data for the list's display text
        '           blnSelectBelow - Select The Below Option - required or not (true / false)
        '           intListValue, number corresponding to value of the list control
        ' Output :  Boolean (completed/not completed)
        ' Purpose:  This routine is used to set up list control data
        ' ***********************************************************************************************************************
        Dim intItemIndex As Integer = 0
        Dim db As New SqlDatabase(_strConnectionString)
        Dim dsListData As New DataSet

        dsListData = db.ExecuteDataSet(CommandType.Text, strQuery)

        '-------------------------------------------------
        ' Get the records
        '-------------------------------------------------
        oListControl.DataSource = dsListData.Tables(0).DefaultView
        oListControl.DataValueField = strValueField
        oListControl.DataTextField = strTextField
        oListControl.DataBind()
        ' This is inserted after DataBind because binding replaces the item list and would drop
        ' it.
        If blnSelectBelow Then oListControl.Items.Insert(0, New ListItem("{ Select Below }", "0"))
        If intListValue <> 0 Then
            intItemIndex = oListControl.Items.IndexOf(oListControl.Items.FindByValue(intListValue.ToString))
            If intItemIndex <> -1 Then
                oListControl.SelectedIndex = intItemIndex
            End If
        End If

        dsListData.Dispose()
        dsListData = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Behaves the same as Set_ListBox, but for a DropDownList.
    ''' </summary>
    Public Function Set_DropDownListBox(ByVal oListControl As System.Web.UI.WebControls.DropDownList, ByVal strQuery As String, ByVal strValueField As String, ByVal strTextField As String, ByVal blnSelectBelow As Boolean, ByVal intListValue As Integer) As Boolean
        ' ***********************************************************************************************************************
        ' Routine:  Set_DropDownListBox
        ' Inputs :  oListControl, drop down list control
        '           strQuery, the SQL statement for populating the list
        '           strValueField, the query data for the list's values
        '           strTextField, the query data for the list's display text
        '           blnSelectBelow - Select The Below Option - required or not (true / false)
        '           intListValue, number corresponding to value of drop down list control
        ' Output :  Boolean (completed/not completed)
        ' Purpose:  This routine is used to set up list control data
        ' ***********************************************************************************************************************
        Dim intItemIndex As Integer = 0
        Dim db As New SqlDatabase(_strConnectionString)
        Dim dsListData As New DataSet

        dsListData = db.ExecuteDataSet(CommandType.Text, strQuery)

        '-------------------------------------------------
        ' Get the records
        '-------------------------------------------------
        oListControl.DataSource = dsListData.Tables(0).DefaultView
        oListControl.DataValueField = strValueField
        oListControl.DataTextField = strTextField
        oListControl.DataBind()
        If blnSelectBelow Then oListControl.Items.Insert(0, New ListItem("{ Select Below }", "0"))
        If intListValue <> 0 Then
            intItemIndex = oListControl.Items.IndexOf(oListControl.Items.FindByValue(intListValue.ToString))
            If intItemIndex <> -1 Then
                oListControl.SelectedIndex = intItemIndex
            End If
        End If

        dsListData.Dispose()
        dsListData = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Behaves the same as Set_ListBox, but for an HTML select element.
    ''' </summary>
    Public Function Set_HTMLListBox(ByVal oListControl As System.Web.UI.HtmlControls.HtmlSelect, ByVal strQuery As String, ByVal strValueField As String, ByVal strTextField As String, ByVal blnSelectBelow As Boolean, ByVal intListValue As Integer) As Boolean
        ' ***********************************************************************************************************************
        ' Routine:  Set_HTMLListBox
        ' Inputs :  oListControl, HTML select control
        '           strQuery, the SQL statement for populating the list
        '           strValueField, the query data for the list's values
        '           strTextField, the query data for the list's display text
        '           blnSelectBelow - Select The Below Option - required or not (true / false)
        '           intListValue, number corresponding to value of the list control
        ' Output :  Boolean (completed/not completed)
        ' Purpose:  This routine is used to set up list control data
        ' ***********************************************************************************************************************
        Dim intItemIndex As Integer = 0
        Dim db As New SqlDatabase(_strConnectionString)
        Dim dsListData As New DataSet

        dsListData = db.ExecuteDataSet(CommandType.Text, strQuery)

        '-------------------------------------------------
        ' Get the records
        '-------------------------------------------------
        oListControl.DataSource = dsListData.Tables(0).DefaultView
        oListControl.DataValueField = strValueField
        oListControl.DataTextField = strTextField
        oListControl.DataBind()
        If blnSelectBelow Then oListControl.Items.Insert(0, New ListItem("{ Select Below }", "0"))
        If intListValue <> 0 Then
            intItemIndex = oListControl.Items.IndexOf(oListControl.Items.FindByValue(intListValue.ToString))
            If intItemIndex <> -1 Then
                oListControl.SelectedIndex = intItemIndex
            End If
        End If

        dsListData.Dispose()
        dsListData = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Adds an "[ ALL ]" item with value "-1". When intParentListValue is -1, the list is emptied
    ''' and holds only that item. Otherwise the item goes at index 1, after the placeholder from the
    ''' Set_ methods, so the list must already hold at least one item or Insert throws. The item is
    ''' selected only when intListValue is -1.
    ''' </summary>
    Public Function AddALLOption(ByVal oListControl As System.Web.UI.HtmlControls.HtmlSelect, ByVal intListValue As Integer, ByVal intParentListValue As Integer) As Boolean
        Dim intItemIndex As Integer = 0

        If intParentListValue = -1 Then
            oListControl.Items.Clear()
            oListControl.Items.Insert(0, New ListItem("[ ALL ]", "-1"))
        Else
            oListControl.Items.Insert(1, New ListItem("[ ALL ]", "-1"))
        End If

        If intListValue = -1 Then
            intItemIndex = oListControl.Items.IndexOf(oListControl.Items.FindByValue(intListValue.ToString))
            If intItemIndex <> -1 Then
                oListControl.SelectedIndex = intItemIndex
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' tmpPage is late-bound and only needs a Response property. When called before rendering, the
    ''' written script comes ahead of the page's own markup. Any failure is ignored.
    ''' </summary>
    Public Sub CloseThisWindow(ByVal tmpPage As Object)
        Try
            tmpPage.Response.Write("<script>top.window.close();</script>")
        Catch
        End Try
    End Sub

    Public Sub CloseThisWindowRefreshParent(ByVal tmpPage As Object)
        Try
            ' The script's own try/catch lets the window close even when there is no opener or the
            ' opener lacks cmdRefresh.
            tmpPage.Response.Write("<script>try { window.opener.cmdRefresh(); } catch(err){} top.window.close();</script>")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only "&lt;script" and "&lt;/script" are changed, matched in any case. The "&lt;" becomes
    ''' "&amp;lt;" and the tag name is written in lower case, so "&lt;SCRIPT&gt;x&lt;/Script&gt;"
    ''' becomes "&amp;lt;script&gt;x&amp;lt;/script&gt;". All other markup passes through unchanged.
    ''' </summary>
    Public Shared Function CheckForScript(ByVal InString As String) As String
        ' ***********************************************************************************************************************
        ' Routine:  CheckForScript
        ' Inputs :  String to check (InString)
        ' Output :  String - the input with opening and closing script tags encoded
        ' Purpose:  This function checks for HTML script code in a field and neutralises it 
        '           Use this is your programming to check for script once the fields have been submitted
        ' ***********************************************************************************************************************
        Return Replace(Replace(InString, "<script", "&lt;script", 1, -1, CompareMethod.Text), "</script", "&lt;/script", 1, -1, CompareMethod.Text)
    End Function

    ''' <summary>
    ''' oParent must hold controls divSystemMessage, lblSystemMessage and imgSystemMessage. Negative
    ''' codes show as errors with the red icon, and zero or positive codes as success with the green
    ''' icon. Code 0 hides the box, while a code not listed here shows the box with empty text.
    ''' </summary>
    Public Shared Sub ShowSystemMessage(oParent As Object, ErrorCode As Integer, ErrorMessage As String)
        Dim Message As String = String.Empty
        Dim oDiv As New Web.UI.HtmlControls.HtmlGenericControl
        Dim oImage As New Web.UI.WebControls.Image

        Select Case ErrorCode
            Case 0
                Message = ""
            Case -999
                Message = Resources.Resource._EC_999
            Case -1000
                Message = Resources.Resource._EC_1000
            Case -1002
                Message = Resources.Resource._EC_1002
            Case -1003
                Message = Resources.Resource._EC_1003
            Case -1006
                Message = Resources.Resource._EC_1006
            Case -1007
                Message = Resources.Resource._EC_1007
            Case -1008
                Message = Resources.Resource._EC_1008
            Case -1010
                Message = Resources.Resource._EC_1010
            Case -1011
                Message = Resources.Resource._EC_1011
            Case -1012
                Message = Resources.Resource._EC_1012
            Case -1015
                Message = Resources.Resource._EC_1015
            Case -1016
                Message = Resources.Resource._EC_1016
            Case -1017
                Message = Resources.Resource._EC_1017
            Case -1018
                Message = Resources.Resource._EC_1018
            Case 1001
                Message = Resources.Resource._EC1001
            Case 1002
                Message = Resources.Resource._EC1002
        End Select

        oDiv = CType(oParent.FindControl("divSystemMessage"), System.Web.UI.HtmlControls.HtmlGenericControl)
        If ErrorCode < 0 Then
            oDiv.Attributes.Add("class", "systemMessageError")
        Else
            oDiv.Attributes.Add("class", "systemMessageSuccess")
        End If
        If ErrorCode = 0 Then
            oDiv.Visible = False
        Else
            oDiv.Visible = True
        End If
        Dim lblMessage As New Label
        lblMessage = CType(oParent.FindControl("lblSystemMessage"), System.Web.UI.WebControls.Label)
        lblMessage.Text = Message

        oImage = CType(oParent.FindControl("imgSystemMessage"), System.Web.UI.WebControls.Image)
        If ErrorCode < 0 Then
            ' These relative URLs resolve against the folder of the requesting page.
            oImage.ImageUrl = "images/system_red.png"
        Else
            oImage.ImageUrl = "images/system_green.png"
        End If

        oImage = Nothing
        oDiv = Nothing

    End Sub

End Class
