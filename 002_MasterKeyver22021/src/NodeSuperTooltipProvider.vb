Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar

''' <summary>
''' Lets a SuperTooltip be shown for one tree node: the tooltip registered for this provider with
''' SetSuperTooltip appears over the node when Show is called and goes when Hide is called.
''' </summary>
Public Class NodeSuperTooltipProvider
    Implements ISuperTooltipInfoProvider

    Private m_Node As Node

    Public Sub New(ByVal node As Node)
        m_Node = node
    End Sub

    Public Event DisplayTooltip As EventHandler Implements ISuperTooltipInfoProvider.DisplayTooltip
    Public Event HideTooltip As EventHandler Implements ISuperTooltipInfoProvider.HideTooltip

    Public Sub Show()
        RaiseEvent DisplayTooltip(Me, EventArgs.Empty)
    End Sub

    Public Sub Hide()
        RaiseEvent HideTooltip(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The node's bounds in screen coordinates.
    ''' </summary>
    Public ReadOnly Property ComponentRectangle As Rectangle Implements ISuperTooltipInfoProvider.ComponentRectangle
        Get
            Dim r As Rectangle = m_Node.Bounds
            Return New Rectangle(m_Node.TreeControl.PointToScreen(r.Location), r.Size)
        End Get
    End Property

End Class
