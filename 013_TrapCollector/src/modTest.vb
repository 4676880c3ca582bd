Option Compare Text
''' <summary>
''' Replays fixed, recorded trap payloads into modPhone.SaveTrap so the trap path can be exercised
''' without a device on the network. TestTraps converts each hex string with StrtoAr and passes the
''' result with a loopback endpoint, and the module keeps no state of its own.
''' </summary>
Friend Module modTest
    ''' <summary>
    ''' Feeds two recorded traps, given as spaced hex text, through the normal trap path as sent
    ''' from this computer. Each goes through decoding, logging and saving exactly as a received
    ''' trap would.
    ''' </summary>
    Public Sub TestTraps()
        ' One variable holds each payload in turn, and each assignment replaces the previous
        ' string before it is converted.
        Dim trap As String

        trap = "30 81 CF 02 01 00 04 05 51 4F 53 44 43 A4 81 C2 06 09 2B 06 01 04 01 A1 69 02 21 40 04 A5 DA B4 C9 02 01 06 02 01 00 43 03 6B 53 DE 30 81 A3 30 81 A0 06 0B 2B 06 01 04 01 A1 69 02 21 02 03 04 81 90 00 0F 00 64 0A 02 08 0A 02 08 03 00 3C 0A FF FF FF 14 CC BD B1 CB 00 2D CC BD B1 CD E6 93 A5 DA B4 C9 13 8C A5 DA B5 8D 13 96 33 A9 63 01 0D CB 84 E8 00 00 00 00 00 85 00 01 00 00 00 FF FF FF 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 00 FF FF 08 4F 50 34 32 30 53 74 64 00 09 56 37 20 52 32 2E 33 2E 30 00 00 0B 31 35 36 31 39 32 33 31 36 39 33 00 00 00 00 1A E8 05 6D 83"
        ' The endpoint uses port 0, so no real sender port is given and only the loopback address
        ' marks the source.
        TrapCollector.modPhone.SaveTrap(StrtoAr(trap), New Net.IPEndPoint(Net.IPAddress.Loopback, 0))

        trap = "30 81 FE 02 01 00 04 05 51 4F 53 44 43 A4 81 F1 06 09 2B 06 01 04 01 A1 69 02 21 40 04 A5 DA B5 8D 02 01 06 02 01 00 43 05 00 8B AF 7C A7 30 81 D0 30 81 CD 06 0B 2B 06 01 04 01 A1 69 02 21 02 00 04 81 BD 00 0F 00 64 0A 02 08 0A 02 08 03 00 3C 0A 01 00 00 14 CC BE 2B 38 AF A6 CC BE 2B 42 F0 38 A5 DA B5 8D 13 96 A5 DA B4 C9 13 8C 94 4B 0F FD DC CD 7B 01 00 14 00 00 01 93 00 02 00 00 00 00 00 00 00 00 00 00 00 FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF FF 00 08 00 00 07 55 6E 6B 6E 6F 77 6E 00 FF FF 0C 4F 70 65 6E 53 74 61 67 65 20 38 30 00 1B 56 31 20 52 34 2E 31 37 2E 30 20 20 20 20 20 20 53 49 50 20 20 30 38 30 39 31 36 00 00 0B 31 35 36 31 39 32 33 32 34 30 39 00 10 31 39 66 61 30 65 34 39 36 31 63 37 32 64 38 61 00 00 01 E3 2D 65 CF"
        ' The second payload goes through the same call with the same endpoint, so both saved
        ' traps show one sender.
        TrapCollector.modPhone.SaveTrap(StrtoAr(trap), New Net.IPEndPoint(Net.IPAddress.Loopback, 0))

    End Sub

    Public Sub TestTrace()

    End Sub


End Module
