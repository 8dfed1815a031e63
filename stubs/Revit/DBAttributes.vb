' Part of the plain stand-in of the host program's API (Autodesk Revit): the command attributes
' (Autodesk.Revit.Attributes). The host only reads them; here they just keep their value.
Namespace Autodesk.Revit.Attributes

    Public Enum TransactionMode As Integer
        Automatic = 0
        Manual = 1
    End Enum

    Public Enum RegenerationOption As Integer
        Manual = 1
    End Enum

    Public Enum JournalingMode As Integer
        UsingCommandData = 0
        NoCommandData = 1
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits System.Attribute
        Public ReadOnly Property Mode As TransactionMode
        Public Sub New(mode As TransactionMode)
            Me.Mode = mode
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class RegenerationAttribute
        Inherits System.Attribute
        Public ReadOnly Property [Option] As RegenerationOption
        Public Sub New(opt As RegenerationOption)
            Me.[Option] = opt
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class JournalingAttribute
        Inherits System.Attribute
        Public ReadOnly Property Mode As JournalingMode
        Public Sub New(mode As JournalingMode)
            Me.Mode = mode
        End Sub
    End Class

End Namespace
