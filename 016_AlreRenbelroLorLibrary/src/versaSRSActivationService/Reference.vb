' Client proxy for a SOAP web service whose one operation, GenerateActivationKey, sends a license
' key string and returns a string. ActivationService takes its endpoint from application settings
' and calls the operation either synchronously through Invoke or asynchronously through
' InvokeAsync. Async completion is reported through the GenerateActivationKeyCompleted event,
' which carries GenerateActivationKeyCompletedEventArgs. The Url and UseDefaultCredentials
' properties share a flag, so default credentials switched on automatically for a localhost
' endpoint are switched off again when the endpoint moves elsewhere, unless the caller chose them
' explicitly.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace versaSRSActivationService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.79.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ActivationServiceSoap", [Namespace]:="http://alreren.com/")>  _
    Public Class ActivationService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private GenerateActivationKeyOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were turned on automatically by the constructor;
        ''' any explicit set of UseDefaultCredentials, or a non-local starting URL, makes it True.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.AlreRen_versaSRS_Library_versaSRSActivationService_ActivationService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' This must come after the assignment above, whose shadowed setter sets the flag
                ' to True; resetting it here records that the credentials were not the caller's
                ' choice.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are dropped only when the current URL is local, they were set
                ' automatically, and the new URL is not local; moving from localhost port 5000 to
                ' another host turns them off, while moving between two localhost ports keeps
                ' them. MyBase is used so that the flag stays unchanged.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event GenerateActivationKeyCompleted As GenerateActivationKeyCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://alreren.com/GenerateActivationKey", RequestNamespace:="http://alreren.com/", ResponseNamespace:="http://alreren.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GenerateActivationKey(ByVal LicenseKey As String) As String
            ' Invoke sends the license key as the single SOAP parameter; element 0 of the response
            ' parts is the string result, and errors surface as exceptions to the caller.
            Dim results() As Object = Me.Invoke("GenerateActivationKey", New Object() {LicenseKey})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GenerateActivationKeyAsync(ByVal LicenseKey As String)
            Me.GenerateActivationKeyAsync(LicenseKey, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GenerateActivationKeyAsync(ByVal LicenseKey As String, ByVal userState As Object)
            ' The callback delegate is created once and reused for every later async call.
            If (Me.GenerateActivationKeyOperationCompleted Is Nothing) Then
                Me.GenerateActivationKeyOperationCompleted = AddressOf Me.OnGenerateActivationKeyOperationCompleted
            End If
            Me.InvokeAsync("GenerateActivationKey", New Object() {LicenseKey}, Me.GenerateActivationKeyOperationCompleted, userState)
        End Sub
        
        Private Sub OnGenerateActivationKeyOperationCompleted(ByVal arg As Object)
            ' GenerateActivationKeyCompletedEvent is the event's backing delegate; with no handler
            ' attached, the result is discarded without building event arguments.
            If (Not (Me.GenerateActivationKeyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GenerateActivationKeyCompleted(Me, New GenerateActivationKeyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for a localhost host, compared case-insensitively, on port 1024 or
        ''' above: localhost:8080 gives True, plain localhost on port 80 gives False. Nothing or
        ''' empty gives False, and a non-absolute URI makes the Uri constructor throw.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.79.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GenerateActivationKeyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the call failed or was cancelled, so results is read only after a
                ' successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
End Namespace

Namespace versaSRSActivationService
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.79.0")>  _
    Public Delegate Sub GenerateActivationKeyCompletedEventHandler(ByVal sender As Object, ByVal e As GenerateActivationKeyCompletedEventArgs)
    
End Namespace
