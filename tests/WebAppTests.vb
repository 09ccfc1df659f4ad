<Collection("IIS")>
Public Class WebAppTests

    ''' <summary>
    ''' Splits entries by element name: "add" elements go into connectionStrings unchanged,
    ''' "setting" elements become appSettings adds, and any other name is dropped. For example,
    ''' WebConfig(Pddb, Visiv, AuthType) gives two connection strings and one
    ''' authentication:type=Local setting.
    ''' </summary>
    Private Shared Function WebConfig(ParamArray entries As XElement()) As XElement
        Return <configuration>
                   <connectionStrings><%= entries.Where(Function(e) e.Name = "add") %></connectionStrings>
                   <appSettings><%= entries.Where(Function(e) e.Name = "setting").Select(Function(e) <add key=<%= e.@key %> value=<%= e.@value %>/>) %></appSettings>
               </configuration>
    End Function

    Private Shared ReadOnly Visiv As XElement = <add name="visiv" connectionString="Data Source=visivhost;Initial Catalog=visivdb"/>
    Private Shared ReadOnly Pddb As XElement = <add name="pddb" connectionString="Data Source=pddbhost;Initial Catalog=pddbdb"/>
    Private Shared ReadOnly AuthType As XElement = <setting key="authentication:type" value="Local"/>

    <Fact>
    Public Sub ReadsApplicationFromItsWebConfig()
        ' The root "/" trims to an empty folder name, so its physical path is the Iis folder
        ' itself, which holds no web.config.
        Dim iis As New Iis({}, ("/", Nothing, Nothing), ("/crm", Nothing, WebConfig(Pddb, Visiv, AuthType)))

        Using mgr As New ServerManager
            Dim root As New WebApp(Iis.GetApp(mgr, "/"), Nothing)
            Dim crm As New WebApp(Iis.GetApp(mgr, "/crm"), Nothing)

            ' "/crm" is expected to be named "crm", while the root gets no name and is not valid.
            Assert.Null(root.Name)
            Assert.False(root.IsValid)
            Assert.Equal("crm", crm.Name)
            Assert.Equal(IO.Path.Combine(iis.Folder, "crm"), crm.Path)
            ' Pddb is listed first, yet the host and database are expected to come from the visiv
            ' connection string's Data Source and Initial Catalog.
            Assert.Equal("visivhost", crm.DatabaseHost)
            Assert.Equal("visivdb", crm.DatabaseName)
            Assert.True(crm.IsValid)
        End Using
    End Sub

    <Fact>
    Public Sub ReadsLegacyConnectionStringAndNeedsAnAuthenticationType()
        ' Here only the pddb connection string and no authentication setting are present. Its
        ' database is still read, but the app is expected to be invalid.
        Dim iis As New Iis({}, ("/crm", Nothing, WebConfig(Pddb)))

        Using mgr As New ServerManager
            Dim crm As New WebApp(Iis.GetApp(mgr, "/crm"), Nothing)

            Assert.Equal("pddbhost", crm.DatabaseHost)
            Assert.Equal("pddbdb", crm.DatabaseName)
            Assert.False(crm.IsValid)
        End Using
    End Sub

    <Fact>
    Public Sub CreateThenRemove()
        Dim iis As New Iis({})
        ' The folder and its web.config exist before Create, and the returned folder is passed to
        ' Create as the physical path.
        Dim path = iis.WriteWebConfig("/crm", WebConfig(Visiv))

        WebApp.Create(Iis.SITE, "crm", path, "crmpool", "Data Source=new;Initial Catalog=crm")

        Using mgr As New ServerManager
            Assert.Equal("crmpool", Iis.GetApp(mgr, "/crm").ApplicationPoolName)
        End Using
        ' The host file holds only this application, so the attribute read here is that
        ' application's.
        Assert.Equal("true", iis.ReadHost().<system.applicationHost>.<sites>.<site>.<application>.@preloadEnabled)
        ' The web.config held only visiv, so this checks that Create replaced visiv's connection
        ' string with the one it was given.
        Assert.Equal("Data Source=new;Initial Catalog=crm",
                     iis.ReadWebConfig("/crm").<connectionStrings>.<add>.@connectionString)

        WebApp.Remove(Iis.SITE, "crm")

        Using mgr As New ServerManager
            Assert.Null(Iis.GetApp(mgr, "/crm"))
        End Using
    End Sub

    <Fact>
    Public Sub CreateWithoutVisivThrowsAndLeavesIisUnchanged()
        Dim iis As New Iis({})
        ' This web.config lacks a visiv entry, which the test expects Create to reject.
        Dim path = iis.WriteWebConfig("/crm", WebConfig(Pddb))
        Dim before = IO.File.ReadAllText(iis.HostPath)

        Assert.Throws(Of InvalidOperationException)(
            Sub() WebApp.Create(Iis.SITE, "crm", path, "crmpool", "Data Source=new"))

        ' The host file text must match byte for byte, so Create must not save anything when it
        ' throws.
        Assert.Equal(before, IO.File.ReadAllText(iis.HostPath))
        ' The pddb entry is still the only connection string, so the new one was written nowhere.
        Assert.Equal(Pddb.ToString, iis.ReadWebConfig("/crm").<connectionStrings>.<add>.Single.ToString)
    End Sub

    <Fact>
    Public Sub UpdateWritesKeptSettingsIntoTheNewWebConfig()
        Dim iis As New Iis({}, ("/crm", Nothing, WebConfig(Visiv, AuthType, <setting key="Elixir.Client.Timeout" value="30"/>)))
        Dim selected As WebApp
        Using mgr As New ServerManager
            ' selected is built from the old web.config, and its manager is closed before the
            ' files are replaced. The test therefore relies on the WebApp keeping its values after
            ' the manager is disposed.
            selected = New WebApp(Iis.GetApp(mgr, "/crm"), Nothing)
        End Using
        ' The upgrade's new files bring a web.config without the old values.
        iis.WriteWebConfig("/crm", WebConfig(<add name="visiv" connectionString=""/>))

        ' Given the earlier WebApp, Update is expected to write the old visiv connection string
        ' and the Timeout of 30 into the new web.config.
        WebApp.Update(Iis.SITE, "crm", selected)

        Dim written = iis.ReadWebConfig("/crm")
        Assert.Equal(Visiv.@connectionString, written.<connectionStrings>.<add>.@connectionString)
        Assert.Equal("30", written.<appSettings>.<add>.Single(Function(e) e.@key = "Elixir.Client.Timeout").@value)
    End Sub

End Class
