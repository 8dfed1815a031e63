' Part of the plain stand-in of the host program's API (Autodesk Revit): Autodesk.Revit.UI dockable panes. Nothing is
' drawn; a registered pane keeps its shown/hidden state.
Namespace Autodesk.Revit.UI

    Public Interface IDockablePaneProvider
        Sub SetupDockablePane(data As DockablePaneProviderData)
    End Interface

    Public Enum DockPosition
        Floating
    End Enum

    Public Class DockablePaneState
        Private floatingRectangle As Autodesk.Revit.DB.Rectangle
        Public Property DockPosition As DockPosition
        Public Sub SetFloatingRectangle(rect As Autodesk.Revit.DB.Rectangle)
            floatingRectangle = rect
        End Sub
    End Class

    Public Class DockablePaneProviderData
        ' Held as Object: a WPF-typed field would keep the class from loading where WPF is absent.
        Private _element As Object

        Public Property FrameworkElement As System.Windows.FrameworkElement
            Get
                Return _element
            End Get
            Set(value As System.Windows.FrameworkElement)
                _element = value
            End Set
        End Property

        Public ReadOnly Property InitialState As New DockablePaneState
    End Class

    Public Class DockablePaneId
        Public Sub New(guid As Guid)
            Me.Guid = guid
        End Sub
        Public ReadOnly Property Guid As Guid
    End Class

    Public Class DockablePane
        Private shown As Boolean = True

        Friend Sub New(id As DockablePaneId, title As String)
            Me.Id = id
            Me.Title = title
        End Sub

        Public ReadOnly Property Id As DockablePaneId
        Public ReadOnly Property Title As String

        Public Function IsShown() As Boolean
            Return shown
        End Function

        Public Sub Show()
            shown = True
        End Sub

        Public Sub Hide()
            shown = False
        End Sub
    End Class

End Namespace
