''' <summary>
''' Adds a user keynote: its key, its text and where it goes relative to the selected keynote.
''' </summary>
Public Class frm_addKN

    Private knLines As List(Of String)

    ''' <summary>
    ''' Shows the dialog modally. Returns "key*text*level", or Nothing when cancelled. Level "1"
    ''' is one level up, "2" a child of the selected keynote, "0" a sibling. A key that already
    ''' is the first column of one of lines (key TAB text TAB parent) is not accepted.
    ''' </summary>
    Public Function addKN(ByVal lines As List(Of String)) As String
        knLines = lines
        If Me.ShowDialog() = DialogResult.OK Then
            Dim level As String = "0"
            If rdo_LevelUp.Checked Then level = "1"
            If rdo_Child.Checked Then level = "2"
            Return txt_Key.Text & "*" & txt_Text.Text & "*" & level
        End If
        Return Nothing
    End Function

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        For Each ln As String In knLines
            If Split(ln, vbTab)(0) = txt_Key.Text Then
                lbl_Message.Text = "Keynote " & txt_Key.Text & " already exists. Enter another key."
                Exit Sub
            End If
        Next
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
