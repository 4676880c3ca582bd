Option Compare Text
Imports System.Threading
' Taken unchanged from 001_Ixlaria/src/FileOptions.vb, whose clsCodes 002 holds in its own file.
Friend Class clsCompressBackGround
    Private c_InFile As String
    Private c_OutFile As String
    Private c_th As Thread
    Sub New(ByVal In_FileName As String, ByVal Out_FileName As String)
        c_InFile = In_FileName
        c_OutFile = Out_FileName

        c_th = New Threading.Thread(AddressOf ThreadCompressFile)
        c_th.Name = "CompressFileBackGround"
        c_th.IsBackground = True
        c_th.Start()
    End Sub
    Public Sub ThreadCompressFile()
        Log("Compress in background file=" & c_InFile)
        CompressFile(c_InFile, c_OutFile, False)
        c_th.Abort()
    End Sub

End Class
