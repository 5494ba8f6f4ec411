Partial Public Class Search

    ''' <summary>
    ''' Builds the menu of this part's jobs and adds it to the main menu.
    ''' </summary>
    Private Sub AddTextProcessingMenu()
    End Sub

End Class
