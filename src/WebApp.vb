' Reads an IIS application's settings into a WebApp, and creates, updates or removes IIS
' applications through ServerManager. The constructor works in a fixed order: name and physical
' path, then the connection string from the app's web.config, then database host and name, then
' app settings and authentication settings. It stops at the first missing piece, so a partly
' filled instance keeps IsValid False. The shared Create, Remove and Update methods each open
' their own ServerManager, edit the application and its configuration, and save everything in one
' CommitChanges. Populate copies a valid instance into a Setup.
Imports Microsoft.Web.Administration
Imports System.Web.Configuration
Imports System.Data.SqlClient

Public NotInheritable Class WebApp
    Public Property Name As String
    Public Property Path As String
    Public Property Pool As WebAppPool
    Public Property DatabaseHost As String
    Public Property DatabaseName As String
    Friend Property ConnectionString As String
    Friend Property AppSettings As WebAppSettings
    Friend Property AuthSettings As WebAuthSettings
    ''' <summary>
    ''' True only when construction reached the authentication step and WebAuthSettings found an
    ''' authentication type; every early exit in the constructor leaves it False.
    ''' </summary>
    Friend ReadOnly Property IsValid As Boolean

    ''' <summary>
    ''' Characters the library treats as invalid in application paths, so callers can check an app
    ''' name before Create builds the path "/" + name from it.
    ''' </summary>
    Friend Shared ReadOnly Property InvalidPathChars As Char()
        Get
            Return ApplicationCollection.InvalidApplicationPathCharacters()
        End Get
    End Property

    ''' <summary>
    ''' Pool is assigned before any early exit, so even an invalid instance keeps its pool.
    ''' </summary>
    Friend Sub New(app As Application, pool As WebAppPool)
        ' properties
        Me.Pool = pool
        Me.Name = GetName(app)
        Me.Path = GetPath(app)
        ' milestone
        If String.IsNullOrWhiteSpace(Me.Name) OrElse
           String.IsNullOrWhiteSpace(Me.Path) Then
            Exit Sub
        End If
        ' configuration
        Dim config = app.GetWebConfiguration ' individual web.config (flattened)
        Me.ConnectionString = GetConnectionString(config)
        If String.IsNullOrWhiteSpace(Me.ConnectionString) Then
            Exit Sub
        End If
        ' connection string
        Dim builder As New SqlConnectionStringBuilder(Me.ConnectionString)
        Me.DatabaseHost = builder.DataSource
        Me.DatabaseName = builder.InitialCatalog
        ' appsettings
        Me.AppSettings = New WebAppSettings(config)
        ' authsettings
        Me.AuthSettings = New WebAuthSettings(config)
        Me._IsValid = Me.AuthSettings.IsValid
    End Sub

    ''' <summary>
    ''' Adds "/" + appName under the named site at fullPath, assigns the pool, writes the connection
    ''' string and preload flag, and saves once; if any step before CommitChanges throws, nothing is
    ''' saved.
    ''' </summary>
    Friend Shared Sub Create(siteName As String, appName As String, fullPath As String,
                             poolName As String, constr As String)
        Using mgr As New ServerManager

            ' app
            Dim app = mgr.Sites(siteName).Applications.Add($"/{appName}", fullPath)

            ' individual web.config (flattened)
            Dim fwc = app.GetWebConfiguration

            ' app pool
            app.ApplicationPoolName = poolName

            ' settings
            SetConnectionString(fwc, constr)
            SetPreloadEnabled(app)

            mgr.CommitChanges()

        End Using
    End Sub

    ''' <summary>
    ''' A missing application is skipped quietly and CommitChanges still runs, so removing the same
    ''' app twice does no harm.
    ''' </summary>
    Friend Shared Sub Remove(siteName As String, appName As String)
        Using mgr As New ServerManager

            With mgr.Sites(siteName)

                ' remove app
                Dim app = .Applications($"/{appName}")
                If app IsNot Nothing Then
                    .Applications.Remove(app)
                End If

            End With

            mgr.CommitChanges()

        End Using
    End Sub

    ''' <summary>
    ''' Only the app settings, connection string and preload flag are written from selected; Name,
    ''' Path, Pool and auth settings are not written back. selected must have AppSettings set, which
    ''' holds only for instances built past the connection-string check.
    ''' </summary>
    Friend Shared Sub Update(siteName As String, appName As String, selected As WebApp)
        Using mgr As New ServerManager

            Dim app = mgr.Sites(siteName).Applications($"/{appName}")

            ' individual web.config (flattened)
            Dim fwc = app.GetWebConfiguration

            ' appsettings
            SetAppSettings(fwc, selected.AppSettings)

            ' connection string
            SetConnectionString(fwc, selected.ConnectionString)

            ' preload enabled
            SetPreloadEnabled(app)

            mgr.CommitChanges()

        End Using
    End Sub

    ' methods
    Friend Sub Populate(setup As Setup)
        ' Expects an instance whose AuthSettings was built, which IsValid guarantees; the last
        ' call sets the auth flags and values on setup.Application.
        setup.Database.Server = Me.DatabaseHost
        setup.Database.Database = Me.DatabaseName
        setup.Application.AppName = Me.Name
        Me.AuthSettings.Populate(setup.Application)
    End Sub

    ' helpers
    Private Shared Function GetName(app As Application) As String
        ' Strips one leading slash: "/shop" gives "shop", "/" gives Nothing, and a path without a
        ' slash is returned unchanged.
        Dim appPath = app.Path
        If appPath Is Nothing OrElse appPath = "/" Then
            Return Nothing
        ElseIf appPath.StartsWith("/") Then
            Return appPath.Substring(1)
        Else
            Return appPath
        End If
    End Function

    Private Shared Function GetPath(app As Application) As String
        ' Physical path of the first virtual directory, or Nothing when the application has none.
        Return app.VirtualDirectories.FirstOrDefault?.PhysicalPath
    End Function

    Private Shared Function GetConnectionString(config As Configuration) As String
        ' Looks for the "visiv" add entry first and falls back to "pddb" only when "visiv" is
        ' absent. If both exist, "visiv" wins. The result is that entry's connectionString
        ' attribute, or Nothing when neither exists.
        Dim connstr As ConfigurationElement = config.
            GetSection("connectionStrings").
            GetCollection.
            FirstOrDefault(
              Function(e)
                  Return Object.Equals(e.ElementTagName, "add") AndAlso
                         Object.Equals(e.GetAttributeValue("name"), "visiv")
              End Function
          ) ' replacement for sqlcmd
        If connstr Is Nothing Then
            connstr = config.
                GetSection("connectionStrings").
                GetCollection.
                FirstOrDefault(
                  Function(e)
                      Return Object.Equals(e.ElementTagName, "add") AndAlso
                             Object.Equals(e.GetAttributeValue("name"), "pddb")
                  End Function
              ) ' legacy support
            If connstr Is Nothing Then
                Return Nothing
            End If
        End If
        Return connstr.GetAttributeValue("connectionString")
    End Function

    Private Shared Sub SetAppSettings(config As Configuration, settings As WebAppSettings)
        ' looks redundant but it implements applyto(config) extension
        settings.ApplyTo(config)
    End Sub

    Private Shared Sub SetConnectionString(config As Configuration, constr As String)
        ' Unlike GetConnectionString, this needs a "visiv" entry already in the collection,
        ' because First throws when there is none; the new value is saved only by the caller's
        ' CommitChanges.
        config.
            GetSection("connectionStrings").
            GetCollection.
            First(
              Function(e)
                  Return Object.Equals(e.GetAttributeValue("name"), "visiv")
              End Function
          ).SetAttributeValue("connectionString", constr) ' replacement for sqlcmd
        ' note: not using legacy support for setting ie we dont set pddb
    End Sub

    Private Shared Sub SetPreloadEnabled(app As Application)
        ' Sets the flag only when the application element exposes a preloadEnabled attribute, so a
        ' schema without that attribute is left untouched.
        If app.Attributes("preloadEnabled") IsNot Nothing Then
            app.SetAttributeValue("preloadEnabled", True)
        End If
    End Sub

End Class
