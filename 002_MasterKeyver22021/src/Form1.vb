''' <summary>
''' Windows Forms class with no members of its own here.
''' </summary>
Public Class Form1

End Class
