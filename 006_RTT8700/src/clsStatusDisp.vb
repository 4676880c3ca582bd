' Keeps named status readings and joins the visible ones into one "name:value" string. NewValue
' registers a name on first use, mapping it in c_ht to the next free slot of ele and seeding that
' slot by its kind. SetValue sends later readings through the same map, where they replace the
' value, keep a running max or min, or feed a ring buffer that Avg averages. GetStatus walks the
' map, and the default Value property reads one slot back.
Option Compare Text
Public Class clsStatusDisp

    ''' <summary>
    ''' One reading's state. For the PerSecond kinds, Min holds the previous raw reading and Max the
    ''' latest. Average is a ring buffer whose next write index is NumAverage.
    ''' </summary>
    Structure StatusItem
        Dim Kind As kinds
        Dim Value As String
        Dim Max As Single
        Dim Min As Single
        Dim Average() As Single
        Dim NumAverage As Integer
        Dim Visible As Boolean
        Dim sFormat As String
    End Structure
    Enum kinds
        Average = 0
        Max = 1
        Min = 2
        Normal = 3
        PerSecond = 4
        NonZeroPerSecond = 5
    End Enum
    Const MaxAvg = 30

    ''' <summary>
    ''' Starts with slots 0 to 10; NewValue grows the array with ReDim Preserve before the free
    ''' slots run out.
    ''' </summary>
    Dim ele(10) As StatusItem
    Dim c_ht As New Hashtable

    Sub NewValue(ByVal Type As String, ByVal Value As String, ByVal Kind As kinds, ByVal sFormat As String)
        ' Per-instance index of the next free slot in ele. It only grows, since names are never
        ' removed from c_ht.
        Static c_Next As Integer = 0

        If c_ht.Contains(Type) = True Then
            Lg.Log("Can't add another type=" & Type)
        Else
            c_ht.Add(Type, c_Next)
            With ele(c_Next)
                .Kind = Kind
                .Visible = True
                .sFormat = sFormat

                Select Case Kind
                    Case kinds.Normal
                        .Value = Value
                    Case kinds.Max
                        .Value = Value
                        .Max = CSng(Value)
                    Case kinds.Min
                        .Value = Value
                        .Min = CSng(Value)
                    Case kinds.Average
                        ' ReDim with MaxAvg gives 31 slots (0 to 30), and writes start at index 1.
                        ReDim .Average(MaxAvg)
                        .NumAverage = 1
                        .Value = Value
                    Case kinds.PerSecond, kinds.NonZeroPerSecond
                        ' Six slots (0 to 5). Slot 0 holds the raw first reading and NumAverage
                        ' stays 0, so the first SetValue overwrites it with a difference.
                        ReDim .Average(5)
                        .Value = Value
                        .Max = CSng(Value)
                        .Average(0) = CSng(Value)
                End Select

                ' Example: once slot 10 of the first 11 is filled, 11 >= 11, so the array becomes
                ' 0 to 15.
                If c_Next + 1 >= ele.Length Then
                    ReDim Preserve ele(c_Next + 5)
                End If
                c_Next += 1
            End With
        End If


    End Sub
    Sub SetValue(ByVal type As String, ByVal Value As String)
        SetValue(type, Value, kinds.Normal, "")
    End Sub
    Sub SetValue(ByVal Type As String, ByVal Value As String, ByVal Kind As kinds)
        SetValue(Type, Value, Kind, "")
    End Sub
    Sub SetValue(ByVal Type As String, ByVal Value As String, ByVal Kind As kinds, ByVal sFormat As String)
        Dim x As Integer

        If c_ht.Contains(Type) = True Then
            x = c_ht(Type)
            With ele(x)
                Select Case ele(x).Kind
                    Case kinds.Normal
                        .Value = Value
                        ' Only this branch hides a Normal item, and it shows it again on a non-empty value.
                        If .Value.Trim = "" Then
                            .Visible = False
                        Else
                            .Visible = True
                        End If


                    Case kinds.Max
                        ' CSng throws on non-numeric text. Value changes only on a new extreme, so
                        ' an equal reading leaves it unchanged.
                        If CSng(Value) > .Max Then
                            .Max = CSng(Value)
                            .Value = Value
                        End If
                    Case kinds.Min
                        If CSng(Value) < .Min Then
                            .Min = CSng(Value)
                            .Value = Value
                        End If
                    Case kinds.Average
                        .Average(.NumAverage) = Val(Value)
                        ' Example: index 30 of 31 slots wraps to (30+1) Mod 31 = 0. Avg divides by
                        ' all 31 slots, so slots not yet written count as zero.
                        .NumAverage = (.NumAverage + 1) Mod .Average.Length
                        .Value = Avg(.Average).ToString("0.00")
                    Case kinds.PerSecond, kinds.NonZeroPerSecond
                        ' Example: readings 100 then 160 give Min 100 and Max 160, and 60 is
                        ' stored in slot 0. The shown value is 60/6 = 10.00.
                        .Min = .Max
                        .Max = CSng(Value)
                        .Average(.NumAverage) = .Max - .Min
                        .NumAverage = (.NumAverage + 1) Mod .Average.Length
                        .Value = Avg(.Average).ToString("0.00")
                        ' A NonZeroPerSecond item stays hidden while its rounded average is 0.00.
                        If .Kind = kinds.NonZeroPerSecond And .Value = "0.00" Then
                            .Visible = False
                        Else
                            .Visible = True
                        End If
                End Select
            End With
        Else
            NewValue(Type, Value, Kind, sFormat)
        End If

    End Sub
    Public Function GetStatus(ByVal Delimiter As String) As String
        Dim s As String = ""
        ' Hashtable enumeration does not follow insertion order, so items can appear in a
        ' different order from the one they were registered in.
        For Each de As DictionaryEntry In c_ht
            With ele(de.Value)
                If .Visible = True Then
                    If .sFormat <> "" Then
                        ' Val takes the leading number of the stored text, so non-numeric text
                        ' formats as 0.
                        s &= de.Key.ToString & ":" & Format(Val(.Value), .sFormat).ToString.Trim & Delimiter
                    Else
                        s &= de.Key.ToString & ":" & .Value.ToString.Trim & Delimiter
                    End If
                End If
            End With
        Next de
        GetStatus = RemoveLast(s, Delimiter.Length)
    End Function

    Private Function Avg(ByVal ar() As Single) As Single
        Dim a As Single
        Dim sum As Single = 0
        For Each a In ar
            sum += a
        Next a
        Avg = sum / ar.Length
    End Function

    Default ReadOnly Property Value(ByVal Type As String) As String
        Get
            ' An unknown name gives an empty string instead of an error.
            If c_ht.Contains(Type) = True Then Return ele(c_ht(Type)).Value
            Return ""
        End Get
    End Property

End Class
