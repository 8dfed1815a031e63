' Part of the plain stand-in of the host program's API (Autodesk Revit): Autodesk.Revit.UI external events. Raise only
' queues; the host runs the queued handlers on its own thread with ExternalEvent.RunPending(uiapp).
Namespace Autodesk.Revit.UI

    Public Interface IExternalEventHandler
        Sub Execute(app As UIApplication)
        Function GetName() As String
    End Interface

    Public Class ExternalEvent
        Private Shared ReadOnly pending As New List(Of ExternalEvent)
        Private ReadOnly handler As IExternalEventHandler

        Private Sub New(handler As IExternalEventHandler)
            Me.handler = handler
        End Sub

        Public Shared Function Create(handler As IExternalEventHandler) As ExternalEvent
            Return New ExternalEvent(handler)
        End Function

        ''' <summary>Queues the handler (once, while it waits) for the host to run.</summary>
        Public Sub Raise()
            SyncLock pending
                If Not pending.Contains(Me) Then pending.Add(Me)
            End SyncLock
        End Sub

        ''' <summary>Host: runs, on the calling thread, every handler raised so far, in order; returns how many ran.
        ''' A handler's exception is written to the error output, as the host reports it, and the rest still run.</summary>
        Public Shared Function RunPending(app As UIApplication) As Integer
            Dim batch As ExternalEvent()
            SyncLock pending
                batch = pending.ToArray()
                pending.Clear()
            End SyncLock
            For Each ev In batch
                Try
                    ev.handler.Execute(app)
                Catch ex As Exception
                    Console.Error.WriteLine("External event handler " & ev.handler.GetType().FullName & " failed: " & ex.ToString())
                End Try
            Next
            Return batch.Length
        End Function

        Friend Shared Sub ClearPending()
            SyncLock pending
                pending.Clear()
            End SyncLock
        End Sub
    End Class

End Namespace
