' Keeps the values of a fixed set of appSettings keys read from an application's configuration and
' writes them back later. Init fills Settings from add elements whose key is in Keys. ApplyTo
' updates matching add elements or appends new ones and leaves saving to the caller.
Imports Microsoft.Web.Administration

Friend NotInheritable Class WebAppSettings
    ''' <summary>
    ''' Stores keys with the casing found in the configuration, because the Keys lookup in Init
    ''' ignores case.
    ''' </summary>
    Private ReadOnly Settings As New Dictionary(Of String, Object)
    Private ReadOnly Keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "Elixir.Client.Timeout",
        "Elixir.Client.Protocol",
        "Elixir.Client.WebProxy",
        "Query.Configuration.External",
        "Query.Template.External",
        "Rules.Restricted.Allowed",
        "Scheduler.Concurrency.Allowed"
    }

    Friend Sub New(config As Configuration)
        Init(config)
    End Sub

    ''' <summary>
    ''' Each stored key updates only the first add element with exactly that key, compared
    ''' case-sensitively; when there is no match, a new add element is appended. Without an
    ''' appSettings section nothing is written.
    ''' </summary>
    Friend Sub ApplyTo(config As Configuration)
        Dim appsettings = config.GetSection("appSettings")
        If appsettings Is Nothing Then
            Exit Sub
        End If
        Dim elements = appsettings.GetCollection()
        For Each setting In Me.Settings
            Dim changed As Boolean = False
            For Each e As ConfigurationElement In elements
                If String.Equals(e.ElementTagName, "add") AndAlso
                   String.Equals(e.GetAttributeValue("key"), setting.Key) Then
                    changed = True
                    e.SetAttributeValue("value", setting.Value)
                    Exit For ' next setting
                End If
            Next
            If Not changed Then
                ' create new element
                Dim e = elements.CreateElement("add")
                e.SetAttributeValue("key", setting.Key)
                e.SetAttributeValue("value", setting.Value)
                elements.Add(e)
            End If
        Next
    End Sub


    Private Sub Init(config As Configuration)
        Dim appsettings = config.GetSection("appSettings")
        If appsettings Is Nothing Then
            Exit Sub
        End If
        ' If a key appears in several add elements, the last one's value is kept.
        For Each e As ConfigurationElement In appsettings.GetCollection
            If String.Equals(e.ElementTagName, "add") Then
                Dim key As String = e.GetAttributeValue("key")
                ' settings
                If Me.Keys.Contains(key) Then
                    Me.Settings(key) = e.GetAttributeValue("value")
                End If
            End If
        Next
    End Sub

End Class
