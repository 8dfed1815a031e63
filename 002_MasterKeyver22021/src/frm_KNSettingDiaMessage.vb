''' <summary>
''' Asks for the keynote file of a project that has none. OK stores the chosen path in
''' SharedVars.docKNPathLoc.
''' </summary>
Public Class frm_KNSettingDiaMessage

    Private Sub btn_Browse_Click(sender As Object, e As EventArgs) Handles btn_Browse.Click
        Dim dlg As New SaveFileDialog
        dlg.Filter = "Keynote files (*.txt)|*.txt"
        dlg.DefaultExt = "txt"
        dlg.OverwritePrompt = False
        If dlg.ShowDialog() = DialogResult.OK Then
            txt_Path.Text = dlg.FileName
        End If
    End Sub

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        If txt_Path.Text = "" Then
            lbl_Message.Text = "Choose a keynote file first."
            Exit Sub
        End If
        SharedVars.docKNPathLoc = txt_Path.Text
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Shows the dialog modally; True when a keynote file was chosen and stored in
    ''' SharedVars.docKNPathLoc.
    ''' </summary>
    Public Function runDialog() As Boolean
        Return Me.ShowDialog() = DialogResult.OK
    End Function

End Class
