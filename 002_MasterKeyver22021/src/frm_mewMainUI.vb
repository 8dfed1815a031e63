Imports System.ComponentModel
Imports DevComponents.AdvTree
Imports Autodesk.Revit.UI.Selection
Imports DevComponents.DotNetBar
Imports Autodesk.Revit.UI


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frm_mewMainUI
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base form is disposed even if disposing the component
        ' container throws.
        Try
            ' When disposing is False the call comes from the finalizer, and other managed objects
            ' must not be touched, so the container is only disposed on an explicit Dispose.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Must run on both paths so the window handle and child controls are released.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents AdvTree_KNTree As DevComponents.AdvTree.AdvTree
    Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle5 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents ElementStyle6 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents ElementStyle7 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents SuperTooltip1 As DevComponents.DotNetBar.SuperTooltip
    Friend WithEvents tooltipDisplayDelay As System.Windows.Forms.Timer
    Friend WithEvents Node2 As DevComponents.AdvTree.Node
    Friend WithEvents Node39 As DevComponents.AdvTree.Node
    Friend WithEvents Node40 As DevComponents.AdvTree.Node
    Friend WithEvents Node41 As DevComponents.AdvTree.Node
    Friend WithEvents Node42 As DevComponents.AdvTree.Node
    Friend WithEvents ButtonItem2 As DevComponents.DotNetBar.ButtonItem

    ''' <summary>
    ''' Revit accepts model changes from a modeless window only inside an API context. Work from
    ''' this form is therefore queued through ExEvent.Raise instead of being called directly.
    ''' </summary>
    Public handler As ExtEvent
    ''' <summary>
    ''' Raise only queues the request. It runs later, when Revit is idle, so code after Raise cannot
    ''' rely on the change being done yet.
    ''' </summary>
    Public ExEvent As ExternalEvent
#Region "Global Variables"
    ' Variable para obtener NODOS

    ' Variable para obtener todo el ruit
    Dim knPath As String

    ' Variable para recargar el archivo KN

    ' Variable para obtener todas las líneas del archivo KN

    ''' <summary>
    ''' Nothing until a search fills it, so readers must check for Nothing as well as for an empty
    ''' list.
    ''' </summary>
    Private searchNodes As List(Of Node)
    Private BGWType As Integer
    Dim editedCell As Cell
    Dim editedSpecKN As Node
#End Region
    'Necessary class to make the form not show in Add-Ins
    Public Declare Auto Function IsWindowVisible Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean

    ''' <summary>
    ''' Holds a reference to a live tree node. After the tree is cleared or rebuilt, it may point to
    ''' a node that is no longer shown.
    ''' </summary>
    Private m_LastMouseOverNode As Node

End Class
