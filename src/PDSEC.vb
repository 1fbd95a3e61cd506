''' <summary>
''' Runs the extracted PDSEC tool to add the admin user, set the authentication mode and set the
''' license key. Each public call assembles switches, adds the database connection through
''' AddDatabaseArgs where needed, and passes them to Execute, which counts only exit code 0 as
''' success. When the database is reached under a Windows run-as account, database work runs as that
''' account and site work runs as the current user.
''' </summary>
Friend NotInheritable Class PDSEC
    Inherits ToolBase


    Friend Sub New(setup As Setup)
        MyBase.New(setup)
    End Sub


    Friend Function AddAdmin() As Boolean
        Dim args = "add user"
        args = $"{args} ""{EscapeArg(Application.AdminUsername)}"""
        args = $"{args} ""{EscapeArg(Application.AdminEmail)}"""

        ' A password is passed only for local authentication.
        If Application.IsLocalAuth Then
            args = $"{args} ""/password={EscapeArg(Application.AdminPassword)}"""
        End If

        args = AddDatabaseArgs(args)
        args = $"{args} /admin"
        args = $"{args} /nologo"
        args = $"{args} /q"

        Return Execute(args, dbOnly:=True)
    End Function


    Friend Function SetAuthMode() As Boolean
        ' With run-as, the site part runs first as the current user and the database part second
        ' as the run-as account; AndAlso skips the second if the first fails. Otherwise one call
        ' does both.
        If Database.DBX_Windows_RunAs Then
            Return SetAuthMode(dbOnly:=False) AndAlso SetAuthMode(dbOnly:=True)
        Else
            Return SetAuthMode(dbOnly:=Nothing)
        End If
    End Function


    Friend Function SetAuthMode(dbOnly As Boolean?) As Boolean
        ' azure takes precedence over local; with neither flag the mode is windows.
        Dim authMode = If(Application.IsAzureAuth, "azure", If(Application.IsLocalAuth, "local", "windows"))
        Dim args = $"set auth {authMode}"

        ' Nothing sends both halves with no /dbonly or /nodb; True sends only the database half
        ' with /dbonly; False sends only the site half with /nodb.
        If Not dbOnly.HasValue OrElse dbOnly.Value Then
            args = AddDatabaseArgs(args)
            If dbOnly.HasValue Then args = $"{args} /dbonly"
        End If

        If Not dbOnly.HasValue OrElse Not dbOnly.Value Then
            args = $"{args} ""/site={EscapeArg(Application.SiteName)}"""
            args = $"{args} ""/app={EscapeArg(Application.AppName)}"""

            If Application.IsAzureAuth Then
                args = $"{args} ""/app-id={EscapeArg(Application.ApplicationID)}"""
                args = $"{args} ""/tenant-id={EscapeArg(Application.TenantID)}"""

                ' All four proxy switches follow a non-blank URL, even where the other three are
                ' empty.
                If Not String.IsNullOrWhiteSpace(Application.ProxyURL) Then
                    args = $"{args} ""/proxy-url={EscapeArg(Application.ProxyURL)}"""
                    args = $"{args} ""/proxy-port={EscapeArg(Application.ProxyPort)}"""
                    args = $"{args} ""/proxy-username={EscapeArg(Application.ProxyUsername)}"""
                    args = $"{args} ""/proxy-password={EscapeArg(Application.ProxyPassword)}"""
                End If
            End If

            If dbOnly.HasValue Then args = $"{args} /nodb"
        End If

        args = $"{args} /nologo"
        args = $"{args} /q"

        ' Nothing is passed to Execute as True, but that path is taken only without run-as, so the
        ' tool still starts as the current user.
        Return Execute(args, If(dbOnly, True))
    End Function


    Friend Function SetLicenseKey() As Boolean
        Dim args = "set license-key"
        args = $"{args} ""{EscapeArg(Application.LicenseKey)}"""

        args = AddDatabaseArgs(args)
        args = $"{args} /nologo"
        args = $"{args} /q"

        Return Execute(args, dbOnly:=True)
    End Function


    Private Function AddDatabaseArgs(args As String) As String
        args = $"{args} ""/sv={EscapeArg(Database.Server)}"""
        args = $"{args} ""/db={EscapeArg(Database.Database)}"""

        If Database.DBX_SqlAuth Then
            args = $"{args} ""/un={ EscapeArg(Database.DBX_Username) }"""
            args = $"{args} ""/pw={ EscapeArg(Database.DBX_Password) }"""
        End If

        Return args
    End Function


    Private Function Execute(args As String, dbOnly As Boolean) As Boolean
        ExtractTool()

        Dim exitCode As Integer
        ' Run-as applies only to database-only runs.
        If dbOnly AndAlso Database.DBX_Windows_RunAs Then
            exitCode = RunProcess(args, Database.DBX_Username, Database.DBX_Password)
        Else
            exitCode = RunProcess(args)
        End If

        Return exitCode = 0
    End Function

End Class
