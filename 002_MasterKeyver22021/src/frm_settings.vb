''' <summary>
''' MasterKey login and refresh settings. OK stores them in My.Settings and saves; Cancel
''' leaves them unchanged.
''' </summary>
Public Class frm_settings

    Private Sub frm_settings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txt_UserName.Text = My.Settings.sUserName
        txt_Password.Text = My.Settings.sPassword
        num_RefreshFocus.Value = My.Settings.iRefreshFocus4
        num_RefreshOutFocus.Value = My.Settings.iRefreshOutFocus4
        chk_AutoReload.Checked = My.Settings.bAutoReloadKNTable4
    End Sub

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        My.Settings.sUserName = txt_UserName.Text
        My.Settings.sPassword = txt_Password.Text
        My.Settings.iRefreshFocus4 = CInt(num_RefreshFocus.Value)
        My.Settings.iRefreshOutFocus4 = CInt(num_RefreshOutFocus.Value)
        My.Settings.bAutoReloadKNTable4 = chk_AutoReload.Checked
        My.Settings.Save()
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Shows the form modally; True when the user pressed OK and the settings were saved.
    ''' </summary>
    Public Function run() As Boolean
        Return Me.ShowDialog() = DialogResult.OK
    End Function

End Class
