Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI.Events
Imports Autodesk.Revit.UI

''' <summary>
''' Revit external command that shows the settings form modally and reports success once it closes;
''' any exception becomes the command's failure message. Manual transaction mode means Revit opens
''' no transaction around it.
''' </summary>
<Transaction(TransactionMode.Manual), Journaling(JournalingMode.NoCommandData), Regeneration(RegenerationOption.Manual)>
Public Class settings
    Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Try

            Dim frm = New frm_settings
            ' Blocks until the form closes; its dialog result is ignored, so closing or cancelling
            ' still returns Succeeded.
            frm.ShowDialog()

            Return Result.Succeeded
        Catch ex As Exception
            ' Revit shows this text to the user when the command returns Failed.
            message = ex.Message
            Return Result.Failed
        End Try

    End Function
End Class
