''' <summary>
''' Natural sort order: runs of digits compare by their number, so "2 ..." comes before "10 ...";
''' other characters compare one by one.
''' </summary>
Public Class AlphanumComparator
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim s1 As String = CStr(x)
        Dim s2 As String = CStr(y)
        If s1 Is Nothing OrElse s2 Is Nothing Then
            Return String.Compare(s1, s2, StringComparison.Ordinal)
        End If

        Dim i As Integer = 0
        Dim j As Integer = 0
        While i < s1.Length AndAlso j < s2.Length
            If Char.IsDigit(s1(i)) AndAlso Char.IsDigit(s2(j)) Then
                Dim start1 As Integer = i
                Dim start2 As Integer = j
                While i < s1.Length AndAlso Char.IsDigit(s1(i))
                    i += 1
                End While
                While j < s2.Length AndAlso Char.IsDigit(s2(j))
                    j += 1
                End While
                ' Leading zeros are dropped; then the longer run is the larger number.
                Dim n1 As String = s1.Substring(start1, i - start1).TrimStart("0"c)
                Dim n2 As String = s2.Substring(start2, j - start2).TrimStart("0"c)
                If n1.Length <> n2.Length Then Return n1.Length.CompareTo(n2.Length)
                Dim c As Integer = String.CompareOrdinal(n1, n2)
                If c <> 0 Then Return c
            Else
                If s1(i) <> s2(j) Then Return s1(i).CompareTo(s2(j))
                i += 1
                j += 1
            End If
        End While
        Return (s1.Length - i).CompareTo(s2.Length - j)
    End Function

End Class
