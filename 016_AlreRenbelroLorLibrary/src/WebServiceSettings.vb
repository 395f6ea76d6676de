''' <summary>
''' Holds the settings for calling a web service: the account username, password and domain, the
''' service URL, a proxy address and port with the proxy's own username, password and domain, and a
''' timeout value. Each setting lives in a public field with a matching property, so code that
''' writes the field and code that reads the property see the same value. Nothing is checked or
''' converted on the way in. The proxy port is kept as text, strings stay Nothing and the timeout
''' stays 0 until set, so whoever builds a connection from these values must parse and validate
''' them.
''' </summary>
Public Class WebServiceSettings
    Public _strUsername As String
    Public _strPassword As String
    Public _strDomain As String
    Public _strURL As String
    Public _strProxyURL As String
    Public _strProxyPort As String
    Public _strProxyUsername As String
    Public _strProxyPassword As String
    Public _strProxyDomain As String
    Public _intTimeout As Integer

    Public Property Username() As String
        Get
            Return _strUsername
        End Get
        Set(value As String)
            _strUsername = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _strPassword
        End Get
        Set(value As String)
            _strPassword = value
        End Set
    End Property

    Public Property Domain() As String
        Get
            Return _strDomain
        End Get
        Set(value As String)
            _strDomain = value
        End Set
    End Property

    Public Property URL() As String
        Get
            Return _strURL
        End Get
        Set(value As String)
            _strURL = value
        End Set
    End Property

    Public Property ProxyURL() As String
        Get
            Return _strProxyURL
        End Get
        Set(value As String)
            _strProxyURL = value
        End Set
    End Property

    Public Property ProxyPort() As String
        Get
            Return _strProxyPort
        End Get
        Set(value As String)
            _strProxyPort = value
        End Set
    End Property

    Public Property ProxyUsername() As String
        Get
            Return _strProxyUsername
        End Get
        Set(value As String)
            _strProxyUsername = value
        End Set
    End Property

    Public Property ProxyPassword() As String
        Get
            Return _strProxyPassword
        End Get
        Set(value As String)
            _strProxyPassword = value
        End Set
    End Property

    Public Property ProxyDomain() As String
        Get
            Return _strProxyDomain
        End Get
        Set(value As String)
            _strProxyDomain = value
        End Set
    End Property

    Public Property Timeout() As Integer
        Get
            Return _intTimeout
        End Get
        Set(value As Integer)
            _intTimeout = value
        End Set
    End Property

End Class
