''' <summary>
''' The application's security: its authentication mode, its administrator and its licence key.
''' Each function returns True on success; on an exception it writes the exception with
''' AppendError and returns False. The database work runs on Setup.Database with the DBX account.
''' </summary>
Friend NotInheritable Class PDSEC
    Inherits InstallerBase

    Private Const LICENSE_KEY As String = "LicenseKey"

    Friend Sub New(setup As Setup)
        MyBase.New(setup)
    End Sub

    ''' <summary>
    ''' Writes the authentication:* appSettings that WebAuthSettings reads back. A new application
    ''' (install True) also gets IIS's authentication: Windows authentication on and anonymous off
    ''' for Windows, the reverse otherwise. On upgrade the application's IIS settings are kept.
    ''' </summary>
    Friend Function SetAuthMode(Optional install As Boolean = True) As Boolean
        Return Run(
            Sub()
                With Setup.Application
                    Dim mode = If(.IsAzureAuth, WebAuthMode.AzureAD, If(.IsLocalAuth, WebAuthMode.Local, WebAuthMode.Windows))
                    Using mgr As New ServerManager
                        Dim appPath = $"/{.AppName}"
                        Dim settings = mgr.Sites(.SiteName).Applications(appPath).
                            GetWebConfiguration.GetSection("appSettings").GetCollection
                        SetAppSetting(settings, WebAuthSettings.AUTH_TYPE, mode.ToString)
                        If mode = WebAuthMode.AzureAD Then
                            SetAppSetting(settings, WebAuthSettings.APP_ID, .ApplicationID)
                            SetAppSetting(settings, WebAuthSettings.TENANT_ID, .TenantID)
                            SetAppSetting(settings, WebAuthSettings.PROXY_URL, .ProxyURL)
                            SetAppSetting(settings, WebAuthSettings.PROXY_PORT, .ProxyPort)
                            SetAppSetting(settings, WebAuthSettings.PROXY_USER, .ProxyUsername)
                            SetAppSetting(settings, WebAuthSettings.PROXY_PASSWORD, .ProxyPassword)
                        End If
                        If install Then
                            Dim host = mgr.GetApplicationHostConfiguration
                            Dim location = .SiteName & appPath
                            host.GetSection("system.webServer/security/authentication/windowsAuthentication", location)("enabled") =
                                (mode = WebAuthMode.Windows)
                            host.GetSection("system.webServer/security/authentication/anonymousAuthentication", location)("enabled") =
                                (mode <> WebAuthMode.Windows)
                        End If
                        mgr.CommitChanges()
                    End Using
                End With
            End Sub)
    End Function

    ''' <summary>
    ''' Local authentication stores a salted PBKDF2 hash of the password, never the password.
    ''' </summary>
    Friend Function AddAdmin() As Boolean
        Return Run(
            Sub()
                With Setup.Application
                    Dim salt As Object = DBNull.Value
                    Dim hash As Object = DBNull.Value
                    If .IsLocalAuth Then
                        Using pbkdf2 As New Rfc2898DeriveBytes(.AdminPassword, 16, 100000, HashAlgorithmName.SHA256)
                            salt = pbkdf2.Salt
                            hash = pbkdf2.GetBytes(32)
                        End Using
                    End If
                    Setup.Database.GetDAL(Setup.Database.Database).ExecuteNonQuery(
                        "INSERT INTO dbo.Account (Username, Email, PasswordSalt, PasswordHash, IsAdministrator) " &
                        "VALUES (@username, @email, @salt, @hash, 1)",
                        New SqlParameter("@username", .AdminUsername),
                        New SqlParameter("@email", .AdminEmail),
                        New SqlParameter("@salt", SqlDbType.VarBinary) With {.Value = salt},
                        New SqlParameter("@hash", SqlDbType.VarBinary) With {.Value = hash})
                End With
            End Sub)
    End Function

    ''' <summary>
    ''' Stores the key as it was entered.
    ''' </summary>
    Friend Function SetLicenseKey() As Boolean
        Return Run(
            Sub()
                Setup.Database.GetDAL(Setup.Database.Database).ExecuteNonQuery(
                    "UPDATE dbo.Setting SET Value = @value WHERE Name = @name; " &
                    "IF @@ROWCOUNT = 0 INSERT INTO dbo.Setting (Name, Value) VALUES (@name, @value);",
                    New SqlParameter("@name", LICENSE_KEY),
                    New SqlParameter("@value", Setup.Application.LicenseKey))
            End Sub)
    End Function

    Private Function Run(work As Action) As Boolean
        Try
            work()
            Return True
        Catch ex As Exception
            AppendError(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the add element of that key, ignoring case as WebAuthSettings reads it, or adds one.
    ''' </summary>
    Private Shared Sub SetAppSetting(settings As ConfigurationElementCollection, key As String, value As String)
        Dim e = settings.FirstOrDefault(
            Function(s) String.Equals(s.ElementTagName, "add") AndAlso
                        String.Equals(s.GetAttributeValue("key"), key, StringComparison.OrdinalIgnoreCase))
        If e Is Nothing Then
            e = settings.CreateElement("add")
            e.SetAttributeValue("key", key)
            settings.Add(e)
        End If
        e.SetAttributeValue("value", If(value, String.Empty))
    End Sub

End Class
