''' <summary>
''' The setup's window: it creates the Setup, binds one page a WizardPage to it and shows the
''' output of the install or upgrade. Setup.Execute, the tools' output and the database check
''' call in from worker threads, so every control update goes through the Dispatcher.
''' </summary>
Public Class Wizard

    Private ReadOnly Setup As Setup
    ''' <summary>
    ''' The pages shown before the current one, for Back.
    ''' </summary>
    Private ReadOnly History As New Stack(Of WizardPage)
    Private Page As WizardPage
    ''' <summary>
    ''' Set after a successful Execute: the wizard can then only close.
    ''' </summary>
    Private Finished As Boolean


    Public Sub New()
        InitializeComponent()
        Setup = New Setup(Me)
        DataContext = Setup
        InstallOption.IsEnabled = Setup.Web.InstallEnabled
        UpgradeOption.IsEnabled = Setup.Web.UpgradeEnabled
        NewPool.IsChecked = True
        ShowPage(WizardPage.Options)
    End Sub


    Friend Sub AppendInfo()
        AppendInfo(String.Empty)
    End Sub

    Friend Sub AppendInfo(msg As String)
        AppendLine(msg, bold:=False, isError:=False)
    End Sub

    Friend Sub AppendInfoBold(msg As String)
        AppendLine(msg, bold:=True, isError:=False)
    End Sub

    Friend Sub AppendError()
        AppendError(String.Empty)
    End Sub

    Friend Sub AppendError(msg As String)
        AppendLine(msg, bold:=False, isError:=True)
    End Sub

    Friend Sub AppendErrorBold(msg As String)
        AppendLine(msg, bold:=True, isError:=True)
    End Sub

    Friend Sub AppendInfoLink(text As String, url As String)
        App.LogInfo($"{text} {url}")
        Dispatcher.Invoke(
            Sub()
                Dim link As New Hyperlink(New Run(text))
                AddHandler link.Click, Sub() Process.Start(url)
                AddParagraph(link)
            End Sub)
    End Sub

    Friend Sub SetAction(msg As String)
        Dispatcher.Invoke(Sub() ActionText.Text = msg)
    End Sub

    Friend Sub ShowError(msg As String)
        Dispatcher.Invoke(Sub() MessageBox.Show(Me, msg, Title, MessageBoxButton.OK, MessageBoxImage.Error))
    End Sub

    Friend Sub SetPage(page As WizardPage)
        Dispatcher.Invoke(
            Sub()
                If page <> Me.Page Then History.Push(Me.Page)
                ShowPage(page)
            End Sub)
    End Sub


    Private Sub AppendLine(msg As String, bold As Boolean, isError As Boolean)
        App.LogInfo(msg)
        Dispatcher.Invoke(
            Sub()
                Dim text As Inline = New Run(msg)
                If bold Then text = New Bold(text)
                If isError Then text.Foreground = Brushes.Red
                AddParagraph(text)
            End Sub)
    End Sub

    Private Sub AddParagraph(text As Inline)
        Output.Document.Blocks.Add(New Paragraph(text) With {.Margin = New Thickness(0)})
        Output.ScrollToEnd()
    End Sub

    Private Sub ShowPage(page As WizardPage)
        Me.Page = page
        For Each element As FrameworkElement In Pages.Children
            element.Visibility = If(element.Tag.Equals(page.ToString()), Visibility.Visible, Visibility.Collapsed)
        Next
        SetButtons(True)
    End Sub

    ''' <summary>
    ''' False while a check or Execute runs; after a successful Execute only Cancel stays.
    ''' </summary>
    Private Sub SetButtons(enabled As Boolean)
        BackButton.IsEnabled = enabled AndAlso Not Finished AndAlso History.Count > 0
        NextButton.IsEnabled = enabled AndAlso Not Finished
        CancelButton.IsEnabled = enabled
        If Finished Then CancelButton.Content = "_Close"
    End Sub


    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs)
        ShowPage(History.Pop())
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Runs the current page's check and moves on when it passes. Password boxes hand their text
    ''' to their property first.
    ''' </summary>
    Private Async Sub NextButton_Click(sender As Object, e As RoutedEventArgs)
        Dim app = Setup.Application
        Dim db = Setup.Database

        Select Case Page
            Case WizardPage.Options
                If Setup.Install Then
                    Setup.Web.SelectInstallSite()
                    SetPage(WizardPage.Install_Database)
                Else
                    Setup.Web.SelectUpgradeSite()
                    SetPage(WizardPage.Upgrade_Application)
                End If

            Case WizardPage.Install_Database
                db.DBX_Password = InstallDbxPassword.Password
                If db.ValidateDatabaseSettings() Then
                    SetButtons(False)
                    DatabaseProgressBar.IsIndeterminate = True
                    ' It sets the next page itself.
                    Await Task.Run(Sub() db.ValidateDatabaseState())
                End If

            Case WizardPage.Install_Application
                If app.ValidateAppSettings() Then SetPage(WizardPage.Install_Application_Pool)

            Case WizardPage.Install_Application_Pool
                app.PoolPassword = PoolPassword.Password
                If app.ValidateAppPoolSettings() Then SetPage(WizardPage.Install_Authentication)

            Case WizardPage.Install_Authentication
                If app.ValidateAuthSettings() Then
                    SetPage(If(app.IsAzureAuth, WizardPage.Install_Azure_Proxy, WizardPage.Install_Database_Connect))
                End If

            Case WizardPage.Install_Azure_Proxy
                app.ProxyPassword = ProxyPassword.Password
                If app.ValidateProxySettings() Then SetPage(WizardPage.Install_Database_Connect)

            Case WizardPage.Install_Database_Connect
                db.CS_Password = CS_Password.Password
                If db.ValidateConnectSettings() Then SetPage(WizardPage.Install_Administrator)

            Case WizardPage.Install_Administrator
                app.AdminPassword = AdminPassword.Password
                If app.ValidateAdminSettings() Then SetPage(WizardPage.Install_LicenseKey)

            Case WizardPage.Install_LicenseKey
                Setup.SetInstallSettings(InstallSummary)
                SetPage(WizardPage.Install_Confirm)

            Case WizardPage.Upgrade_Application
                If app.ValidateUpgradeSettings() Then SetPage(WizardPage.Upgrade_Database)

            Case WizardPage.Upgrade_Database
                db.DBX_Password = UpgradeDbxPassword.Password
                If db.ValidateExecuteSettings() Then SetPage(WizardPage.Upgrade_LicenseKey)

            Case WizardPage.Upgrade_LicenseKey
                SetPage(WizardPage.Upgrade_Backup)

            Case WizardPage.Upgrade_Backup
                Setup.SetUpgradeSettings(UpgradeSummary)
                SetPage(WizardPage.Upgrade_Confirm)

            Case Else
                ' Install_Confirm and Upgrade_Confirm start Execute; on Execute, Next tries again
                ' after a failure, and a finished database step is skipped.
                SetPage(WizardPage.Execute)
                SetButtons(False)
                Finished = Await Task.Run(Function() Setup.Execute())
                SetButtons(True)
        End Select
    End Sub

    Private Sub NewPool_Checked(sender As Object, e As RoutedEventArgs)
        PoolList.SelectedIndex = -1
        Setup.Application.PoolIndex = -1
        Setup.Application.PoolName = Setup.Application.AppName
    End Sub

    Private Sub ExistingPool_Checked(sender As Object, e As RoutedEventArgs)
        If PoolList.SelectedIndex < 0 AndAlso PoolList.Items.Count > 0 Then PoolList.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Choosing a pool selects it by its index in Web.Pools and takes its name.
    ''' </summary>
    Private Sub PoolList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If PoolList.SelectedIndex < 0 Then Return
        ExistingPool.IsChecked = True
        Setup.Application.PoolIndex = PoolList.SelectedIndex
        Setup.Application.PoolName = CType(PoolList.SelectedItem, WebAppPool).Name
    End Sub

End Class
