' Part of the plain stand-in of the host program's API (Autodesk Revit): the session objects
' (Autodesk.Revit.ApplicationServices). A host program creates one Application, wraps it in a
' ControlledApplication for the add-in's start, opens documents through it and raises the events
' with the Raise... methods. (Which document is active is the UI side's business: UIApplication.)
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Events

Namespace Autodesk.Revit.ApplicationServices

    ''' <summary>The host session: version and user.</summary>
    Public Class Application

        Public ReadOnly Property VersionName As String = "Autodesk Revit 2021"
        Public ReadOnly Property VersionNumber As String = "2021"
        Public ReadOnly Property VersionBuild As String = "20200826_1250(x64)"
        ''' <summary>The signed-in user; the host (or a test) may set it.</summary>
        Public Property Username As String = Environment.UserName

        ''' <summary>Host side: opens a model file of the stand-in's format as a document of this session.</summary>
        Public Function OpenDocumentFile(path As String) As Document
            Dim doc As Document = Document.Open(path)
            doc.Application = Me
            Return doc
        End Function
    End Class

    ''' <summary>The application as an add-in sees it during start-up: versions and events.</summary>
    Public Class ControlledApplication

        Public Event ApplicationInitialized As EventHandler(Of ApplicationInitializedEventArgs)
        Public Event DocumentOpening As EventHandler(Of DocumentOpeningEventArgs)
        Public Event DocumentOpened As EventHandler(Of DocumentOpenedEventArgs)
        Public Event DocumentCreated As EventHandler(Of DocumentCreatedEventArgs)
        Public Event DocumentSaved As EventHandler(Of DocumentSavedEventArgs)
        Public Event DocumentSynchronizingWithCentral As EventHandler(Of DocumentSynchronizingWithCentralEventArgs)
        Public Event DocumentSynchronizedWithCentral As EventHandler(Of DocumentSynchronizedWithCentralEventArgs)

        ''' <summary>Host side: the session this start-up view belongs to; the sender of every event.</summary>
        Public ReadOnly Property Application As Application

        Public Sub New()
            Me.New(New Application)
        End Sub

        Public Sub New(app As Application)
            Application = app
        End Sub

        Public ReadOnly Property VersionNumber As String
            Get
                Return Application.VersionNumber
            End Get
        End Property

        Public ReadOnly Property VersionBuild As String
            Get
                Return Application.VersionBuild
            End Get
        End Property

        ' Host side: each Raise... calls the handlers synchronously, with the Application as sender.

        Public Sub RaiseApplicationInitialized()
            RaiseEvent ApplicationInitialized(Application, New ApplicationInitializedEventArgs)
        End Sub

        Public Sub RaiseDocumentOpening()
            RaiseEvent DocumentOpening(Application, New DocumentOpeningEventArgs)
        End Sub

        Public Sub RaiseDocumentOpened(doc As Document)
            RaiseEvent DocumentOpened(Application, New DocumentOpenedEventArgs(doc))
        End Sub

        ''' <summary>Host side: DocumentOpening, open the model file, DocumentOpened; returns the open document.</summary>
        Public Function OpenDocument(path As String) As Document
            RaiseDocumentOpening()
            Dim doc As Document = Application.OpenDocumentFile(path)
            RaiseDocumentOpened(doc)
            Return doc
        End Function
    End Class

End Namespace
