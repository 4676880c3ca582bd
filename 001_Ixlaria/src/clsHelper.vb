' ----------------------------------------------------------------------
' Running average
' ----------------------------------------------------------------------
Friend Class clsRunningAverage
    Dim c_Depth As Integer
    Dim c_Queue As New Generic.Queue(Of Single)
    Dim c_Sum As Single = 0.0!
    Dim c_Count As Integer = 0

    Public Sub New(ByVal Depth As Integer)
        c_Depth = Depth
    End Sub
    ''' <summary>
    ''' Because the test is &lt;=, the queue keeps Depth+1 values, and the oldest are dropped from
    ''' the sum once it is full. With Depth 2, inputs 3, 6 and 9 give 3, 4.5 and 6; a fourth input,
    ''' 12, drops 3 and gives (6+9+12)/3 = 9.
    ''' </summary>
    Public Function Average(ByVal Value As Single) As Single
        Do
            If c_Queue.Count <= c_Depth Then
                c_Queue.Enqueue(Value)
                c_Count = c_Count + 1
                c_Sum = c_Sum + Value
                Return c_Sum / c_Count
            End If
            c_Count = c_Count - 1
            c_Sum = c_Sum - c_Queue.Dequeue
        Loop
    End Function
End Class
' ----------------------------------------------------------------------
' need a small list
' ----------------------------------------------------------------------
Friend Class clsSmallList
    Dim c_Cnt As Integer = 0
    Dim c_Max As Integer = 10
    Dim c_List(0) As String

    Public Sub New(Optional ByVal Elements As Integer = 10)
        ReDim c_List(Elements)
        ' c_Max is Elements capped at 10 and at least 1. For example, Elements 3 gives c_Max 3, so
        ' writes cycle through slots 1, 2 and 0.
        If Elements < c_Max Then c_Max = Math.Max(Elements, 1)
    End Sub
    ''' <summary>
    ''' A repeat returns True and is not stored again; a new string overwrites the oldest ring slot
    ''' and returns False.
    ''' </summary>
    Function isPresent(ByVal s As String) As Boolean
        If Array.IndexOf(c_List, s) >= 0 Then
            Return True
        End If
        c_Cnt = (c_Cnt + 1) Mod c_Max
        c_List(c_Cnt) = s
        Return False
    End Function
End Class
