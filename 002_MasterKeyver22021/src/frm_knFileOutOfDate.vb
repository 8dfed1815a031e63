''' <summary>
''' Balloon telling the user that the MasterKey keynote file has changed and must be reloaded.
''' Closing it clears the pending-notification flags and takes the keynote file's current time,
''' so the next change shows the balloon again.
''' </summary>
Public Class frm_knFileOutOfDate

    Private Sub btn_Close_Click(sender As Object, e As EventArgs) Handles btn_Close.Click
        Me.Close()
    End Sub

    Private Sub frm_knFileOutOfDate_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        SharedVars.notificationDiaShowing = False
        SharedVars.KNFileOutOfDate = False
        If SharedVars.docKNPathLoc <> "" Then
            SharedVars.docKNTime = IO.File.GetLastWriteTime(SharedVars.docKNPathLoc).ToLongTimeString
        End If
    End Sub

End Class
