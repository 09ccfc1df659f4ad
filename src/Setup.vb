''' <summary>
''' What the Wizard's pages bind to. Web is read first, since ApplicationInstaller's constructor
''' reads it, and Database comes before Application, whose AppName setter writes Database.Database.
''' </summary>
Public NotInheritable Class Setup

    Friend ReadOnly Wizard As Wizard

    ''' <summary>
    ''' True to install a new application, False to upgrade one already installed.
    ''' </summary>
    Public Property Install As Boolean = True
    Public ReadOnly Property Web As WebServer
    Public ReadOnly Property Database As DatabaseInstaller
    Public ReadOnly Property Application As ApplicationInstaller

    ''' <summary>
    ''' The label texts of the pages, by resource name.
    ''' </summary>
    Public ReadOnly Property Labels As New Dictionary(Of String, String)

    Friend Sub New(wizard As Wizard)
        Me.Wizard = wizard
        _Web = New WebServer(Me)
        _Database = New DatabaseInstaller(Me)
        _Application = New ApplicationInstaller(Me)
        For Each entry As DictionaryEntry In My.Resources.ResourceManager.GetResourceSet(
                Globalization.CultureInfo.CurrentUICulture, True, True)
            Labels(entry.Key) = entry.Value
        Next
    End Sub

    Friend Sub SetInstallSettings(grid As Grid)
        grid.Children.Clear()
        grid.RowDefinitions.Clear()
        Application.AddInstallSettings(grid)
        Database.AddInstallSettings(grid)
    End Sub

    Friend Sub SetUpgradeSettings(grid As Grid)
        grid.Children.Clear()
        grid.RowDefinitions.Clear()
        Application.AddUpgradeSettings(grid)
        Database.AddUpgradeSettings(grid)
    End Sub

    ''' <summary>
    ''' Runs on the Wizard's background thread and never throws. A failure is logged and reported,
    ''' then what ran is rolled back.
    ''' </summary>
    Friend Sub Execute()
        Dim action As String = If(Install, "Installation", "Upgrade")
        Wizard.AppendInfoBold($"{action} started.")
        Try
            If Install Then
                Wizard.SetAction("Installing database ...")
                Database.Install()
                Wizard.SetAction("Installing application ...")
                Application.Install()
            Else
                Wizard.SetAction("Upgrading database ...")
                Database.Upgrade()
                Wizard.SetAction("Upgrading application ...")
                Application.Upgrade()
            End If
        Catch ex As Exception
            App.LogError(ex)
            Wizard.AppendError(ex.Message)
            Wizard.SetAction("Rolling back ...")
            If Install Then
                Rollback(AddressOf Application.InstallRollback)
                Rollback(AddressOf Database.InstallRollback)
            Else
                Rollback(AddressOf Application.UpgradeRollback)
            End If
            Wizard.SetAction($"{action} failed.")
            Wizard.AppendInfoBold($"{action} failed.")
            Return
        End Try
        Wizard.SetAction($"{action} completed.")
        Wizard.AppendInfoBold($"{action} completed.")
        If Install Then
            Dim url = $"http://localhost/{Application.AppName}"
            Wizard.AppendInfoLink(url, url)
        End If
    End Sub

    ''' <summary>
    ''' A failing rollback is logged and reported, so that the next one still runs.
    ''' </summary>
    Private Sub Rollback(undo As Action)
        Try
            undo()
        Catch ex As Exception
            App.LogError(ex)
            Wizard.AppendError(ex.Message)
        End Try
    End Sub

End Class
