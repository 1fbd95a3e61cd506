' Collects the settings for installing or upgrading a web application under a selected site,
' checks them, and then carries out the install or upgrade steps. Property setters raise change
' notifications and carry defaults along, so renaming the application also renames a pool or
' database name that still matched the old name. Install extracts the files, creates the pool when
' needed, creates the application and then configures it. Upgrade first moves the existing folder
' aside as a backup and then extracts over it. Each completed step is recorded in the Operations
' set, and the rollback methods undo only recorded steps, so they are meant to follow a failed
' Install or Upgrade on the same instance.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Controls

Public NotInheritable Class ApplicationInstaller : Inherits InstallerBase

#Region "Properties"
    Public ReadOnly Property SiteName As String
        Get
            ' The null-conditional gives Nothing when no site is selected, which
            ' ValidateAppSettings reports as a missing site.
            Return Setup.Web.SelectedSite?.Name
        End Get
    End Property
    Friend ReadOnly Property SitePath As String
        Get
            Return Setup.Web.SelectedSite?.Path
        End Get
    End Property

    Public Property AppName As String
        Get
            Return If(_appName, String.Empty)
        End Get
        Set(value As String)
            ' The old name is captured before trimming so the checks below can tell whether
            ' PoolName or the database name were still following the application name. For
            ' example, renaming "Sales" to "Sales2" while PoolName is "Sales" moves the pool to
            ' "Sales2", but a pool renamed by hand to "Shared" stays as it is.
            Dim oldName As String = _appName
            _appName = value?.Trim()
            OnPropertyChanged(NameOf(AppName))
            ' FullPath is derived from AppName, so bound views must refresh it too.
            OnPropertyChanged(NameOf(FullPath))

            ' update default pool
            If String.IsNullOrWhiteSpace(PoolName) OrElse
               String.Equals(PoolName, oldName) Then PoolName = AppName

            ' update default database
            If String.IsNullOrWhiteSpace(Setup.Database.Database) OrElse
               String.Equals(Setup.Database.Database, oldName) Then Setup.Database.Database = AppName
        End Set
    End Property

    Public Property BasePath As String
        Get
            ' An empty or whitespace value falls back to the selected site's path, so clearing it
            ' (see UpdateBasePath) restores the default.
            Return If(String.IsNullOrWhiteSpace(_basePath), SitePath, _basePath)
        End Get
        Set(value As String)
            _basePath = value?.Trim()
            OnPropertyChanged(NameOf(BasePath))
            OnPropertyChanged(NameOf(FullPath))
        End Set
    End Property

    ''' <summary>
    ''' Falls back to BasePath instead of throwing when the name is missing or contains
    ''' WebApp.InvalidPathChars, so the property stays readable while the user types;
    ''' ValidateAppSettings rejects those cases separately. For example, BasePath "C:\inetpub" and
    ''' AppName "Sales" give "C:\inetpub\Sales".
    ''' </summary>
    Public ReadOnly Property FullPath As String
        Get
            If String.IsNullOrWhiteSpace(BasePath) Then Return String.Empty
            If String.IsNullOrWhiteSpace(AppName) Then Return BasePath
            If AppName.IndexOfAny(WebApp.InvalidPathChars) >= 0 Then Return BasePath

            ' GetFullPath normalises the combined path, resolving any relative segments.
            Return Path.GetFullPath(Path.Combine(BasePath, AppName))
        End Get
    End Property

    Public Property LicenseKey As String

    ''' <summary>
    ''' -1 means no existing pool is chosen; a non-negative value indexes Setup.Web.Pools.
    ''' </summary>
    Public Property PoolIndex As Integer = -1

    Public Property PoolName As String
        Get
            Return If(_poolName, String.Empty)
        End Get
        Set(value As String)
            _poolName = value?.Trim()
            OnPropertyChanged(NameOf(PoolName))
            OnPropertyChanged(NameOf(CreatePool))
        End Set
    End Property

    Public ReadOnly Property CreatePool As Boolean
        Get
            ' A new pool is created only when no existing pool is selected through PoolIndex.
            Return PoolIndex < 0
        End Get
    End Property

    Public Property CustomAccount As Boolean
        Get
            ' A custom account applies only to a new pool; when an existing pool is selected this
            ' reads False whatever value was stored.
            Return (_customAccount AndAlso CreatePool)
        End Get
        Set(value As Boolean)
            _customAccount = value
            OnPropertyChanged(NameOf(CustomAccount))
        End Set
    End Property

    Public Property PoolUsername As String

    Public Property PoolPassword As String

    Friend ReadOnly Property PoolIdentity As String
        Get
            ' Only for display in the settings grid; when there is no custom account,
            ' CreateAppPool passes no credentials at all.
            Return If(CustomAccount, PoolUsername, "Network Service")
        End Get
    End Property

    Public Property IsAzureAuth As Boolean
        Get
            Return _isAzureAuth
        End Get
        Set(value As Boolean)
            _isAzureAuth = value
            OnPropertyChanged(NameOf(IsAzureAuth))
        End Set
    End Property

    Public Property IsWindowsAuth As Boolean = True

    Public Property IsLocalAuth As Boolean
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
#End Region

#Region "Constructor"
    Friend Sub New(owner As Setup)

        MyBase.New(owner)
        ' Operations starts empty for each instance, so calling a rollback on a fresh instance
        ' does nothing.
        Operations = New HashSet(Of Operation)

    End Sub
#End Region

#Region "Public"
    ''' <summary>
    ''' Steps run in order, and each records itself in Operations once it succeeds, so an exception
    ''' from a later step leaves the earlier records in place for InstallRollback. A False from any
    ''' configure step is turned into an exception, so failure reaches the caller only as an
    ''' exception.
    ''' </summary>
    Friend Function Install() As Boolean
        ExtractAppFiles(FullPath)
        If CreatePool Then CreateAppPool()
        CreateApplication()

        ' OrElse short-circuits: once ConfigureAuth fails, the license and admin steps are not
        ' attempted.
        If Not ConfigureAuth() OrElse
           Not ConfigureLicenseKey() OrElse
           Not ConfigureAdmin() Then _
            Throw New Exception("Failed to configure application.")

        Return True

    End Function

    Friend Sub InstallRollback()
        ' Teardown runs in the reverse of creation order: the application is removed before its
        ' pool and its files.
        DeleteApplication()
        DeleteAppPool()
        DeleteAppFiles(FullPath)
    End Sub

    Friend Function Upgrade() As Boolean
        ' The backup moves the whole folder to path & ".bak", so ExtractAppFiles then writes into
        ' a newly created empty folder and the previous contents exist only in the backup.
        BackupAppFolder(Setup.Web.SelectedApp.Path)
        ExtractAppFiles(Setup.Web.SelectedApp.Path)

        If Not ConfigureAuth() OrElse
           Not ConfigureLicenseKey() Then _
            Throw New Exception("Failed to configure application.")

        WebApp.Update(SiteName, AppName, Setup.Web.SelectedApp)
        WebAppPool.Update(Setup.Web.SelectedApp.Pool.Name)

        AppendInfo()
        AppendInfo("Starting application pool ...")
        WebAppPool.Start(Setup.Web.SelectedApp.Pool.Name)

        Return True

    End Function

    ''' <summary>
    ''' The pool is stopped before the folders are swapped back. RestoreAppFolder does nothing
    ''' unless the backup step ran, but the pool is stopped and restarted either way.
    ''' </summary>
    Friend Sub UpgradeRollback()
        AppendInfo("Stopping application pool ...")
        WebAppPool.Stop(Setup.Web.SelectedApp.Pool.Name)

        RestoreAppFolder(Setup.Web.SelectedApp.Path)

        AppendInfo("Starting application pool ...")
        WebAppPool.Start(Setup.Web.SelectedApp.Pool.Name)
    End Sub

    Friend Sub AddInstallSettings(grid As Grid)

        ' application
        grid.Add("Application", "Site", SiteName)
        grid.Add("Name", AppName)
        grid.Add("Path", FullPath)

        grid.AddSeparator()

        ' application pool
        grid.Add("Application Pool", "Name", PoolName)
        ' For an existing pool, the identity is read from Setup.Web.Pools at PoolIndex, which is
        ' non-negative whenever CreatePool is False.
        If CreatePool Then _
            grid.Add("Identity", PoolIdentity) _
        Else _
            grid.Add("Identity", Setup.Web.Pools(PoolIndex).Username)

        grid.AddSeparator()

        ' authentication
        Dim authMode As String
        ' Azure takes precedence over local; when neither flag is set the mode shows as Windows,
        ' and IsWindowsAuth is not consulted.
        If IsAzureAuth Then
            authMode = "Azure Active Directory"
        ElseIf IsLocalAuth Then
            authMode = "Local"
        Else
            authMode = "Windows"
        End If
        grid.Add("Authentication", "Mode", authMode)

        If IsAzureAuth Then
            grid.Add(GetString("AppID"), ApplicationID)
            grid.Add(GetString("TenantID"), TenantID)

            ' Proxy rows appear only when a proxy URL is given, and the proxy password is never
            ' listed.
            If Not String.IsNullOrWhiteSpace(ProxyURL) Then
                grid.Add("Proxy", GetString("ProxyURL"), ProxyURL)
                grid.Add(GetString("ProxyPort"), ProxyPort)
                If Not String.IsNullOrWhiteSpace(ProxyUsername) Then _
                    grid.Add(GetString("ProxyUsername"), ProxyUsername)
            End If
        End If

        grid.AddSeparator()

        ' database
        Setup.Database.AddConnectSettings(grid)

        ' administrator
        grid.Add("Administrator", GetString("AdminEmail"), AdminEmail)
        grid.Add(GetString("AdminUsername"), AdminUsername)
    End Sub

    ''' <summary>
    ''' Shows values taken directly from the selected site and application rather than this
    ''' instance's editable properties. SelectedSite and SelectedApp are read without null checks,
    ''' so ValidateUpgradeSettings should pass first.
    ''' </summary>
    Friend Sub AddUpgradeSettings(grid As Grid)

        ' application
        grid.Add("Application", "Site", Setup.Web.SelectedSite.Name)
        grid.Add("Name", Setup.Web.SelectedApp.Name)
        grid.Add("Path", Setup.Web.SelectedApp.Path)

        grid.AddSeparator()

        ' application pool
        grid.Add("Application Pool", "Name", Setup.Web.SelectedApp.Pool.Name)
        grid.Add("Identity", Setup.Web.SelectedApp.Pool.Username)

        grid.AddSeparator()
    End Sub

    Friend Sub UpdateBasePath()
        ' Clearing the stored value makes BasePath fall back to the current site's path, and the
        ' setter raises notifications for both BasePath and FullPath.
        BasePath = Nothing
    End Sub

    ''' <summary>
    ''' Checks stop at the first failure, which shows one error and returns False.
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
            Dim chars As String = String.Join(" ", New String(WebApp.InvalidPathChars))
            ShowError($"{GetString("AppName")} may not contain: {chars}")
            Return False
        End If

        If String.IsNullOrWhiteSpace(BasePath) Then
            ShowError($"{GetString("DestFolder")} is required.")
            Return False
        End If

        ' A leading double backslash marks a UNC share path.
        If BasePath.StartsWith("\\") Then
            ShowError($"{GetString("DestFolder")} must not be a UNC path.")
            Return False
        End If

        If Not Directory.Exists(BasePath) Then
            ShowError($"{GetString("DestFolder")} does not exist.")
            Return False
        End If

        ' An existing folder is accepted only when it is empty, because ZipFile.ExtractToDirectory
        ' fails when a target file already exists.
        If Directory.Exists(FullPath) AndAlso
           Directory.EnumerateFileSystemEntries(FullPath).Any Then
            ShowError(
                $"{GetString("AppPath")} must be an empty folder." + vbCrLf +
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

        ' Credentials are required only for a new pool that runs under a custom account.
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

            ' One Guid variable serves both parses; only whether the parse succeeds matters, and
            ' the parsed value is discarded.
            Dim parsedId As Guid
            If Not Guid.TryParse(ApplicationID, parsedId) Then
                ShowError($"{GetString("AppID")} must be a valid GUID.")
                Return False
            End If

            If String.IsNullOrWhiteSpace(TenantID) Then
                ShowError($"{GetString("TenantID")} is required.")
                Return False
            End If

            If Not Guid.TryParse(TenantID, parsedId) Then
                ShowError($"{GetString("TenantID")} must be a valid GUID.")
                Return False
            End If
        End If

        Return True

    End Function

    Friend Function ValidateProxySettings() As Boolean

        ' With no proxy URL, the port and credentials are not checked at all. For example,
        ' ProxyPort "8080" passes, while "" or "80a" fails.
        If Not String.IsNullOrWhiteSpace(ProxyURL) Then

            Dim portNum As Integer
            If Not Integer.TryParse(ProxyPort, portNum) Then
                ShowError($"{GetString("ProxyPort")} must be a valid integer.")
                Return False
            End If

            ' A username without a password is rejected, but a password without a username is
            ' accepted.
            If Not String.IsNullOrWhiteSpace(ProxyUsername) AndAlso
               String.IsNullOrWhiteSpace(ProxyPassword) Then
                ShowError($"{GetString("ProxyPassword")} is required.")
                Return False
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

        ' A password is needed only for local authentication.
        If IsLocalAuth AndAlso String.IsNullOrWhiteSpace(AdminPassword) Then
            ShowError($"{GetString("AdminPassword")} is required.")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' An upgrade needs only a chosen site and application; the other settings come from the
    ''' existing application.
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
#End Region

#Region "Steps"
    Private Sub BackupAppFolder(path As String)
        AppendInfo("Backing up application folder ...")
        ' MoveFolder deletes any earlier ".bak" folder first, so only one backup is kept. For
        ' example, "C:\apps\Sales" moves to "C:\apps\Sales.bak".
        MoveFolder(path, path & ".bak")
        ' The step is recorded only after the move succeeds, so a failed move leaves nothing to
        ' restore.
        Operations.Add(Operation.BackupFolder)
    End Sub

    Private Sub RestoreAppFolder(path As String)
        ' Without a recorded backup, the current folder is left untouched.
        If Not Operations.Contains(Operation.BackupFolder) Then Return
        AppendInfo("Restoring application folder ...")
        ' MoveFolder deletes the extracted upgrade folder at path before moving the backup back
        ' into place.
        MoveFolder(path & ".bak", path)
    End Sub

    Private Sub MoveFolder(srcPath As String, dstPath As String)
        ' Directory.Move fails when the destination exists, so the destination is deleted
        ' recursively first.
        If Directory.Exists(dstPath) Then _
            Directory.Delete(dstPath, True)

        Directory.Move(srcPath, dstPath)
    End Sub

    Private Sub ExtractAppFiles(path As String)
        AppendInfo("Extracting application files ...")
        Directory.CreateDirectory(path)
        ' The archive name is relative, so it resolves against the process's current directory;
        ' CreateDirectory above has no effect if the folder already exists.
        ZipFile.ExtractToDirectory("VeldemexPlatform.zip", path)
        Operations.Add(Operation.ExtractFiles)
    End Sub

    Private Sub DeleteAppFiles(path As String)

        ' Deletes only a folder this instance extracted into, so a run that failed before
        ' extraction never removes existing content.
        If Not Operations.Contains(Operation.ExtractFiles) Then Return
        If Not Directory.Exists(path) Then Return

        AppendInfo("Deleting application files ...")

        ' Errors are logged rather than rethrown, so a locked file does not raise a further
        ' exception during rollback.
        Try
            Directory.Delete(path, True)
        Catch ex As Exception
            AppendError(ex.ToString())
            AppendError("Failed to delete application files!")
        End Try
    End Sub

    Private Sub CreateApplication()
        AppendInfo("Creating application ...")
        ' The pool name is passed whether the pool is new or existing, together with the
        ' connection string built by Setup.Database.
        WebApp.Create(SiteName, AppName, FullPath, PoolName, Setup.Database.GetConnectionString())
        Operations.Add(Operation.CreateApp)
    End Sub

    Private Function ConfigureAuth() As Boolean
        AppendInfo("Configuring authentication mode ...")
        ' Setup.Install chooses between the parameterless SetAuthMode and SetAuthMode(False) on a
        ' new PDSEC instance.
        If Setup.Install Then Return (New PDSEC(Setup)).SetAuthMode()
        Return (New PDSEC(Setup)).SetAuthMode(False)
    End Function

    Private Function ConfigureAdmin() As Boolean
        AppendInfo("Creating administrative account ...")
        Return (New PDSEC(Setup)).AddAdmin()
    End Function

    Private Function ConfigureLicenseKey() As Boolean
        ' nothing to do?
        If String.IsNullOrWhiteSpace(LicenseKey) Then Return True
        AppendInfo("Applying license key ...")
        Return (New PDSEC(Setup)).SetLicenseKey()
    End Function

    Private Sub DeleteApplication()
        If Not Operations.Contains(Operation.CreateApp) Then Return
        AppendInfo("Removing application ...")
        WebApp.Remove(SiteName, AppName)
    End Sub

    Private Sub CreateAppPool()
        AppendInfo("Creating application pool ...")

        ' Without a custom account, no credentials are passed to WebAppPool.Create.
        If CustomAccount Then _
            WebAppPool.Create(PoolName, PoolUsername, PoolPassword) _
        Else _
            WebAppPool.Create(PoolName, Nothing, Nothing)

        Operations.Add(Operation.CreateAppPool)
    End Sub

    Private Sub DeleteAppPool()
        ' Both conditions must hold, so a pool that was chosen from the existing list is never
        ' removed.
        If Not Operations.Contains(Operation.CreateAppPool) OrElse
           Not CreatePool Then Return
        AppendInfo("Removing application pool ...")
        WebAppPool.Remove(PoolName)
    End Sub
#End Region

#Region "Non-public"
    ''' <summary>
    ''' Records which steps completed, and the rollback methods consult it; because it is a set, a
    ''' repeated step is recorded only once.
    ''' </summary>
    Private ReadOnly Operations As HashSet(Of Operation)
    Private _appName As String
    Private _basePath As String
    Private _poolName As String
    Private _customAccount As Boolean
    Private _isLocalAuth As Boolean
    Private _isAzureAuth As Boolean

    Private Enum Operation
        BackupFolder
        CreateApp
        CreateAppPool
        ExtractFiles
    End Enum
#End Region

End Class
