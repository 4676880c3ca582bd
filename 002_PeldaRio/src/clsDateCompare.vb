''' <summary>
''' Orders dates newest first: an earlier x returns 1, a later x returns -1, and equal dates return
''' 0.
''' </summary>
Public Class clsDateCompare
    Implements IComparer(Of Date)
    Public Function Compare(ByVal x As Date, ByVal y As Date) As Integer Implements System.Collections.Generic.IComparer(Of Date).Compare
        If x = y Then Return 0
        If x < y Then
            Return 1
        Else
            Return -1
        End If
    End Function

End Class
