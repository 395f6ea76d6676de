' A SOAP client for a remote web service with three operations, Get_NewCall, Get_NewActionCount
' and Get_NewCallAction, each taking no arguments and returning an Integer. Each operation can be
' called three ways: a blocking call, a Begin/End pair, or an Async method that raises a matching
' Completed event whose event-args class exposes the Integer result. The client takes its endpoint
' from application settings. It keeps one flag that records whether the caller set credentials
' directly, so that later URL changes know whether they may reset them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace SysService
    
    ''' <summary>
    ''' Proxy class whose base SoapHttpClientProtocol serializes calls by name through Invoke,
    ''' BeginInvoke and InvokeAsync, using the SOAP attributes on each method.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SystemServiceSoap", [Namespace]:="http://alreren.com/webservices/")>  _
    Public Class SystemService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Cached completion callbacks, one per operation. Each is created on the first Async call
        ''' and reused for every later call of that operation.
        ''' </summary>
        Private Get_NewCallOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Get_NewActionCountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Get_NewCallActionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller sets UseDefaultCredentials through this class. The Url setter then
        ''' leaves the credentials alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Picks the endpoint from settings and turns on default credentials only when that
        ''' endpoint is a local service, as IsLocalFileSystemWebService decides.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.CaldaLor_SysService_SystemService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed setter, which sets the explicit flag to true. The
                ' next line must come after it to put the flag back to false, because this choice
                ' was automatic, not the caller's.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that moving away from a local endpoint can undo the automatic
        ''' credential choice.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly, so the explicit flag stays false.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any assignment by the caller is recorded as explicit.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event Get_NewCallCompleted As Get_NewCallCompletedEventHandler
        
        Public Event Get_NewActionCountCompleted As Get_NewActionCountCompletedEventHandler
        
        Public Event Get_NewCallActionCompleted As Get_NewCallActionCompletedEventHandler
        
        ''' <summary>
        ''' Blocking call. Document/literal wrapped style means the request element has no child
        ''' parameters.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://alreren.com/webservices/Get_NewCall", RequestNamespace:="http://alreren.com/webservices/", ResponseNamespace:="http://alreren.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Get_NewCall() As Integer
            ' New Object(-1) {} is an empty argument array, because the operation takes no
            ' parameters.
            Dim results() As Object = Me.Invoke("Get_NewCall", New Object(-1) {})
            ' The reply's single value comes first. With Option Strict Off, CType turns a Nothing
            ' result into 0.
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Starts the call without blocking. Pass the returned IAsyncResult to EndGet_NewCall to
        ''' get the value.
        ''' </summary>
        Public Function BeginGet_NewCall(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Get_NewCall", New Object(-1) {}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Blocks until the call begun by BeginGet_NewCall finishes, and rethrows any error from
        ''' that call.
        ''' </summary>
        Public Function EndGet_NewCall(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub Get_NewCallAsync()
            Me.Get_NewCallAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based form. userState identifies this call in the Completed event and in
        ''' CancelAsync.
        ''' </summary>
        Public Overloads Sub Get_NewCallAsync(ByVal userState As Object)
            If (Me.Get_NewCallOperationCompleted Is Nothing) Then
                Me.Get_NewCallOperationCompleted = AddressOf Me.OnGet_NewCallOperationCompleted
            End If
            Me.InvokeAsync("Get_NewCall", New Object(-1) {}, Me.Get_NewCallOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when InvokeAsync finishes. It repackages the base's InvokeCompletedEventArgs into
        ''' the typed event args.
        ''' </summary>
        Private Sub OnGet_NewCallOperationCompleted(ByVal arg As Object)
            ' Get_NewCallCompletedEvent is the hidden backing field of the event. When no handler
            ' is attached, the result is discarded.
            If (Not (Me.Get_NewCallCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Get_NewCallCompleted(Me, New Get_NewCallCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same three calling forms as Get_NewCall, for the Get_NewActionCount operation. It also
        ''' returns a single Integer taken from results(0).
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://alreren.com/webservices/Get_NewActionCount", RequestNamespace:="http://alreren.com/webservices/", ResponseNamespace:="http://alreren.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Get_NewActionCount() As Integer
            Dim results() As Object = Me.Invoke("Get_NewActionCount", New Object(-1) {})
            Return CType(results(0),Integer)
        End Function
        
        Public Function BeginGet_NewActionCount(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Get_NewActionCount", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndGet_NewActionCount(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub Get_NewActionCountAsync()
            Me.Get_NewActionCountAsync(Nothing)
        End Sub
        
        Public Overloads Sub Get_NewActionCountAsync(ByVal userState As Object)
            If (Me.Get_NewActionCountOperationCompleted Is Nothing) Then
                Me.Get_NewActionCountOperationCompleted = AddressOf Me.OnGet_NewActionCountOperationCompleted
            End If
            Me.InvokeAsync("Get_NewActionCount", New Object(-1) {}, Me.Get_NewActionCountOperationCompleted, userState)
        End Sub
        
        Private Sub OnGet_NewActionCountOperationCompleted(ByVal arg As Object)
            If (Not (Me.Get_NewActionCountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Get_NewActionCountCompleted(Me, New Get_NewActionCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same pattern for the Get_NewCallAction operation, with its own cached callback and
        ''' event.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://alreren.com/webservices/Get_NewCallAction", RequestNamespace:="http://alreren.com/webservices/", ResponseNamespace:="http://alreren.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Get_NewCallAction() As Integer
            Dim results() As Object = Me.Invoke("Get_NewCallAction", New Object(-1) {})
            Return CType(results(0),Integer)
        End Function
        
        Public Function BeginGet_NewCallAction(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Get_NewCallAction", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndGet_NewCallAction(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub Get_NewCallActionAsync()
            Me.Get_NewCallActionAsync(Nothing)
        End Sub
        
        Public Overloads Sub Get_NewCallActionAsync(ByVal userState As Object)
            If (Me.Get_NewCallActionOperationCompleted Is Nothing) Then
                Me.Get_NewCallActionOperationCompleted = AddressOf Me.OnGet_NewCallActionOperationCompleted
            End If
            Me.InvokeAsync("Get_NewCallAction", New Object(-1) {}, Me.Get_NewCallActionOperationCompleted, userState)
        End Sub
        
        Private Sub OnGet_NewCallActionOperationCompleted(ByVal arg As Object)
            If (Not (Me.Get_NewCallActionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Get_NewCallActionCompleted(Me, New Get_NewCallActionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels a pending Async call started with the same userState. The matching Completed
        ''' event then reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Counts as local only when the host is localhost, in any letter case, and the port is
        ''' 1024 or higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' An empty or missing URL is not local, so the Uri below is never built from it.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes the Uri constructor throw. The exception reaches
            ' the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Event args for Get_NewCallCompleted. They carry the raw result array along with the error,
    ''' cancel and userState values.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Get_NewCallCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The raw reply values. Only element 0 is read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' RaiseExceptionIfNecessary throws if the call failed or was cancelled, so read Error or
        ''' Cancelled first to avoid an exception.
        ''' </summary>
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event args for Get_NewActionCountCompleted. Result behaves the same way: it throws on
    ''' failure or cancellation, and otherwise returns results(0) as an Integer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Get_NewActionCountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event args for Get_NewCallActionCompleted, built the same way as the other two.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Get_NewCallActionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signatures for the three Completed events. The sender is the SystemService instance
    ''' that raised the event.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0")>  _
    Public Delegate Sub Get_NewCallCompletedEventHandler(ByVal sender As Object, ByVal e As Get_NewCallCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0")>  _
    Public Delegate Sub Get_NewActionCountCompletedEventHandler(ByVal sender As Object, ByVal e As Get_NewActionCountCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0")>  _
    Public Delegate Sub Get_NewCallActionCompletedEventHandler(ByVal sender As Object, ByVal e As Get_NewCallActionCompletedEventArgs)
    
End Namespace
