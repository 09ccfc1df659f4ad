''' <summary>
''' What the installers share: the Setup they belong to, change notification for the window's
''' bindings, the Wizard's messages and the resource strings that label the fields.
''' </summary>
Public MustInherit Class InstallerBase
    Implements INotifyPropertyChanged

    Protected ReadOnly Setup As Setup

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub New(setup As Setup)
        Me.Setup = setup
    End Sub

    Protected Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Protected Sub ShowError(msg As String)
        Setup.Wizard.ShowError(msg)
    End Sub

    Protected Sub AppendInfo()
        Setup.Wizard.AppendInfo()
    End Sub

    Protected Sub AppendInfo(msg As String)
        Setup.Wizard.AppendInfo(msg)
    End Sub

    Protected Sub AppendError(msg As String)
        Setup.Wizard.AppendError(msg)
    End Sub

    Protected Shared Function GetString(name As String) As String
        Return My.Resources.ResourceManager.GetString(name)
    End Function

End Class
