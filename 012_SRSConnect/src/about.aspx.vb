Imports Microsoft.VisualBasic
Public Class about

    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public ReadOnly Property AsmName() As String
        Get
            ' GetExecutingAssembly is the assembly that holds this page class, so these values
            ' describe the compiled site code rather than the ASP.NET runtime.
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Name.ToString()
        End Get
    End Property
    Public ReadOnly Property AsmFQName() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().FullName.ToString()
        End Get
    End Property
    Public ReadOnly Property CodeBase() As String
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        End Get
    End Property
    Public ReadOnly Property Copyright() As String
        Get
            Dim oAssemblyAttribute As System.Type = GetType(System.Reflection.AssemblyCopyrightAttribute)
            ' Takes element 0 of the attribute array without checking its length, so the assembly
            ' must declare AssemblyCopyrightAttribute; with none, indexing the empty array throws.
            ' The same precondition holds for the company, description, product and title getters
            ' below.
            Return CType(System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(oAssemblyAttribute, False)(0), System.Reflection.AssemblyCopyrightAttribute).Copyright
        End Get
    End Property
    Public ReadOnly Property Company() As String
        Get
            Dim oAssemblyAttribute As System.Type = GetType(System.Reflection.AssemblyCompanyAttribute)
            Return CType(System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(oAssemblyAttribute, False)(0), System.Reflection.AssemblyCompanyAttribute).Company
        End Get
    End Property
    Public ReadOnly Property Description() As String
        Get
            Dim oAssemblyAttribute As System.Type = GetType(System.Reflection.AssemblyDescriptionAttribute)
            Return CType(System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(oAssemblyAttribute, False)(0), System.Reflection.AssemblyDescriptionAttribute).Description
        End Get
    End Property
    Public ReadOnly Property Product() As String
        Get
            Dim oAssemblyAttribute As System.Type = GetType(System.Reflection.AssemblyProductAttribute)
            Return CType(System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(oAssemblyAttribute, False)(0), System.Reflection.AssemblyProductAttribute).Product
        End Get
    End Property
    Public ReadOnly Property ProductTitle() As String
        Get
            Dim oAssemblyAttribute As System.Type = GetType(System.Reflection.AssemblyTitleAttribute)
            Return CType(System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(oAssemblyAttribute, False)(0), System.Reflection.AssemblyTitleAttribute).Title
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            ' Version.ToString gives all four parts, for example 1.0.0.0.
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' DataBind runs on every request, postbacks included, so any binding expressions on the page
    ''' read these properties each time it loads.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Put user code to initialize the page here

        Page.DataBind()

    End Sub

End Class
