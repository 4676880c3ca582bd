''' <summary>
''' Orders objects case-insensitively by the tail of their string form. The tail is the text after
''' the last underscore, or the text after the second-last underscore when that shorter tail is
''' under 14 characters.
''' </summary>
Class clsFileDateCompare
    Implements System.Collections.IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

        Dim sx As String
        sx = x.ToString
        sx = sx.Substring(sx.LastIndexOf("_"c) + 1)
        If (sx.Length < 14) Then
            sx = GetSortString(x.ToString)
        End If

        Dim sy As String
        sy = y.ToString
        sy = sy.Substring(sy.LastIndexOf("_"c) + 1)
        If (sy.Length < 14) Then
            sy = GetSortString(y.ToString)
        End If

        Dim caseInsensitiveComparer As New System.Collections.CaseInsensitiveComparer()
        Return caseInsensitiveComparer.Compare(sx, sy)

    End Function 'Compare

    Function GetSortString(s As String) As String
        Dim n As Integer
        n = s.LastIndexOf("_"c)
        ' For "x_a_b" the backward search from index 2 finds the underscore at 1, giving "a_b";
        ' with no earlier underscore n becomes -1 and the whole string is returned.
        n = If(n > 0, s.LastIndexOf("_"c, n - 1, n), -1)
        Return s.Substring(n + 1)
    End Function

End Class
