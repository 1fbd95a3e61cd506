' Holds the database-related wizard settings for two connection roles and turns them into summary
' rows, validation messages and SQL Server connection strings. The CS_ settings describe how the
' installed application connects at run time. The DBX_ settings describe the account used to
' create or upgrade the database through PDDBX. Setters raise change notifications so bound wizard
' controls update, and each validation method reports the first missing value through ShowError
' and stops. Install, Upgrade and ValidateDatabaseState each hand the work to a new PDDBX built
' from the shared Setup, and ValidateDatabaseState turns the check result into the next wizard
' page.
Imports System.ComponentModel
Imports System.Windows

Public NotInheritable Class DatabaseInstaller

    Inherits InstallerBase

    Private _databaseName As String
    Private _CS_sqlAuth As Boolean
    ''' <summary>
    ''' Backup and execution as the current Windows user both start enabled; the other flags start
    ''' False.
    ''' </summary>
    Private _DBX_backup As Boolean = True
    Private _DBX_windows As Boolean = True
    Private _DBX_runAs As Boolean
    Private _DBX_sqlAuth As Boolean

    Private _Server As String


    ' **********************************************************************
    '  Constructor
    ' **********************************************************************

    Friend Sub New(setup As Setup)
        MyBase.New(setup)
        ' Defaults to the local SQL Server instance.
        Server = "(local)"
    End Sub

    ' **********************************************************************
    '  Properties
    ' **********************************************************************

    Public Property Server As String
        Set(value As String)
            ' Unlike the other settings, no PropertyChanged notification is raised here.
            _Server = value
        End Set
        Get
            Return _Server
        End Get
    End Property

    Public Property Database As String
        Set(value As String)
            ' Trimmed on entry, so "  Shop " is stored as "Shop". A null value stays null, and the
            ' getter then reports an empty string.
            _databaseName = value?.Trim()
            OnPropertyChanged("Database")
        End Set
        Get
            Return If(_databaseName, String.Empty)
        End Get
    End Property

    Public Property CS_SqlAuth As Boolean
        Set(value As Boolean)
            _CS_sqlAuth = value
            OnPropertyChanged("CS_SqlAuth")
        End Set
        Get
            Return _CS_sqlAuth
        End Get
    End Property

    Public Property CS_Username As String
    Public Property CS_Password As String


    Private ReadOnly Property CS_Auth As String
        Get
            ' Display text only, used in the connection summary grid.
            Return If(CS_SqlAuth, "SQL Server", "Windows")
        End Get
    End Property

    Private ReadOnly Property CS_User As String
        Get
            ' With SQL authentication the typed username is shown; otherwise the pool identity
            ' from the application settings is shown.
            Return If(CS_SqlAuth, CS_Username, Me.Setup.Application.PoolIdentity)
        End Get
    End Property

    Public Property DBX_Backup As Boolean
        Set(value As Boolean)
            _DBX_backup = value
            OnPropertyChanged("DBX_Backup")
        End Set
        Get
            Return _DBX_backup
        End Get
    End Property

    Public Property DBX_Windows As Boolean
        Set(value As Boolean)
            _DBX_windows = value
            OnPropertyChanged("DBX_Windows")
            OnPropertyChanged("DBX_User_Enabled")
        End Set
        Get
            Return _DBX_windows
        End Get
    End Property

    Public Property DBX_Windows_RunAs As Boolean
        Set(value As Boolean)
            _DBX_runAs = value
            OnPropertyChanged("DBX_Windows_RunAs")
            ' DBX_User_Enabled is computed from this flag and DBX_SqlAuth, so its notification is
            ' raised too, which refreshes controls bound to it.
            OnPropertyChanged("DBX_User_Enabled")
        End Set
        Get
            Return _DBX_runAs
        End Get
    End Property

    Public Property DBX_SqlAuth As Boolean
        Set(value As Boolean)
            _DBX_sqlAuth = value
            OnPropertyChanged("DBX_SqlAuth")
            OnPropertyChanged("DBX_User_Enabled")
        End Set
        Get
            Return _DBX_sqlAuth
        End Get
    End Property

    ''' <summary>
    ''' True when explicit DBX credentials must be entered: either running as another Windows
    ''' account or using SQL authentication. For example, RunAs False with SqlAuth True gives True.
    ''' </summary>
    Public ReadOnly Property DBX_User_Enabled As Boolean
        Get
            Return DBX_Windows_RunAs OrElse DBX_SqlAuth
        End Get
    End Property

    Public Property DBX_Username As String
    Public Property DBX_Password As String

    Private ReadOnly Property DBX_Auth As String
        Get
            Return If(DBX_SqlAuth, "SQL Server", "Windows")
        End Get
    End Property

    Private ReadOnly Property DBX_User As String
        Get
            Return If(DBX_Windows, $"{Environment.UserDomainName}\{Environment.UserName}", DBX_Username)
        End Get
    End Property


    ' **********************************************************************
    '  Public Procedures
    ' **********************************************************************

    Friend Function Install() As Boolean
        ' A fresh PDDBX is built from the shared Setup on each call, and its Install result is
        ' returned unchanged.
        Dim pddbx As New PDDBX(Me.Setup)
        Return pddbx.Install()
    End Function

    Friend Sub InstallRollback()
    End Sub

    Friend Function Upgrade() As Boolean
        ' The application pool is stopped before the database upgrade. UpgradeRollback restarts
        ' the same pool, and Setup calls it when Upgrade throws.
        AppendInfo("Stopping application pool ...")
        WebAppPool.Stop(Me.Setup.Web.SelectedApp.Pool.Name)

        Dim pddbx As New PDDBX(Me.Setup)
        Return pddbx.Upgrade()
    End Function

    Friend Sub UpgradeRollback()
        AppendInfo("Starting application pool ...")
        WebAppPool.Start(Me.Setup.Web.SelectedApp.Pool.Name)
    End Sub

    Friend Sub AddConnectSettings(grid As Controls.Grid)
        grid.Add("Connection", "Authentication", CS_Auth)
        ' A newly created pool or SQL authentication shows CS_User. Otherwise the username of the
        ' existing pool is shown, taken from the web server's pool list at PoolIndex.
        If Me.Setup.Application.CreatePool OrElse CS_SqlAuth Then
            grid.Add("Username", CS_User)
        Else
            grid.Add("Identity", Me.Setup.Web.Pools(Me.Setup.Application.PoolIndex).Username)
        End If
        grid.AddSeparator()
    End Sub

    Friend Sub AddInstallSettings(grid As Controls.Grid)
        ' The header row opens the block; the later rows use the header-less overload, so they
        ' line up under it in the label and value columns.
        grid.Add("Database", "Server", Server)
        grid.Add("Name", Database)
        grid.Add("Authentication", DBX_Auth)
        grid.Add("Username", DBX_User)
        grid.AddSeparator()
    End Sub

    Friend Sub AddUpgradeSettings(grid As Controls.Grid)
        grid.Add("Database", "Server", Server)
        grid.Add("Name", Database)
        grid.AddSeparator()
        grid.Add("Upgrade", "Authentication", DBX_Auth)
        grid.Add("Username", DBX_User)
        If DBX_Backup Then
            grid.Add("Backup", "Enabled")
        Else
            grid.Add("Backup", "Disabled")
        End If
        grid.AddSeparator()
    End Sub

    ''' <summary>
    ''' Credentials are checked only for SQL authentication, so Windows authentication always
    ''' passes. The first missing field is reported and checking stops there.
    ''' </summary>
    Friend Function ValidateConnectSettings() As Boolean
        If CS_SqlAuth Then

            If String.IsNullOrWhiteSpace(CS_Username) Then
                ShowError($"{GetString("CS_Username")} is required.")
                Return False
            End If

            If String.IsNullOrWhiteSpace(CS_Password) Then
                ShowError($"{GetString("CS_Password")} is required.")
                Return False
            End If

        End If
        Return True
    End Function

    Friend Function ValidateDatabaseSettings() As Boolean

        If String.IsNullOrWhiteSpace(Server) Then
            ShowError($"{GetString("DatabaseHost")} Is required.")
            Return False
        End If

        If String.IsNullOrWhiteSpace(Database) Then
            ShowError($"{GetString("DatabaseName")} Is required.")
            Return False
        End If

        ' The comparison ignores case, so "Master" or "MASTER" is rejected as well.
        If Database.Equals("master", StringComparison.CurrentCultureIgnoreCase) Then
            ShowError($"{GetString("DatabaseName")} 'master' is not allowed.")
            Return False
        End If

        ' Execution credentials are checked last, after the server and name checks have passed.
        Return Me.ValidateExecuteSettings

    End Function

    Friend Function ValidateExecuteSettings() As Boolean
        ' Follows the same rule as the connect validation, keyed on DBX_User_Enabled: with both
        ' RunAs and SQL authentication off, no credentials are needed.
        If DBX_User_Enabled Then
            If String.IsNullOrWhiteSpace(DBX_Username) Then
                ShowError($"{GetString("DBX_Username")} is required.")
                Return False
            End If

            If String.IsNullOrWhiteSpace(DBX_Password) Then
                ShowError($"{GetString("DBX_Password")} is required.")
                Return False
            End If
        End If

        Return True

    End Function

    Friend Sub ValidateDatabaseState()
        Dim pddbx As New PDDBX(Me.Setup)
        ' PDDBX validation runs on the calling thread; only the UI updates below are marshalled
        ' onto the wizard's dispatcher.
        Dim exitCode As PDDBX.ExitCode = pddbx.Validate()

        Wizard.Dispatcher.Invoke(
            Sub()
                ' The progress bar is set to full and its indeterminate animation is stopped
                ' before any message box appears.
                Wizard.DatabaseProgressBar.Value = 100
                Wizard.DatabaseProgressBar.IsIndeterminate = False

                Dim success As Boolean = False

                ' Only OK, or DatabaseExists confirmed with Yes, moves forward. Every other result
                ' leaves success False and returns to the database page. That includes any exit
                ' code not listed here, which shows no message.
                Select Case exitCode
                    Case PDDBX.ExitCode.OK
                        success = True
                    Case PDDBX.ExitCode.DatabaseExists
                        success = MessageBox.Show(
                            "The specified database already exists." & vbCrLf &
                            "Are you sure you want to install to this database?",
                            "Database Exists", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes
                    Case PDDBX.ExitCode.DatabaseNotEmpty
                        ShowError("Cannot install to a database that already contains objects or data.")
                    Case PDDBX.ExitCode.DatabaseAccessRequired
                        ShowError("The specified user does not have access to the database.")
                    Case PDDBX.ExitCode.DatabaseOwnerRequired
                        ShowError("The specified user must be a member of the 'db_owner' database role.")
                    Case PDDBX.ExitCode.ViewAnyDatabaseRequired
                        ShowError("The server permission 'VIEW ANY DATABASE' is required.")
                    Case PDDBX.ExitCode.ViewDefinitionRequired
                        ShowError("The database permission 'VIEW DEFINITION' is required.")
                    Case PDDBX.ExitCode.ServerNotFound
                        ShowError("The server was not found or was not accessible.")
                End Select

                If success Then
                    Wizard.SetPage(WizardPage.Install_Application)
                Else
                    Wizard.SetPage(WizardPage.Install_Database)
                End If
            End Sub)
    End Sub

    Friend Function GetConnectionString() As String
        ' Builds the run-time connection string from the CS_ settings. With Server "(local)",
        ' Database "Shop" and Windows authentication, the result is Data Source=(local);Initial
        ' Catalog=Shop;Integrated Security=True.
        Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder
        builder.DataSource = Server
        builder.InitialCatalog = Database

        builder.IntegratedSecurity = Not CS_SqlAuth
        If CS_SqlAuth Then
            builder.UserID = CS_Username
            builder.Password = CS_Password
        End If

        Return builder.ToString

    End Function

    Friend Function GetConnectionString(dbName As String) As String
        Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder
        builder.DataSource = Server
        builder.InitialCatalog = dbName

        ' Uses the DBX_ settings for a caller-chosen database name. Credentials are written
        ' whenever DBX_User_Enabled is True, which includes the RunAs case, where
        ' IntegratedSecurity stays True.
        builder.IntegratedSecurity = Not DBX_SqlAuth
        If DBX_User_Enabled Then
            builder.UserID = DBX_Username
            builder.Password = DBX_Password
        End If

        Return builder.ToString

    End Function

End Class
