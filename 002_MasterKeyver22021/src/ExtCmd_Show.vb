Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

''' <summary>
''' Ribbon button "MasterKey": shows the MasterKey pane when it is hidden and hides it when shown.
''' An account that setupRibbon did not find registered is checked again first (the login may
''' have been corrected in Settings since); while it stays unregistered the pane is left as it is.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)>
Public Class ExtCmd_Show
    Implements IExternalCommand
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Try
            If SharedVars.formapp Is Nothing Then SharedVars.formapp = commandData.Application
            If Not SharedVars.Registered Then SharedCode.checkLic(1)
            If Not SharedVars.Registered Then Return Result.Cancelled

            Dim dockPanel As DockablePane = commandData.Application.GetDockablePane(SharedVars.docPaneID)
            If dockPanel.IsShown Then
                dockPanel.Hide()
            Else
                dockPanel.Show()
            End If

            Return Result.Succeeded
        Catch ex As Exception
            Return Result.Cancelled
        End Try

    End Function
End Class
