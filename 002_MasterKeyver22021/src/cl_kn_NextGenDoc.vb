''' <summary>
''' One keynote of the linked specification, as get_KN_NextGenDoc reads it from full_&lt;guid&gt;.xml:
''' a work section, clause, clause keynote, the Project Keynotes root or a project keynote.
''' </summary>
Public Class cl_kn_NextGenDoc
    Public Property KeynoteNo As String = ""
    Public Property KeynoteText As String = ""
    ' "Root", or the parent's KeynoteNo.
    Public Property KeynoteParant As String = ""
    Public Property KeynoteGUID As String = ""
    ' "WS", "Clause", "CBICustom", "UserRoot", "UserCustom" (or "Orphaned"/"Removed").
    Public Property KeynoteType As String = ""
    ' "" or "DuplicateWS".
    Public Property KeynoteStatus As String = ""
    Public Property KeynoteDeleted As Boolean = False
    Public Property dateModified As String = ""
    ' GUID of the person who last changed it; SharedCode.PersonModified gives the name.
    Public Property PersonModified As String = ""
    Public Property superToolTipProv As NodeSuperTooltipProvider

    ' The same data read under other names by the tree code.
    Public ReadOnly Property showDocument As Boolean
        Get
            Return KeynoteParant = "Root"
        End Get
    End Property

    Public ReadOnly Property ParentKeynoteGUID As String
        Get
            Return KeynoteParant
        End Get
    End Property

    Public ReadOnly Property ChapterName As String
        Get
            Return KeynoteParant
        End Get
    End Property

    Public ReadOnly Property ProgramaticName As String
        Get
            Return KeynoteNo
        End Get
    End Property

    Public ReadOnly Property KeynoteKey As String
        Get
            Return KeynoteNo
        End Get
    End Property
End Class
