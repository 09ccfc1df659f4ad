' Stand-in for IIS's Microsoft.Web.Administration: the server manager. IIS's configuration store is
' an applicationHost.config-shaped XML file, named by the APPLICATIONHOST_CONFIG environment
' variable and by default applicationHost.config in the working directory.

''' <summary>
''' Reads the file when it is created. Changes reach the file, and the web.config files opened
''' through this manager, only at CommitChanges.
''' </summary>
Public NotInheritable Class ServerManager
    Implements IDisposable

    Private ReadOnly Host As Configuration
    Private ReadOnly WebConfigurations As New List(Of Configuration)

    Public Sub New()
        Host = New Configuration(
            If(Environment.GetEnvironmentVariable("APPLICATIONHOST_CONFIG"), "applicationHost.config"))
    End Sub

    Public ReadOnly Property Sites As ConfigurationElementCollectionBase(Of Site)
        Get
            Return New ConfigurationElementCollectionBase(Of Site)(
                Host.GetSection("system.applicationHost/sites").Element, "site", "name",
                Function(e) New Site(e, Me))
        End Get
    End Property

    Public ReadOnly Property ApplicationPools As ConfigurationElementCollectionBase(Of ApplicationPool)
        Get
            Return New ConfigurationElementCollectionBase(Of ApplicationPool)(
                Host.GetSection("system.applicationHost/applicationPools").Element, "add", "name",
                Function(e) New ApplicationPool(e, Host.FilePath))
        End Get
    End Property

    Public Function GetApplicationHostConfiguration() As Configuration
        Return Host
    End Function

    Friend Function OpenWebConfiguration(physicalPath As String) As Configuration
        Dim config As New Configuration(
            IO.Path.Combine(Environment.ExpandEnvironmentVariables(physicalPath), "web.config"))
        WebConfigurations.Add(config)
        Return config
    End Function

    Public Sub CommitChanges()
        Host.Save()
        For Each config In WebConfigurations
            config.Save()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
