' Serves as the shared base for the installer classes. It keeps the Setup passed in at
' construction and forwards logging, error display and resource lookups to that Setup and its
' Wizard. It also provides property-change notification for bound wizard controls.
Imports System.ComponentModel
Imports System.Windows

Public MustInherit Class InstallerBase

    Implements INotifyPropertyChanged

    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _Setup As Setup

    Protected ReadOnly Property Setup As Setup
        Get
            Return _Setup
        End Get
    End Property

    Protected ReadOnly Property Wizard As Wizard
        Get
            ' Resolved through Setup on each access, so it always returns the Wizard that Setup
            ' currently holds.
            Return Me.Setup.Wizard
        End Get
    End Property

    ' **********************************************************************
    '  Constructor
    ' **********************************************************************

    Protected Sub New(setup As Setup)
        _Setup = setup
    End Sub

    ' **********************************************************************
    '  Protected Procedures
    ' **********************************************************************

    Protected Sub AppendError()
        Setup.AppendError()
    End Sub

    Protected Sub AppendError(msg As String)
        Setup.AppendError(msg)
    End Sub

    Protected Sub AppendInfo()
        Setup.AppendInfo()
    End Sub

    Protected Sub AppendInfo(msg As String)
        Setup.AppendInfo(msg)
    End Sub

    Protected Function GetString(key As String) As String
        ' Looks the key up in the application's resources. FindResource throws when the key is
        ' absent, and the returned object is converted to String implicitly.
        Return Application.Current.FindResource(key)
    End Function

    Protected Sub OnPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Protected Sub ShowError(msg As String)
        Wizard.ShowError(msg)
    End Sub

End Class
