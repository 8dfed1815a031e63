Imports System.IO
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI.Events
Imports Autodesk.Revit.UI

<Transaction(TransactionMode.Manual), Journaling(JournalingMode.NoCommandData), Regeneration(RegenerationOption.Manual)>
Public Class FamilyFixCommand
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        'check to see if the 'don't show me this again' checkbox has been ticked; if yes then execute fix straight away.
        Dim frm_errorFam = New frm_errorFam
        If My.Settings.bFamFiXwarningForm Then
            If Not frm_errorFam.run Then
                Exit Function
            End If
        End If

        Try
            '1. get keyneote file path
            Dim ktable As KeynoteTable = KeynoteTable.GetKeynoteTable(commandData.Application.ActiveUIDocument.Document)
            Dim extRef As ExternalResourceReference = ktable.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable)
            Dim knDispName = extRef.GetResourceShortDisplayName.Replace(".txt", "")
            '2. get keynotes in this doc
            Dim keyEntriesInDoc As KeynoteEntries = CType(ktable.GetKeyBasedTreeEntries(), KeynoteEntries)
            '3. Write this doc keynotes to temp file
            Dim sw As New StreamWriter(My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & SharedVars.RevitInstanceGUID & "\tmpknFile.txt", False)

            For Each entry As KeynoteEntry In keyEntriesInDoc
                sw.WriteLine(entry.Key & vbTab & entry.KeynoteText & vbTab & entry.ParentKey)
            Next
            sw.Close()

            '4. load temp keynotes to doc
            Dim tmpkeyMPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(My.Computer.FileSystem.SpecialDirectories.Temp & "\masterKey\" & SharedVars.RevitInstanceGUID & "\tmpknFile.txt")

            Dim KeynotesInTmp As ExternalResourceReference =
                ExternalResourceReference.CreateLocalResource(
                    commandData.Application.ActiveUIDocument.Document,
                    ExternalResourceTypes.BuiltInExternalResourceTypes.KeynoteTable, tmpkeyMPath, PathType.Absolute)

            'load temp keynote file and overwrite keynotes in current family
            SharedVars.rollBackTrans = New Transaction(commandData.Application.ActiveUIDocument.Document, "Reload")
            SharedVars.rollBackTrans.Start()
            ktable.LoadFrom(KeynotesInTmp, Nothing)
            SharedVars.rollBackTrans.Commit()

            'get diasbled or enabled family
            SharedVars.disabledDocName = knDispName
            SharedVars.disabledDoc = commandData.Application.ActiveUIDocument.Document
            SharedVars.disabledFix = True
            MessageBox.Show("You can now edit your family", "Family Edit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return Result.Succeeded
        Catch ex As Exception
            message = ex.Message
            Return Result.Failed
        End Try

    End Function

End Class
