Imports System.Reflection

''' <summary>
''' Each property below uses reflection to read this assembly's metadata every time it is read;
''' nothing is cached, so every access repeats the lookup.
''' </summary>
Public Class About

    Public Sub New()

        InitializeComponent()
        ' ProductName is inherited from the Windows Forms Control base class; it is not the
        ' Product property defined below, though both draw on the assembly's product attribute.
        Me.Text = "About " & Me.ProductName

    End Sub

    Public ReadOnly Property AsmName() As String
        Get
            ' GetExecutingAssembly is the assembly holding this form, which may differ from the
            ' program that started the process.
            Return Assembly.GetExecutingAssembly().GetName().Name.ToString
        End Get
    End Property

    Public ReadOnly Property AsmFQName() As String
        Get
            Return Assembly.GetExecutingAssembly().GetName().FullName.ToString
        End Get
    End Property

    Public ReadOnly Property CodeBase() As String
        Get
            Return Assembly.GetExecutingAssembly().CodeBase
        End Get
    End Property

    Public ReadOnly Property Copyright() As String
        Get
            ' Only the first matching attribute is used; False means inherited attributes are not
            ' searched.
            Dim ct As Type = GetType(System.Reflection.AssemblyCopyrightAttribute)
            ' Index 0 throws IndexOutOfRangeException when the assembly lacks this attribute; the
            ' same holds for Company, Description, Product and Title.
            Dim r As System.Reflection.AssemblyCopyrightAttribute = CType(Assembly.GetExecutingAssembly().GetCustomAttributes(ct, False)(0), System.Reflection.AssemblyCopyrightAttribute)
            Return r.Copyright
        End Get
    End Property
    Public ReadOnly Property Company() As String
        Get
            Dim ct As Type = GetType(System.Reflection.AssemblyCompanyAttribute)
            Dim r As System.Reflection.AssemblyCompanyAttribute = CType(Assembly.GetExecutingAssembly().GetCustomAttributes(ct, False)(0), System.Reflection.AssemblyCompanyAttribute)
            Return r.Company
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Dim ct As Type = GetType(System.Reflection.AssemblyDescriptionAttribute)
            Dim r As System.Reflection.AssemblyDescriptionAttribute = CType(Assembly.GetExecutingAssembly().GetCustomAttributes(ct, False)(0), System.Reflection.AssemblyDescriptionAttribute)
            Return r.Description
        End Get
    End Property

    Public ReadOnly Property Product() As String
        Get
            Dim ct As Type = GetType(System.Reflection.AssemblyProductAttribute)
            Dim r As System.Reflection.AssemblyProductAttribute = CType(Assembly.GetExecutingAssembly().GetCustomAttributes(ct, False)(0), System.Reflection.AssemblyProductAttribute)
            Return r.Product
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            Dim ct As Type = GetType(System.Reflection.AssemblyTitleAttribute)
            Dim r As System.Reflection.AssemblyTitleAttribute = CType(Assembly.GetExecutingAssembly().GetCustomAttributes(ct, False)(0), System.Reflection.AssemblyTitleAttribute)
            Return r.Title
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return Assembly.GetExecutingAssembly.GetName.Version.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Load runs after InitializeComponent in the constructor has created the labels and button, so
    ''' they can be filled here before the window first appears.
    ''' </summary>
    Private Sub About_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        btnOK.Focus()
        ' Select makes OK the active control, so Enter or Space closes the window.
        btnOK.Select()
        lblTitle.Text = Me.ProductName
        lblVersion.Text = "version: " & Version
        ' The text ends in two line breaks; since the label sizes itself, they add blank height
        ' below it.
        lblDev.Text = "This product was developed by " & Company & vbCrLf & vbCrLf
        lblFooter.Text = Copyright
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        System.Diagnostics.Process.Start("http://www.alreren.example")
    End Sub

    Private Sub LinkLabel2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        System.Diagnostics.Process.Start("mailto:support@alreren.example")
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Close ends the form; if it was opened with ShowDialog, control returns to the code that
        ' showed it.
        Close()
    End Sub
End Class
