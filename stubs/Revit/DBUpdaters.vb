' Part of the plain stand-in of the host program's API (Autodesk Revit): dynamic updaters
' (Autodesk.Revit.DB). On Transaction.Commit the registry calls each registered updater's Execute,
' inside the committing transaction, with the added/modified elements that pass its triggers.
Namespace Autodesk.Revit.DB

    Public Class AddInId
        Friend ReadOnly Guid As Guid
        Public Sub New(val As Guid)
            Guid = val
        End Sub
    End Class

    Public Class UpdaterId
        Private ReadOnly mAddIn As AddInId
        Private ReadOnly mGuid As Guid

        Public Sub New(id As AddInId, guid As Guid)
            mAddIn = id
            mGuid = guid
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim o As UpdaterId = TryCast(obj, UpdaterId)
            Return o IsNot Nothing AndAlso o.mGuid = mGuid AndAlso o.mAddIn.Guid = mAddIn.Guid
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return mGuid.GetHashCode
        End Function
    End Class

    Public Enum ChangePriority As Integer
        Views = 12
    End Enum

    ''' <summary>Which changes a trigger reacts to: element addition, or any change.</summary>
    Public Class ChangeType
        Friend ReadOnly Addition, Modification As Boolean
        Friend Sub New(addition As Boolean, modification As Boolean)
            Me.Addition = addition
            Me.Modification = modification
        End Sub
    End Class

    Public Interface IUpdater
        Sub Execute(data As UpdaterData)
        Function GetAdditionalInformation() As String
        Function GetChangePriority() As ChangePriority
        Function GetUpdaterId() As UpdaterId
        Function GetUpdaterName() As String
    End Interface

    ''' <summary>
    ''' Gives only added and modified ids. The host's UpdaterData also reports deleted ids
    ''' (GetDeletedElementIds), which this stub never passes to an updater.
    ''' </summary>
    Public Class UpdaterData
        Private ReadOnly mDoc As Document
        Private ReadOnly mAdded, mModified As List(Of ElementId)

        Friend Sub New(doc As Document, added As List(Of ElementId), modified As List(Of ElementId))
            mDoc = doc
            mAdded = added
            mModified = modified
        End Sub

        Public Function GetDocument() As Document
            Return mDoc
        End Function

        Public Function GetAddedElementIds() As ICollection(Of ElementId)
            Return mAdded.ToList
        End Function

        Public Function GetModifiedElementIds() As ICollection(Of ElementId)
            Return mModified.ToList
        End Function
    End Class

    Public Class UpdaterRegistry

        Private Class Registration
            Public Updater As IUpdater
            Public IsOptional As Boolean
            Public ReadOnly Triggers As New List(Of Tuple(Of ElementFilter, ChangeType))
        End Class

        Private Shared ReadOnly mRegistered As New List(Of Registration)

        Private Sub New()
        End Sub

        Private Shared Function Find(id As UpdaterId) As Registration
            Return mRegistered.FirstOrDefault(Function(r) r.Updater.GetUpdaterId().Equals(id))
        End Function

        Public Shared Function IsUpdaterRegistered(id As UpdaterId) As Boolean
            Return Find(id) IsNot Nothing
        End Function

        Public Shared Sub RegisterUpdater(updater As IUpdater, isOptional As Boolean)
            If IsUpdaterRegistered(updater.GetUpdaterId()) Then Throw New Exceptions.InvalidOperationException("The updater is already registered.")
            mRegistered.Add(New Registration With {.Updater = updater, .IsOptional = isOptional})
        End Sub

        ''' <summary>Host side (and tests): forgets the updater and its triggers.</summary>
        Public Shared Sub UnregisterUpdater(id As UpdaterId)
            mRegistered.Remove(Find(id))
        End Sub

        Public Shared Sub SetIsUpdaterOptional(id As UpdaterId, isOptional As Boolean)
            Registered(id).IsOptional = isOptional
        End Sub

        Public Shared Sub AddTrigger(id As UpdaterId, filter As ElementFilter, change As ChangeType)
            Registered(id).Triggers.Add(Tuple.Create(filter, change))
        End Sub

        Public Shared Sub RemoveAllTriggers(id As UpdaterId)
            Registered(id).Triggers.Clear()
        End Sub

        Private Shared Function Registered(id As UpdaterId) As Registration
            Dim r As Registration = Find(id)
            If r Is Nothing Then Throw New ArgumentException("The updater is not registered.", "id")
            Return r
        End Function

        ''' <summary>Called by Transaction.Commit while the transaction is still open.</summary>
        Friend Shared Sub RunUpdaters(doc As Document, added As List(Of ElementId), modified As List(Of ElementId))
            ' Updaters run in the order they were registered and GetChangePriority is never read,
            ' whereas the host orders updaters by their change priority.
            For Each r As Registration In mRegistered.ToList
                Dim a As List(Of ElementId) = added.Where(Function(id) Passes(r, doc.GetElement(id), True)).ToList
                Dim m As List(Of ElementId) = modified.Where(Function(id) Passes(r, doc.GetElement(id), False)).ToList
                If a.Count + m.Count > 0 Then
                    Try
                        r.Updater.Execute(New UpdaterData(doc, a, m))
                    Catch ex As Exception
                        ' The host reports a failing updater and goes on with the others.
                        System.Diagnostics.Trace.WriteLine("Updater " & r.Updater.GetUpdaterName() & " failed: " & ex.Message)
                    End Try
                End If
            Next
        End Sub

        Private Shared Function Passes(r As Registration, e As Element, isAddition As Boolean) As Boolean
            If e Is Nothing Then Return False
            Return r.Triggers.Any(Function(t) If(isAddition, t.Item2.Addition, t.Item2.Modification) AndAlso t.Item1.PassesFilter(e))
        End Function
    End Class

End Namespace
