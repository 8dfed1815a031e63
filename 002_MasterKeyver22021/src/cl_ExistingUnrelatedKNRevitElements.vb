Imports Autodesk.Revit.DB

''' <summary>
''' An element of the model that has a keynote but no MasterKey clause link.
''' </summary>
Public Class cl_ExistingUnrelatedKNRevitElements
    Public Property ElementName As String = ""
    Public Property familyname As String = ""
    Public Property ElementID As ElementId
    Public Property KeynoteNo As String = ""
    Public Property Cat As String = ""
End Class
