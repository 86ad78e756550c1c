Public Class MainWindow

    ''' <summary>
    ''' Cancel closes the window with CancelRequested set (acCancel). While the install runs, the
    ''' extraction is paused and the user is asked: No keeps the window open and resumes, Yes lets
    ''' it close with the extraction still halted.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim Model As MainWindowModel = CType(DataContext, MainWindowModel)
        If Model.CancelRequested AndAlso Model.IsRunning Then
            Model.bPauseRequested = True
            If MsgQuestion("Deseja interromper a instalação?", "Cancelar") = Windows.MessageBoxResult.No Then
                e.Cancel = True
                Model.bPauseRequested = False
            End If
        End If
    End Sub

End Class
