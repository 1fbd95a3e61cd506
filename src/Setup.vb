' Drives the whole install or upgrade and fills the summary grid shown by the wizard. The
' extension module lays out a three-column grid: column 0 holds a section header, column 1 a bold
' label and column 2 a value. Every row-adding call appends an auto-height row and places its
' elements on that newest row. Setup creates the web server, application and database objects and
' passes itself to each, so they can reach one another and the wizard. Execute picks install or
' upgrade, and either way the database step runs before the application step.
Imports System.Windows

Module SetupExtensions

    ' Overload 1: Grid With Header
    <Runtime.CompilerServices.Extension>
    Friend Sub Add(grid As Controls.Grid, header As String, label As String, value As String)
        ' Header, label and value are placed on one new row. The label gets a trailing colon, so
        ' "Server" shows as "Server:".
        Dim hdr As New Controls.TextBlock(New Documents.Bold(New Documents.Run(header))) With {.Margin = New Thickness(0, 0, 4, 0)}
        Dim lbl As New Controls.TextBlock(New Documents.Bold(New Documents.Run($"{label}:"))) With {.Margin = New Thickness(4, 0, 4, 2), .TextAlignment = TextAlignment.Right, .VerticalAlignment = VerticalAlignment.Center}
        Dim val As New Controls.TextBlock(New Documents.Run(value)) With {.Margin = New Thickness(4, 0, 4, 2), .TextAlignment = TextAlignment.Left, .VerticalAlignment = VerticalAlignment.Center}

        grid.AddRow()
        grid.Add(hdr, 0)
        grid.Add(lbl, 1)
        grid.Add(val, 2)
    End Sub

    ' Overload 2: Grid With No Header
    <Runtime.CompilerServices.Extension>
    Friend Sub Add(grid As Controls.Grid, label As String, value As String)
        ' Without a header, column 0 is left empty, so the row lines up under the previous header.
        Dim lbl As New Controls.TextBlock(New Documents.Bold(New Documents.Run($"{label}:"))) With {.Margin = New Thickness(4, 0, 4, 2), .TextAlignment = TextAlignment.Right, .VerticalAlignment = VerticalAlignment.Center}
        Dim val As New Controls.TextBlock(New Documents.Run(value)) With {.Margin = New Thickness(4, 0, 4, 2), .TextAlignment = TextAlignment.Left, .VerticalAlignment = VerticalAlignment.Center}

        grid.AddRow()
        grid.Add(lbl, 1)
        grid.Add(val, 2)
    End Sub

    <Runtime.CompilerServices.Extension>
    Friend Sub AddSeparator(grid As Controls.Grid)
        ' A one-pixel bottom border, drawn as a thin light-gray line between sections.
        Dim sep As New Controls.Border With {.BorderBrush = Media.Brushes.LightGray, .BorderThickness = New Thickness(0, 0, 0, 1), .Height = 1, .Margin = New Thickness(0, 2, 0, 2)}
        grid.AddRow()
        ' Starts at column 0 and spans all three columns.
        grid.Add(sep, 0, 3)
    End Sub

    <Runtime.CompilerServices.Extension>
    Private Sub Add(grid As Controls.Grid, element As UIElement, colIndex As Integer, Optional colSpan As Integer? = Nothing)
        grid.Children.Add(element)
        ' Always targets the last defined row, so AddRow has to run first, as it does in each
        ' public Add.
        Controls.Grid.SetRow(element, grid.RowDefinitions.Count - 1)
        Controls.Grid.SetColumn(element, colIndex)
        ' The column span is set only when one is given; otherwise the element keeps the default
        ' single column.
        If colSpan.HasValue Then Controls.Grid.SetColumnSpan(element, colSpan.Value)
    End Sub

    <Runtime.CompilerServices.Extension>
    Private Sub AddRow(grid As Controls.Grid)
        ' Auto height sizes each row to its content.
        grid.RowDefinitions.Add(New Controls.RowDefinition With {.Height = GridLength.Auto})
    End Sub

End Module

' ************************************************************************************************
'  This object is used to configure and execute the Setup application installation and content.
' ************************************************************************************************

Public NotInheritable Class Setup

#Region " Private Members "

    Private _Web As WebServer
    Private _Application As ApplicationInstaller
    Private _Database As DatabaseInstaller

    Private _Install As Boolean
    Private _DatabaseOK As Boolean
    Private _Wizard As Wizard

#End Region

#Region " Public Properties "

    Public ReadOnly Property Web As WebServer
        Get
            Return _Web
        End Get
    End Property

    Public ReadOnly Property Application As ApplicationInstaller
        Get
            Return _Application
        End Get
    End Property

    Public ReadOnly Property Database As DatabaseInstaller
        Get
            Return _Database
        End Get
    End Property

    Public Property Install As Boolean
        Set(value As Boolean)
            _Install = value
        End Set
        Get
            Return _Install
        End Get
    End Property

    Friend Property DatabaseOK As Boolean
        Set(value As Boolean)
            _DatabaseOK = value
        End Set
        Get
            Return _DatabaseOK
        End Get
    End Property

    Friend ReadOnly Property Wizard As Wizard
        Get
            Return _Wizard
        End Get
    End Property

#End Region

#Region " Constructor "

    Friend Sub New(wizard As Wizard)
        ' A new Setup starts in install mode with no database step completed.
        Install = True
        DatabaseOK = False
        _Wizard = wizard

        ' Each component receives this Setup. The wizard reference is stored first, so it is
        ' available through Setup.Wizard once the components exist.
        _Web = New WebServer(Me)
        _Application = New ApplicationInstaller(Me)
        _Database = New DatabaseInstaller(Me)

        App.GetVersion()
    End Sub

#End Region

#Region " Friend Procedures "

    Friend Sub AppendError()
        Wizard.AppendError()
    End Sub

    Friend Sub AppendError(msg As String)
        Wizard.AppendError(msg)
    End Sub

    Friend Sub AppendErrorBold(msg As String)
        Wizard.AppendErrorBold(msg)
    End Sub

    Friend Sub AppendInfo()
        Wizard.AppendInfo()
    End Sub

    Friend Sub AppendInfo(msg As String)
        Wizard.AppendInfo(msg)
    End Sub

    Friend Sub AppendInfoBold(msg As String)
        Wizard.AppendInfoBold(msg)
    End Sub

    Friend Sub AppendInfoLink(text As String, url As String)
        Wizard.AppendInfoLink(text, url)
    End Sub

    Friend Sub SetAction(msg As String)
        Wizard.SetAction(msg)
    End Sub

    Friend Sub SetInstallSettings(grid As Controls.Grid)
        ' Both rows and children are cleared because the Add helpers always append a row and place
        ' elements on the last one; leftover rows would push the new summary down.
        grid.Children.Clear()
        grid.RowDefinitions.Clear()
        _Database.AddInstallSettings(grid)
        _Application.AddInstallSettings(grid)
    End Sub

    Friend Sub SetUpgradeSettings(grid As Controls.Grid)
        grid.Children.Clear()
        grid.RowDefinitions.Clear()
        ' Web.Populate runs before the summary rows are built. Here the application block comes
        ' before the database block, the reverse of the install summary.
        _Web.Populate(Me)
        _Application.AddUpgradeSettings(grid)
        _Database.AddUpgradeSettings(grid)
    End Sub

    Friend Function Execute() As Boolean
        If Install Then
            Return ExecuteInstall()
        End If
        Return ExecuteUpgrade()
    End Function

#End Region

#Region " Private Procedures "

    Private Function ExecuteInstall() As Boolean
        ' Captured before the database step changes DatabaseOK, so the blank separator line is
        ' written only when the database step ran in this call.
        Dim addSpace As Boolean = Not DatabaseOK

        ' Skipped when an earlier call already installed the database. For example, if the
        ' application step failed, a second Execute goes straight to the application.
        If Not DatabaseOK Then
            AppendInfoBold("Installing database ...")
            SetAction("Installing Database ...")
            If Not InstallDatabase() Then
                AppendError() ' Blank line
                AppendErrorBold("Database installation failed.")
                SetAction("Database Installation Failed")
                Return False
            End If

            AppendInfo() ' Blank line
            AppendInfoBold("Database installation successful.")
            ' Set only after success, so a failed database step is tried again on the next
            ' Execute.
            DatabaseOK = True
        End If

        If addSpace Then AppendInfo()
        AppendInfoBold("Installing application ...")
        SetAction("Installing Application ...")
        If Not InstallApplication() Then
            AppendError()
            AppendErrorBold("Application installation failed.")
            SetAction("Application Installation Failed")
            Return False
        End If

        AppendInfo() ' Blank line
        AppendInfoBold("Application installation successful.")
        SetAction("Installation Successful")
        AppendInfo()
        AppendInfoLink("Click here to open the application.", $"http://localhost:/{Application.AppName}/manage")
        Return True
    End Function

    Private Function ExecuteUpgrade() As Boolean
        ' Follows the same flow as ExecuteInstall: the database upgrade runs first and is
        ' remembered in DatabaseOK, then the application upgrade runs.
        Dim addSpace As Boolean = Not DatabaseOK

        If Not DatabaseOK Then
            AppendInfoBold("Upgrading database ...")
            SetAction("Upgrading Database ...")
            If Not UpgradeDatabase() Then
                AppendError()
                AppendErrorBold("Database upgrade failed.")
                SetAction("Database Upgrade Failed")
                Return False
            End If

            AppendInfo()
            AppendInfoBold("Database upgrade successful.")
            DatabaseOK = True
        End If

        If addSpace Then AppendInfo()
        AppendInfoBold("Upgrading application ...")
        SetAction("Upgrading Application ...")
        If Not UpgradeApplication() Then
            AppendError()
            AppendErrorBold("Application upgrade failed.")
            SetAction("Application Upgrade Failed")
            Return False
        End If

        AppendInfo()
        AppendInfoBold("Application upgrade successful.")
        SetAction("Upgrade Successful")
        AppendInfo()
        AppendInfoLink("Click here to open the application.", $"http://localhost:/{Application.AppName}/manage")
        Return True
    End Function

    Private Function InstallApplication() As Boolean
        ' An exception is logged in full after a blank line and triggers the rollback. A False
        ' return from Install is passed back without a rollback.
        Try
            Return Application.Install
        Catch ex As Exception
            AppendError()
            AppendError(ex.ToString())
            Application.InstallRollback()
            Return False
        End Try
    End Function

    Private Function InstallDatabase() As Boolean
        Try
            ' As with the application step, only an exception leads to InstallRollback.
            Return Database.Install
        Catch ex As Exception
            AppendError()
            AppendError(ex.ToString())
            Database.InstallRollback()
            Return False
        End Try
    End Function

    Private Function UpgradeApplication() As Boolean
        Try
            Return Application.Upgrade
        Catch ex As Exception
            AppendError()
            AppendError(ex.ToString())
            Application.UpgradeRollback()
            Return False
        End Try
    End Function

    Private Function UpgradeDatabase() As Boolean
        Try
            ' On an exception, the rollback restarts the application pool that Database.Upgrade
            ' stopped; a False result is returned without it.
            Return Database.Upgrade
        Catch ex As Exception
            AppendError()
            AppendError(ex.ToString())
            Database.UpgradeRollback()
            Return False
        End Try
    End Function

#End Region

End Class
