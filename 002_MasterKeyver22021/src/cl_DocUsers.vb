''' <summary>
''' A person from the specification's UserHistory, used to name who changed a keynote.
''' </summary>
Public Class cl_DocUsers
    Public Property PersonGUID As String = ""
    Public Property PersonName As String = ""
End Class
