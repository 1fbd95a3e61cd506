' Reads the local IIS configuration into a bindable model for the setup's site, application and
' pool pickers, and writes pool and application changes back to it. At construction WebServer
' loads the v4.0 integrated-pipeline pools and keys them by name in WebAppPools. It then builds
' each WebSite, which keeps only applications whose pool is in that lookup and whose web.config
' already holds the setup's connection string. Two views share the one site list: every site for
' install, and only sites with applications for upgrade. Every write opens its own ServerManager
' through WebServer.Commit, and the lists read at construction are not reloaded after a change.
Imports System.ComponentModel
Imports System.Web.Configuration
Imports System.Windows.Data
Imports System.Windows.Threading
Imports Microsoft.Web.Administration


Public NotInheritable Class WebServer
    Implements INotifyPropertyChanged

    Private ReadOnly Setup As Setup
    ''' <summary>
    ''' Filled once by Init in name order; both collection views wrap this same list, so the install
    ''' and upgrade pickers always draw from the same sites.
    ''' </summary>
    Private ReadOnly Sites As New List(Of WebSite)
    Private _pools As New List(Of WebAppPool)
    Private _installSites As ListCollectionView
    Private _upgradeSites As ListCollectionView
    Private _selectedSite As WebSite
    Private _selectedApp As WebApp
    ''' <summary>
    ''' Site preferred by SelectInstallSite and SelectUpgradeSite when one of that name exists.
    ''' </summary>
    Private Const DEFAULT_WEB_SITE = "Default Web Site"


    Public Property Pools As List(Of WebAppPool)
        Get
            Return _pools
        End Get
        Set(ByVal value As List(Of WebAppPool))
            _pools = value
            OnPropertyChanged("Pools")
        End Set
    End Property


    ''' <summary>
    ''' False when Init found no site or failed before adding any.
    ''' </summary>
    Friend ReadOnly Property InstallEnabled As Boolean
        Get
            Return Sites.Count > 0
        End Get
    End Property


    Public Property InstallSites As ListCollectionView
        Get
            Return _installSites
        End Get
        Set(ByVal value As ListCollectionView)
            _installSites = value
            OnPropertyChanged("InstallSites")
        End Set
    End Property


    ''' <summary>
    ''' Same test as the upgrade view's filter and SelectUpgradeSite: a site counts only if it kept
    ''' at least one application.
    ''' </summary>
    Public ReadOnly Property UpgradeEnabled As Boolean
        Get
            Return Sites.Any(Function(s) s.Applications.Count > 0)
        End Get
    End Property


    Public Property UpgradeSites As ListCollectionView
        Get
            Return _upgradeSites
        End Get
        Set(ByVal value As ListCollectionView)
            _upgradeSites = value
            OnPropertyChanged("UpgradeSites")
        End Set
    End Property


    ''' <summary>
    ''' Nothing when no site is selected; this property has no setter, so the SelectedSite setter
    ''' raises its change notification.
    ''' </summary>
    Public ReadOnly Property Apps As List(Of WebApp)
        Get
            Return SelectedSite?.Applications
        End Get
    End Property

    Public Property SelectedApp As WebApp
        Get
            Return _selectedApp
        End Get
        Set(ByVal value As WebApp)
            _selectedApp = value
            OnPropertyChanged("SelectedApp")
        End Set
    End Property

    Public Property SelectedSite As WebSite
        Get
            Return _selectedSite
        End Get
        Set(ByVal value As WebSite)
            ' Order matters: the site is stored and announced, then the base path is updated, and
            ' last the first application is picked, which raises SelectedApp in turn.
            _selectedSite = value
            OnPropertyChanged("SelectedSite")
            OnPropertyChanged("Apps")
            Setup.Application.UpdateBasePath()

            ' Nothing when the site is Nothing or kept no applications.
            SelectedApp = SelectedSite?.Applications.FirstOrDefault()
        End Set
    End Property


    ''' <summary>
    ''' A failure in Init is logged rather than thrown, so the object still exists with whatever
    ''' pools and sites were read before the error.
    ''' </summary>
    Friend Sub New(setup As Setup)
        Me.Setup = setup

        Try
            Init()
        Catch ex As Exception
            App.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' SelectedApp must be set, since the call goes straight through it.
    ''' </summary>
    Friend Sub Populate(setup As Setup)
        SelectedApp.Populate(setup)
    End Sub


    ''' <summary>
    ''' Prefers the site named DEFAULT_WEB_SITE, else the first in name order, else Nothing when
    ''' there are no sites; a miss on the first lookup briefly selects Nothing and raises its
    ''' notifications before the fallback.
    ''' </summary>
    Friend Sub SelectInstallSite()
        SelectedSite = Sites.FirstOrDefault(Function(x) x.Name = DEFAULT_WEB_SITE)

        If SelectedSite Is Nothing Then SelectedSite = Sites.FirstOrDefault()
    End Sub


    ''' <summary>
    ''' Same preference as SelectInstallSite, but only among sites that kept at least one
    ''' application, so the upgrade picker never starts on an empty site.
    ''' </summary>
    Friend Sub SelectUpgradeSite()
        Dim candidates = Me.Sites.Where(Function(s) s.Applications.Count > 0)
        SelectedSite = candidates.FirstOrDefault(Function(x) x.Name = DEFAULT_WEB_SITE)

        If SelectedSite Is Nothing Then SelectedSite = candidates.FirstOrDefault()
    End Sub


    Private Sub Init()
        Using manager As ServerManager = New ServerManager()
            ' Only pools on runtime v4.0 with the integrated pipeline are offered, the same pair
            ' WebAppPool.Configure writes; sorting by name fixes the picker order.
            For Each appPool In manager.ApplicationPools.OrderBy(Function(x) x.Name)
                If appPool.ManagedRuntimeVersion = "v4.0" AndAlso appPool.ManagedPipelineMode = ManagedPipelineMode.Integrated Then
                    Pools.Add(New WebAppPool(appPool))
                End If
            Next

            ' Lookup for WebSite, so an application whose pool is not offered is left out of its
            ' site.
            Dim appPools As New WebAppPools(Pools)

            ' Sites are read while the manager is still open, since WebSite and WebApp read
            ' applications and directories from these objects.
            For Each site In manager.Sites.OrderBy(Function(x) x.Name)
                Me.Sites.Add(New WebSite(site, appPools))
            Next
        End Using

        ' Views are built only after Sites is complete; the upgrade filter repeats the
        ' UpgradeEnabled test.
        InstallSites = New ListCollectionView(Sites)

        UpgradeSites = New ListCollectionView(Sites) With {
            .Filter = Function(o) CType(o, WebSite).Applications.Count > 0
    }
    End Sub


    ''' <summary>
    ''' Opens the server's configuration, applies the change and commits it.
    ''' </summary>
    Friend Shared Sub Commit(change As Action(Of ServerManager))
        ' Each call opens a fresh ServerManager, so a change acts on the configuration as it is
        ' now and not on the snapshot from Init; if the change throws, CommitChanges is skipped
        ' and nothing is saved.
        Using manager As New ServerManager()
            change(manager)
            manager.CommitChanges()
        End Using
    End Sub


    Private Sub OnPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class


Public NotInheritable Class WebSite

    Public Property Name As String
    Public Property Path As String
    Public Property Applications As New List(Of WebApp)


    ''' <summary>
    ''' Applications are visited in path order; one whose pool is not in the lookup is skipped
    ''' silently, and one that fails to load, such as a folder whose web.config cannot be read, is
    ''' logged and skipped so it does not stop the rest of the site.
    ''' </summary>
    Friend Sub New(site As Site, pools As WebAppPools)
        Name = site.Name
        Path = GetPath(site)

        For Each siteApp In site.Applications.OrderBy(Function(x) x.Path)
            Dim appPool As WebAppPool = Nothing
            If pools.TryGetValue(siteApp.ApplicationPoolName, appPool) Then
                Try
                    Dim newApp = New WebApp(siteApp, appPool)
                    If newApp.IsValid Then Applications.Add(newApp)
                Catch ex As Exception
                    App.LogError(ex)
                End Try
            End If
        Next
    End Sub


    ''' <summary>
    ''' The site's folder is the env-expanded physical path of the root directory of its root
    ''' application; if either is missing or the path is blank it falls back to the default web
    ''' root, e.g. %SystemDrive%\inetpub\wwwroot becomes C:\inetpub\wwwroot when the system drive is
    ''' C:.
    ''' </summary>
    Private Shared Function GetPath(site As Site) As String
        Dim result As String = Nothing

        Dim rootApp = site.Applications("/")
        If rootApp IsNot Nothing Then
            Dim rootVDir = rootApp.VirtualDirectories("/")
            If rootVDir IsNot Nothing Then
                result = Environment.ExpandEnvironmentVariables(rootVDir.PhysicalPath)
            End If
        End If

        If String.IsNullOrWhiteSpace(result) Then result = Environment.ExpandEnvironmentVariables("%SystemDrive%\inetpub\wwwroot")

        Return result
    End Function

End Class


Public NotInheritable Class WebAppPool

    Public ReadOnly Property Name As String
    Public ReadOnly Property Username As String


    Friend Sub New(pool As ApplicationPool)
        Name = pool.Name
        ' A specific user shows its account; a built-in identity shows its name.
        If pool.ProcessModel.IdentityType = ProcessModelIdentityType.SpecificUser Then
            Username = pool.ProcessModel.UserName
        Else
            Username = pool.ProcessModel.IdentityType.ToString()
        End If
    End Sub


    ''' <summary>
    ''' A pool of the kind WebServer offers, running as the given account, else as Network Service.
    ''' </summary>
    Friend Shared Sub Create(name As String, username As String, password As String)
        ' Runtime and pipeline are set before the identity; with a blank username the password is
        ' not used.
        WebServer.Commit(
            Sub(manager)
                Dim pool = manager.ApplicationPools.Add(name)
                Configure(pool)
                If String.IsNullOrWhiteSpace(username) Then
                    pool.ProcessModel.IdentityType = ProcessModelIdentityType.NetworkService
                Else
                    pool.ProcessModel.IdentityType = ProcessModelIdentityType.SpecificUser
                    pool.ProcessModel.UserName = username
                    pool.ProcessModel.Password = password
                End If
            End Sub)
    End Sub


    ''' <summary>
    ''' Removes the pool by name in one commit; WebServer.Pools, read only in Init, still lists it
    ''' afterwards.
    ''' </summary>
    Friend Shared Sub Remove(name As String)
        WebServer.Commit(Sub(manager) manager.ApplicationPools.Remove(manager.ApplicationPools(name)))
    End Sub


    Friend Shared Sub Start(name As String)
        WebServer.Commit(Sub(manager) manager.ApplicationPools(name).Start())
    End Sub


    Friend Shared Sub [Stop](name As String)
        WebServer.Commit(Sub(manager) manager.ApplicationPools(name).Stop())
    End Sub


    ''' <summary>
    ''' Brings an existing pool to the runtime and pipeline that Create sets; its identity stays.
    ''' </summary>
    Friend Shared Sub Update(name As String)
        WebServer.Commit(Sub(manager) Configure(manager.ApplicationPools(name)))
    End Sub


    ''' <summary>
    ''' The one place the runtime and pipeline pair is written; Init filters on the same two values,
    ''' so a pool made or updated here is offered the next time the server is read.
    ''' </summary>
    Private Shared Sub Configure(pool As ApplicationPool)
        pool.ManagedRuntimeVersion = "v4.0"
        pool.ManagedPipelineMode = ManagedPipelineMode.Integrated
    End Sub

End Class


''' <summary>
''' The offered pools by name, ignoring case as IIS does.
''' </summary>
Public NotInheritable Class WebAppPools
    Inherits Dictionary(Of String, WebAppPool)

    ''' <summary>
    ''' Case-insensitive keys let an application's pool name match in any case; Dictionary.Add
    ''' throws if two pools differ only in case.
    ''' </summary>
    Friend Sub New(pools As IEnumerable(Of WebAppPool))
        MyBase.New(StringComparer.OrdinalIgnoreCase)
        For Each pool In pools
            Add(pool.Name, pool)
        Next
    End Sub

End Class


Public NotInheritable Class WebApp

    ''' <summary>
    ''' The name under which the setup writes the application's connection string.
    ''' </summary>
    Private Const CONNECTION_NAME = "VeldemexPlatform"

    ''' <summary>
    ''' The printable characters that cannot stand in a folder or IIS application name.
    ''' </summary>
    Friend Shared ReadOnly InvalidPathChars As Char() = "\/:*?""<>|".ToCharArray()

    Public ReadOnly Property Name As String
    Public ReadOnly Property Path As String
    Public ReadOnly Property Pool As WebAppPool
    Friend ReadOnly Property ConnectionString As String

    ''' <summary>
    ''' Only an application this setup installed holds its connection string, so a site's root
    ''' application is not offered for upgrade.
    ''' </summary>
    Friend ReadOnly Property IsValid As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(ConnectionString)
        End Get
    End Property


    Friend Sub New(siteApp As Microsoft.Web.Administration.Application, pool As WebAppPool)
        ' Name is the application path without its leading slash, e.g. /shop gives shop.
        Name = siteApp.Path.Substring(1)
        Path = Environment.ExpandEnvironmentVariables(siteApp.VirtualDirectories("/").PhysicalPath)
        Me.Pool = pool
        ' A missing entry yields Nothing through the null-conditional, which makes IsValid false
        ' and keeps the application off the upgrade list.
        ConnectionString = OpenConfig(Path).ConnectionStrings.ConnectionStrings(CONNECTION_NAME)?.ConnectionString
    End Sub


    ''' <summary>
    ''' Fills what the upgrade reads and no upgrade page asks for: the name, the database and the
    ''' authentication mode that PDSEC wrote into the application's settings.
    ''' </summary>
    Friend Sub Populate(setup As Setup)
        setup.Application.AppName = Name

        ' Server and database come from the stored connection string's Data Source and Initial
        ' Catalog, e.g. Data Source=db1;Initial Catalog=app gives db1 and app.
        Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder(ConnectionString)
        setup.Database.Server = builder.DataSource
        setup.Database.Database = builder.InitialCatalog

        Dim settings = OpenConfig(Path).AppSettings.Settings
        ' Compared ignoring case: azure or local pick those modes, and any other value, including
        ' a missing AuthMode setting, means Windows authentication, so exactly one flag ends up
        ' true.
        Dim mode = settings("AuthMode")?.Value
        setup.Application.IsAzureAuth = String.Equals(mode, "azure", StringComparison.OrdinalIgnoreCase)
        setup.Application.IsLocalAuth = String.Equals(mode, "local", StringComparison.OrdinalIgnoreCase)
        setup.Application.IsWindowsAuth = Not setup.Application.IsAzureAuth AndAlso Not setup.Application.IsLocalAuth
        ' A missing setting becomes Nothing instead of throwing.
        setup.Application.ApplicationID = settings("AppID")?.Value
        setup.Application.TenantID = settings("TenantID")?.Value
        setup.Application.ProxyURL = settings("ProxyURL")?.Value
        setup.Application.ProxyPort = settings("ProxyPort")?.Value
        setup.Application.ProxyUsername = settings("ProxyUsername")?.Value
        setup.Application.ProxyPassword = settings("ProxyPassword")?.Value
    End Sub


    ''' <summary>
    ''' Adds "/appName" to the site and writes the connection string into the web.config that the
    ''' extracted files hold.
    ''' </summary>
    Friend Shared Sub Create(siteName As String, appName As String, physicalPath As String, poolName As String, connectionString As String)
        WebServer.Commit(
            Sub(manager)
                ' The IIS commit runs first; if it throws, the web.config is not touched.
                Dim siteApp = manager.Sites(siteName).Applications.Add($"/{appName}", physicalPath)
                siteApp.ApplicationPoolName = poolName
            End Sub)
        WriteConnectionString(physicalPath, connectionString)
    End Sub


    Friend Shared Sub Remove(siteName As String, appName As String)
        WebServer.Commit(
            Sub(manager)
                Dim apps = manager.Sites(siteName).Applications
                ' Finds the application by /appName, the same path Create gives it.
                apps.Remove(apps($"/{appName}"))
            End Sub)
    End Sub


    ''' <summary>
    ''' The upgrade has extracted a fresh web.config into app.Path: the application's connection
    ''' string goes back into it.
    ''' </summary>
    Friend Shared Sub Update(siteName As String, appName As String, app As WebApp)
        ' Writes the connection string read when app was built, before the fresh files replaced
        ' web.config.
        WriteConnectionString(app.Path, app.ConnectionString)
    End Sub


    Private Shared Sub WriteConnectionString(folder As String, connectionString As String)
        Dim config = OpenConfig(folder)
        Dim strings = config.ConnectionStrings.ConnectionStrings
        ' Remove then Add leaves a single entry under CONNECTION_NAME, with the SqlClient
        ' provider.
        strings.Remove(CONNECTION_NAME)
        strings.Add(New System.Configuration.ConnectionStringSettings(CONNECTION_NAME, connectionString, "System.Data.SqlClient"))
        config.Save()
    End Sub


    ''' <summary>
    ''' The folder's web.config, read without the IIS configuration system.
    ''' </summary>
    Private Shared Function OpenConfig(folder As String) As System.Configuration.Configuration
        ' Maps the folder as the root virtual directory of an application root, so the web.config
        ' there opens as a file; Save writes back to that same file.
        Dim map As New WebConfigurationFileMap()
        map.VirtualDirectories.Add("/", New VirtualDirectoryMapping(folder, True))
        Return WebConfigurationManager.OpenMappedWebConfiguration(map, "/")
    End Function

End Class
