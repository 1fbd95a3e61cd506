' Gives each command-line tool class a shared way to unpack its bundled tool, quote its arguments
' and run it with logging and a time limit. The folder, zip and executable names all come from the
' subclass name, so PDDBX uses PDDBX.zip, folder PDDBX and PDDBX\PDDBX.exe under the current
' directory. Subclasses call ExtractTool before RunProcess, which starts the executable from that
' folder.
Imports System.Diagnostics
Imports System.IO
Imports System.IO.Compression
Imports System.Security
Imports System.Text.RegularExpressions


Friend MustInherit Class ToolBase
    ''' <summary>
    ''' Five minutes in milliseconds: 300000.
    ''' </summary>
    Private Const PROCESS_TIMEOUT = 5 * 60 * 1000

    Protected ReadOnly Setup As Setup
    Protected ReadOnly Property Application As ApplicationInstaller
        Get
            Return Setup.Application
        End Get
    End Property
    Protected ReadOnly Property Database As DatabaseInstaller
        Get
            Return Setup.Database
        End Get
    End Property
    Protected ReadOnly Property ToolName As String
        Get
            Return Me.GetType().Name
        End Get
    End Property
    Protected ReadOnly Property ToolPath As String
        Get
            Return Path.Combine(Environment.CurrentDirectory, ToolName)
        End Get
    End Property


    Protected Sub New(setup As Setup)
        Me.Setup = setup
    End Sub


    Protected Sub AppendInfo(Optional msg As String = Nothing)
        Setup.AppendInfo(msg)
    End Sub


    Protected Sub AppendError(Optional msg As String = Nothing)
        Setup.AppendError(msg)
    End Sub


    Protected Shared Function EscapeArg(value As Object) As String
        Dim text = If(value Is Nothing, String.Empty, value.ToString())
        ' Backslashes before a quote are doubled and the quote escaped, then trailing backslashes
        ' are doubled so the caller's closing quote stays a quote: a"b becomes a\"b and C:\dir\
        ' becomes C:\dir\\; Nothing becomes an empty string.
        text = Regex.Replace(text, "(\\*)""", "$1$1\""")
        Return Regex.Replace(text, "(\\+)$", "$1$1")
    End Function


    Protected Sub ExtractTool()
        ' Extracts only when the folder is absent; an existing folder is reused as it is.
        If Not Directory.Exists(ToolPath) Then
            Dim fp = $"{ ToolPath }.zip"
            Directory.CreateDirectory(ToolPath)
            ZipFile.ExtractToDirectory(fp, ToolPath)
        End If
    End Sub


    Protected Function RunProcess(args As String, Optional username As String = Nothing, Optional password As String = Nothing, Optional redirect As Boolean = True) As Integer
        Using proc As New Process()
            proc.StartInfo = GetStartInfo(args, username, password, redirect)
            ' Each non-null output line is logged as info; a null marks the end of the stream.
            If redirect Then AddHandler proc.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then AppendInfo(e.Data)

            proc.Start()
            If redirect Then proc.BeginOutputReadLine()

            ' On timeout the process is killed and given one more full timeout to exit before the
            ' error is thrown.
            If Not proc.WaitForExit(PROCESS_TIMEOUT) Then
                proc.Kill()
                proc.WaitForExit(PROCESS_TIMEOUT)
                Throw New Exception($"{ToolName} process timed out.")
            End If
            ' The timed wait can return before the async output is read; this wait drains it.
            If redirect Then proc.WaitForExit()

            Return proc.ExitCode
        End Using
    End Function


    Private Function GetStartInfo(args As String, username As String, password As String, redirect As Boolean) As ProcessStartInfo
        Dim fp = Path.Combine(ToolPath, Path.ChangeExtension(ToolName, ".exe"))

        Dim result = New ProcessStartInfo(fp, args) With {
            .CreateNoWindow = True,
            .RedirectStandardOutput = redirect,
            .UseShellExecute = False,
            .WorkingDirectory = ToolPath
        }

        If Not String.IsNullOrWhiteSpace(username) AndAlso Not String.IsNullOrWhiteSpace(password) Then
            Dim i = username.IndexOf("\")
            If i < 0 Then
                result.UserName = username
            Else
                result.Domain = username.Substring(0, i).ToUpper()
                result.UserName = username.Substring(i + 1)
            End If

            result.Password = New SecureString()
            ' ProcessStartInfo takes the password as a SecureString, so it is copied in character
            ' by character.
            For Each c As Char In password
                result.Password.AppendChar(c)
            Next
        End If

        Return result
    End Function


End Class
