' Installs and uninstalls the versaSRSServiceMonitor Windows service, running it under the
' LocalSystem account with automatic start. Install and Uninstall first apply an optional
' "servicename" installer parameter to the service and display names, then let the base Installer
' do the work. After a successful base install, Install rewrites the service's own .config file
' from installer parameters. The rewrite sets the SQL Server connection string and four
' appSettings values, and saves the file only if both passes finish without an exception.
Imports System
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Xml

<System.ComponentModel.RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    ''' <summary>
    ''' Sets the process account: LocalSystem, so no user name or password is needed.
    ''' </summary>
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    ''' <summary>
    ''' Holds the name, display name, description and start mode that the service is registered
    ''' with.
    ''' </summary>
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.Description = "Monitor versaSRS Services"
        Me.ServiceInstaller1.DisplayName = "versaSRSServiceMonitor"
        Me.ServiceInstaller1.ServiceName = "versaSRSServiceMonitor"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

    Public Overrides Sub Install(ByVal stateSaver As IDictionary)
        ' Must run before MyBase.Install, because the base install registers whatever ServiceName
        ' holds at that moment.
        Me.RetrieveServiceName()
        MyBase.Install(stateSaver)
        ' "assemblypath" is the path of the service executable, and its .NET config file sits
        ' beside it with ".config" appended.
        Dim appconfig As String = Context.Parameters("assemblypath") & ".config"
        SaveConfigData(appconfig)
    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
        ' Applies the same name override so that uninstall removes the service registered under
        ' the custom name, not the default.
        Me.RetrieveServiceName()
        MyBase.Uninstall(savedState)
    End Sub
    Private Sub RetrieveServiceName()
        Dim _servicename As String = String.Empty
        _servicename = Context.Parameters.Item("servicename")
        ' VB string comparison treats Nothing as "", so a missing "servicename" parameter leaves
        ' both default names unchanged.
        If _servicename <> String.Empty Then
            Me.ServiceInstaller1.ServiceName = _servicename
            Me.ServiceInstaller1.DisplayName = _servicename
        End If

    End Sub

    ''' <summary>
    ''' Rewrites the SqlServerConnectionString connection string and four appSettings values in
    ''' place, then saves the file.
    ''' </summary>
    Private Sub SaveConfigData(ByVal configFile As String)
        ' Create a new XmlDocument component,
        ' and load the XML document from the supplied filepath
        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(configFile)

        '' Extract the XmlElement for the connectionstrings section
        Dim csElement As XmlElement
        csElement = xmlDoc.GetElementsByTagName("connectionStrings").Item(0)

        Dim childnode As XmlNode
        For Each childnode In csElement
            Dim thiskey As String = ""
            Dim thisattribute As XmlAttribute
            Dim thisValueAttribute As XmlAttribute = Nothing
            Dim thisAttr As XmlAttributeCollection
            ' Get the collection of attributes
            thisAttr = childnode.Attributes
            'get value and key of this element
            Try

                ' Node names containing "#" are comments, text or whitespace nodes, which carry no
                ' name or connectionString attributes.
                If InStr(childnode.Name, "#", CompareMethod.Text) = 0 Then

                    For Each thisattribute In thisAttr
                        ' String.Compare is case-sensitive here, so the attribute must be spelled
                        ' exactly "name".
                        If String.Compare(thisattribute.Name, "name") = 0 Then
                            thiskey = thisattribute.InnerXml.ToString
                        End If
                        If String.Compare(thisattribute.Name, "connectionString") = 0 Then
                            thisValueAttribute = thisattribute
                        End If
                    Next
                    ' Only the entry the monitor reads is rewritten, and other connection strings
                    ' are left as they were.
                    If thiskey = "SqlServerConnectionString" Then
                        ' With no SQLUser, Windows authentication is used: SQLServer=db1 and
                        ' SQLDB=Mon give "Server=db1; Database=Mon; Integrated Security=SSPI;".
                        ' Otherwise uid and pwd from SQLUser and SQLPwd are appended instead.
                        If Context.Parameters("SQLUser") = String.Empty Then
                            thisValueAttribute.Value = "Server=" & Context.Parameters("SQLServer") & "; Database=" & Context.Parameters("SQLDB") & "; Integrated Security=SSPI;"
                        Else
                            thisValueAttribute.Value = "Server=" & Context.Parameters("SQLServer") & "; Database=" & Context.Parameters("SQLDB") & "; uid=" & Context.Parameters("SQLUser") & "; pwd=" & Context.Parameters("SQLPwd") & ";"
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any exception leaves the whole method, so the file is not saved and no edit made
                ' so far reaches disk.
                Return
            End Try
        Next

        Dim asElement As XmlElement
        asElement = xmlDoc.GetElementsByTagName("appSettings").Item(0)

        Dim cnode As XmlNode = Nothing
        For Each cnode In asElement
            Dim thiskey As String = ""
            Dim thisattribute As XmlAttribute
            Dim thisValueAttribute As XmlAttribute = Nothing
            Dim thisAttr As XmlAttributeCollection
            ' Get the collection of attributes
            thisAttr = cnode.Attributes
            'get value and key of this element
            Try

                If InStr(cnode.Name, "#", CompareMethod.Text) = 0 Then

                    For Each thisattribute In thisAttr
                        If String.Compare(thisattribute.Name, "key") = 0 Then
                            thiskey = thisattribute.InnerXml.ToString
                        End If
                        If String.Compare(thisattribute.Name, "value") = 0 Then
                            thisValueAttribute = thisattribute
                        End If
                    Next
                    ' Only these four keys are overwritten, each with the installer parameter of
                    ' the same name; every other appSettings entry is left untouched.
                    Select Case thiskey
                        Case "CustomServiceName"
                            thisValueAttribute.Value = Context.Parameters("CustomServiceName")
                        Case "ErrorThreshold"
                            thisValueAttribute.Value = Context.Parameters("ErrorThreshold")
                        Case "ErrorThresholdReset"
                            thisValueAttribute.Value = Context.Parameters("ErrorThresholdReset")
                        Case "MailFrom"
                            thisValueAttribute.Value = Context.Parameters("MailFrom")

                    End Select

                End If
            Catch ex As Exception
                ' As in the first loop, an exception skips the save, so appSettings edits and the
                ' connection string edit are lost together.
                Return
            End Try
        Next

        ' Reached only when both passes finish, so the config file is written all at once or not
        ' at all.
        xmlDoc.Save(configFile)
    End Sub

End Class
