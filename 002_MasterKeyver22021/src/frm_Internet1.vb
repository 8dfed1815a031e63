''' <summary>
''' Shown when the connection is lost after one had been seen: frm_Internet2 with the first-failure
''' text. Retry only closes the form; the caller tries again.
''' </summary>
Public Class frm_Internet1
    Inherits frm_Internet2

    Public Sub New()
        Me.LabelX1.Text = "Masterkey cannot connect to Dortedex." & vbCrLf & vbCrLf & "Please check your internet connection, then click Retry."
        Me.Name = "frm_Internet1"
    End Sub
End Class
