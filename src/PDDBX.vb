''' <summary>
''' Runs the extracted PDDBX tool against the setup's database to install, upgrade or validate it.
''' Install and Upgrade share Execute, which builds server, database and optional SQL login
''' switches, runs the tool with its output logged, and turns the exit code into success or an error
''' message. Validate builds the same connection switches, hides the output and hands back the raw
''' code as ExitCode.
''' </summary>
Friend NotInheritable Class PDDBX
    Inherits ToolBase


    Friend Sub New(setup As Setup)
        MyBase.New(setup)
    End Sub


    Friend Function Install() As Boolean
        Return Execute(install:=True)
    End Function


    Friend Function Upgrade() As Boolean
        Return Execute(install:=False)
    End Function


    Friend Function Validate() As ExitCode
        ExtractTool()

        ' Login switches go on the command line only for SQL authentication; Windows run-as
        ' instead starts the process under that account.
        Dim args = "/validate /nologo /q"
        args = $"{args} ""/sv={EscapeArg(Database.Server)}"" ""/db={EscapeArg(Database.Database)}"""

        If Database.DBX_SqlAuth Then
            args = $"{args} ""/un={ EscapeArg(Database.DBX_Username) }"" ""/pw={ EscapeArg(Database.DBX_Password) }"""
        End If

        Dim code As Integer
        If Database.DBX_Windows_RunAs Then
            code = RunProcess(args, Database.DBX_Username, Database.DBX_Password, redirect:=False)
        Else
            code = RunProcess(args, redirect:=False)
        End If
        Return CType(code, ExitCode)
    End Function


    Private Function Execute(install As Boolean) As Boolean
        ExtractTool()

        Dim args = $"""/sv={EscapeArg(Database.Server)}"" ""/db={EscapeArg(Database.Database)}"""

        If Database.DBX_SqlAuth Then
            args = $"{args} ""/un={ EscapeArg(Database.DBX_Username) }"" ""/pw={ EscapeArg(Database.DBX_Password) }"""
        End If

        If install Then
            args = $"{args} /install"
        Else
            args = $"{args} /upgrade"
            ' A backup is only requested on upgrade.
            If Database.DBX_Backup Then args = $"{args} /backup"
        End If

        args = $"{args} /nologo"
        args = $"{args} /q"

        Dim code As Integer
        If Database.DBX_Windows_RunAs Then
            code = RunProcess(args, Database.DBX_Username, Database.DBX_Password)
        Else
            code = RunProcess(args)
        End If

        ' Codes from DatabaseExists (4) onward are not matched here and fall through to the
        ' unknown-code message.
        Select Case code
            Case ExitCode.OK
                Return True

            Case ExitCode.Exception
                AppendError($"{ToolName} encountered an exception.")
                Return False

            Case ExitCode.UserAborted
                AppendError($"{ToolName} was aborted by the user.")
                Return False

            Case ExitCode.VersionNotSupported
                AppendError($"{ToolName} failed because the database version is not supported.")
                Return False
        End Select

        AppendError($"{ToolName} returned unknown exit code: {code}")
        Return False
    End Function


    ''' <summary>
    ''' Values count up from OK = 0, so Exception is 1 and ServerNotFound is 10; the cast in
    ''' Validate relies on this order.
    ''' </summary>
    Friend Enum ExitCode
        OK = 0
        Exception
        UserAborted
        VersionNotSupported
        DatabaseExists
        DatabaseNotEmpty
        DatabaseAccessRequired
        DatabaseOwnerRequired
        ViewAnyDatabaseRequired
        ViewDefinitionRequired
        ServerNotFound
    End Enum


End Class
