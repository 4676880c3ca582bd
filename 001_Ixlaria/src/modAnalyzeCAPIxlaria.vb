Option Compare Text
''' <summary>
''' The rest of 002's modAnalyzeCAP (linked) that this part calls.
''' </summary>
Partial Module modAnalyzeCAP
    ''' <summary>
    ''' A packed time stamp (seconds * SecondConv + microseconds, as ToSec gives) held in a Long.
    ''' </summary>
    Public Function ToDate(ByVal Secs As Long) As DateTime
        Return ToDate(CULng(Secs))
    End Function
End Module
