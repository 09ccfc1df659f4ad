''' <summary>
''' IIS as read once when the Wizard opens: its application pools, and its sites with the
''' applications that can be upgraded.
''' </summary>
Public NotInheritable Class WebServer
    Inherits InstallerBase

    Private _selectedSite As WebSite
    Private _selectedApp As WebApp

    Public ReadOnly Property Pools As New List(Of WebAppPool)
    Public ReadOnly Property Sites As New List(Of WebSite)

    ''' <summary>
    ''' The folder that holds the first site's root folder, such as C:\inetpub for
    ''' %SystemDrive%\inetpub\wwwroot; Nothing without a site.
    ''' </summary>
    Friend ReadOnly Property BasePath As String

    Friend Sub New(setup As Setup)
        MyBase.New(setup)
        Using mgr As New ServerManager
            For Each pool In mgr.ApplicationPools
                Pools.Add(New WebAppPool(pool))
            Next
            Dim poolsByName As New WebAppPools(Pools)
            For Each site In mgr.Sites
                Sites.Add(New WebSite(site, poolsByName))
            Next
            Dim root = mgr.Sites.FirstOrDefault?.Applications("/")?.VirtualDirectories.FirstOrDefault?.PhysicalPath
            If root IsNot Nothing Then
                _BasePath = IO.Path.GetDirectoryName(Environment.ExpandEnvironmentVariables(root).TrimEnd("\"c))
            End If
        End Using
        ' The field, not the property: Setup.Application does not exist yet.
        _selectedSite = Sites.FirstOrDefault
    End Sub

    ''' <summary>
    ''' Choosing a site names it for a new application and clears the application to upgrade.
    ''' </summary>
    Public Property SelectedSite As WebSite
        Get
            Return _selectedSite
        End Get
        Set(value As WebSite)
            _selectedSite = value
            Setup.Application.SiteName = value?.Name
            SelectedApp = Nothing
            OnPropertyChanged(NameOf(SelectedSite))
        End Set
    End Property

    ''' <summary>
    ''' Choosing an application fills the database and authentication settings from its
    ''' web.config.
    ''' </summary>
    Public Property SelectedApp As WebApp
        Get
            Return _selectedApp
        End Get
        Set(value As WebApp)
            _selectedApp = value
            value?.Populate(Setup)
            OnPropertyChanged(NameOf(SelectedApp))
        End Set
    End Property

End Class

''' <summary>
''' One IIS site and those of its applications that are valid.
''' </summary>
Public NotInheritable Class WebSite

    Public ReadOnly Property Name As String
    Public ReadOnly Property Apps As New List(Of WebApp)

    Friend Sub New(site As Site, pools As WebAppPools)
        Name = site.Name
        For Each app In site.Applications
            Dim pool As WebAppPool = Nothing
            pools.TryGetValue(app.ApplicationPoolName, pool)
            Dim webApp As New WebApp(app, pool)
            If webApp.IsValid Then Apps.Add(webApp)
        Next
    End Sub

End Class
