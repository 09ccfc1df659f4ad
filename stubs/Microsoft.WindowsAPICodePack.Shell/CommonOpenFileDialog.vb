' Stand-in for the Windows API Code Pack's CommonOpenFileDialog: a folder picker that hands on to
' the framework's own FolderBrowserDialog.

Public Enum CommonFileDialogResult
    None
    Ok
    Cancel
End Enum

''' <summary>
''' Picks a folder only. The Ensure and Multiselect settings are kept as given, since the folder
''' browser allows only one existing folder anyway.
''' </summary>
Public Class CommonOpenFileDialog

    Public Property InitialDirectory As String
    Public Property Title As String
    Public Property EnsureFileExists As Boolean
    Public Property EnsurePathExists As Boolean
    Public Property EnsureValidNames As Boolean
    Public Property IsFolderPicker As Boolean
    Public Property Multiselect As Boolean
    Public Property FileName As String

    Public Function ShowDialog() As CommonFileDialogResult
        Using dialog As New System.Windows.Forms.FolderBrowserDialog With {
                .SelectedPath = InitialDirectory,
                .Description = Title}
            If dialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                Return CommonFileDialogResult.Cancel
            End If
            FileName = dialog.SelectedPath
            Return CommonFileDialogResult.Ok
        End Using
    End Function

End Class
