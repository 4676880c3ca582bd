Option Compare Text
Imports System.Net
Module modData
    Public Const Meg_Int As Integer = 1000000
    Public Const Meg_Long As Long = 1000000L
    Public P_DST_Adjust As Integer = 0
    Public IP8 As String = "8.0.0.0"
    Public IP8K As String = IP8 & ":5060"
    Public IP8KEP As New IPEndPoint(IPAddress.Parse(IP8), 5060)
    Public lg As New clsLogger
End Module

''' <summary>The logger that the linked clsCAPLogger calls as lg: modGeneral's log.</summary>
Public Class clsLogger
    Public Sub LogDebug(ByVal s As String)
        modGeneral.LogDebug(s)
    End Sub
End Class
