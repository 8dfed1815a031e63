' Part of the plain stand-in of the host program's API (Autodesk Revit): Autodesk.Revit.UI command ids and the
' drag-and-drop handler interface.
Namespace Autodesk.Revit.UI

    Public Enum PostableCommand
        ElementKeynote = 35158
        MaterialKeynote = 35159
        UserKeynote = 35160
    End Enum

    Public Class RevitCommandId
        Private Sub New(id As Integer, name As String)
            Me.Id = id
            Me.Name = name
        End Sub

        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Name As String

        Public Shared Function LookupPostableCommandId(postableCommand As PostableCommand) As RevitCommandId
            Return New RevitCommandId(CInt(postableCommand), postableCommand.ToString())
        End Function
    End Class

    Public Interface IDropHandler
        Sub Execute(document As UIDocument, data As Object)
    End Interface

End Namespace
