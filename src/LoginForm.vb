''' <summary>
''' Closes the form as soon as OK raises its Click event.
''' </summary>
Public Class LoginForm

  Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
    Me.Close()
  End Sub

End Class
