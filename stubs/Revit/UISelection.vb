' Part of the plain stand-in of the host program's API (Autodesk Revit): Autodesk.Revit.UI.Selection. PickObject shows
' a WinForms list of the document's elements that the filter allows; cancelling it is the user's Esc and throws.
Imports System.Windows.Forms
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.UI.Selection

    Public Enum ObjectType
        Element
    End Enum

    Public Interface ISelectionFilter
        Function AllowElement(elem As Element) As Boolean
        Function AllowReference(reference As Reference, position As XYZ) As Boolean
    End Interface

    Public Class Selection
        Private ReadOnly doc As Document
        Private ids As New List(Of ElementId)

        Friend Sub New(doc As Document)
            Me.doc = doc
        End Sub

        ''' <summary>A copy of the selected ids.</summary>
        Public Function GetElementIds() As ICollection(Of ElementId)
            Return New List(Of ElementId)(ids)
        End Function

        Public Sub SetElementIds(elementIds As ICollection(Of ElementId))
            ids = New List(Of ElementId)(elementIds)
        End Sub

        Public Function PickObject(objectType As ObjectType, selectionFilter As ISelectionFilter, statusPrompt As String) As Reference
            Dim candidates As New List(Of Element)
            For Each e As Element In New FilteredElementCollector(doc).WherePasses(New ElementIsElementTypeFilter(True))
                If selectionFilter Is Nothing OrElse selectionFilter.AllowElement(e) Then candidates.Add(e)
            Next

            Dim picked As Element = Nothing
            Using frm As New Form
                frm.Text = "Pick"
                frm.StartPosition = FormStartPosition.CenterScreen
                frm.Size = New System.Drawing.Size(420, 320)
                Dim lbl As New Label With {.Text = statusPrompt, .Dock = DockStyle.Top, .Height = 36}
                Dim lst As New ListBox With {.Dock = DockStyle.Fill}
                For Each e In candidates
                    lst.Items.Add(e.Id.ToString() & "  " & e.Name)
                Next
                Dim ok As New Button With {.Text = "Pick", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
                Dim cancel As New Button With {.Text = "Cancel (Esc)", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.Cancel}
                frm.Controls.Add(lst)
                frm.Controls.Add(lbl)
                frm.Controls.Add(ok)
                frm.Controls.Add(cancel)
                frm.AcceptButton = ok
                frm.CancelButton = cancel
                If frm.ShowDialog() = DialogResult.OK AndAlso lst.SelectedIndex >= 0 Then picked = candidates(lst.SelectedIndex)
            End Using

            ' This is System.OperationCanceledException. The host throws
            ' Autodesk.Revit.Exceptions.OperationCanceledException when the user cancels, so code
            ' that catches only the host's type does not catch this one.
            If picked Is Nothing Then Throw New OperationCanceledException("The user cancelled the pick.")
            Return New Reference(picked)
        End Function
    End Class

End Namespace
