''' <summary>
''' The rows of the confirm pages' summary: a bold header over both columns, or a label and its
''' value.
''' </summary>
Friend Module GridExtensions

    <Extension>
    Friend Sub Add(summary As Grid, header As String)
        summary.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        Dim cell = AddCell(summary, header, 0)
        cell.FontWeight = FontWeights.Bold
        Grid.SetColumnSpan(cell, 2)
    End Sub

    <Extension>
    Friend Sub Add(summary As Grid, label As String, value As String)
        summary.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        AddCell(summary, label, 0)
        AddCell(summary, value, 1)
    End Sub

    ''' <summary>
    ''' Puts a cell into the last row.
    ''' </summary>
    Private Function AddCell(summary As Grid, text As String, column As Integer) As TextBlock
        Dim cell As New TextBlock With {.Text = text}
        Grid.SetRow(cell, summary.RowDefinitions.Count - 1)
        Grid.SetColumn(cell, column)
        summary.Children.Add(cell)
        Return cell
    End Function

End Module
