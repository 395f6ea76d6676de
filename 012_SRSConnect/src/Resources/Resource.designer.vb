Option Strict On
Option Explicit On

Imports System

Namespace Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Web.Application.StronglyTypedResourceProxyBuilder", "14.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class Resource

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Resources.Resource", Global.System.Reflection.Assembly.Load("App_GlobalResources"))
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property _About() As String
            Get
                Return ResourceManager.GetString("_About", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Add() As String
            Get
                Return ResourceManager.GetString("_Add", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Announcements() As String
            Get
                Return ResourceManager.GetString("_Announcements", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Apply() As String
            Get
                Return ResourceManager.GetString("_Apply", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Audit_Details() As String
            Get
                Return ResourceManager.GetString("_Audit_Details", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Call() As String
            Get
                Return ResourceManager.GetString("_Call", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Calls() As String
            Get
                Return ResourceManager.GetString("_Calls", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Call_Details() As String
            Get
                Return ResourceManager.GetString("_Call_Details", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Call_Update() As String
            Get
                Return ResourceManager.GetString("_Call_Update", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Cancel() As String
            Get
                Return ResourceManager.GetString("_Cancel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _ChangeRequestID() As String
            Get
                Return ResourceManager.GetString("_ChangeRequestID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _ChangeRequest_Status() As String
            Get
                Return ResourceManager.GetString("_ChangeRequest_Status", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Close() As String
            Get
                Return ResourceManager.GetString("_Close", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Confirm_Password() As String
            Get
                Return ResourceManager.GetString("_Confirm_Password", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Create_Password_For_New_Account() As String
            Get
                Return ResourceManager.GetString("_Create_Password_For_New_Account", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Dashboard() As String
            Get
                Return ResourceManager.GetString("_Dashboard", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC1001() As String
            Get
                Return ResourceManager.GetString("_EC1001", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC1002() As String
            Get
                Return ResourceManager.GetString("_EC1002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_1000() As String
            Get
                Return ResourceManager.GetString("_EC_1000", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_1002() As String
            Get
                Return ResourceManager.GetString("_EC_1002", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_1003() As String
            Get
                Return ResourceManager.GetString("_EC_1003", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_1006() As String
            Get
                Return ResourceManager.GetString("_EC_1006", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_1007() As String
            Get
                Return ResourceManager.GetString("_EC_1007", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_1008() As String
            Get
                Return ResourceManager.GetString("_EC_1008", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_1010() As String
            Get
                Return ResourceManager.GetString("_EC_1010", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_1011() As String
            Get
                Return ResourceManager.GetString("_EC_1011", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_1012() As String
            Get
                Return ResourceManager.GetString("_EC_1012", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_1015() As String
            Get
                Return ResourceManager.GetString("_EC_1015", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_1016() As String
            Get
                Return ResourceManager.GetString("_EC_1016", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_1017() As String
            Get
                Return ResourceManager.GetString("_EC_1017", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_1018() As String
            Get
                Return ResourceManager.GetString("_EC_1018", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _EC_999() As String
            Get
                Return ResourceManager.GetString("_EC_999", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Email_Address() As String
            Get
                Return ResourceManager.GetString("_Email_Address", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Enter_Password() As String
            Get
                Return ResourceManager.GetString("_Enter_Password", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _First_Name() As String
            Get
                Return ResourceManager.GetString("_First_Name", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Forgot_Your_Password() As String
            Get
                Return ResourceManager.GetString("_Forgot_Your_Password", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Go() As String
            Get
                Return ResourceManager.GetString("_Go", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Goto_My_Approval() As String
            Get
                Return ResourceManager.GetString("_Goto_My_Approval", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Goto_My_Call() As String
            Get
                Return ResourceManager.GetString("_Goto_My_Call", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Goto_My_Request() As String
            Get
                Return ResourceManager.GetString("_Goto_My_Request", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Goto_My_Task() As String
            Get
                Return ResourceManager.GetString("_Goto_My_Task", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Home() As String
            Get
                Return ResourceManager.GetString("_Home", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Knowledge_Base() As String
            Get
                Return ResourceManager.GetString("_Knowledge_Base", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Last_Name() As String
            Get
                Return ResourceManager.GetString("_Last_Name", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Live_Chat() As String
            Get
                Return ResourceManager.GetString("_Live_Chat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Login() As String
            Get
                Return ResourceManager.GetString("_Login", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Logout() As String
            Get
                Return ResourceManager.GetString("_Logout", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Log_A_Request() As String
            Get
                Return ResourceManager.GetString("_Log_A_Request", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _My_Approvals() As String
            Get
                Return ResourceManager.GetString("_My_Approvals", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _My_Assets() As String
            Get
                Return ResourceManager.GetString("_My_Assets", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _My_Calendar() As String
            Get
                Return ResourceManager.GetString("_My_Calendar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _My_Calls() As String
            Get
                Return ResourceManager.GetString("_My_Calls", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _My_Documents() As String
            Get
                Return ResourceManager.GetString("_My_Documents", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _My_Forms() As String
            Get
                Return ResourceManager.GetString("_My_Forms", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _My_Requests() As String
            Get
                Return ResourceManager.GetString("_My_Requests", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _My_Requests_Summary() As String
            Get
                Return ResourceManager.GetString("_My_Requests_Summary", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _My_Tasks() As String
            Get
                Return ResourceManager.GetString("_My_Tasks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _OK() As String
            Get
                Return ResourceManager.GetString("_OK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Overdue_Requests() As String
            Get
                Return ResourceManager.GetString("_Overdue_Requests", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Overdue_Tasks() As String
            Get
                Return ResourceManager.GetString("_Overdue_Tasks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Password() As String
            Get
                Return ResourceManager.GetString("_Password", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Password_Strength() As String
            Get
                Return ResourceManager.GetString("_Password_Strength", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Pending_Requests() As String
            Get
                Return ResourceManager.GetString("_Pending_Requests", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Please_Set_Me_Up_With_A_New_Account() As String
            Get
                Return ResourceManager.GetString("_Please_Set_Me_Up_With_A_New_Account", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _PrimaryKey_Label() As String
            Get
                Return ResourceManager.GetString("_PrimaryKey_Label", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Printer_Friendly() As String
            Get
                Return ResourceManager.GetString("_Printer_Friendly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Queue_Label() As String
            Get
                Return ResourceManager.GetString("_Queue_Label", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Quick_Links() As String
            Get
                Return ResourceManager.GetString("_Quick_Links", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Remember_Me() As String
            Get
                Return ResourceManager.GetString("_Remember_Me", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Reply() As String
            Get
                Return ResourceManager.GetString("_Reply", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Requests_Due_Today() As String
            Get
                Return ResourceManager.GetString("_Requests_Due_Today", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Search() As String
            Get
                Return ResourceManager.GetString("_Search", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _SecondaryKey_Label() As String
            Get
                Return ResourceManager.GetString("_SecondaryKey_Label", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Send() As String
            Get
                Return ResourceManager.GetString("_Send", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Service_Catalogue() As String
            Get
                Return ResourceManager.GetString("_Service_Catalogue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Signup() As String
            Get
                Return ResourceManager.GetString("_Signup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _SkillGroup_Label() As String
            Get
                Return ResourceManager.GetString("_SkillGroup_Label", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Submit() As String
            Get
                Return ResourceManager.GetString("_Submit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Task() As String
            Get
                Return ResourceManager.GetString("_Task", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Tasks() As String
            Get
                Return ResourceManager.GetString("_Tasks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Tasks_Due_Today() As String
            Get
                Return ResourceManager.GetString("_Tasks_Due_Today", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _TertiaryKey_Label() As String
            Get
                Return ResourceManager.GetString("_TertiaryKey_Label", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Update() As String
            Get
                Return ResourceManager.GetString("_Update", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Update_Profile() As String
            Get
                Return ResourceManager.GetString("_Update_Profile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Username() As String
            Get
                Return ResourceManager.GetString("_Username", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _User_Label() As String
            Get
                Return ResourceManager.GetString("_User_Label", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Welcome() As String
            Get
                Return ResourceManager.GetString("_Welcome", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
