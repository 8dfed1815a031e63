''' <summary>
''' Balloon telling the user that the project's own (non-Dortedex) keynote file has changed and must be reloaded:
''' frm_knFileOutOfDate with its own text, closing the same way.
''' </summary>
Public Class frm_knFileOutOfDate2
    Inherits frm_knFileOutOfDate

    Public Sub New()
        Me.Label2.Text = "Your keynote file has been modified outside Revit and needs to be reloaded. Open Revit's Keynoting Settings and click the Reload button."
        Me.Name = "frm_knFileOutOfDate2"
    End Sub
End Class
