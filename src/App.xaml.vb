''' <summary>
''' Keeps the setup log location and reports the program version. AppStartup builds the log path
''' from the folder given as the first command-line argument, or else uses a bare file name.
''' LogError and LogInfo append to that path. Unhandled dispatcher exceptions are logged, shown to
''' the user, and then end the process with code 1. GetVersion returns the larger of the assembly's
''' file version and the BaseVersion metadata value.
''' </summary>
Class App
    Private Const LOG_FILE = "setup.log.txt"
    Private Shared LogFilePath As String

    Private Sub AppStartup(sender As Object, e As StartupEventArgs)
        If (e.Args.Length > 0) Then
            Dim path = e.Args(0)
            If Not String.IsNullOrWhiteSpace(path) Then
                LogFilePath = IO.Path.Combine(path, LOG_FILE)
            End If
        End If
        ' A bare file name resolves against the current working directory.
        If String.IsNullOrWhiteSpace(LogFilePath) Then
            LogFilePath = LOG_FILE
        End If
    End Sub
    Private Sub UnhandledException(sender As Object, e As Windows.Threading.DispatcherUnhandledExceptionEventArgs)
        LogError(e.Exception)
        MessageBox.Show($"Unhandled Exception: {e.Exception.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        System.Environment.Exit(1)
    End Sub
    Friend Shared Sub LogError(ex As Exception)
        IO.File.AppendAllText(LogFilePath, $"{vbCrLf}{ex.ToString}{vbCrLf}")
    End Sub
    Friend Shared Sub LogInfo(text As String)
        IO.File.AppendAllText(LogFilePath, $"{text}{vbCrLf}")
    End Sub
    Public Shared Function GetVersion() As Version
        Dim versionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(GetType(App).Assembly.Location)
        Dim fileVersion = New Version(versionInfo.FileVersion)
        Dim baseVersion = GetBaseVersion()
        If fileVersion <= baseVersion Then fileVersion = baseVersion
        Return fileVersion
    End Function
    Private Shared Function GetBaseVersion() As Version
        Dim attrs = System.Reflection.CustomAttributeExtensions.GetCustomAttributes(Of System.Reflection.AssemblyMetadataAttribute)(GetType(App).Assembly)
        For Each item In attrs
            If String.Equals(item.Key, "BaseVersion", StringComparison.OrdinalIgnoreCase) Then
                Return New Version(item.Value)
            End If
        Next
        ' When no matching attribute exists, GetVersion throws as well.
        Throw New ApplicationException("BaseVersion not found.")
    End Function
End Class
