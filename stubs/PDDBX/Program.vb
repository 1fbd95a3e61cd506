' Stand-in for the maker's database tool PDDBX, which is not to be had here, and for SQL Server:
' it keeps each database as a file (see Databases.vb) and answers the setup's arguments
' (/validate, /install, /upgrade [/backup], /sv=, /db=; /un=, /pw=, /nologo and /q are taken and
' need nothing here) with the exit codes of the setup's PDDBX.ExitCode.
Imports System.IO

Module Program

    Private Enum ExitCode
        OK = 0
        Exception = 1
        DatabaseExists = 4
    End Enum

    Function Main(args As String()) As Integer
        Try
            Dim file = DatabaseFile(args)
            Dim name = DatabaseName(args)

            If HasFlag(args, "validate") Then
                If IO.File.Exists(file) Then
                    Console.WriteLine($"Database {name} exists.")
                    Return ExitCode.DatabaseExists
                End If
                Console.WriteLine($"Database {name} does not exist yet.")
                Return ExitCode.OK
            End If

            If HasFlag(args, "install") Then
                Directory.CreateDirectory(Path.GetDirectoryName(file))
                IO.File.WriteAllText(file, "installed" & Environment.NewLine)
                Console.WriteLine($"Database {name} installed.")
                Return ExitCode.OK
            End If

            If HasFlag(args, "upgrade") Then
                ExistingDatabaseFile(args)
                If HasFlag(args, "backup") Then
                    IO.File.Copy(file, file & ".bak", True)
                    Console.WriteLine($"Database {name} backed up to {file}.bak.")
                End If
                IO.File.AppendAllText(file, "upgraded" & Environment.NewLine)
                Console.WriteLine($"Database {name} upgraded.")
                Return ExitCode.OK
            End If

            Throw New ArgumentException("One of /validate, /install or /upgrade is required.")
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return ExitCode.Exception
        End Try
    End Function

End Module
