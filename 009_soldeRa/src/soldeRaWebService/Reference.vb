' Client for a SOAP updater service: each of four operations (LatestVersion, NextVersion,
' NextPatchInfo, AvailableUpdates) has a blocking call and an event-based async call on
' SoapHttpClientProtocol. A blocking call sends its arguments in order through Invoke and casts
' element 0 of the reply. An async call starts InvokeAsync with a callback cached on first use; on
' completion the callback wraps the outcome in a typed event-args class and raises the matching
' event. The endpoint comes from application settings. For a localhost endpoint on port 1024 or
' higher, default credentials are switched on until the caller sets them or moves Url to a
' non-local address.
Option Strict On
Option Explicit On


Namespace soldeRaWebService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2046.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="UpdaterWebServiceSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class UpdaterWebService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback for LatestVersionAsync, created on the first async call and reused
        ''' after that; the three fields below work the same way for their operations.
        ''' </summary>
        Private LatestVersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private NextVersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private NextPatchInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AvailableUpdatesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether UseDefaultCredentials has been fixed, either by a caller or by the
        ''' constructor for a non-local endpoint. The Url setter reads this flag.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Assigns through the shadowed Url setter below, not the base property directly.
            Me.Url = My.MySettings.Default.soldeRaWebService
            ' For a local endpoint, default credentials are turned on but the flag stays false, so
            ' a later change of Url can turn them off again.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the flag is set, so the Url setter never changes
                ' credentials later.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are turned off only when all three hold: the old URL is
                ' local, the credentials were not set explicitly, and the new URL is not local.
                ' For example, moving from localhost on port 8080 to a remote host turns them off,
                ' but moving to localhost on port 9000 leaves them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property, not the shadowed one, so the flag stays false.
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
                ' Any assignment, even of the current value, marks the credentials as explicit, so
                ' the Url setter will no longer change them.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised from OnLatestVersionOperationCompleted; the other three events come from their
        ''' own completion methods.
        ''' </summary>
        Public Event LatestVersionCompleted As LatestVersionCompletedEventHandler
        
        Public Event NextVersionCompleted As NextVersionCompletedEventHandler
        
        Public Event NextPatchInfoCompleted As NextPatchInfoCompletedEventHandler
        
        Public Event AvailableUpdatesCompleted As AvailableUpdatesCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal wrapped binding: the parameters go as named child elements of one
        ''' request element under the SOAP action shown.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/LatestVersion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LatestVersion(ByVal ClientApplication As String, ByVal ClientVersion As String, ByVal ClientBrowser As String, ByVal LicenseKey As String, ByVal IpAddress As String, ByVal GPSLocation As String) As String
            ' Blocks until the reply arrives. The six arguments are sent in this order, and
            ' element 0 of the results holds the return value, cast explicitly because Option
            ' Strict is on.
            Dim results() As Object = Me.Invoke("LatestVersion", New Object() {ClientApplication, ClientVersion, ClientBrowser, LicenseKey, IpAddress, GPSLocation})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub LatestVersionAsync(ByVal ClientApplication As String, ByVal ClientVersion As String, ByVal ClientBrowser As String, ByVal LicenseKey As String, ByVal IpAddress As String, ByVal GPSLocation As String)
            ' Passes Nothing as userState, so this call cannot be picked out later for
            ' CancelAsync.
            Me.LatestVersionAsync(ClientApplication, ClientVersion, ClientBrowser, LicenseKey, IpAddress, GPSLocation, Nothing)
        End Sub
        
        Public Overloads Sub LatestVersionAsync(ByVal ClientApplication As String, ByVal ClientVersion As String, ByVal ClientBrowser As String, ByVal LicenseKey As String, ByVal IpAddress As String, ByVal GPSLocation As String, ByVal userState As Object)
            ' Creates the callback once and reuses it for every later LatestVersionAsync call.
            If (Me.LatestVersionOperationCompleted Is Nothing) Then
                Me.LatestVersionOperationCompleted = AddressOf Me.OnLatestVersionOperationCompleted
            End If
            ' Returns at once, and the reply arrives through the cached callback. userState is
            ' passed back in the event args and is the key that CancelAsync uses.
            Me.InvokeAsync("LatestVersion", New Object() {ClientApplication, ClientVersion, ClientBrowser, LicenseKey, IpAddress, GPSLocation}, Me.LatestVersionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' arg is the InvokeCompletedEventArgs from the base class. If nothing subscribes to the
        ''' event, the outcome is dropped.
        ''' </summary>
        Private Sub OnLatestVersionOperationCompleted(ByVal arg As Object)
            ' LatestVersionCompletedEvent is the hidden delegate field that VB declares for the
            ' event; it is Nothing while there are no handlers.
            If (Not (Me.LatestVersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LatestVersionCompleted(Me, New LatestVersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/NextVersion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function NextVersion(ByVal ClientApplication As String, ByVal currentVersion As String) As String
            ' Same pattern as LatestVersion, with two arguments and a string return.
            Dim results() As Object = Me.Invoke("NextVersion", New Object() {ClientApplication, currentVersion})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub NextVersionAsync(ByVal ClientApplication As String, ByVal currentVersion As String)
            ' A Nothing userState makes the call uncancellable by key.
            Me.NextVersionAsync(ClientApplication, currentVersion, Nothing)
        End Sub
        
        Public Overloads Sub NextVersionAsync(ByVal ClientApplication As String, ByVal currentVersion As String, ByVal userState As Object)
            If (Me.NextVersionOperationCompleted Is Nothing) Then
                Me.NextVersionOperationCompleted = AddressOf Me.OnNextVersionOperationCompleted
            End If
            ' Reuses the callback cached in NextVersionOperationCompleted.
            Me.InvokeAsync("NextVersion", New Object() {ClientApplication, currentVersion}, Me.NextVersionOperationCompleted, userState)
        End Sub
        
        Private Sub OnNextVersionOperationCompleted(ByVal arg As Object)
            ' Raises NextVersionCompleted only when it has handlers.
            If (Not (Me.NextVersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent NextVersionCompleted(Me, New NextVersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/NextPatchInfo", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function NextPatchInfo(ByVal ClientApplication As String, ByVal currentVersion As String) As System.Xml.XmlNode
            ' Returns the reply as a raw XmlNode, not a typed object, so callers read its contents
            ' as XML.
            Dim results() As Object = Me.Invoke("NextPatchInfo", New Object() {ClientApplication, currentVersion})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub NextPatchInfoAsync(ByVal ClientApplication As String, ByVal currentVersion As String)
            Me.NextPatchInfoAsync(ClientApplication, currentVersion, Nothing)
        End Sub
        
        Public Overloads Sub NextPatchInfoAsync(ByVal ClientApplication As String, ByVal currentVersion As String, ByVal userState As Object)
            ' Creates the completion callback on first use.
            If (Me.NextPatchInfoOperationCompleted Is Nothing) Then
                Me.NextPatchInfoOperationCompleted = AddressOf Me.OnNextPatchInfoOperationCompleted
            End If
            Me.InvokeAsync("NextPatchInfo", New Object() {ClientApplication, currentVersion}, Me.NextPatchInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OnNextPatchInfoOperationCompleted(ByVal arg As Object)
            ' Copies the results, error, cancelled flag and user state into the typed args before
            ' raising the event.
            If (Not (Me.NextPatchInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent NextPatchInfoCompleted(Me, New NextPatchInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AvailableUpdates", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AvailableUpdates(ByVal ClientApplication As String, ByVal currentVersion As String) As System.Xml.XmlNode
            ' Same as NextPatchInfo: two arguments, and an XmlNode taken from element 0.
            Dim results() As Object = Me.Invoke("AvailableUpdates", New Object() {ClientApplication, currentVersion})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub AvailableUpdatesAsync(ByVal ClientApplication As String, ByVal currentVersion As String)
            Me.AvailableUpdatesAsync(ClientApplication, currentVersion, Nothing)
        End Sub
        
        Public Overloads Sub AvailableUpdatesAsync(ByVal ClientApplication As String, ByVal currentVersion As String, ByVal userState As Object)
            If (Me.AvailableUpdatesOperationCompleted Is Nothing) Then
                ' Creates the completion callback on first use.
                Me.AvailableUpdatesOperationCompleted = AddressOf Me.OnAvailableUpdatesOperationCompleted
            End If
            Me.InvokeAsync("AvailableUpdates", New Object() {ClientApplication, currentVersion}, Me.AvailableUpdatesOperationCompleted, userState)
        End Sub
        
        Private Sub OnAvailableUpdatesOperationCompleted(ByVal arg As Object)
            ' Raises AvailableUpdatesCompleted only when it has handlers.
            If (Not (Me.AvailableUpdatesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AvailableUpdatesCompleted(Me, New AvailableUpdatesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending async call started with the same userState. Its completion event
        ''' then reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns true only for a URL whose port is 1024 or higher and whose host is localhost in
        ''' any letter case. Nothing or empty gives false; localhost on port 80 gives false;
        ''' LOCALHOST on port 5000 gives true. A string that is not an absolute URI makes the Uri
        ''' constructor throw, and the exception reaches the Url setter or the constructor.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' An http URL with no explicit port reports port 80, so it never counts as local.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2046.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LatestVersionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The reply values from InvokeCompletedEventArgs; element 0 is the return value.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws a TargetInvocationException wrapping Error if the call failed, or an
                ' InvalidOperationException if it was cancelled, before the result is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2046.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class NextVersionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Same checks as LatestVersionCompletedEventArgs.Result before the string is returned.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2046.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class NextPatchInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws on error or cancellation, then returns element 0 as an XmlNode.
        ''' </summary>
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2046.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AvailableUpdatesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws on error or cancellation, then returns element 0 as an XmlNode.
        ''' </summary>
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for LatestVersionCompleted. The three delegates below match the other
    ''' events the same way.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2046.0")>  _
    Public Delegate Sub LatestVersionCompletedEventHandler(ByVal sender As Object, ByVal e As LatestVersionCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2046.0")>  _
    Public Delegate Sub NextVersionCompletedEventHandler(ByVal sender As Object, ByVal e As NextVersionCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2046.0")>  _
    Public Delegate Sub NextPatchInfoCompletedEventHandler(ByVal sender As Object, ByVal e As NextPatchInfoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2046.0")>  _
    Public Delegate Sub AvailableUpdatesCompletedEventHandler(ByVal sender As Object, ByVal e As AvailableUpdatesCompletedEventArgs)
    
End Namespace
