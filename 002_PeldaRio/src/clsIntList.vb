Option Compare Text
' Taken unchanged from 001_Ixlaria/src/FixCallIDDups.vb, whose other classes 002 holds in its own files.
''' <summary>
''' Same pending-then-sorted scheme as clsStrList, for integers.
''' </summary>
Public Class clsIntList
    Private c_Sorted As List(Of Integer) = New List(Of Integer)
    Private c_Slow As List(Of Integer) = New List(Of Integer)
    Public Sub New()
    End Sub

    Public Sub Add(ByVal i As Integer)
        c_Slow.Add(i)
        If c_Slow.Count > 300 Then
            Update()
        End If
    End Sub
    Public Function Contains(ByVal i As Integer) As Boolean
        Dim res As Integer
        If c_Slow.Contains(i) Then
            Return True
        End If
        res = c_Sorted.BinarySearch(i)
        If res >= 0 Then
            Return True
        End If
        Return False
    End Function
    Public Function GetList() As List(Of Integer)
        Update()
        Return c_Sorted
    End Function
    Public Sub Update()
        Dim i As Integer

        For Each i In c_Slow
            c_Sorted.Add(i)
        Next
        c_Slow.Clear()
        c_Sorted.Sort()
    End Sub

    Public Sub Clear()
        c_Sorted.Clear()
        c_Slow.Clear()
    End Sub

    Public Function Count() As Integer
        Return c_Slow.Count + c_Sorted.Count
    End Function

End Class
