''' <summary>
''' The settings and program-start calls that 001, 002 and 013 make through modMono: thin
''' forwarders to Visual Basic's own functions.
''' </summary>
Public Module modMono

    Public Function GetSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, Optional ByVal [Default] As String = "") As String
        Return Interaction.GetSetting(AppName, Section, Key, [Default])
    End Function

    Public Sub SaveSetting(ByVal AppName As String, ByVal Section As String, ByVal Key As String, ByVal Setting As String)
        Interaction.SaveSetting(AppName, Section, Key, Setting)
    End Sub

    Public Function Shell(ByVal PathName As String, Optional ByVal Style As AppWinStyle = AppWinStyle.MinimizedFocus, Optional ByVal Wait As Boolean = False, Optional ByVal Timeout As Integer = -1) As Integer
        Return Interaction.Shell(PathName, Style, Wait, Timeout)
    End Function

End Module
