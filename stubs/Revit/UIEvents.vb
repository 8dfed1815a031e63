' Part of the plain stand-in of the host program's API (Autodesk Revit): Autodesk.Revit.UI.Events arguments. The host
' raises ViewActivated through UIApplication.RaiseViewActivated; the others have no raiser here.
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.UI.Events

    Public Class IdlingEventArgs
        Inherits EventArgs
    End Class

    Public Class ViewActivatedEventArgs
        Inherits EventArgs

        Public Sub New(currentActiveView As View, previousActiveView As View)
            Me.CurrentActiveView = currentActiveView
            Me.PreviousActiveView = previousActiveView
        End Sub

        Public ReadOnly Property CurrentActiveView As View
        Public ReadOnly Property PreviousActiveView As View

        Public ReadOnly Property Document As Document
            Get
                Return CurrentActiveView.Document
            End Get
        End Property
    End Class

    Public Class DialogBoxShowingEventArgs
        Inherits EventArgs
        Public Sub New(dialogId As String)
            Me.DialogId = dialogId
        End Sub

        Public ReadOnly Property DialogId As String

        ''' <summary>The stand-in shows no host dialogs, so there is none to dismiss.</summary>
        Public Function OverrideResult(resultCode As Integer) As Boolean
            Return True
        End Function
    End Class

    Public Class DockableFrameFocusChangedEventArgs
        Inherits EventArgs

        Public Sub New(focusGained As Boolean)
            Me.FocusGained = focusGained
        End Sub

        Public ReadOnly Property FocusGained As Boolean
    End Class

    Public Class DockableFrameVisibilityChangedEventArgs
        Inherits EventArgs
    End Class

End Namespace
