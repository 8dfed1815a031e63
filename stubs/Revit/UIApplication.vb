' Part of the plain stand-in of the host program's API (Autodesk Revit): Autodesk.Revit.UI applications, documents,
' command interfaces. One host session per process: the UI events, registered dockable panes and the active document
' are shared by every UIApplication/UIControlledApplication object, as in the host. A host program raises ViewActivated
' with UIApplication.RaiseViewActivated; the stand-in raises no other UI event.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI.Events

Namespace Autodesk.Revit.UI

    Public Enum Result
        Failed = -1
        Succeeded = 0
        Cancelled = 1
    End Enum

    Public Interface IExternalApplication
        Function OnStartup(application As UIControlledApplication) As Result
        Function OnShutdown(application As UIControlledApplication) As Result
    End Interface

    Public Interface IExternalCommand
        Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result
    End Interface

    ''' <summary>
    ''' Carries only Application. The host's ExternalCommandData also gives the active View and the
    ''' JournalData map, which this stub does not.
    ''' </summary>
    Public Class ExternalCommandData
        Public Sub New(application As UIApplication)
            Me.Application = application
        End Sub
        Public ReadOnly Property Application As UIApplication
    End Class

    ''' <summary>Handlers of one host event, shared by the whole session.</summary>
    Friend Class HandlerList(Of T As EventArgs)
        Private ReadOnly items As New List(Of EventHandler(Of T))
        Public Sub Add(h As EventHandler(Of T))
            SyncLock items
                items.Add(h)
            End SyncLock
        End Sub
        Public Sub Remove(h As EventHandler(Of T))
            SyncLock items
                items.Remove(h)
            End SyncLock
        End Sub
        Public Sub Clear()
            SyncLock items
                items.Clear()
            End SyncLock
        End Sub
        Public Sub Raise(sender As Object, e As T)
            Dim copy As EventHandler(Of T)()
            SyncLock items
                copy = items.ToArray()
            End SyncLock
            For Each h In copy
                h(sender, e)
            Next
        End Sub
    End Class

    Public Class UIControlledApplication
        Private ReadOnly panels As New List(Of RibbonPanel)

        Public Sub New(application As Autodesk.Revit.ApplicationServices.ControlledApplication)
            ControlledApplication = application
        End Sub

        Public ReadOnly Property ControlledApplication As Autodesk.Revit.ApplicationServices.ControlledApplication

        Public Function CreateRibbonPanel(panelName As String) As RibbonPanel
            Dim p As New RibbonPanel(panelName)
            panels.Add(p)
            Return p
        End Function

        ''' <summary>The panels made so far, with their buttons (for a host that runs a button's command).</summary>
        Public Function GetRibbonPanels() As List(Of RibbonPanel)
            Return New List(Of RibbonPanel)(panels)
        End Function

        ''' <summary>Registers the pane and lets the provider set it up at once.</summary>
        Public Sub RegisterDockablePane(id As DockablePaneId, title As String, provider As IDockablePaneProvider)
            SyncLock UIApplication.Panes
                If UIApplication.Panes.ContainsKey(id.Guid) Then Throw New InvalidOperationException("The dockable pane " & id.Guid.ToString() & " is already registered.")
            End SyncLock
            Dim data As New DockablePaneProviderData
            provider.SetupDockablePane(data)
            SyncLock UIApplication.Panes
                UIApplication.Panes(id.Guid) = New DockablePane(id, title)
            End SyncLock
        End Sub

        Public Function GetDockablePane(id As DockablePaneId) As DockablePane
            Return UIApplication.FindPane(id)
        End Function

        Public Custom Event ViewActivated As EventHandler(Of ViewActivatedEventArgs)
            AddHandler(value As EventHandler(Of ViewActivatedEventArgs))
                UIApplication.ViewActivatedHandlers.Add(value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of ViewActivatedEventArgs))
                UIApplication.ViewActivatedHandlers.Remove(value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As ViewActivatedEventArgs)
                UIApplication.ViewActivatedHandlers.Raise(sender, e)
            End RaiseEvent
        End Event

        Public Custom Event DialogBoxShowing As EventHandler(Of DialogBoxShowingEventArgs)
            AddHandler(value As EventHandler(Of DialogBoxShowingEventArgs))
                UIApplication.DialogBoxShowingHandlers.Add(value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of DialogBoxShowingEventArgs))
                UIApplication.DialogBoxShowingHandlers.Remove(value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As DialogBoxShowingEventArgs)
                UIApplication.DialogBoxShowingHandlers.Raise(sender, e)
            End RaiseEvent
        End Event

        Public Custom Event DockableFrameFocusChanged As EventHandler(Of DockableFrameFocusChangedEventArgs)
            AddHandler(value As EventHandler(Of DockableFrameFocusChangedEventArgs))
                UIApplication.FocusChangedHandlers.Add(value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of DockableFrameFocusChangedEventArgs))
                UIApplication.FocusChangedHandlers.Remove(value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As DockableFrameFocusChangedEventArgs)
                UIApplication.FocusChangedHandlers.Raise(sender, e)
            End RaiseEvent
        End Event

        Public Custom Event Idling As EventHandler(Of IdlingEventArgs)
            AddHandler(value As EventHandler(Of IdlingEventArgs))
                UIApplication.IdlingHandlers.Add(value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of IdlingEventArgs))
                UIApplication.IdlingHandlers.Remove(value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As IdlingEventArgs)
                UIApplication.IdlingHandlers.Raise(sender, e)
            End RaiseEvent
        End Event
    End Class

    ''' <summary>
    ''' Unlike the host's UIApplication, this class has no DialogBoxShowing event, so here a handler
    ''' for it can be added only through UIControlledApplication.
    ''' </summary>
    Public Class UIApplication
        Friend Shared ReadOnly IdlingHandlers As New HandlerList(Of IdlingEventArgs)
        Friend Shared ReadOnly ViewActivatedHandlers As New HandlerList(Of ViewActivatedEventArgs)
        Friend Shared ReadOnly DialogBoxShowingHandlers As New HandlerList(Of DialogBoxShowingEventArgs)
        Friend Shared ReadOnly FocusChangedHandlers As New HandlerList(Of DockableFrameFocusChangedEventArgs)
        Friend Shared ReadOnly VisibilityChangedHandlers As New HandlerList(Of DockableFrameVisibilityChangedEventArgs)
        Friend Shared ReadOnly Panes As New Dictionary(Of Guid, DockablePane)
        Private Shared activeUIDoc As UIDocument

        Public Sub New(application As Autodesk.Revit.ApplicationServices.Application)
            Me.Application = application
        End Sub

        Public ReadOnly Property Application As Autodesk.Revit.ApplicationServices.Application

        ''' <summary>The document the host made active (SetActiveDocument or RaiseViewActivated); Nothing when none.</summary>
        Public ReadOnly Property ActiveUIDocument As UIDocument
            Get
                Return activeUIDoc
            End Get
        End Property

        ''' <summary>Host: makes the document the active one (Nothing: no document open).</summary>
        Public Shared Sub SetActiveDocument(doc As Document)
            If doc Is Nothing Then
                activeUIDoc = Nothing
            ElseIf activeUIDoc Is Nothing OrElse activeUIDoc.Document IsNot doc Then
                activeUIDoc = New UIDocument(doc)
            End If
        End Sub

        Friend Shared Function FindPane(id As DockablePaneId) As DockablePane
            SyncLock Panes
                If id Is Nothing OrElse Not Panes.ContainsKey(id.Guid) Then Throw New InvalidOperationException("The dockable pane is not registered.")
                Return Panes(id.Guid)
            End SyncLock
        End Function

        Public Function GetDockablePane(id As DockablePaneId) As DockablePane
            Return FindPane(id)
        End Function

        ''' <summary>The stand-in runs no host commands.</summary>
        Public Sub PostCommand(commandId As RevitCommandId)
        End Sub

        ''' <summary>Starts a drag; the stand-in has no views to drop on.</summary>
        Public Shared Sub DoDragDrop(data As Object, handler As IDropHandler)
        End Sub

        ''' <summary>Host: forgets the session (event handlers, panes, active document and external events).</summary>
        Public Shared Sub ResetSession()
            IdlingHandlers.Clear()
            ViewActivatedHandlers.Clear()
            DialogBoxShowingHandlers.Clear()
            FocusChangedHandlers.Clear()
            VisibilityChangedHandlers.Clear()
            SyncLock Panes
                Panes.Clear()
            End SyncLock
            activeUIDoc = Nothing
            ExternalEvent.ClearPending()
        End Sub

        ''' <summary>Host: makes currentView's document active and raises ViewActivated.</summary>
        Public Sub RaiseViewActivated(currentView As View, previousView As View)
            If currentView IsNot Nothing Then SetActiveDocument(currentView.Document)
            ViewActivatedHandlers.Raise(Me, New ViewActivatedEventArgs(currentView, previousView))
        End Sub

        Public Custom Event Idling As EventHandler(Of IdlingEventArgs)
            AddHandler(value As EventHandler(Of IdlingEventArgs))
                IdlingHandlers.Add(value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of IdlingEventArgs))
                IdlingHandlers.Remove(value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As IdlingEventArgs)
                IdlingHandlers.Raise(sender, e)
            End RaiseEvent
        End Event

        Public Custom Event ViewActivated As EventHandler(Of ViewActivatedEventArgs)
            AddHandler(value As EventHandler(Of ViewActivatedEventArgs))
                ViewActivatedHandlers.Add(value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of ViewActivatedEventArgs))
                ViewActivatedHandlers.Remove(value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As ViewActivatedEventArgs)
                ViewActivatedHandlers.Raise(sender, e)
            End RaiseEvent
        End Event

        Public Custom Event DockableFrameFocusChanged As EventHandler(Of DockableFrameFocusChangedEventArgs)
            AddHandler(value As EventHandler(Of DockableFrameFocusChangedEventArgs))
                FocusChangedHandlers.Add(value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of DockableFrameFocusChangedEventArgs))
                FocusChangedHandlers.Remove(value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As DockableFrameFocusChangedEventArgs)
                FocusChangedHandlers.Raise(sender, e)
            End RaiseEvent
        End Event

        Public Custom Event DockableFrameVisibilityChanged As EventHandler(Of DockableFrameVisibilityChangedEventArgs)
            AddHandler(value As EventHandler(Of DockableFrameVisibilityChangedEventArgs))
                VisibilityChangedHandlers.Add(value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of DockableFrameVisibilityChangedEventArgs))
                VisibilityChangedHandlers.Remove(value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As DockableFrameVisibilityChangedEventArgs)
                VisibilityChangedHandlers.Raise(sender, e)
            End RaiseEvent
        End Event
    End Class

    Public Class UIDocument
        Public Sub New(document As Document)
            Me.Document = document
            Selection = New Autodesk.Revit.UI.Selection.Selection(document)
        End Sub

        Public ReadOnly Property Document As Document
        Public ReadOnly Property Selection As Autodesk.Revit.UI.Selection.Selection

        Public ReadOnly Property Application As UIApplication
            Get
                Return New UIApplication(Document.Application)
            End Get
        End Property

        ''' <summary>Nothing is drawn in the stand-in, so there is no view to redraw.</summary>
        Public Sub RefreshActiveView()
        End Sub
    End Class

End Namespace
