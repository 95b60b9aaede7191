''' <summary>
''' Dialog that copies the typed text into subs.password when Button1 is clicked.
''' </summary>
Public Class get_pass
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        subs.password = TextBox1.Text
        Me.Close()
    End Sub
End Class
