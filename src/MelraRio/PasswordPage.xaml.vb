Public Class PasswordPage

    ''' <summary>
    ''' Raised when Enter is pressed in txtSenha; the wizard takes it as Avançar.
    ''' </summary>
    Public Event PressedEnter()

    Private Sub txtSenha_KeyDown(sender As Object, e As Windows.Input.KeyEventArgs)
        If e.Key = Windows.Input.Key.Enter Then RaiseEvent PressedEnter()
    End Sub

End Class
