''' <summary>
''' One event of a batch (a SIP, CSTA, Q.931, QSIG or MGCP message) as clsEvents records it and
''' the call associations, CSeq and call-timing tables read it back.
''' </summary>
Public Class EventData
    ''' <summary>
    ''' Seconds since 1/1/1970 and the microseconds within that second.
    ''' </summary>
    Public NumSec As Integer
    Public USec As Integer
    ''' <summary>
    ''' The number of the batch file the event was read from.
    ''' </summary>
    Public File As Integer
    Public Evt As EventType
    Public Direction As MessageDirection
    Public SIPMethod As SIPMethod
    ''' <summary>
    ''' The message type, such as INVITE or 200 OK.
    ''' </summary>
    Public Type As String
    Public DN_From As String
    Public DN_To As String
    ''' <summary>
    ''' The call ID (or CSTA monitor, Q.931 call reference).
    ''' </summary>
    Public ID As String
    Public MiscData As String
    Public CSeq As String
    Public DeviceName As String
    Public FromName As String
    Public ToName As String
    Public ContactName As String
    Public PAssertedName As String
End Class
