''' <summary>
''' Warning shown before the family keynote fix. Continue returns True; "don't show this
''' again" then turns the warning off for later runs.
''' </summary>
Public Class frm_errorFam

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        If chk_DontShow.Checked Then
            My.Settings.bFamFiXwarningForm = False
            My.Settings.Save()
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Shows the warning modally; True when the user chose to go ahead with the fix.
    ''' </summary>
    Public Function run() As Boolean
        Return Me.ShowDialog() = DialogResult.OK
    End Function

End Class
