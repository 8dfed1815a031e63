' Part of the plain stand-in of the host program's API (Autodesk Revit): model paths, transmission
' data (read from a saved model file of the stand-in's format), worksharing and synchronisation
' options (Autodesk.Revit.DB).
Imports System.IO
Imports System.Xml.Linq

Namespace Autodesk.Revit.DB

    Public Class ModelPath
        Friend ReadOnly Path As String
        Friend Sub New(path As String)
            Me.Path = path
        End Sub
    End Class

    Public Class ModelPathUtils
        Private Sub New()
        End Sub

        Public Shared Function ConvertUserVisiblePathToModelPath(strPath As String) As ModelPath
            Return New ModelPath(strPath)
        End Function

        Public Shared Function ConvertModelPathToUserVisiblePath(path As ModelPath) As String
            Return path.Path
        End Function
    End Class

    Public Enum ExternalFileReferenceType As Integer
        KeynoteTable = 1
    End Enum

    Public Class ExternalFileReference
        Private ReadOnly mPath As ModelPath
        Public ReadOnly Property ExternalFileReferenceType As ExternalFileReferenceType

        Friend Sub New(type As ExternalFileReferenceType, path As ModelPath)
            ExternalFileReferenceType = type
            mPath = path
        End Sub

        Public Function GetPath() As ModelPath
            Return mPath
        End Function
    End Class

    ''' <summary>The outside files a saved model refers to (here: the keynote file its KeynoteTable names).</summary>
    Public Class TransmissionData
        Private ReadOnly mRefs As New Dictionary(Of Integer, ExternalFileReference)

        Private Sub New()
        End Sub

        ''' <summary>Reads the saved model file; Nothing when it is not a model file or refers to no outside file.</summary>
        Public Shared Function ReadTransmissionData(path As ModelPath) As TransmissionData
            Dim file As String = ModelPathUtils.ConvertModelPathToUserVisiblePath(path)
            Dim kt As XElement
            Try
                kt = XDocument.Load(file).Root.Element("KeynoteTable")
            Catch ex As Exception
                Return Nothing
            End Try
            If kt Is Nothing OrElse kt.Attribute("file") Is Nothing Then Return Nothing
            Dim td As New TransmissionData
            Dim kn As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(file)), CStr(kt.Attribute("file")))
            td.mRefs(1) = New ExternalFileReference(ExternalFileReferenceType.KeynoteTable, New ModelPath(kn))
            Return td
        End Function

        Public Function GetAllExternalFileReferenceIds() As ICollection(Of ElementId)
            Return mRefs.Keys.Select(Function(i) New ElementId(i)).ToList
        End Function

        Public Function GetLastSavedReferenceData(elemId As ElementId) As ExternalFileReference
            Return mRefs(elemId.IntegerValue)
        End Function
    End Class

    Public Enum CheckoutStatus As Integer
        OwnedByCurrentUser = 0
        OwnedByOtherUser = 1
        NotOwned = 2
    End Enum

    Public Class WorksharingUtils
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Who has the element checked out (Element.Owner, set by the host or the model file): owner
        ''' receives that name. A document that is not workshared has no owners.
        ''' </summary>
        Public Shared Function GetCheckoutStatus(document As Document, elementId As ElementId, ByRef owner As String) As CheckoutStatus
            Dim e As Element = document.GetElement(elementId)
            If e Is Nothing Then Throw New ArgumentException("The element does not exist in the document.", "elementId")
            owner = If(document.IsWorkshared, e.Owner, "")
            If owner = "" Then Return CheckoutStatus.NotOwned
            If document.Application IsNot Nothing AndAlso owner = document.Application.Username Then Return CheckoutStatus.OwnedByCurrentUser
            Return CheckoutStatus.OwnedByOtherUser
        End Function
    End Class

    Public Class RelinquishOptions
        Public Property CheckedOutElements As Boolean

        Public Sub New(relinquishEverything As Boolean)
            CheckedOutElements = relinquishEverything
        End Sub
    End Class

    ''' <summary>The stand-in synchronizes nothing with a central model, so the options are not kept.</summary>
    Public Class SynchronizeWithCentralOptions
        Public Sub SetRelinquishOptions(options As RelinquishOptions)
        End Sub
    End Class

End Namespace
