' Part of the plain stand-in of the host program's API (Autodesk Revit): Autodesk.Windows.ComponentManager and
' Autodesk.Internal.InfoCenter.ResultItem, used only by the WPF pane. Nothing is drawn.
Namespace Autodesk.Windows

    Public Class ComponentManager
        Public Shared ReadOnly Property InfoCenterPaletteManager As New InfoCenterPaletteManager
    End Class

    Public Class InfoCenterPaletteManager
        ''' <summary>Nothing is drawn in the stand-in: no balloon appears.</summary>
        Public Sub ShowBalloon(item As Autodesk.Internal.InfoCenter.ResultItem)
        End Sub
    End Class

End Namespace

Namespace Autodesk.Internal.InfoCenter

    Public Class ResultItem
        Public Property Category As String
        Public Property Title As String
        Public Property TooltipText As String
        Public Property IsFavorite As Boolean
        Public Property IsNew As Boolean
    End Class

    Public Class ResultClickEventArgs
        Inherits EventArgs
    End Class

End Namespace
