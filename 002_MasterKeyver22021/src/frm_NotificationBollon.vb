''' <summary>
''' Small balloon shown at the cursor after a keynote is placed; the caller sets its tick or
''' cross picture and closes it after a second.
''' </summary>
Public Class frm_NotificationBollon

End Class
