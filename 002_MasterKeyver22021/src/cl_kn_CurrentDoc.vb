''' <summary>
''' One entry of the model's Revit keynote table (get_KN_CurrentDoc).
''' </summary>
Public Class cl_kn_CurrentDoc
    Public Property KeynoteNo As String = ""
    Public Property KeynoteText As String = ""
    Public Property KeynoteParant As String = ""
End Class
