''' <summary>
''' Edits or adds one keynote: its number and its text.
''' </summary>
Public Class frm_editKN

    Private otherNos As List(Of String)

    ''' <summary>
    ''' Shows the dialog modally. Returns "number*text", or Nothing when cancelled. A number that
    ''' is empty or already in existingNos (when given) is not accepted. In CBI mode the number is
    ''' read-only.
    ''' </summary>
    Public Function editKN(ByVal keyNo As String, ByVal keyText As String, ByVal existingNos As List(Of String), ByVal title As String, ByVal cbiMode As Boolean, ByVal isNew As Boolean) As String
        Me.Text = title
        otherNos = existingNos
        If isNew Then
            txt_Number.Text = ""
            txt_Text.Text = ""
        Else
            txt_Number.Text = keyNo
            txt_Text.Text = keyText
        End If
        txt_Number.ReadOnly = cbiMode

        If Me.ShowDialog() = DialogResult.OK Then
            Return txt_Number.Text & "*" & txt_Text.Text
        End If
        Return Nothing
    End Function

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        If txt_Number.Text.Trim = "" Then
            lbl_Message.Text = "Enter a keynote number."
            Exit Sub
        End If
        If otherNos IsNot Nothing AndAlso otherNos.Contains(txt_Number.Text) Then
            lbl_Message.Text = "Keynote number " & txt_Number.Text & " is already used. Enter another number."
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
