''' <summary>
''' Each test's IIS: the stand-in's applicationHost.config, with one site, in a new temp folder
''' that the APPLICATIONHOST_CONFIG setting points at. The tests that use it share that setting,
''' so they run one at a time in the "IIS" collection.
''' </summary>
Friend Class Iis

    Friend Const SITE As String = "Default Web Site"

    Friend ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Friend ReadOnly HostPath As String = IO.Path.Combine(Folder, "applicationHost.config")

    ''' <summary>
    ''' Each of apps is a path such as "/crm" whose folder, named after it, gets the web.config.
    ''' </summary>
    Friend Sub New(pools As XElement(), ParamArray apps As (Path As String, Pool As String, WebConfig As XElement)())
        IO.Directory.CreateDirectory(Folder)
        Dim siteElement = <site name=<%= SITE %>/>
        For Each app In apps
            siteElement.Add(<application path=<%= app.Path %> applicationPool=<%= app.Pool %>>
                         <virtualDirectory path="/" physicalPath=<%= WriteWebConfig(app.Path, app.WebConfig) %>/>
                     </application>)
        Next
        Call <configuration>
                 <system.applicationHost>
                     <applicationPools><%= pools %></applicationPools>
                     <sites><%= siteElement %></sites>
                 </system.applicationHost>
             </configuration>.Save(HostPath)
        Environment.SetEnvironmentVariable("APPLICATIONHOST_CONFIG", HostPath)
    End Sub

    ''' <summary>
    ''' Writes the web.config of the application at path, and gives its folder.
    ''' </summary>
    Friend Function WriteWebConfig(path As String, webConfig As XElement) As String
        Dim appFolder = IO.Path.Combine(Folder, path.Trim("/"c))
        IO.Directory.CreateDirectory(appFolder)
        webConfig?.Save(IO.Path.Combine(appFolder, "web.config"))
        Return appFolder
    End Function

    Friend Function ReadWebConfig(path As String) As XElement
        Return XElement.Load(IO.Path.Combine(Folder, path.Trim("/"c), "web.config"))
    End Function

    Friend Function ReadHost() As XElement
        Return XElement.Load(HostPath)
    End Function

    Friend Shared Function GetApp(mgr As ServerManager, path As String) As Application
        Return mgr.Sites(SITE).Applications(path)
    End Function

End Class
