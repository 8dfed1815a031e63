Public Class frm_email
    'takes email credentials when needed by error function
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Blocks until the form closes, then returns name and email joined by '*'.
    ''' </summary>
    Public Function getEmailcredentials() As String


        Me.ShowDialog()

        Return Me.TextBox1.Text & "*" & Me.TextBox2.Text

    End Function
End Class
