' Stand-in for the IIS library Microsoft.Web.Administration, which is not to be had here. IIS is
' not rebuilt: the sites and application pools live in one XML file (applicationHost.xml beside
' this file is a sample) that the variable IIS_STANDIN_CONFIG names, else
' <common application data>\IIS stand-in\applicationHost.xml. ServerManager loads it when created
' and CommitChanges writes it back; a missing file is a server with no sites. Only the members
' that the setup and the PDSEC stand-in call are here.
Imports System.IO

Public NotInheritable Class ServerManager
    Implements IDisposable

    Private ReadOnly Document As XDocument

    Public ReadOnly Property ApplicationPools As ApplicationPoolCollection
    Public ReadOnly Property Sites As ConfigurationElementCollection(Of Site)

    Public Sub New()
        Document = If(File.Exists(FilePath), XDocument.Load(FilePath),
                      New XDocument(<configuration><applicationPools/><sites/></configuration>))
        ApplicationPools = New ApplicationPoolCollection(Document.Root.Element("applicationPools"))
        Sites = New ConfigurationElementCollection(Of Site)(Document.Root.Element("sites"), "site", "name", Function(e) New Site(e))
    End Sub

    Private Shared ReadOnly Property FilePath As String
        Get
            Dim name = Environment.GetEnvironmentVariable("IIS_STANDIN_CONFIG")
            If Not String.IsNullOrWhiteSpace(name) Then Return name
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "IIS stand-in", "applicationHost.xml")
        End Get
    End Property

    Public Sub CommitChanges()
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(FilePath)))
        Document.Save(FilePath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

Public MustInherit Class ConfigurationElement

    Friend ReadOnly Element As XElement

    Protected Sub New(element As XElement)
        Me.Element = element
    End Sub

    Protected Function GetEnum(Of T As Structure)(name As String) As T
        ' A missing attribute makes Element.Attribute(name) Nothing, so this throws in this stub,
        ' unlike IIS, which gives the schema's default value.
        Return CType([Enum].Parse(GetType(T), Element.Attribute(name).Value), T)
    End Function

End Class

''' <summary>
''' The child elements of one parent, looked up by their key attribute ignoring case, as IIS does.
''' </summary>
Public Class ConfigurationElementCollection(Of T As ConfigurationElement)
    Implements IEnumerable(Of T)

    Private ReadOnly Parent As XElement
    Private ReadOnly ElementName As String
    Private ReadOnly KeyName As String
    Private ReadOnly Create As Func(Of XElement, T)

    Friend Sub New(parent As XElement, elementName As String, keyName As String, create As Func(Of XElement, T))
        Me.Parent = parent
        Me.ElementName = elementName
        Me.KeyName = keyName
        Me.Create = create
    End Sub

    Default Public ReadOnly Property Item(key As String) As T
        Get
            Return Me.FirstOrDefault(Function(x) String.Equals(x.Element.Attribute(KeyName)?.Value, key, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property

    Protected Function AddElement(element As XElement) As T
        Parent.Add(element)
        Return Create(element)
    End Function

    Public Sub Remove(element As T)
        element.Element.Remove()
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return Parent.Elements(ElementName).Select(Create).GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class

Public Enum ManagedPipelineMode
    Integrated
    Classic
End Enum

''' <summary>
''' This stub has only three values, and NetworkService is 0 here; IIS's enum also has LocalSystem
''' and LocalService, and its NetworkService is 2.
''' </summary>
Public Enum ProcessModelIdentityType
    NetworkService
    SpecificUser
    ApplicationPoolIdentity
End Enum

''' <summary>
''' This stub has only Started and Stopped; IIS's ObjectState also has Starting, Stopping and
''' Unknown.
''' </summary>
Public Enum ObjectState
    Started
    Stopped
End Enum

Public NotInheritable Class ApplicationPoolCollection
    Inherits ConfigurationElementCollection(Of ApplicationPool)

    Friend Sub New(parent As XElement)
        MyBase.New(parent, "add", "name", Function(e) New ApplicationPool(e))
    End Sub

    ''' <summary>
    ''' A new pool starts as IIS makes one: .NET v4.0, Integrated, its own identity, started.
    ''' </summary>
    Public Function Add(name As String) As ApplicationPool
        Return AddElement(<add name=<%= name %> managedRuntimeVersion="v4.0" managedPipelineMode="Integrated"
                              identityType="ApplicationPoolIdentity" state="Started"/>)
    End Function

End Class

Public NotInheritable Class ApplicationPool
    Inherits ConfigurationElement

    Friend Sub New(element As XElement)
        MyBase.New(element)
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Element.@name
        End Get
    End Property

    Public Property ManagedRuntimeVersion As String
        Get
            Return Element.@managedRuntimeVersion
        End Get
        Set(value As String)
            Element.@managedRuntimeVersion = value
        End Set
    End Property

    Public Property ManagedPipelineMode As ManagedPipelineMode
        Get
            Return GetEnum(Of ManagedPipelineMode)("managedPipelineMode")
        End Get
        Set(value As ManagedPipelineMode)
            Element.@managedPipelineMode = value.ToString()
        End Set
    End Property

    Public ReadOnly Property ProcessModel As New ApplicationPoolProcessModel(Element)

    Public ReadOnly Property State As ObjectState
        Get
            Return GetEnum(Of ObjectState)("state")
        End Get
    End Property

    ''' <summary>
    ''' This stub only writes the state attribute, which reaches the file on CommitChanges; in IIS,
    ''' Start acts on the running pool at once and returns its new state.
    ''' </summary>
    Public Sub Start()
        Element.@state = ObjectState.Started.ToString()
    End Sub

    Public Sub [Stop]()
        Element.@state = ObjectState.Stopped.ToString()
    End Sub

End Class

Public NotInheritable Class ApplicationPoolProcessModel
    Inherits ConfigurationElement

    Friend Sub New(element As XElement)
        MyBase.New(element)
    End Sub

    Public Property IdentityType As ProcessModelIdentityType
        Get
            Return GetEnum(Of ProcessModelIdentityType)("identityType")
        End Get
        Set(value As ProcessModelIdentityType)
            Element.@identityType = value.ToString()
        End Set
    End Property

    Public Property UserName As String
        Get
            Return Element.@userName
        End Get
        Set(value As String)
            Element.@userName = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return Element.@password
        End Get
        Set(value As String)
            ' This stub keeps the password in the file as plain text, where IIS stores this
            ' attribute encrypted.
            Element.@password = value
        End Set
    End Property

End Class

Public NotInheritable Class Site
    Inherits ConfigurationElement

    Friend Sub New(element As XElement)
        MyBase.New(element)
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Element.@name
        End Get
    End Property

    Public ReadOnly Property Applications As New ApplicationCollection(Element)

End Class

Public NotInheritable Class ApplicationCollection
    Inherits ConfigurationElementCollection(Of Application)

    Friend Sub New(parent As XElement)
        MyBase.New(parent, "application", "path", Function(e) New Application(e))
    End Sub

    ''' <summary>
    ''' The new application has its root virtual directory on physicalPath and no pool yet.
    ''' </summary>
    Public Function Add(path As String, physicalPath As String) As Application
        Return AddElement(<application path=<%= path %>>
                              <virtualDirectory path="/" physicalPath=<%= physicalPath %>/>
                          </application>)
    End Function

End Class

Public NotInheritable Class Application
    Inherits ConfigurationElement

    Friend Sub New(element As XElement)
        MyBase.New(element)
    End Sub

    Public ReadOnly Property Path As String
        Get
            Return Element.@path
        End Get
    End Property

    Public Property ApplicationPoolName As String
        Get
            Return Element.@applicationPool
        End Get
        Set(value As String)
            Element.@applicationPool = value
        End Set
    End Property

    Public ReadOnly Property VirtualDirectories As New ConfigurationElementCollection(Of VirtualDirectory)(Element, "virtualDirectory", "path", Function(e) New VirtualDirectory(e))

End Class

Public NotInheritable Class VirtualDirectory
    Inherits ConfigurationElement

    Friend Sub New(element As XElement)
        MyBase.New(element)
    End Sub

    Public ReadOnly Property PhysicalPath As String
        Get
            Return Element.@physicalPath
        End Get
    End Property

End Class
