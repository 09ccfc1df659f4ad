' Stand-in for IIS's Microsoft.Web.Administration: application pools, as the applicationPools
' section of applicationHost.config holds them. The state that IIS keeps while it runs is kept
' here as the pool's state attribute.

Public Enum ManagedPipelineMode
    Integrated
    Classic
End Enum

Public Enum ProcessModelIdentityType
    LocalSystem
    LocalService
    NetworkService
    SpecificUser
    ApplicationPoolIdentity
End Enum

Public Enum ObjectState
    Starting
    Started
    Stopping
    Stopped
    Unknown
End Enum

Public NotInheritable Class ApplicationPool
    Inherits ConfigurationElement

    Private ReadOnly HostPath As String

    Friend Sub New(element As XElement, hostPath As String)
        MyBase.New(element)
        Me.HostPath = hostPath
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return GetAttributeValue("name")
        End Get
    End Property

    Public Property AutoStart As Boolean
        Get
            Return CBool(If(GetAttributeValue("autoStart"), True))
        End Get
        Set(value As Boolean)
            SetAttributeValue("autoStart", value)
        End Set
    End Property

    Public Property ManagedPipelineMode As ManagedPipelineMode
        Get
            Return [Enum].Parse(GetType(ManagedPipelineMode), If(GetAttributeValue("managedPipelineMode"), "Integrated"))
        End Get
        Set(value As ManagedPipelineMode)
            SetAttributeValue("managedPipelineMode", value)
        End Set
    End Property

    Public Property ManagedRuntimeVersion As String
        Get
            Return GetAttributeValue("managedRuntimeVersion")
        End Get
        Set(value As String)
            SetAttributeValue("managedRuntimeVersion", value)
        End Set
    End Property

    Public ReadOnly Property ProcessModel As ApplicationPoolProcessModel
        Get
            Return New ApplicationPoolProcessModel(GetChild(Element, "processModel"))
        End Get
    End Property

    ''' <summary>
    ''' A pool that was never stopped is Started.
    ''' </summary>
    Public ReadOnly Property State As ObjectState
        Get
            Return [Enum].Parse(GetType(ObjectState), If(GetAttributeValue("state"), "Started"))
        End Get
    End Property

    Public Function Start() As ObjectState
        Return SetState(ObjectState.Started)
    End Function

    Public Function [Stop]() As ObjectState
        Return SetState(ObjectState.Stopped)
    End Function

    ''' <summary>
    ''' The running server acts at once, so the state is written to the file without a commit.
    ''' </summary>
    Private Function SetState(value As ObjectState) As ObjectState
        ' The state is also set on this element, so a later commit writes it along with the pool,
        ' and the host file keeps it only for a pool of that name. In IIS, a pool's state is not a
        ' configuration attribute: Start and Stop act on the running server and leave
        ' applicationHost.config unchanged.
        SetAttributeValue("state", value)
        Dim host = XDocument.Load(HostPath)
        host.Descendants("applicationPools").Elements("add").
            FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute("name")), Name, StringComparison.OrdinalIgnoreCase))?.
            SetAttributeValue("state", value)
        host.Save(HostPath)
        Return value
    End Function

End Class

Public NotInheritable Class ApplicationPoolProcessModel
    Inherits ConfigurationElement

    Friend Sub New(element As XElement)
        MyBase.New(element)
    End Sub

    Public Property IdentityType As ProcessModelIdentityType
        Get
            Return [Enum].Parse(GetType(ProcessModelIdentityType), If(GetAttributeValue("identityType"), "ApplicationPoolIdentity"))
        End Get
        Set(value As ProcessModelIdentityType)
            SetAttributeValue("identityType", value)
        End Set
    End Property

    Public Property UserName As String
        Get
            Return GetAttributeValue("userName")
        End Get
        Set(value As String)
            SetAttributeValue("userName", value)
        End Set
    End Property

    Public Property Password As String
        Get
            Return GetAttributeValue("password")
        End Get
        Set(value As String)
            SetAttributeValue("password", value)
        End Set
    End Property

End Class
