' Runs a setup wizard window in which the selected tab of WizTabControl, cast to WizardPage, is
' the current step. Next and Back handlers move between pages, and Next advances only when the
' matching validation on Setup returns True. Work that can block runs on background threads
' started by StartTask: SQL server discovery begins at construction, and Setup.Execute runs after
' confirmation. Those threads report back through the Friend Append and SetAction methods, which
' marshal onto the UI thread with Dispatcher.Invoke. Password boxes push their values into Setup
' as they change, and UpdateSettings hands the install or upgrade settings to Setup just before
' the confirm page.
Imports System.ComponentModel
Imports System.Threading
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Navigation
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Windows.Media

Partial Public Class Wizard

    ''' <summary>
    ''' ProgressText holds only these two paragraphs. Info lines build up in the first and error
    ''' lines in the second, so all errors show below all info text whatever order they were added
    ''' in.
    ''' </summary>
    Private ReadOnly InfoBlock As New Paragraph With {.Margin = New Thickness(0)}
    Private ReadOnly ErrorBlock As New Paragraph With {.Margin = New Thickness(0)}

    ''' <summary>
    ''' Setup is given this window as a field initializer, which runs before the constructor body
    ''' calls InitializeComponent.
    ''' </summary>
    Private _Setup As New Setup(Me)
    Public ReadOnly Property Setup() As Setup
        Get
            Return _Setup
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' Removes the document's default blocks so that only InfoBlock and ErrorBlock remain.
        ProgressText.Document.Blocks.Clear()
        ProgressText.Document.Blocks.Add(InfoBlock)
        ProgressText.Document.Blocks.Add(ErrorBlock)
        ' Server discovery runs on a background thread, so the window opens without waiting for
        ' it.
        StartTask(AddressOf InitSQL)
    End Sub

    ''' <summary>
    ''' The Friend Append overloads may be called from any thread. Dispatcher.Invoke is synchronous,
    ''' so the caller waits until the text has been added. The parameterless forms add only a line
    ''' break.
    ''' </summary>
    Friend Sub AppendError()
        Dispatcher.Invoke(Sub()
                              AppendError(New LineBreak)
                          End Sub)

    End Sub

    Friend Sub AppendError(msg As String)
        Dispatcher.Invoke(Sub()
                              AppendError(New Run(msg) With {.Foreground = Brushes.Red}, New LineBreak)
                          End Sub)
    End Sub

    Friend Sub AppendInfo()
        Dispatcher.Invoke(Sub()
                              AppendInfo(New LineBreak)
                          End Sub)
    End Sub

    Friend Sub AppendInfo(msg As String)
        Dispatcher.Invoke(Sub()
                              AppendInfo(New Run(msg), New LineBreak)
                          End Sub)
    End Sub

    Friend Sub AppendInfoBold(msg As String)
        Dispatcher.Invoke(Sub()
                              AppendInfo(New Bold(New Run(msg)), New LineBreak)
                          End Sub)
    End Sub

    ''' <summary>
    ''' New Uri(url) needs an absolute, well-formed address. It is built inside the Invoke, so a bad
    ''' url raises its error on the calling thread.
    ''' </summary>
    Friend Sub AppendInfoLink(text As String, url As String)
        Dispatcher.Invoke(Sub()
                              Dim link As New Hyperlink(New Run(text)) With {.NavigateUri = New Uri(url)}
                              AddHandler link.RequestNavigate, AddressOf NavigateLink
                              AppendInfo(link, New LineBreak)
                          End Sub)
    End Sub

    ''' <summary>
    ''' These ParamArray overloads touch the document directly and must run on the UI thread.
    ''' Passing Inline arguments makes overload resolution choose them over the String versions.
    ''' </summary>
    Private Sub AppendError(ParamArray inlines() As Inline)
        ErrorBlock.Inlines.AddRange(inlines)
        ProgressText.ScrollToEnd()
    End Sub

    Private Sub AppendInfo(ParamArray inlines() As Inline)
        InfoBlock.Inlines.AddRange(inlines)
        ProgressText.ScrollToEnd()
    End Sub

    Friend Sub SetAction(msg As String)
        Dispatcher.Invoke(Sub()
                              ProgressLabel.Content = msg
                          End Sub)

    End Sub

    ''' <summary>
    ''' MessageBox.Show is called directly, with this window as owner, so callers must already be on
    ''' the UI thread.
    ''' </summary>
    Friend Sub ShowError(msg As String)
        MessageBox.Show(Me, msg, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    ''' <summary>
    ''' Relies on the tab order of WizTabControl matching the numeric values of WizardPage, in both
    ''' directions.
    ''' </summary>
    Private Function GetPage() As WizardPage
        Return CType(WizTabControl.SelectedIndex, WizardPage)
    End Function

    ''' <summary>
    ''' Options has no Back because it is the first page. Execute disables every button until
    ''' Execute re-enables Next as Exit.
    ''' </summary>
    Private Sub SetPage(page As WizardPage)
        WizTabControl.SelectedIndex = CInt(page)
        Select Case page
            Case WizardPage.Options
                SetEnabled(True, False, True, "Next  >")
            Case WizardPage.Install_Confirm
                SetEnabled(True, True, True, "Install")
            Case WizardPage.Upgrade_Confirm
                SetEnabled(True, True, True, "Upgrade")
            Case WizardPage.Execute
                SetEnabled(False, False, False)
            Case Else
                SetEnabled(True, True, True, "Next  >")
        End Select
    End Sub

    ''' <summary>
    ''' A Nothing label leaves the caption as it is. For example, the Execute page keeps showing
    ''' Install or Upgrade on the disabled Next button.
    ''' </summary>
    Private Sub SetEnabled(enableCancel As Boolean, enableBack As Boolean, enableNext As Boolean, Optional label As String = Nothing)
        WizCancel.IsEnabled = enableCancel
        WizBack.IsEnabled = enableBack
        WizNext.IsEnabled = enableNext
        If label IsNot Nothing Then WizNext.Content = label
    End Sub

    ''' <summary>
    ''' Mirrors the forward order in WizardNextClick. Install_Administrator goes back to the Azure
    ''' proxy page only when IsAzureAuth is set, matching the branch taken going forward. Options
    ''' and Execute do nothing.
    ''' </summary>
    Private Sub WizardBackClick(sender As Object, e As RoutedEventArgs)
        Select Case GetPage()
            Case WizardPage.Install_Application
                SetPage(WizardPage.Options)
            Case WizardPage.Install_Application_Pool
                SetPage(WizardPage.Install_Application)
            Case WizardPage.Install_Authentication
                SetPage(WizardPage.Install_Application_Pool)
            Case WizardPage.Install_Azure_Proxy
                SetPage(WizardPage.Install_Authentication)
            Case WizardPage.Install_Administrator
                If Setup.Application.IsAzureAuth Then
                    SetPage(WizardPage.Install_Azure_Proxy)
                Else
                    SetPage(WizardPage.Install_Authentication)
                End If
            Case WizardPage.Install_Database
                SetPage(WizardPage.Install_Administrator)
            Case WizardPage.Install_Database_Connect
                SetPage(WizardPage.Install_Database)
            Case WizardPage.Install_Database_Execute
                SetPage(WizardPage.Install_Database_Connect)
            Case WizardPage.Install_LicenseKey
                SetPage(WizardPage.Install_Database_Execute)
            Case WizardPage.Install_Confirm
                SetPage(WizardPage.Install_LicenseKey)
            Case WizardPage.Upgrade_Application
                SetPage(WizardPage.Options)
            Case WizardPage.Upgrade_Database
                SetPage(WizardPage.Upgrade_Application)
            Case WizardPage.Upgrade_LicenseKey
                SetPage(WizardPage.Upgrade_Database)
            Case WizardPage.Upgrade_Backup
                SetPage(WizardPage.Upgrade_LicenseKey)
            Case WizardPage.Upgrade_Confirm
                SetPage(WizardPage.Upgrade_Backup)
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' When a validation returns False, the wizard stays on the current page.
    ''' </summary>
    Private Sub WizardNextClick(sender As Object, e As RoutedEventArgs)
        Select Case GetPage()
            Case WizardPage.Options
                If Setup.Install Then
                    SetPage(WizardPage.Install_Application)
                Else
                    SetPage(WizardPage.Upgrade_Application)
                End If
            Case WizardPage.Install_Application
                If Setup.Application.ValidateAppSettings Then SetPage(WizardPage.Install_Application_Pool)
            Case WizardPage.Install_Application_Pool
                If Setup.Application.ValidateAppPoolSettings Then SetPage(WizardPage.Install_Authentication)
            Case WizardPage.Install_Authentication
                If Setup.Application.ValidateAuthSettings() Then
                    If Setup.Application.IsAzureAuth Then
                        SetPage(WizardPage.Install_Azure_Proxy)
                    Else
                        SetPage(WizardPage.Install_Administrator)
                    End If
                End If

            Case WizardPage.Install_Azure_Proxy
                If Setup.Application.ValidateProxySettings Then SetPage(WizardPage.Install_Administrator)
            Case WizardPage.Install_Administrator
                If Setup.Application.ValidateAdminSettings Then SetPage(WizardPage.Install_Database)
            Case WizardPage.Install_Database
                If Setup.Database.ValidateDatabaseSettings Then SetPage(WizardPage.Install_Database_Connect)
            Case WizardPage.Install_Database_Connect
                If Setup.Database.ValidateConnectSettings Then SetPage(WizardPage.Install_Database_Execute)
            Case WizardPage.Install_Database_Execute
                If Setup.Database.ValidateExecuteSettings Then SetPage(WizardPage.Install_LicenseKey)
            Case WizardPage.Install_LicenseKey
                ' Settings are copied into Setup before the confirm page, so Setup holds the final
                ' values before Execute runs.
                UpdateSettings()
                SetPage(WizardPage.Install_Confirm)
            Case WizardPage.Upgrade_Application
                If Setup.Application.ValidateUpgradeSettings Then SetPage(WizardPage.Upgrade_Database)
            Case WizardPage.Upgrade_Database
                ' The upgrade database step reuses the same check as the install path's
                ' Install_Database_Execute step.
                If Setup.Database.ValidateExecuteSettings Then SetPage(WizardPage.Upgrade_LicenseKey)
            Case WizardPage.Upgrade_LicenseKey
                SetPage(WizardPage.Upgrade_Backup)
            Case WizardPage.Upgrade_Backup
                UpdateSettings()
                SetPage(WizardPage.Upgrade_Confirm)
            Case WizardPage.Install_Confirm, WizardPage.Upgrade_Confirm
                ' The page changes first so the buttons are disabled before the worker thread
                ' starts, which prevents a second start.
                SetPage(WizardPage.Execute)
                StartTask(AddressOf Execute)
            Case WizardPage.Execute
                ' Next only reaches this case after Execute has finished and relabelled it Exit.
                System.Windows.Application.Current.Shutdown()
        End Select
    End Sub

    Private Sub WizardCancelClick(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub


    ''' <summary>
    ''' Runs on a worker thread and blocks until Setup.Execute returns. Only then does it fill the
    ''' progress bar and enable Exit on the UI thread.
    ''' </summary>
    Private Sub Execute()
        Setup.Execute()
        Dispatcher.Invoke(Sub()
                              ProgressBar.IsIndeterminate = False
                              ProgressBar.Value = 100
                              SetEnabled(False, False, True, "Exit")
                          End Sub)
    End Sub

    Private Sub UpdateSettings()
        If Setup.Install Then
            Setup.SetInstallSettings(InstallSettings)
        Else
            Setup.SetUpgradeSettings(UpgradeSettings)
        End If
    End Sub

    Private Sub AdminPasswordChanged(sender As Object, e As RoutedEventArgs)
        Setup.Application.AdminPassword = AdminPassword.Password
    End Sub

    Private Sub CS_PasswordChanged(sender As Object, e As RoutedEventArgs)
        Setup.Database.CS_Password = CS_Password.Password
    End Sub

    ''' <summary>
    ''' The DBI and DBU boxes both write to DBX_Password, so the box edited last sets the value.
    ''' </summary>
    Private Sub DBI_PasswordChanged(sender As Object, e As RoutedEventArgs)
        Setup.Database.DBX_Password = DBI_Password.Password
    End Sub

    Private Sub DBU_PasswordChanged(sender As Object, e As RoutedEventArgs)
        Setup.Database.DBX_Password = DBU_Password.Password
    End Sub

    Private Sub PoolPasswordChanged(sender As Object, e As RoutedEventArgs)
        Setup.Application.PoolPassword = PoolPassword.Password
    End Sub

    Private Sub NavigateLink(sender As Object, e As RequestNavigateEventArgs)
        ' Opens the address in an external process. Marking the event handled stops the Hyperlink
        ' from navigating inside the window.
        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri))
        e.Handled = True
    End Sub

    Private Sub SelectFolderClick(sender As Object, e As RoutedEventArgs)
        Dim dialog As New CommonOpenFileDialog
        ' The dialog starts in the current BasePath if one is set, and otherwise in the common
        ' Documents folder.
        If Not String.IsNullOrWhiteSpace(Setup.Application.BasePath) Then
            dialog.InitialDirectory = Setup.Application.BasePath
        Else
            dialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
        End If
        dialog.Title = "Destination Folder"
        dialog.EnsureFileExists = True
        dialog.EnsurePathExists = True
        dialog.EnsureValidNames = True
        dialog.IsFolderPicker = True
        dialog.Multiselect = False
        ' With IsFolderPicker set, FileName is the chosen folder. Cancelling leaves BasePath
        ' unchanged.
        If dialog.ShowDialog() = CommonFileDialogResult.Ok Then Setup.Application.BasePath = dialog.FileName
    End Sub

    Private Sub WindowClosing(sender As Object, e As CancelEventArgs)

        ' Pages numbered below Execute ask for confirmation, and any answer other than Yes cancels
        ' the close. On the Execute page the window cannot be closed this way, including after the
        ' run has finished, so Exit is the way out.
        Select Case GetPage()
            Case < WizardPage.Execute
                If MessageBox.Show("Are you sure you want to exit?",
                                   "Exit Setup",
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Question) <>
                        MessageBoxResult.Yes Then e.Cancel = True
            Case WizardPage.Execute
                e.Cancel = True
        End Select
    End Sub

    Private Sub InitSQL()
        Try
            ' If discovery fails, the exception is logged and the server list stays unset.
            Dim instanceList = DatabaseInstaller.GetServerNames()
            Dispatcher.Invoke(Sub()
                                  DatabaseHost.ItemsSource = instanceList
                                  ' Selects the first discovered server, or nothing when the list
                                  ' is empty.
                                  DatabaseHost.SelectedIndex = If(instanceList.Count > 0, 0, -1)
                              End Sub)
        Catch ex As Exception
            'User doesn't need to know
            App.LogError(ex)
        End Try
    End Sub

    Private Sub StartTask(task As ThreadStart)
        Dim thread As New Thread(task)
        ' Background threads do not keep the process alive once the application shuts down.
        thread.IsBackground = True
        thread.Start()
    End Sub
End Class
