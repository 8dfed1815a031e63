' Part of the plain stand-in of the host program's API (Autodesk Revit): namespaces the add-in only
' imports (DB.Architecture, DB.Mechanical) and the host's exception type (Autodesk.Revit.Exceptions),
' which the stand-in throws where the host refuses a call (a change outside a transaction, ...).
Namespace Autodesk.Revit.DB.Architecture
    ''' <summary>Placeholder so that the imported namespace is not empty.</summary>
    Public Class Room
        Inherits Autodesk.Revit.DB.Element
    End Class
End Namespace

Namespace Autodesk.Revit.DB.Mechanical
    ''' <summary>Placeholder so that the imported namespace is not empty.</summary>
    Public Class Duct
        Inherits Autodesk.Revit.DB.Element
    End Class
End Namespace

Namespace Autodesk.Revit.Exceptions
    ''' <summary>Thrown when the host refuses a call in the current state.</summary>
    Public Class InvalidOperationException
        Inherits System.ApplicationException
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
