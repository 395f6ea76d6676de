' Plain stand-in for Microsoft.Web.Administration (the IIS management API), which no registry
' serves and which needs IIS. Only the members that the suite calls. Sites, application pools,
' applications and configuration sections are kept in one XML file shaped like
' applicationHost.config: the path in the environment variable IIS_APPHOST_CONFIG, else
' <LocalApplicationData>/iis-standin/applicationHost.config. No web server is started or stopped.
Imports System.Collections
Imports System.IO
Imports System.Net

Namespace Microsoft.Web.Administration

    Public Enum ObjectState
        Starting = 0
        Started = 1
        Stopping = 2
        Stopped = 3
        Unknown = 4
    End Enum

    Public Enum ManagedPipelineMode
        Integrated = 0
        Classic = 1
    End Enum

    Public Enum ProcessModelIdentityType
        LocalSystem = 0
        LocalService = 1
        NetworkService = 2
        SpecificUser = 3
        ApplicationPoolIdentity = 4
    End Enum

    Public Class ServerManager
        Implements IDisposable

        Private ReadOnly _doc As XDocument
        Private ReadOnly _host As XElement

        Public Sub New()
            If File.Exists(ConfigPath) Then
                _doc = XDocument.Load(ConfigPath)
            Else
                _doc = New XDocument(New XElement("configuration"))
            End If
            _host = Child(_doc.Root, "system.applicationHost")
        End Sub

        Public Shared ReadOnly Property ConfigPath As String
            Get
                Dim p = Environment.GetEnvironmentVariable("IIS_APPHOST_CONFIG")
                If String.IsNullOrEmpty(p) Then p = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "iis-standin", "applicationHost.config")
                Return p
            End Get
        End Property

        Public ReadOnly Property Sites As SiteCollection
            Get
                Return New SiteCollection(Child(_host, "sites"))
            End Get
        End Property

        Public ReadOnly Property ApplicationPools As ApplicationPoolCollection
            Get
                Return New ApplicationPoolCollection(Child(_host, "applicationPools"))
            End Get
        End Property

        Public Function GetApplicationHostConfiguration() As Configuration
            Return New Configuration(_doc.Root)
        End Function

        Public Sub CommitChanges()
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(ConfigPath)))
            _doc.Save(ConfigPath)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Friend Shared Function Child(parent As XElement, name As String) As XElement
            Dim e = parent.Element(name)
            If e Is Nothing Then
                e = New XElement(name)
                parent.Add(e)
            End If
            Return e
        End Function
    End Class

    ''' <summary>A list over the child elements of one XML element, each wrapped as T.</summary>
    Public MustInherit Class ElementCollection(Of T)
        Implements IEnumerable(Of T)

        Protected ReadOnly Parent As XElement
        Private ReadOnly _tag As String

        Protected Sub New(parent As XElement, tag As String)
            Me.Parent = parent
            _tag = tag
        End Sub

        Protected MustOverride Function Wrap(e As XElement) As T
        Protected MustOverride Function Element(item As T) As XElement

        Protected Function Elements() As List(Of XElement)
            Return Parent.Elements(_tag).ToList()
        End Function

        Protected Function Find(attribute As String, value As String) As T
            Dim e = Elements().FirstOrDefault(Function(x) String.Equals(CStr(x.Attribute(attribute)), value, StringComparison.OrdinalIgnoreCase))
            Return If(e Is Nothing, Nothing, Wrap(e))
        End Function

        Protected Function AddElement(e As XElement) As T
            Parent.Add(e)
            Return Wrap(e)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Elements().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return Wrap(Elements()(index))
            End Get
        End Property

        Public Sub Remove(item As T)
            Element(item).Remove()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Elements().Select(Function(x) Wrap(x)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class SiteCollection
        Inherits ElementCollection(Of Site)

        Friend Sub New(parent As XElement)
            MyBase.New(parent, "site")
        End Sub

        Default Public Overloads ReadOnly Property Item(name As String) As Site
            Get
                Return Find("name", name)
            End Get
        End Property

        Public Overloads Function Add(name As String, physicalPath As String, port As Integer) As Site
            Return Add(name, "http", "*:" & port & ":", physicalPath)
        End Function

        Public Overloads Function Add(name As String, bindingProtocol As String, bindingInformation As String, physicalPath As String) As Site
            If Item(name) IsNot Nothing Then Throw New ArgumentException("Cannot add duplicate collection entry of type 'site' with unique key attribute 'name' set to '" & name & "'")
            Dim id = Elements().Select(Function(x) CInt(x.Attribute("id"))).DefaultIfEmpty(0).Max() + 1
            Return AddElement(New XElement("site", New XAttribute("name", name), New XAttribute("id", id),
                New XElement("application", New XAttribute("path", "/"),
                    New XElement("virtualDirectory", New XAttribute("path", "/"), New XAttribute("physicalPath", physicalPath))),
                New XElement("bindings", New XElement("binding", New XAttribute("protocol", bindingProtocol), New XAttribute("bindingInformation", bindingInformation)))))
        End Function

        Protected Overrides Function Wrap(e As XElement) As Site
            Return New Site(e)
        End Function

        Protected Overrides Function Element(item As Site) As XElement
            Return item.Element
        End Function
    End Class

    Public Class Site
        Friend ReadOnly Element As XElement

        Friend Sub New(e As XElement)
            Element = e
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CStr(Element.Attribute("name"))
            End Get
        End Property

        Public Property ServerAutoStart As Boolean
            Get
                Return CStr(Element.Attribute("serverAutoStart")) <> "false"
            End Get
            Set(value As Boolean)
                Element.SetAttributeValue("serverAutoStart", value.ToString().ToLower())
            End Set
        End Property

        Public ReadOnly Property Bindings As BindingCollection
            Get
                Return New BindingCollection(ServerManager.Child(Element, "bindings"))
            End Get
        End Property

        Public ReadOnly Property Applications As ApplicationCollection
            Get
                Return New ApplicationCollection(Element)
            End Get
        End Property
    End Class

    Public Class BindingCollection
        Inherits ElementCollection(Of Binding)

        Friend Sub New(parent As XElement)
            MyBase.New(parent, "binding")
        End Sub

        Protected Overrides Function Wrap(e As XElement) As Binding
            Return New Binding(e)
        End Function

        Protected Overrides Function Element(item As Binding) As XElement
            Return item.Element
        End Function
    End Class

    ''' <summary>bindingInformation has the form address:port:host.</summary>
    Public Class Binding
        Friend ReadOnly Element As XElement

        Friend Sub New(e As XElement)
            Element = e
        End Sub

        Public ReadOnly Property Protocol As String
            Get
                Return CStr(Element.Attribute("protocol"))
            End Get
        End Property

        Public ReadOnly Property BindingInformation As String
            Get
                Return CStr(Element.Attribute("bindingInformation"))
            End Get
        End Property

        Public ReadOnly Property Host As String
            Get
                Dim parts = BindingInformation.Split(":"c)
                Return If(parts.Length > 2, parts(2), "")
            End Get
        End Property

        Public ReadOnly Property EndPoint As IPEndPoint
            Get
                Dim parts = BindingInformation.Split(":"c)
                Dim address As IPAddress = IPAddress.Any
                If parts(0) <> "*" AndAlso parts(0) <> "" Then address = IPAddress.Parse(parts(0))
                Return New IPEndPoint(address, CInt(parts(1)))
            End Get
        End Property
    End Class

    Public Class ApplicationCollection
        Inherits ElementCollection(Of Application)

        Friend Sub New(parent As XElement)
            MyBase.New(parent, "application")
        End Sub

        Default Public Overloads ReadOnly Property Item(path As String) As Application
            Get
                Return Find("path", path)
            End Get
        End Property

        Public Function Add(path As String, physicalPath As String) As Application
            If Item(path) IsNot Nothing Then Throw New ArgumentException("Cannot add duplicate collection entry of type 'application' with unique key attribute 'path' set to '" & path & "'")
            Return AddElement(New XElement("application", New XAttribute("path", path),
                New XElement("virtualDirectory", New XAttribute("path", "/"), New XAttribute("physicalPath", physicalPath))))
        End Function

        Protected Overrides Function Wrap(e As XElement) As Application
            Return New Application(e)
        End Function

        Protected Overrides Function Element(item As Application) As XElement
            Return item.Element
        End Function
    End Class

    Public Class Application
        Friend ReadOnly Element As XElement

        Friend Sub New(e As XElement)
            Element = e
        End Sub

        Public ReadOnly Property Path As String
            Get
                Return CStr(Element.Attribute("path"))
            End Get
        End Property

        Public Property ApplicationPoolName As String
            Get
                Return CStr(Element.Attribute("applicationPool"))
            End Get
            Set(value As String)
                Element.SetAttributeValue("applicationPool", value)
            End Set
        End Property
    End Class

    Public Class ApplicationPoolCollection
        Inherits ElementCollection(Of ApplicationPool)

        Friend Sub New(parent As XElement)
            MyBase.New(parent, "add")
        End Sub

        Default Public Overloads ReadOnly Property Item(name As String) As ApplicationPool
            Get
                Return Find("name", name)
            End Get
        End Property

        Public Function Add(name As String) As ApplicationPool
            If Item(name) IsNot Nothing Then Throw New ArgumentException("Cannot add duplicate collection entry of type 'add' with unique key attribute 'name' set to '" & name & "'")
            Return AddElement(New XElement("add", New XAttribute("name", name)))
        End Function

        Protected Overrides Function Wrap(e As XElement) As ApplicationPool
            Return New ApplicationPool(e)
        End Function

        Protected Overrides Function Element(item As ApplicationPool) As XElement
            Return item.Element
        End Function
    End Class

    Public Class ApplicationPool
        Friend ReadOnly Element As XElement

        Friend Sub New(e As XElement)
            Element = e
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CStr(Element.Attribute("name"))
            End Get
        End Property

        ''' <summary>Kept in the file as the attribute state (no worker processes exist here).</summary>
        Public ReadOnly Property State As ObjectState
            Get
                Dim s = CStr(Element.Attribute("state"))
                Return If(s Is Nothing, ObjectState.Started, CType([Enum].Parse(GetType(ObjectState), s), ObjectState))
            End Get
        End Property

        Public Function Start() As ObjectState
            Element.SetAttributeValue("state", ObjectState.Started.ToString())
            Element.Document.Save(ServerManager.ConfigPath)
            Return ObjectState.Started
        End Function

        Public Property ManagedPipelineMode As ManagedPipelineMode
            Get
                Return If(CStr(Element.Attribute("managedPipelineMode")) = "Classic", ManagedPipelineMode.Classic, ManagedPipelineMode.Integrated)
            End Get
            Set(value As ManagedPipelineMode)
                Element.SetAttributeValue("managedPipelineMode", value.ToString())
            End Set
        End Property

        Public Property ManagedRuntimeVersion As String
            Get
                Return CStr(Element.Attribute("managedRuntimeVersion"))
            End Get
            Set(value As String)
                Element.SetAttributeValue("managedRuntimeVersion", value)
            End Set
        End Property

        Public Property Enable32BitAppOnWin64 As Boolean
            Get
                Return CStr(Element.Attribute("enable32BitAppOnWin64")) = "true"
            End Get
            Set(value As Boolean)
                Element.SetAttributeValue("enable32BitAppOnWin64", value.ToString().ToLower())
            End Set
        End Property

        Public ReadOnly Property ProcessModel As ApplicationPoolProcessModel
            Get
                Return New ApplicationPoolProcessModel(ServerManager.Child(Element, "processModel"))
            End Get
        End Property

        ''' <summary>No IIS worker processes run here, so the list is always empty.</summary>
        Public ReadOnly Property WorkerProcesses As List(Of WorkerProcess)
            Get
                Return New List(Of WorkerProcess)
            End Get
        End Property

        Public ReadOnly Property Recycling As ApplicationPoolRecycling
            Get
                Return New ApplicationPoolRecycling(ServerManager.Child(Element, "recycling"))
            End Get
        End Property
    End Class

    Public Class WorkerProcess
        Public ReadOnly Property ProcessId As Integer
    End Class

    Public Class ApplicationPoolProcessModel
        Private ReadOnly _e As XElement

        Friend Sub New(e As XElement)
            _e = e
        End Sub

        Public Property IdentityType As ProcessModelIdentityType
            Get
                Dim s = CStr(_e.Attribute("identityType"))
                Return If(s Is Nothing, ProcessModelIdentityType.ApplicationPoolIdentity, CType([Enum].Parse(GetType(ProcessModelIdentityType), s), ProcessModelIdentityType))
            End Get
            Set(value As ProcessModelIdentityType)
                _e.SetAttributeValue("identityType", value.ToString())
            End Set
        End Property
    End Class

    Public Class ApplicationPoolRecycling
        Private ReadOnly _e As XElement

        Friend Sub New(e As XElement)
            _e = e
        End Sub

        Public ReadOnly Property PeriodicRestart As ApplicationPoolPeriodicRestart
            Get
                Return New ApplicationPoolPeriodicRestart(ServerManager.Child(_e, "periodicRestart"))
            End Get
        End Property
    End Class

    Public Class ApplicationPoolPeriodicRestart
        Private ReadOnly _e As XElement

        Friend Sub New(e As XElement)
            _e = e
        End Sub

        Public Property Time As TimeSpan
            Get
                Dim s = CStr(_e.Attribute("time"))
                Return If(s Is Nothing, TimeSpan.FromMinutes(1740), TimeSpan.Parse(s))
            End Get
            Set(value As TimeSpan)
                _e.SetAttributeValue("time", value.ToString())
            End Set
        End Property

        Public ReadOnly Property Schedule As ScheduleCollection
            Get
                Return New ScheduleCollection(ServerManager.Child(_e, "schedule"))
            End Get
        End Property
    End Class

    Public Class ScheduleCollection
        Private ReadOnly _e As XElement

        Friend Sub New(e As XElement)
            _e = e
        End Sub

        Public Sub Add(time As TimeSpan)
            _e.Add(New XElement("add", New XAttribute("value", time.ToString())))
        End Sub
    End Class

    ''' <summary>The whole file; sections sit under location elements as in applicationHost.config.</summary>
    Public Class Configuration
        Private ReadOnly _root As XElement

        Friend Sub New(root As XElement)
            _root = root
        End Sub

        Public Function GetSection(sectionPath As String, locationPath As String) As ConfigurationSection
            Dim location = _root.Elements("location").FirstOrDefault(Function(x) CStr(x.Attribute("path")) = locationPath)
            If location Is Nothing Then
                location = New XElement("location", New XAttribute("path", locationPath))
                _root.Add(location)
            End If
            Dim e = location
            For Each part In sectionPath.Split("/"c)
                e = ServerManager.Child(e, part)
            Next
            Return New ConfigurationSection(e)
        End Function
    End Class

    Public Class ConfigurationSection
        Private ReadOnly _e As XElement

        Friend Sub New(e As XElement)
            _e = e
        End Sub

        Default Public Property Item(attributeName As String) As Object
            Get
                Return CStr(_e.Attribute(attributeName))
            End Get
            Set(value As Object)
                _e.SetAttributeValue(attributeName, If(TypeOf value Is Boolean, value.ToString().ToLower(), value))
            End Set
        End Property
    End Class

End Namespace
