' Stand-in for IIS's Microsoft.Web.Administration: sites, their applications and virtual
' directories, as the sites section of applicationHost.config holds them.

Public NotInheritable Class Site
    Inherits ConfigurationElement

    Private ReadOnly Manager As ServerManager

    Friend Sub New(element As XElement, manager As ServerManager)
        MyBase.New(element)
        Me.Manager = manager
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return GetAttributeValue("name")
        End Get
    End Property

    Public ReadOnly Property Applications As ApplicationCollection
        Get
            Return New ApplicationCollection(Element, Manager)
        End Get
    End Property

End Class

Public NotInheritable Class ApplicationCollection
    Inherits ConfigurationElementCollectionBase(Of Application)

    Friend Sub New(site As XElement, manager As ServerManager)
        MyBase.New(site, "application", "path", Function(e) New Application(e, manager))
    End Sub

    ''' <summary>
    ''' The application gets its root virtual directory at physicalPath.
    ''' </summary>
    Public Overloads Function Add(path As String, physicalPath As String) As Application
        Dim app = Add(path)
        app.Element.Add(New XElement("virtualDirectory",
                                     New XAttribute("path", "/"),
                                     New XAttribute("physicalPath", physicalPath)))
        Return app
    End Function

    ''' <summary>
    ''' The characters that would break the application's URL or its folder name.
    ''' </summary>
    Public Shared Function InvalidApplicationPathCharacters() As Char()
        Return "\?#%:*""<>|;@&=+$,".ToCharArray()
    End Function

End Class

Public NotInheritable Class Application
    Inherits ConfigurationElement

    Private ReadOnly Manager As ServerManager

    Friend Sub New(element As XElement, manager As ServerManager)
        MyBase.New(element)
        Me.Manager = manager
    End Sub

    Public ReadOnly Property Path As String
        Get
            Return GetAttributeValue("path")
        End Get
    End Property

    ''' <summary>
    ''' Empty when the application names no pool.
    ''' </summary>
    Public Property ApplicationPoolName As String
        Get
            Return If(GetAttributeValue("applicationPool"), String.Empty)
        End Get
        Set(value As String)
            SetAttributeValue("applicationPool", value)
        End Set
    End Property

    Public ReadOnly Property VirtualDirectories As ConfigurationElementCollectionBase(Of VirtualDirectory)
        Get
            Return New ConfigurationElementCollectionBase(Of VirtualDirectory)(
                Element, "virtualDirectory", "path", Function(e) New VirtualDirectory(e))
        End Get
    End Property

    ''' <summary>
    ''' The web.config in the root virtual directory's folder, written at CommitChanges.
    ''' </summary>
    Public Function GetWebConfiguration() As Configuration
        Return Manager.OpenWebConfiguration(VirtualDirectories.First().PhysicalPath)
    End Function

End Class

Public NotInheritable Class VirtualDirectory
    Inherits ConfigurationElement

    Friend Sub New(element As XElement)
        MyBase.New(element)
    End Sub

    Public ReadOnly Property PhysicalPath As String
        Get
            Return GetAttributeValue("physicalPath")
        End Get
    End Property

End Class
