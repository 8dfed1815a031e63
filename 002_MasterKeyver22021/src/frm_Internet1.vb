''' <summary>
''' Shown when the connection is lost after one had been seen. Retry only closes the form; the
''' caller tries again.
''' </summary>
Public Class frm_Internet1


    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
