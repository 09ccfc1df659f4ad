' Holds the choices for installing or upgrading a web application and carries out those steps.
' Each completed step is recorded so the matching rollback undoes only what was actually done.
' Property setters keep related values in step: a new application name carries over to the pool
' and database names when those still matched the old name, and name or path changes raise change
' notices for the derived full path. The validation functions each check one group of settings and
' show the first error they find, while the Add...Settings methods fill a summary grid. Install
' and Upgrade run their steps in a fixed order and throw on a failed configuration step, after
' which the rollback must be called on the same instance.
Imports System.IO.Compression
Imports System.Windows

Public NotInheritable Class ApplicationInstaller : Inherits InstallerBase

    ''' <summary>
    ''' Steps that can be undone; each rollback helper checks for its step here before acting.
    ''' </summary>
    Private Enum Operation
        BackupFolder
        CreateApp
        CreateAppPool
        ExtractFiles
    End Enum

    ''' <summary>
    ''' Steps completed by this instance, filled by the step methods and read by the rollback
    ''' methods. Because the set is per instance, rollback only works on the object that ran the
    ''' install or upgrade.
    ''' </summary>
    Private ReadOnly Operations As New HashSet(Of Operation)

    Private _appName As String
    Private _basePath As String
    Private _poolName As String
    Private _customAccount As Boolean
    Private _isLocalAuth As Boolean
    Private _isAzureAuth As Boolean
    Public Property SiteName As String

    Public Property AppName() As String
        Get
            Return If(_appName, String.Empty)
        End Get
        Set(value As String)
            ' The untrimmed old value is kept so the checks below can tell whether the pool and
            ' database names still mirror it. For example, with AppName and PoolName both "Shop",
            ' setting " Store " stores "Store" and PoolName follows. A PoolName of "Custom" would
            ' stay unchanged.
            Dim oldValue As String = _appName
            _appName = value?.Trim()

            OnPropertyChanged(NameOf(AppName))
            OnPropertyChanged(NameOf(FullPath))

            ' The PoolName getter turns Nothing into an empty string, so a pool name that was
            ' never set is caught by the whitespace test even though it does not equal a Nothing
            ' old value.
            If String.IsNullOrWhiteSpace(PoolName) OrElse
                    String.Equals(PoolName, oldValue) Then
                PoolName = AppName
            End If

            ' The database name in the shared Setup follows the same rule as the pool name.
            If String.IsNullOrWhiteSpace(Setup.Database.Database) OrElse
                    String.Equals(Setup.Database.Database, oldValue) Then
                Setup.Database.Database = AppName
            End If
        End Set
    End Property

    Public Property BasePath() As String
        Get
            Return If(_basePath, String.Empty)
        End Get
        Set(value As String)
            _basePath = value?.Trim()

            OnPropertyChanged(NameOf(BasePath))
            OnPropertyChanged(NameOf(FullPath))
        End Set
    End Property


    Public ReadOnly Property FullPath() As String
        Get
            ' An empty base path gives an empty result. An empty application name, or one
            ' containing any of WebApp.InvalidPathChars, falls back to the base path alone, so
            ' Path.Combine never receives bad characters. Otherwise the two are combined and
            ' normalised, so "C:\Sites" with "Shop" gives "C:\Sites\Shop".
            Return If(
                String.IsNullOrWhiteSpace(BasePath), String.Empty,
                If(
                    String.IsNullOrWhiteSpace(AppName), BasePath,
                    If(
                        AppName.IndexOfAny(WebApp.InvalidPathChars) >= 0, BasePath,
                        IO.Path.GetFullPath(IO.Path.Combine(BasePath, AppName))
                        )
                    )
                )
        End Get
    End Property
    Public Property LicenseKey As String
    ''' <summary>
    ''' -1 means a new pool is to be created. A value of zero or more indexes an existing pool in
    ''' Setup.Web.Pools, which AddInstallSettings reads.
    ''' </summary>
    Public Property PoolIndex As Integer = -1

    Public Property PoolName() As String
        Get
            Return If(_poolName, String.Empty)
        End Get
        Set(value As String)
            _poolName = value?.Trim()

            OnPropertyChanged(NameOf(PoolName))
            OnPropertyChanged(NameOf(CreatePool))
        End Set
    End Property

    Public ReadOnly Property CreatePool() As Boolean
        Get
            ' A new pool is wanted exactly when no existing pool index is selected.
            Return PoolIndex < 0
        End Get
    End Property

    Public Property CustomAccount() As Boolean
        Get
            ' The stored flag only counts when a new pool is being created, so with an existing
            ' pool this reads False whatever was set.
            Return _customAccount AndAlso CreatePool
        End Get
        Set(value As Boolean)
            _customAccount = value

            OnPropertyChanged(NameOf(CustomAccount))
        End Set
    End Property

    Public Property PoolUsername As String
    Public Property PoolPassword As String

    Friend ReadOnly Property PoolIdentity() As String
        Get
            ' Gives the fixed "Network Service" label unless a custom account applies, in which
            ' case it gives the entered user name. It is shown only in the install summary.
            Return If(Not CustomAccount, "Network Service", PoolUsername)
        End Get
    End Property

    Public Property IsAzureAuth() As Boolean
        Get
            Return _isAzureAuth
        End Get
        Set(value As Boolean)
            _isAzureAuth = value

            OnPropertyChanged(NameOf(IsAzureAuth))
        End Set
    End Property
    Public Property IsWindowsAuth As Boolean = True

    Public Property IsLocalAuth() As Boolean
        Get
            Return _isLocalAuth
        End Get
        Set(value As Boolean)
            _isLocalAuth = value

            OnPropertyChanged(NameOf(IsLocalAuth))
        End Set
    End Property
    Public Property ApplicationID As String
    Public Property TenantID As String
    Public Property ProxyURL As String
    Public Property ProxyPort As String
    Public Property ProxyUsername As String
    Public Property ProxyPassword As String

    Public Property AdminEmail As String
    Public Property AdminUsername As String
    Public Property AdminPassword As String

    Friend Sub New(setup As Setup)
        MyBase.New(setup)

        BasePath = setup.Web.BasePath
        ' A null selected site leaves it Nothing, which ValidateAppSettings rejects.
        SiteName = setup.Web.SelectedSite?.Name
    End Sub

    ''' <summary>
    ''' Files are extracted and the pool is created before the application, because the application
    ''' is created pointing at FullPath and PoolName. Each step records itself before the next runs,
    ''' so a throw leaves later steps unrecorded and InstallRollback skips them. This function
    ''' returns True or throws; it never returns False.
    ''' </summary>
    Friend Function Install() As Boolean

        ' Extract app files to target dir
        ExtractAppFiles(FullPath)

        ' Create app pool (if necessary)
        If CreatePool Then CreateAppPool()

        ' Create app in iis
        CreateApplication()

        If ConfigureAuth() = False Then
            Throw New Exception("Failed to configure application.")
        End If

        If ConfigureLicenseKey() = False Then
            Throw New Exception("Failed to configure application.")
        End If

        If ConfigureAdmin() = False Then
            Throw New Exception("Failed to configure application.")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Undoes the install in reverse order. Each delete runs only if its create step was recorded,
    ''' so this can follow a partial install.
    ''' </summary>
    Friend Sub InstallRollback()

        ' Delete app from iis
        DeleteApplication()

        ' Delete app pool
        DeleteAppPool()

        ' Delete app files
        DeleteAppFiles(FullPath)
    End Sub

    ''' <summary>
    ''' Works on the selected existing application at its own path, not FullPath, and does not
    ''' create an admin account. The pool is stopped before the folder is moved and is started only
    ''' at the end. If a step throws, the pool stays stopped until UpgradeRollback restarts it.
    ''' </summary>
    Friend Function Upgrade() As Boolean

        ' Stop app pool so its worker process releases the app files
        AppendInfo("Stopping application pool ...")
        WebAppPool.Stop(Setup.Web.SelectedApp.Pool.Name)

        ' Backup app folder
        BackupAppFolder(Setup.Web.SelectedApp.Path)

        ' Extract app files to app folder
        ExtractAppFiles(Setup.Web.SelectedApp.Path)

        If ConfigureAuth() = False Then
            Throw New Exception("Failed to configure application.")
        End If

        If ConfigureLicenseKey() = False Then
            Throw New Exception("Failed to configure application.")
        End If

        ' Update app in iis
        WebApp.Update(SiteName, AppName, Setup.Web.SelectedApp)

        ' Update app pool
        WebAppPool.Update(Setup.Web.SelectedApp.Pool.Name)

        AppendInfo()

        AppendInfo("Starting application pool ...")
        WebAppPool.Start(Setup.Web.SelectedApp.Pool.Name)

        Return True
    End Function

    ''' <summary>
    ''' The backup is restored only if BackupAppFolder completed. The pool is restarted either way.
    ''' </summary>
    Friend Sub UpgradeRollback()

        AppendInfo("Stopping application pool ...")
        WebAppPool.Stop(Setup.Web.SelectedApp.Pool.Name)

        RestoreAppFolder(Setup.Web.SelectedApp.Path)

        AppendInfo("Starting application pool ...")
        WebAppPool.Start(Setup.Web.SelectedApp.Pool.Name)
    End Sub

    Friend Sub AddInstallSettings(grid As Controls.Grid)

        grid.Add("Application")
        grid.Add("Site", SiteName)
        grid.Add("Name", AppName)
        grid.Add("Path", FullPath)

        grid.Add("Application Pool")
        grid.Add("Name", PoolName)

        ' For an existing pool, the identity comes from the pool list entry at PoolIndex.
        If CreatePool Then
            grid.Add("Identity", PoolIdentity)
        Else
            grid.Add("Identity", Setup.Web.Pools(PoolIndex).Username)
        End If

        ' The Azure flag takes precedence over the local flag, and with neither set the mode shows
        ' as Windows. IsWindowsAuth is not consulted.
        Dim authMode As String = If(IsAzureAuth, "Azure Active Directory",
        If(IsLocalAuth, "Local", "Windows"))

        grid.Add("Authentication")
        grid.Add("Mode", authMode)
        If IsAzureAuth Then
            grid.Add(GetString("AppID"), ApplicationID)
            grid.Add(GetString("TenantID"), TenantID)
            ' Proxy rows appear only when a URL was given, and the proxy password is never shown.
            If String.IsNullOrWhiteSpace(ProxyURL) = False Then
                grid.Add("Proxy")
                grid.Add(GetString("ProxyURL"), ProxyURL)
                grid.Add(GetString("ProxyPort"), ProxyPort)
                If String.IsNullOrWhiteSpace(ProxyUsername) = False Then
                    grid.Add(GetString("ProxyUsername"), ProxyUsername)
                End If
            End If
        End If

        grid.Add("Administrator")
        grid.Add(GetString("AdminEmail"), AdminEmail)
        grid.Add(GetString("AdminUsername"), AdminUsername)
    End Sub

    Friend Sub AddUpgradeSettings(grid As Controls.Grid)

        grid.Add("Application")
        grid.Add("Site", Setup.Web.SelectedSite.Name)
        grid.Add("Name", Setup.Web.SelectedApp.Name)
        grid.Add("Path", Setup.Web.SelectedApp.Path)

        grid.Add("Application Pool")
        grid.Add("Name", Setup.Web.SelectedApp.Pool.Name)
        grid.Add("Identity", Setup.Web.SelectedApp.Pool.Username)
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure. The base folder must already exist, but
    ''' the application folder may exist only if it is empty.
    ''' </summary>
    Friend Function ValidateAppSettings() As Boolean

        If String.IsNullOrWhiteSpace(SiteName) Then
            ShowError($"{GetString("WebSite")} is required.")
            Return False
        End If

        If String.IsNullOrWhiteSpace(AppName) Then
            ShowError($"{GetString("AppName")} is required.")
            Return False
        End If

        If AppName.IndexOfAny(WebApp.InvalidPathChars) >= 0 Then
            Dim chars As String = String.Join(" ", {New String(WebApp.InvalidPathChars)})
            ShowError($"{GetString("AppName")} may not contain: {chars}")
            Return False
        End If

        If String.IsNullOrWhiteSpace(BasePath) Then
            ShowError($"{GetString("DestFolder")} is required.")
            Return False
        End If

        ' A leading double backslash marks a network share path, which is rejected.
        If BasePath.StartsWith("\\") Then
            ShowError($"{GetString("DestFolder")} must not be a UNC path.")
            Return False
        End If

        If IO.Directory.Exists(BasePath) = False Then
            ShowError($"{GetString("DestFolder")} does not exist.")
            Return False
        End If

        ' An existing empty folder is accepted because ExtractAppFiles reuses it. A non-empty one
        ' could make extraction fail on files that are already present.
        If IO.Directory.Exists(FullPath) AndAlso IO.Directory.EnumerateFileSystemEntries(FullPath).Any Then
            ShowError($"{GetString("AppPath")} must be an empty folder.{vbCrLf}" &
                      $"Select a different {GetString("AppName")} or {GetString("DestFolder")}.")
            Return False
        End If

        Return True
    End Function

    Friend Function ValidateAppPoolSettings() As Boolean

        If String.IsNullOrWhiteSpace(PoolName) Then
            ShowError($"{GetString("AppPool")} is required.")
            Return False
        End If

        ' CustomAccount already implies CreatePool. Credentials are required only for a new pool
        ' running under a custom account.
        If CreatePool AndAlso CustomAccount Then
            If String.IsNullOrWhiteSpace(PoolUsername) Then
                ShowError($"{GetString("PoolUsername")} is required.")
                Return False
            End If

            If String.IsNullOrWhiteSpace(PoolPassword) Then
                ShowError($"{GetString("PoolPassword")} is required.")
                Return False
            End If
        End If

        Return True
    End Function

    Friend Function ValidateAuthSettings() As Boolean
        If IsAzureAuth Then
            If String.IsNullOrWhiteSpace(ApplicationID) Then
                ShowError($"{GetString("AppID")} is required.")
                Return False
            End If
            ' One Guid variable serves both parses; only whether each ID parses matters, not the
            ' parsed value.
            Dim AppGUID As Guid
            If Not Guid.TryParse(ApplicationID, AppGUID) Then
                ShowError($"{GetString("AppID")} must be a valid GUID.")
                Return False
            End If
            If String.IsNullOrWhiteSpace(TenantID) Then
                ShowError($"{GetString("TenantID")} is required.")
                Return False
            End If
            If Not Guid.TryParse(TenantID, AppGUID) Then
                ShowError($"{GetString("TenantID")} must be a valid GUID.")
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' All proxy checks are skipped when no URL is given. The port only has to parse as an Integer,
    ''' with no range check, and a password is required only when a user name is given.
    ''' </summary>
    Friend Function ValidateProxySettings() As Boolean
        If Not String.IsNullOrWhiteSpace(ProxyURL) Then
            Dim port As Integer
            If Not Integer.TryParse(ProxyPort, port) Then
                ShowError($"{GetString("ProxyPort")} must be a valid integer.")
                Return False
            End If
            If Not String.IsNullOrWhiteSpace(ProxyUsername) Then
                If String.IsNullOrWhiteSpace(ProxyPassword) Then
                    ShowError($"{GetString("ProxyPassword")} is required.")
                    Return False
                End If
            End If
        End If

        Return True
    End Function
    Friend Function ValidateAdminSettings() As Boolean

        If String.IsNullOrWhiteSpace(AdminEmail) Then
            ShowError($"{GetString("AdminEmail")} is required.")
            Return False
        End If

        If String.IsNullOrWhiteSpace(AdminUsername) Then
            ShowError($"{GetString("AdminUsername")} is required.")
            Return False
        End If

        ' An admin password is demanded only in local authentication mode.
        If IsLocalAuth AndAlso String.IsNullOrWhiteSpace(AdminPassword) Then
            ShowError($"{GetString("AdminPassword")} is required.")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Only checks that a site and application are selected. Upgrade and AddUpgradeSettings
    ''' dereference SelectedApp and its Pool, so these checks must pass first.
    ''' </summary>
    Friend Function ValidateUpgradeSettings() As Boolean

        If Setup.Web.SelectedSite Is Nothing Then
            ShowError($"{GetString("WebSite")} is required.")
            Return False
        End If

        If Setup.Web.SelectedApp Is Nothing Then
            ShowError($"{GetString("AppName")} is required.")
            Return False
        End If

        Return True
    End Function

    Private Sub BackupAppFolder(path As String)
        AppendInfo("Backing up application folder ...")
        ' The backup is a rename to the same path with ".bak" appended, e.g. "C:\Sites\Shop" to
        ' "C:\Sites\Shop.bak". MoveFolder first deletes any older backup at that name.
        MoveFolder(path, path & ".bak")
        ' Recorded only after the move succeeds, so RestoreAppFolder never looks for a backup that
        ' was not made.
        Operations.Add(Operation.BackupFolder)
    End Sub

    Private Sub RestoreAppFolder(path As String)
        If Operations.Contains(Operation.BackupFolder) Then
            AppendInfo("Restoring application folder ...")
            ' MoveFolder deletes the partly upgraded folder at path before renaming the backup
            ' back into place.
            MoveFolder(path & ".bak", path)
        End If
    End Sub

    ''' <summary>
    ''' The destination is removed recursively first, because Directory.Move fails when the
    ''' destination already exists.
    ''' </summary>
    Private Sub MoveFolder(srcPath As String, dstPath As String)
        If IO.Directory.Exists(dstPath) Then
            IO.Directory.Delete(dstPath, True)
        End If
        IO.Directory.Move(srcPath, dstPath)
    End Sub

    Private Sub ExtractAppFiles(path As String)
        AppendInfo("Extracting application files ...")
        ' CreateDirectory does nothing if the folder exists. The archive is opened by a relative
        ' name, so it is resolved against the current working directory.
        IO.Directory.CreateDirectory(path)
        ZipFile.ExtractToDirectory("VeldemexPlatform.zip", path)
        Operations.Add(Operation.ExtractFiles)
    End Sub

    Private Sub DeleteAppFiles(path As String)
        ' The folder is deleted only if this instance extracted into it, so a folder that existed
        ' before a failed install is left alone. Errors are logged rather than thrown so the rest
        ' of the rollback still runs.
        If Operations.Contains(Operation.ExtractFiles) AndAlso
                IO.Directory.Exists(path) Then

            AppendInfo("Deleting application files ...")
            Try
                IO.Directory.Delete(path, True)
            Catch ex As Exception
                AppendError(ex.ToString)
                AppendError("Failed to delete application files!")
            End Try
        End If
    End Sub

    Private Sub CreateApplication()
        AppendInfo("Creating application ...")

        ' The application receives the connection string built from the shared database settings.
        WebApp.Create(SiteName, AppName, FullPath, PoolName,
        Setup.Database.GetConnectionString)

        Operations.Add(Operation.CreateApp)
    End Sub

    Private Function ConfigureAuth() As Boolean
        AppendInfo("Configuring authentication mode ...")
        ' Setup.Install decides whether SetAuthMode is called with no argument or with False.
        If Setup.Install Then
            Return (New PDSEC(Setup)).SetAuthMode
        Else
            Return (New PDSEC(Setup)).SetAuthMode(False)
        End If
    End Function
    Private Function ConfigureAdmin() As Boolean
        AppendInfo("Creating administrative account ...")
        Return (New PDSEC(Setup)).AddAdmin()
    End Function
    Private Function ConfigureLicenseKey() As Boolean
        ' Without a license key this step counts as success and PDSEC is not called.
        If String.IsNullOrWhiteSpace(LicenseKey) Then
            Return True
        End If
        AppendInfo("Applying license key ...")
        Return (New PDSEC(Setup)).SetLicenseKey()
    End Function
    Private Sub DeleteApplication()
        If Operations.Contains(Operation.CreateApp) Then
            AppendInfo("Removing application ...")
            WebApp.Remove(SiteName, AppName)
        End If
    End Sub

    Private Sub CreateAppPool()
        AppendInfo("Creating application pool ...")
        If CustomAccount Then
            WebAppPool.Create(PoolName, PoolUsername, PoolPassword)
        Else
            WebAppPool.Create(PoolName, Nothing, Nothing)
        End If
        Operations.Add(Operation.CreateAppPool)
    End Sub

    Private Sub DeleteAppPool()
        ' The pool is removed only if this instance created it and no existing pool index has been
        ' selected since.
        If Operations.Contains(Operation.CreateAppPool) AndAlso CreatePool Then
            AppendInfo("Removing application pool ...")
            WebAppPool.Remove(PoolName)
        End If
    End Sub

End Class
