Option Compare Text
Option Strict On
Option Explicit On 
Module modCatOn

    ''' <summary>
    ''' Entries are "Key,Name" joined by ";" with no trailing ";", because each parser below reads
    ''' ar2(1) of every item. Keys are the numbers a debug string lists.
    ''' </summary>
    Private cats As String = _
    "5,CAT_DXM_GENERAL;" & _
    "9,CAT_CPE_SCEIO;" & _
    "17,CAT_DXM_CPS;" & _
    "18,CAT_TAG_DATABASE;" & _
    "20,CAT_DXM_ISDN;" & _
    "59,CAT_IPM_MCMGR;" & _
    "63,CAT_IPM_CPE;" & _
    "64,CAT_IPM_TPM;" & _
    "70,CAT_IPM_NETWORK;" & _
    "97,CAT_CPE_SLOTDB;" & _
    "103,CAT_MCS_API;" & _
    "104,CAT_MCS_SPI;" & _
    "105,CAT_MCS_INTERNAL;" & _
    "145,CAT_CCS_SPI;" & _
    "146,CAT_CCS_INTERNAL;" & _
    "173,CAT_DXM_ISDN_STACK;" & _
    "175,CAT_MRG_MIRO;" & _
    "176,CAT_MRG_TONE;" & _
    "179,CAT_MRG_GENERAL;" & _
    "181,CAT_CPE_SIPI;" & _
    "182,CAT_CPE_SIPA;" & _
    "186,CAT_CPE_SDNM_DB;" & _
    "187,CAT_CPE_CDRM;" & _
    "188,CAT_CPE_TRANS;" & _
    "189,CAT_CPE_TRANS_U;" & _
    "190,CAT_CPE_TRANS_UL;" & _
    "194,CAT_CPE_MIKEY;" & _
    "195,CAT_ECSP;" & _
    "196,CAT_ECSP_DSP;" & _
    "197,CAT_E1_CAS;" & _
    "198,CAT_DXM_LAYER2"

    'Returns A HT of all the items in Cats
    Public Function GetCatOnHT() As Hashtable
        Dim ar() As String
        Dim ar2() As String
        Dim i As Integer
        Dim ht As Hashtable
        Dim Key As Integer
        Dim Cat As Integer
        Dim s As String

        ' Split the Cats String, formatted as "Key,Cat;..."
        ar = Split(cats, ";")

        ' Return a Hash Table 
        ht = New Hashtable

        ' Load the hash table with the values for Key and Cat
        For Each s In ar
            ar2 = Split(s, ",")
            ' Keys and values are stored as strings, and Hashtable.Add throws on a repeated key,
            ' so keys in cats must stay unique.
            ht.Add(ar2(0), ar2(1))
        Next
        GetCatOnHT = ht

    End Function

    ' Take the cats string and return a sorted list of Key and Cat
    Public Function GetCatOn() As SortedList
        Dim ar() As String
        Dim i As Integer
        Dim ar2() As String
        Dim ht As SortedList
        Dim Key As Integer
        Dim Cat As Integer
        Dim s As String

        ' Split the Cats String, formatted as "Key,Cat;..."
        ar = Split(cats, ";")

        ' Return a Sorted List 
        ht = New SortedList

        ' Load the sorted list with the values for Key and Cat
        For Each s In ar
            ar2 = Split(s, ",")
            ' Keys are strings, so the order is textual: "103" sorts before "17".
            ht.Add(ar2(0), ar2(1))
        Next
        GetCatOn = ht

    End Function

    ' Take the cats string and return it as an array of "Key,Cat" items
    Public Function GetCatOnAr() As String()
        Return Split(cats, ";")
    End Function

    ' Validate a CAT string 
    Public Function CheckifCatsValid(ByVal s As String) As Boolean
        Dim ar() As String
        Dim i As Integer
        Dim Count As Integer


        Try
            'If it is an empty string - then it is OK
            If s.Equals("") Then
                Return (True)
            End If
            ar = s.Split(" "c)
            ' StartsWith is case-sensitive, so "DEBUG:5" fails. A valid example is "debug:5 9".
            If Not ar(0).StartsWith("debug:") Then
                Return (False)
            End If
            ' With the prefix removed, the first token is a key. A bare "debug:" leaves "", which
            ' the loop skips.
            ar(0) = ar(0).Substring(6)
            Count = 0
            For Each t As String In ar
                If t = "" Then
                    Continue For
                End If
                ' A token passes when it equals a whole key of an entry in cats, so numbers are
                ' expected, not names. Option Compare Text makes InStr ignore case.
                If InStr(";" + cats, ";" + t + ",") <= 0 Then
                    Return (False)
                End If
                Count += 1
            Next
            ' Up to 8 non-empty tokens pass; a ninth fails the whole string.
            If Count > 8 Then
                Lg.Log("Too many CATs are on - Treat as an error cat" + s)
                Return (False)
            End If
            Return (True)
        Catch ex As Exception
            Return False
        End Try

    End Function


End Module
