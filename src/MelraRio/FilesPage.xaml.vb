' Keeps the text view scrolled to its newest content: whenever the wired text box's text changes,
' txt is scrolled to its end so the latest lines stay visible.
Imports System.Windows.Controls

Public Class FilesPage

    Private Sub TextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        txt.ScrollToEnd()
    End Sub

End Class
