Option Compare Text
Option Explicit On

Imports Ixlaria.modGlobals

Module modJunk


	Public IP8KLong As Long = Ixlaria.modJunk.IPtoLng(Ixlaria.modData.IP8)
	Public Sub Test()

	End Sub
	Public Sub dbTest(ByVal db As modDataBase.DataBase)
		Dim iterations As Integer = 10
		Dim t As New clsProgramTimer("Test Open")
		Dim sSQL As String = "select count(*) from callid;"
		sSQL = "select *,count(*) as n  from callid group by CallID, callid having  n > 1"
		sSQL = "select * from callid limit 100000"
		Dim retObj As Object
		Do
			retObj = db.ExecuteScalar(sSQL, False)
			Delay(2)
			iterations -= 1
		Loop While iterations >= 1
		db.Close()
		t.Finished()
	End Sub

    Public Function IPtoLng(ByVal IPAddr As String) As Long
        Dim IPByt As String()

        IPByt = Split(IPAddr, ".")

        If UBound(IPByt) <> 3 Then

            ' IP does not contain exactly 4 octets

            If IPAddr.Trim = "" Then
                ' No IP Address given
                Return 0
            End If

            ' Catch unparsable addresses
            Return 0
        End If

        Try
            Return CUInt(IPByt(0)) * 256 * 256 * 256 + CUInt(IPByt(1)) * 256 * 256 + CUInt(IPByt(2)) * 256 + CUInt(IPByt(3))
        Catch ex As Exception
            Log("IPtoUint", ex, "Invalid IP Address failed Conversion ->" & IPAddr)
            Return 0
        End Try

    End Function

	Public Function UinttoIP(ByVal addr As Long) As String
		Dim uin As UInteger = addr
		Dim nAddr As Byte() = HtoNl(uin)
		Return nAddr(0) & "." & nAddr(1) & "." & nAddr(2) & "." & nAddr(3)
	End Function
End Module
