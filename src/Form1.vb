''' <summary>
''' Opens the password check window from the first button and the password window from the second,
''' both shown modelessly.
''' </summary>
Public Class Form1

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        PasswordVerifyForm.Show()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        password1.Show()
    End Sub

End Class
