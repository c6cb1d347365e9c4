''' <summary>
''' Dialog form whose OK button only closes the form.
''' </summary>
Public Class LoginForm

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        Close()
    End Sub
End Class
