Imports Autodesk.Revit.DB

''' <summary>
''' An element of the model that carries a MasterKey clause link (schema 985ab044-...).
''' </summary>
Public Class cl_ExistingRevitElements
    Public Property ElementName As String = ""
    Public Property ElementID As ElementId
    Public Property KeynoteNo As String = ""
    Public Property KeynoteText As String = ""
    Public Property KeynoteWSGUID As String = ""
    Public Property KeynoteClauseGUID As String = ""
    ' Revit user who owns the element, or "".
    Public Property OwnerName As String = ""
    Public Property Cat As String = ""
    ' "" when the element is not a FamilySymbol.
    Public Property FamilyName As String = ""
End Class
