''' <summary>
''' One specification row of the project list (MKProjLst.xml), read by getProjectListFromNextGen.
''' </summary>
Public Class cl_Projects
    Public Property GUID As String = ""
    Public Property ProjName As String = ""
    Public Property SpecName As String = ""
    ' "Being Edited", "Completed" or "Archived".
    Public Property Status As String = ""
    Public Property PracticeGUID As String = ""
    Public Property PracticeName As String = ""
    Public Property UpdateDate As String = ""

    ' buildProjectTree groups the rows by this name.
    Public ReadOnly Property ProjStatus As String
        Get
            Return Status
        End Get
    End Property
End Class
