' Collects an application's authentication settings from appSettings and maps them onto an
' installer's options. Init stores every add entry whose key starts with "authentication:". If no
' type was given, it derives one from the system.web authentication mode. IsValid reports whether
' a type is known, and Populate turns that type into exactly one auth flag plus, for AzureAD, the
' app, tenant and proxy values.
Imports Microsoft.Web.Administration
Imports System.Web.Configuration

Friend NotInheritable Class WebAuthSettings
    Inherits Dictionary(Of String, String)

    Friend Const AUTH_TYPE As String = "authentication:type"
    Friend Const APP_ID As String = "authentication:appid"
    Friend Const TENANT_ID As String = "authentication:tenantid"
    Friend Const PROXY_URL As String = "authentication:proxy:url"
    Friend Const PROXY_PORT As String = "authentication:proxy:port"
    Friend Const PROXY_USER As String = "authentication:proxy:user"
    Friend Const PROXY_PASSWORD As String = "authentication:proxy:password"

    ''' <summary>
    ''' False only when neither appSettings nor a parsable system.web authentication mode supplied a
    ''' type.
    ''' </summary>
    Friend ReadOnly Property IsValid As Boolean
        Get
            Return Me.ContainsKey(AUTH_TYPE)
        End Get
    End Property

    Friend Sub New(config As Configuration)
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        Init(config)
    End Sub

    ''' <summary>
    ''' All three flags are cleared first, so at most one ends up True; for Windows and Local the ID
    ''' and proxy fields of app are left unchanged.
    ''' </summary>
    Friend Sub Populate(app As ApplicationInstaller)
        ' clear
        app.IsWindowsAuth = False
        app.IsLocalAuth = False
        app.IsAzureAuth = False
        ' populate based on authmode
        Select Case GetAuthMode()
            Case WebAuthMode.Windows
                app.IsWindowsAuth = True
            Case WebAuthMode.Local
                app.IsLocalAuth = True
            Case WebAuthMode.AzureAD
                app.IsAzureAuth = True
                app.ApplicationID = GetAppID()
                app.TenantID = GetTenantID()
                app.ProxyURL = GetProxyURL()
                app.ProxyPort = GetProxyPort()
                app.ProxyUsername = GetProxyUser()
                app.ProxyPassword = GetProxyPassword()
        End Select
    End Sub

    ' authmode
    Private Function GetAuthMode() As WebAuthMode
        ' authentication type (set by installer)
        Dim authmode As WebAuthMode
        ' Parsing ignores case, so "azuread" gives AzureAD; a missing type reaches TryParse as
        ' Nothing, fails to parse, and gives Windows.
        If Not [Enum].TryParse(Of WebAuthMode)(GetString(AUTH_TYPE), True, authmode) Then
            ' default
            Return WebAuthMode.Windows
        Else
            Return authmode
        End If
    End Function

    ' aad
    Private Function GetAppID() As String
        Return GetString(APP_ID)
    End Function

    Private Function GetTenantID() As String
        Return GetString(TENANT_ID)
    End Function

    ' proxy
    Private Function GetProxyURL() As String
        Return GetString(PROXY_URL)
    End Function

    Private Function GetProxyPort() As String
        Return GetString(PROXY_PORT)
    End Function

    Private Function GetProxyUser() As String
        Return GetString(PROXY_USER)
    End Function

    Private Function GetProxyPassword() As String
        Return GetString(PROXY_PASSWORD)
    End Function

    ' helpers
    Private Function GetString(key As String) As String
        ' Returns Nothing for an absent key instead of throwing as the indexer would.
        Dim value As String = Nothing
        If Not Me.TryGetValue(key, value) Then
            Return Nothing
        End If
        Return value
    End Function

    Private Sub Init(config As Configuration)
        ' iterate appsettings
        Dim section = config.GetSection("appSettings")
        If section IsNot Nothing Then
            For Each e As ConfigurationElement In section.GetCollection
                If String.Equals(e.ElementTagName, "add") Then
                    Dim key As String = e.GetAttributeValue("key")
                    ' The prefix test ignores case and so does the dictionary comparer, so
                    ' "Authentication:Type" and "authentication:type" fill the same entry, with
                    ' later ones overwriting earlier ones.
                    If Not String.IsNullOrWhiteSpace(key) AndAlso
                       key.StartsWith("authentication:", StringComparison.OrdinalIgnoreCase) Then
                        ' store authentication settings
                        Me(key) = e.GetAttributeValue("value")
                    End If
                End If
            Next
        End If
        ' defaults prior to v6.2 set by iis configuration
        If Not Me.ContainsKey(AUTH_TYPE) Then
            ' Reached only when appSettings gave no type. A mode of None becomes "Local" and any
            ' other parsed mode becomes "Windows". A missing section or unparsable mode leaves the
            ' type unset.
            section = config.GetSection("system.web/authentication")
            ' authmode
            Dim mode As AuthenticationMode
            If section IsNot Nothing AndAlso
               [Enum].TryParse(Of AuthenticationMode)(section("mode"), True, mode) Then
                If mode = AuthenticationMode.None Then
                    Me(AUTH_TYPE) = "Local"
                Else
                    Me(AUTH_TYPE) = "Windows"
                End If
            End If
        End If
    End Sub

End Class
