' Stand-in for the maker's security tool PDSEC, which is not to be had here. It records the
' authentication mode and the administrator in the database file that the PDDBX stand-in made
' (see ..\PDDBX\Databases.vb), writes the site's settings into the application's web.config,
' found through the IIS stand-in, and refuses every licence key: it makes no key. Exit code 0 is
' success; /nologo and /q are taken and need nothing here.
Imports System.IO
Imports Microsoft.Web.Administration

Module Program

    ''' <summary>
    ''' The web.config appSettings keys of Azure AD and the options that carry them.
    ''' </summary>
    Private ReadOnly AzureSettings As New Dictionary(Of String, String) From {
        {"AppID", "app-id"}, {"TenantID", "tenant-id"}, {"ProxyURL", "proxy-url"},
        {"ProxyPort", "proxy-port"}, {"ProxyUsername", "proxy-username"}, {"ProxyPassword", "proxy-password"}}

    Function Main(args As String()) As Integer
        Try
            Dim command = String.Join(" ", args.Take(2))
            Select Case command
                Case "set auth"
                    SetAuth(args)
                Case "add user"
                    Record(args, $"{If(HasFlag(args, "admin"), "admin", "user")} {args(2)} {args(3)}")
                Case "set license-key"
                    ExistingDatabaseFile(args)
                    Console.WriteLine("The license key was refused.")
                    Return 2
                Case Else
                    Throw New ArgumentException($"Unknown command: {command}")
            End Select
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' /nodb leaves out the database part and /dbonly the site part; neither means both.
    ''' </summary>
    Private Sub SetAuth(args As String())
        Dim mode = args(2)
        If Not HasFlag(args, "nodb") Then Record(args, $"auth {mode}")
        If HasFlag(args, "dbonly") Then Return

        Dim settings As New Dictionary(Of String, String) From {{"AuthMode", mode}}
        If mode = "azure" Then
            For Each setting In AzureSettings
                Dim value = GetOption(args, setting.Value)
                If value IsNot Nothing Then settings(setting.Key) = value
            Next
        End If

        Dim file = Path.Combine(AppFolder(GetOption(args, "site"), GetOption(args, "app")), "web.config")
        Dim config = XDocument.Load(file)
        Dim appSettings = config.Root.Element("appSettings")
        For Each setting In settings
            appSettings.Elements("add").Where(Function(e) e.@key = setting.Key).Remove()
            appSettings.Add(<add key=<%= setting.Key %> value=<%= setting.Value %>/>)
        Next
        config.Save(file)
        Console.WriteLine($"Authentication mode {mode} written to {file}.")
    End Sub

    Private Function AppFolder(siteName As String, appName As String) As String
        Using manager As New ServerManager()
            Dim siteApp = manager.Sites(siteName)?.Applications($"/{appName}")
            If siteApp Is Nothing Then Throw New ArgumentException($"Application '{appName}' not found on site '{siteName}'.")
            Return Environment.ExpandEnvironmentVariables(siteApp.VirtualDirectories("/").PhysicalPath)
        End Using
    End Function

    Private Sub Record(args As String(), line As String)
        File.AppendAllText(ExistingDatabaseFile(args), line & Environment.NewLine)
        Console.WriteLine($"Database {DatabaseName(args)}: {line}.")
    End Sub

End Module
