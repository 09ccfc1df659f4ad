''' <summary>
''' Tests WebAppSettings, which copies appSettings values from one web.config into another, and
''' WebAuthSettings, which finds an authentication type either from an appSettings entry or from the
''' system.web authentication mode.
''' </summary>
<Collection("IIS")>
Public Class WebSettingsTests

    <Fact>
    Public Sub AppSettingsReadAndWriteOnlyTheListedKeys()
        Dim iis As New Iis({},
            ("/old", Nothing,
             <configuration><appSettings>
                 <add key="elixir.client.timeout" value="30"/>
                 <add key="Query.Template.External" value="templates"/>
                 <add key="Other.Key" value="old"/>
             </appSettings></configuration>),
            ("/new", Nothing,
             <configuration><appSettings>
                 <add key="elixir.client.timeout" value="10"/>
                 <add key="Other.Key" value="new"/>
             </appSettings></configuration>))

        Using mgr As New ServerManager
            Dim settings As New WebAppSettings(Iis.GetApp(mgr, "/old").GetWebConfiguration)
            ' Both web.config files were opened through mgr, so CommitChanges saves both of them,
            ' not just /new.
            settings.ApplyTo(Iis.GetApp(mgr, "/new").GetWebConfiguration)
            mgr.CommitChanges()
        End Using

        Dim written = iis.ReadWebConfig("/new").<appSettings>.<add>.ToDictionary(Function(e) e.@key, Function(e) e.@value)
        ' There are three keys. Elixir.client.timeout is overwritten from 10 to 30, and
        ' Query.Template.External is added although /new lacked it. Other.Key keeps /new's value,
        ' so it is not carried over.
        Assert.Equal(3, written.Count)
        Assert.Equal("30", written("elixir.client.timeout"))
        Assert.Equal("templates", written("Query.Template.External"))
        Assert.Equal("new", written("Other.Key"))
    End Sub

    <Theory>
    <InlineData("<appSettings><add key=""Authentication:Type"" value=""AzureAD""/></appSettings>", "AzureAD")>
    <InlineData("<system.web><authentication mode=""None""/></system.web>", "Local")>
    <InlineData("<system.web><authentication mode=""forms""/></system.web>", "Windows")>
    <InlineData("<system.web><authentication mode=""Bogus""/></system.web>", Nothing)>
    <InlineData("", Nothing)>
    Public Sub AuthSettingsFindTheAuthenticationType(sections As String, expected As String)
        ' An empty sections string gives a bare configuration element, and the test expects no
        ' type to be found from it.
        Dim iis As New Iis({}, ("/crm", Nothing, XElement.Parse($"<configuration>{sections}</configuration>")))

        Using mgr As New ServerManager
            Dim settings As New WebAuthSettings(Iis.GetApp(mgr, "/crm").GetWebConfiguration)

            ' IsValid is expected to be true exactly when a type is found. The key is looked up in
            ' lower case while the first case stores "Authentication:Type", and mode "forms" is
            ' lower case too.
            Assert.Equal(expected IsNot Nothing, settings.IsValid)
            If expected IsNot Nothing Then Assert.Equal(expected, settings("authentication:type"))
        End Using
    End Sub

End Class
