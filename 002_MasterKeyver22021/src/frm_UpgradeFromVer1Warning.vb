''' <summary>
''' Confirms linking a MasterKey ver 2 specification to a project whose keynote table is still
''' linked to MasterKey version 1.
''' </summary>
Public Class frm_UpgradeFromVer1Warning

    ''' <summary>
    ''' Shows the warning modally; True when the user chose to continue.
    ''' </summary>
    Public Function run() As Boolean
        Return Me.ShowDialog() = DialogResult.OK
    End Function

End Class
