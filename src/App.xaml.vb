''' <summary>
''' Opens the Wizard, and keeps the log of the errors that the user is not shown.
''' </summary>
Class App

    Private Const LOG_FILE As String = "Setup.log"

    ''' <summary>
    ''' Appends the exception, with the time, to Setup.log in the working directory.
    ''' </summary>
    Friend Shared Sub LogError(ex As Exception)
        IO.File.AppendAllText(LOG_FILE, $"{Date.Now:u} {ex}{Environment.NewLine}")
    End Sub

End Class
