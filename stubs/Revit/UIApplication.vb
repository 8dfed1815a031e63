' Part of the plain stand-in of the host program's API (Autodesk Revit): Autodesk.Revit.UI applications, documents,
' command interfaces. One host session per process: the UI events, registered dockable panes, the active document,
' posted commands and a pending drag-and-drop are shared by every UIApplication/UIControlledApplication object, as in
' the host. A host program raises the UI events with the public Raise... methods of UIApplication.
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

    Public Class UIApplication
        Friend Shared ReadOnly IdlingHandlers As New HandlerList(Of IdlingEventArgs)
        Friend Shared ReadOnly ViewActivatedHandlers As New HandlerList(Of ViewActivatedEventArgs)
        Friend Shared ReadOnly DialogBoxShowingHandlers As New HandlerList(Of DialogBoxShowingEventArgs)
        Friend Shared ReadOnly FocusChangedHandlers As New HandlerList(Of DockableFrameFocusChangedEventArgs)
        Friend Shared ReadOnly VisibilityChangedHandlers As New HandlerList(Of DockableFrameVisibilityChangedEventArgs)
        Friend Shared ReadOnly Panes As New Dictionary(Of Guid, DockablePane)
        Private Shared activeUIDoc As UIDocument
        Private Shared pendingDropData As Object
        Private Shared pendingDropHandler As IDropHandler

        ''' <summary>Commands posted with PostCommand, oldest first (the stand-in runs none; a host or test reads them).</summary>
        Public Shared ReadOnly PostedCommands As New Queue(Of RevitCommandId)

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

        Public Sub PostCommand(commandId As RevitCommandId)
            SyncLock PostedCommands
                PostedCommands.Enqueue(commandId)
            End SyncLock
        End Sub

        ''' <summary>Starts a drag; the drop happens when the host calls PerformPendingDrop.</summary>
        Public Shared Sub DoDragDrop(data As Object, handler As IDropHandler)
            pendingDropData = data
            pendingDropHandler = handler
        End Sub

        ''' <summary>Host: the user drops the dragged data on the active view: the handler's Execute runs. False when no drag is pending.</summary>
        Public Shared Function PerformPendingDrop() As Boolean
            Dim h = pendingDropHandler
            If h Is Nothing Then Return False
            pendingDropHandler = Nothing
            h.Execute(activeUIDoc, pendingDropData)
            Return True
        End Function

        ''' <summary>Host: forgets the session (event handlers, panes, active document, posted commands, pending drop and external events).</summary>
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
            pendingDropHandler = Nothing
            SyncLock PostedCommands
                PostedCommands.Clear()
            End SyncLock
            ExternalEvent.ClearPending()
        End Sub

        Public Sub RaiseIdling()
            IdlingHandlers.Raise(Me, New IdlingEventArgs())
        End Sub

        ''' <summary>Host: makes currentView's document active and raises ViewActivated.</summary>
        Public Sub RaiseViewActivated(currentView As View, previousView As View)
            If currentView IsNot Nothing Then SetActiveDocument(currentView.Document)
            ViewActivatedHandlers.Raise(Me, New ViewActivatedEventArgs(currentView, previousView))
        End Sub

        ''' <summary>Host: raises DialogBoxShowing; returns the result code a handler chose with OverrideResult (0: none, the dialog shows).</summary>
        Public Function RaiseDialogBoxShowing(dialogId As String) As Integer
            Dim e As New DialogBoxShowingEventArgs(dialogId)
            DialogBoxShowingHandlers.Raise(Me, e)
            Return e.OverriddenResult
        End Function

        Public Sub RaiseDockableFrameFocusChanged(focusGained As Boolean)
            FocusChangedHandlers.Raise(Me, New DockableFrameFocusChangedEventArgs(focusGained))
        End Sub

        Public Sub RaiseDockableFrameVisibilityChanged()
            VisibilityChangedHandlers.Raise(Me, New DockableFrameVisibilityChangedEventArgs())
        End Sub

        ''' <summary>Host: a WinForms timer on the calling thread that, while the host is idle, runs the pending
        ''' external events and then raises Idling, again and again. Stop it to end.</summary>
        Public Function StartIdleLoop(intervalMs As Integer) As System.Windows.Forms.Timer
            Dim t As New System.Windows.Forms.Timer With {.Interval = intervalMs}
            Dim busy As Boolean = False
            AddHandler t.Tick, Sub()
                                   If busy Then Return
                                   busy = True
                                   Try
                                       ExternalEvent.RunPending(Me)
                                       RaiseIdling()
                                   Finally
                                       busy = False
                                   End Try
                               End Sub
            t.Start()
            Return t
        End Function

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
