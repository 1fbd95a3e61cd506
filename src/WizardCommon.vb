' Declares the wizard's shared enumerations: the web authentication modes, and the wizard pages,
' grouped into install and upgrade sets and ending with Execute.
Imports Microsoft.Web.Administration

Enum WebAuthMode
    Windows
    Local
    AzureAD
End Enum
Enum WizardPage
    Options
    Install_Database
    Install_Application
    Install_Application_Pool
    Install_Authentication
    Install_Azure_Proxy
    Install_Database_Connect
    Install_Administrator
    Install_LicenseKey
    Install_Confirm
    Upgrade_Application
    Upgrade_Database
    Upgrade_LicenseKey
    Upgrade_Backup
    Upgrade_Confirm
    Execute
End Enum
