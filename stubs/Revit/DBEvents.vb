' Part of the plain stand-in of the host program's API (Autodesk Revit): the document event
' arguments (Autodesk.Revit.DB.Events) of the ControlledApplication events.
Namespace Autodesk.Revit.DB.Events

    Public Class ApplicationInitializedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' In this stub the opening arguments carry nothing, unlike Revit, where they give the path of
    ''' the file being opened (PathName).
    ''' </summary>
    Public Class DocumentOpeningEventArgs
        Inherits EventArgs
    End Class

    Public Class DocumentOpenedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document
        Public Sub New(doc As Document)
            Document = doc
        End Sub
    End Class

    Public Class DocumentCreatedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document
        Public Sub New(doc As Document)
            Document = doc
        End Sub
    End Class

    Public Class DocumentSavedEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document
        Public Sub New(doc As Document)
            Document = doc
        End Sub
    End Class

    Public Class DocumentPrintingEventArgs
        Inherits EventArgs
    End Class

    Public Class DocumentPrintedEventArgs
        Inherits EventArgs
    End Class

    Public Class DocumentSynchronizingWithCentralEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document
        Public ReadOnly Property Options As SynchronizeWithCentralOptions
        Public Sub New(doc As Document, options As SynchronizeWithCentralOptions)
            Document = doc
            Me.Options = options
        End Sub
    End Class

    Public Class DocumentSynchronizedWithCentralEventArgs
        Inherits EventArgs
        Public ReadOnly Property Document As Document
        Public Sub New(doc As Document)
            Document = doc
        End Sub
    End Class

End Namespace
