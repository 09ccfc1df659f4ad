''' <summary>
''' The pages of the Wizard, each equal to its tab index in Wizard.xaml. Execute stays the highest.
''' </summary>
Friend Enum WizardPage
    Options
    Install_Application
    Install_Application_Pool
    Install_Authentication
    Install_Azure_Proxy
    Install_Administrator
    Install_Database
    Install_Database_Connect
    Install_Database_Execute
    Install_LicenseKey
    Install_Confirm
    Upgrade_Application
    Upgrade_Database
    Upgrade_LicenseKey
    Upgrade_Backup
    Upgrade_Confirm
    Execute
End Enum
