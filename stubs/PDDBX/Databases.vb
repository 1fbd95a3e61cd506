' Part of the PDDBX and PDSEC stand-ins, which both compile it. In place of SQL Server each
' database is a text file, in a folder per server, under the data folder that the variable
' PDDBX_STANDIN_DATA names, else <common application data>\PDDBX stand-in.
Imports System.IO

Module Databases

    ''' <summary>
    ''' The value of /name= among the arguments, else Nothing.
    ''' </summary>
    Function GetOption(args As String(), name As String) As String
        Dim prefix = $"/{name}="
        Return args.Where(Function(a) a.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).
                    Select(Function(a) a.Substring(prefix.Length)).FirstOrDefault()
    End Function

    Function HasFlag(args As String(), name As String) As Boolean
        Return args.Any(Function(a) String.Equals(a, $"/{name}", StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The file of the database that /sv= and /db= name.
    ''' </summary>
    Function DatabaseFile(args As String()) As String
        Dim folder = Environment.GetEnvironmentVariable("PDDBX_STANDIN_DATA")
        If String.IsNullOrWhiteSpace(folder) Then
            folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "PDDBX stand-in")
        End If
        Return Path.Combine(folder, FileName(GetOption(args, "sv")), FileName(GetOption(args, "db")) & ".db")
    End Function

    ''' <summary>
    ''' The file of a database that PDDBX has created; any other is a failure.
    ''' </summary>
    Function ExistingDatabaseFile(args As String()) As String
        Dim file = DatabaseFile(args)
        If Not IO.File.Exists(file) Then Throw New FileNotFoundException($"Database {DatabaseName(args)} does not exist.")
        Return file
    End Function

    Function DatabaseName(args As String()) As String
        Return $"'{GetOption(args, "db")}' on '{GetOption(args, "sv")}'"
    End Function

    Private Function FileName(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("/sv= and /db= are required.")
        For Each c In Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
        Return name
    End Function

End Module
