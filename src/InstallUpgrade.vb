Imports System.ComponentModel
Imports System.Web.Configuration
Imports System.Windows.Data
Imports System.Windows.Threading
Imports Microsoft.Web.Administration


''' <summary>
''' Snapshot of the local IIS sites and application pools, read once when the object is built.
''' Later changes on the server are not seen.
''' </summary>
Public NotInheritable Class WebServer
    Implements INotifyPropertyChanged

    Private ReadOnly Setup As Setup
    Private ReadOnly Sites As New List(Of WebSite)
    Private _pools As New List(Of WebAppPool)
    Private _installSites As ListCollectionView
    Private _upgradeSites As ListCollectionView
    Private _selectedSite As WebSite
    Private _selectedApp As WebApp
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


    Friend ReadOnly Property InstallEnabled As Boolean
        Get
            ' True when any site exists. Installing doesn't need an existing application.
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


    Public ReadOnly Property UpgradeEnabled As Boolean
        Get
            ' Must match the UpgradeSites filter so the flag and the list agree.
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
            _selectedSite = value
            OnPropertyChanged("SelectedSite")
            ' Apps is derived from SelectedSite, so its binding has to be refreshed as well.
            OnPropertyChanged("Apps")
            Setup.Application.UpdateBasePath()

            ' Falls back to Nothing when no site is selected or the site has no applications.
            SelectedApp = SelectedSite?.Applications.FirstOrDefault()
        End Set
    End Property


    Friend Sub New(setup As Setup)
        Me.Setup = setup

        ' Errors are logged rather than thrown, so setup still opens. If Init fails before the
        ' views are built, InstallSites and UpgradeSites stay Nothing.
        Try
            Init()
        Catch ex As Exception
            App.LogError(ex)
        End Try
    End Sub


    Friend Sub Populate(setup As Setup)
        ' Precondition: SelectedApp is set.
        SelectedApp.Populate(setup)
    End Sub


    Friend Sub SelectInstallSite()
        ' Prefers the default site. Otherwise takes the first by name, or Nothing when there
        ' are no sites.
        SelectedSite = Sites.FirstOrDefault(Function(x) x.Name = DEFAULT_WEB_SITE)

        If SelectedSite Is Nothing Then SelectedSite = Sites.FirstOrDefault()
    End Sub


    Friend Sub SelectUpgradeSite()
        ' Only sites that already hold an application can be upgraded.
        Dim candidates = Me.Sites.Where(Function(s) s.Applications.Count > 0)
        SelectedSite = candidates.FirstOrDefault(Function(x) x.Name = DEFAULT_WEB_SITE)

        If SelectedSite Is Nothing Then SelectedSite = candidates.FirstOrDefault()
    End Sub


    Private Sub Init()
        Using manager As ServerManager = New ServerManager()
            For Each appPool In manager.ApplicationPools.OrderBy(Function(x) x.Name)
                ' Only .NET 4 pools in Integrated mode are offered. Applications on any other
                ' pool are dropped in WebSite.
                If appPool.ManagedRuntimeVersion = "v4.0" AndAlso appPool.ManagedPipelineMode = ManagedPipelineMode.Integrated Then
                    Pools.Add(New WebAppPool(appPool))
                End If
            Next

            ' Built from the filtered pools, so lookups fail for excluded pools.
            Dim appPools As New WebAppPools(Pools)

            ' Sorted by name so the fallback in SelectInstallSite and SelectUpgradeSite is the
            ' alphabetically first site.
            For Each site In manager.Sites.OrderBy(Function(x) x.Name)
                Me.Sites.Add(New WebSite(site, appPools))
            Next
        End Using

        InstallSites = New ListCollectionView(Sites)

        ' Both views wrap the same Sites list. Only this one filters.
        UpgradeSites = New ListCollectionView(Sites) With {
            .Filter = Function(o) CType(o, WebSite).Applications.Count > 0
    }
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


    Friend Sub New(site As Site, pools As WebAppPools)
        Name = site.Name
        Path = GetPath(site)

        ' An application whose pool isn't in the lookup is skipped. Errors are caught per
        ' application so one bad entry doesn't lose the whole site.
        For Each siteApp In site.Applications.OrderBy(Function(x) x.Path)
            Dim appPool As WebAppPool = Nothing
            If pools.TryGetValue(siteApp.ApplicationPoolName, appPool) Then
                Try
                    Dim newApp = New WebApp(siteApp, appPool)
                    ' Applications that fail IsValid are dropped silently.
                    If newApp.IsValid Then Applications.Add(newApp)
                Catch ex As Exception
                    App.LogError(ex)
                End Try
            End If
        Next
    End Sub


    Private Shared Function GetPath(site As Site) As String
        Dim result As String = Nothing

        Dim rootApp = site.Applications("/")
        If rootApp IsNot Nothing Then
            Dim rootVDir = rootApp.VirtualDirectories("/")
            If rootVDir IsNot Nothing Then
                ' Expands variables in the configured path. For example,
                ' %SystemDrive%\inetpub\wwwroot becomes C:\inetpub\wwwroot when SystemDrive is
                ' C:.
                result = Environment.ExpandEnvironmentVariables(rootVDir.PhysicalPath)
            End If
        End If

        ' Used when there is no root application or virtual directory, or its path is blank.
        If String.IsNullOrWhiteSpace(result) Then result = Environment.ExpandEnvironmentVariables("%SystemDrive%\inetpub\wwwroot")

        Return result
    End Function

End Class
