' Builds a settings dialog at run time from a spec string and stores its values per named profile
' with GetSetting and SaveSetting. The spec holds entries separated by '|', each 'Type,Name,Label'
' plus extra fields. The same spec drives layout in InitOptions, loading in GetOptions, checking
' in CheckOptions and saving in SaveOptions, which find each control again by its Tag, set to the
' entry's name. Value keys are '<profile>-<name>'; 'LastProfile' holds the active profile and
' 'Profiles' the '|'-joined list. Opt, IntOpt and BoolOpt read under c_LastProfile.
Option Compare Text

Imports System.IO
Public Class clsOptions

    Dim c_Caption As String = "Options for " & AppName
    ''' <summary>
    ''' The Combo built by the layout, the last one if the spec has several; whether it exists
    ''' decides if a New Profile button is added.
    ''' </summary>
    Dim c_Profile As ComboBox
    Dim c_Control As String
    ''' <summary>
    ''' The profile whose keys all reads and writes use; it stays Default until GetOptions loads the
    ''' saved LastProfile.
    ''' </summary>
    Dim c_LastProfile As String = "Default", c_ShowSelectAll As Boolean = False
    ''' <summary>
    ''' Layout cursor: InitOptions advances Top row by row, so after construction it holds the
    ''' position below the last entry.
    ''' </summary>
    Public Left As Integer = 25
    Public Top As Integer = 20
    Public TextWidth As Integer = 200, LabelWidth As Integer = 120, Height As Integer = 25
    Public Section As String = "Options"
    ''' <summary>
    ''' Changed carries the profile name after each load and save; a handler attached after
    ''' construction misses the raise made while the form is built.
    ''' </summary>
    Public Delegate Sub OptionsChanged(s As String)
    Public Event Changed As OptionsChanged

    Public c_Parent As Form

    ''' <summary>
    ''' Lays out the controls on a form the caller supplies and loads their values, without showing
    ''' the form.
    ''' </summary>
    Sub New(Parent As Form, Control As String, Caption As String, SectionforOptions As String)

        c_Caption = Caption
        c_Parent = Parent
        Section = SectionforOptions
        c_Control = Control
        c_Parent.Text = Caption

        InitOptions(c_Control)

    End Sub
    ''' <summary>
    ''' With Show True the new form opens modally before the constructor returns, so the caller
    ''' resumes only after OK or Cancel hides it.
    ''' </summary>
    Sub New(ByVal Control As String, ByVal Caption As String, ByVal SectionforOptions As String, ByVal Show As Boolean, Optional ShowSelectAllButton As Boolean = False)
        c_Caption = Caption
        c_Parent = New Form
        c_ShowSelectAll = ShowSelectAllButton
        Section = SectionforOptions
        c_Parent.Text = Caption
        c_Control = Control

        InitOptions(c_Control)
        If Show Then
            c_Parent.ShowDialog()
        End If
    End Sub
    Sub Show()
        c_Parent.Show()
    End Sub
    Sub ShowDialog()
        c_Parent.ShowDialog()
    End Sub
    ''' <summary>
    ''' Reads stored values, not the controls, as 'Name=value' pairs joined by '|', or as CRLF lines
    ''' when IniFormat is True, which is the layout InitOptions(file) reads back. The Profile entry
    ''' reports LastProfile, and Password is masked only outside IniFormat. Example: spec
    ''' 'Text,Host,Host|Text,Password,Pass' under profile Default gives 'Host=' plus the
    ''' Default-Host value, then '|Password=***********'.
    ''' </summary>
    Function OptionstoStr(IniFormat As Boolean) As String
        Dim v(), s, Prop As String
        Dim o As New System.Text.StringBuilder

        For Each s In c_Control.Split("|"c)
            v = s.Split(","c)
            Prop = v(1)
            If v(1).Equals("Profile") Then
                v(1) = "LastProfile"
            Else
                v(1) = c_LastProfile & "-" & v(1)
            End If
            If v(0) <> "Space" Then
                If Prop.Equals("Password") And Not IniFormat Then
                    o.Append(Prop & "=***********|")
                Else
                    o.Append(Prop & "=" & GetSetting(AppName, Section, v(1), "") & "|")
                End If
            End If
        Next
        ' Drops the '|' appended after the last pair.
        OptionstoStr = o.Remove(o.Length - 1, 1).ToString
        If IniFormat Then OptionstoStr = OptionstoStr.Replace("|", vbCrLf)
    End Function
    ''' <summary>
    ''' Same readings as OptionstoStr, keyed by the lower-cased name with Default for unset keys; a
    ''' name listed twice makes Add throw.
    ''' </summary>
    Function OptionstoHT(ByVal [Default] As String) As Dictionary(Of String, String)
        Dim v(), s, Prop As String
        Dim HT As New Dictionary(Of String, String)

        For Each s In c_Control.Split("|"c)
            v = s.Split(","c)
            Prop = v(1)
            If v(1).Equals("Profile") Then
                v(1) = "LastProfile"
            Else
                v(1) = c_LastProfile & "-" & v(1)
            End If
            If v(0) <> "Space" Then
                HT.Add(Prop.ToLower, GetSetting(AppName, Section, v(1), [Default]))
            End If
        Next
        Return HT
    End Function
    ''' <summary>
    ''' Imports name=value lines into the Startup profile as 'Startup-&lt;name&gt;' keys, the ones
    ''' Opt reads once Startup is active. Only lines splitting into exactly two parts are kept, so a
    ''' value containing '=' is skipped; names and values are trimmed.
    ''' </summary>
    Sub InitOptions(ByVal OptFileName As String, ByVal Startup As Boolean)
        Dim Lines() As String
        Dim parts() As String
        Dim line As String

        If Not File.Exists(OptFileName) Then
            StopNoConfigData(Startup)
            Exit Sub
        End If

        Lines = File.ReadAllLines(OptFileName)

        If Lines.Length = 0 Then
            StopNoConfigData(Startup)
            Exit Sub
        End If

        For Each line In Lines
            parts = Split(line, "=")
            If parts.Length = 2 Then
                SaveSetting(AppName, Section, "Startup-" & parts(0).Trim, parts(1).Trim)
            End If

        Next
        If Startup Then
            SaveSetting(AppName, Section, "LastProfile", "Startup")
            c_Profile.Text = "Startup"
        End If
        c_LastProfile = c_Profile.Text
    End Sub
    Sub InitOptions(StartUp As Boolean)
        Dim OptionsFileName As String = AppPath & "config.ini"
        InitOptions(OptionsFileName, StartUp)
    End Sub
    ''' <summary>
    ''' With the flag set, missing configuration closes the main form after the banner; otherwise a
    ''' single line is logged.
    ''' </summary>
    Sub StopNoConfigData(ByVal StopifNoConfig As Boolean)
        If StopifNoConfig Then
            Log(" --------------------- No Configurtion data -----------------------")
            Log("")
            Log("                             Stopping")
            Log("")
            Log(" ------------------------------------------------------------------")
            My.Forms.frmMain.Close()
        Else
            Log("No Configurtion data")

        End If
    End Sub
    Function Opt(ByVal s As String) As String
        Opt = GetSetting(AppName, Section, c_LastProfile & "-" & s, "")
    End Function
    Function IntOpt(ByVal s As String) As Integer
        Try
            ' An unset option reads as an empty string, which CInt rejects, so -1 means either
            ' unset or not a number.
            IntOpt = CInt(GetSetting(AppName, Section, c_LastProfile & "-" & s, ""))
        Catch
            Log("Error -- Unable to Convert opt=" & s & " to integer")
            IntOpt = -1
        End Try
    End Function
    Function BoolOpt(ByVal s As String) As Boolean
        Dim r As String = ""
        Try
            r = GetSetting(AppName, Section, c_LastProfile & "-" & s, "")
            ' Unset reads as False without logging; only a non-empty value that CBool rejects is
            ' logged.
            If r.Equals("") Then
                BoolOpt = False
            Else
                BoolOpt = CBool(r)
            End If
        Catch
            Log("Error -- Unable to Convert opt=" & s & " to Boolean opt=" & r)
            BoolOpt = False
        End Try
    End Function
    Private Sub ProfileChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        c_LastProfile = CType(sender, ComboBox).Text
        ' Updated = True reloads every control from the newly chosen profile but leaves the
        ' profile list and its handler alone.
        GetOptions(c_Control, True)
    End Sub
    Private Sub btnNewProfile_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        NewProfile(InputBox("New Profile Name"))

    End Sub
    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim btn As Button, Path As String
        Dim c As TextBox
        Dim fb As New FolderBrowserDialog()
        btn = sender
        ' The browse button shares its text box's Tag; the text box was added to the form first,
        ' so GetControl, which returns the first match, finds the box rather than the button.
        c = GetControl(btn.Tag.ToString)


        Path = c.Text
        If Directory.Exists(Path) Then
            fb.SelectedPath = Path
        Else
            fb.RootFolder = Environment.SpecialFolder.MyComputer
        End If
        If fb.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        If Directory.Exists(fb.SelectedPath) Then
            c.Text = fb.SelectedPath
        Else
            MsgBox("Path " & fb.SelectedPath & " does not exist", MsgBoxStyle.Critical, "Try Again")
            c.Text = AppPath
        End If
        fb = Nothing
    End Sub
    Private Sub btnControl_Click(ByVal Sender As Object, ByVal e As System.EventArgs)
        Dim s, v() As String
        Dim b As Button = Sender

        ' InputBox returns an empty string on cancel, which NewProfile ignores.
        If b.Text.Equals("New Profile") Then
            NewProfile(InputBox("New Profile Name"))
        End If

        If c_Profile Is Nothing Then
            Log("Hit " & b.Text & " for Options=" & c_Caption)
        Else
            Log("Hit " & b.Text & " for Options=" & c_Caption & " for Profile=" & c_Profile.Text)
        End If
        If b.Text.Equals("Cancel") Then
            ' Cancel only hides the form. Nothing is saved, and the edited values stay in the
            ' controls. The dialog result ends a ShowDialog (under Mono it also enables the
            ' window beneath again).
            c_Parent.DialogResult = DialogResult.Cancel
            c_Parent.Visible = False

        End If
        ' Validation errors keep the form open; only an empty error text saves, logs the stored
        ' values with the password masked, and hides the form with OK.
        If b.Text.Equals("OK") Then
            s = CheckOptions(c_Control)
            If s <> "" Then
                MsgBox(s, MsgBoxStyle.Critical, "Error in Options")
            Else
                SaveOptions(c_Control)
                lg.LogSplit("New Options -> " & OptionstoStr(False), "|"c, 80)
                c_Parent.DialogResult = DialogResult.OK
                c_Parent.Visible = False
            End If
        End If

        ' Ticks every Check entry; this button exists only when ShowSelectAllButton was True.
        If b.Text = "Select All" Then

            For Each s In c_Control.Split("|"c)
                v = s.Split(","c)
                If v(0).Equals("Check") Then
                    Dim c As CheckBox = GetControl(v(1))
                    c.Checked = True
                End If

            Next
        End If
    End Sub
    ''' <summary>
    ''' Lays out one row per spec entry from the Top cursor, Height pixels apart, tagging each input
    ''' with the entry name so the other methods can find it, then adds the buttons and loads the
    ''' values. Every entry needs at least three fields, since v(2) is read for all types.
    ''' </summary>
    Private Sub InitOptions(ByVal Ctl As String)
        Dim v(), s, t As String
        Dim w As Integer
        Dim l As Label
        Dim ttb As TextBox
        Dim b As Button

        Dim c As ComboBox

        Dim cb As CheckBox


        c_Parent.Width = TextWidth + LabelWidth + 100

        For Each s In Ctl.Split("|"c)
            v = s.Split(","c)
            ' A blank label field adds no label; a label sits 3 pixels higher than its input and
            ' ends where the input starts.
            If Not v(2).Trim.Equals("") Then
                l = New Label
                c_Parent.Controls.Add(l)
                l.Top = Top - 3
                l.TextAlign = ContentAlignment.MiddleRight
                l.Left = Left - 5
                l.Text = v(2) & ":"
                l.Width = LabelWidth
            End If
            Select Case v(0)
                Case "Text", "Number", "TextBrowse"
                    ttb = New TextBox
                    c_Parent.Controls.Add(ttb)
                    ttb.Top = Top
                    ttb.Left = Left + LabelWidth
                    ttb.Width = TextWidth
                    ttb.Tag = v(1)
                    If v(1).Equals("Password") Then ttb.PasswordChar = "*"c
                    If v(0).Equals("TextBrowse") Then
                        b = New Button
                        c_Parent.Controls.Add(b)
                        b.Top = Top
                        b.Left = ttb.Left + ttb.Width + 20
                        b.Width = 30
                        b.Tag = v(1)
                        b.Text = ".."
                        AddHandler b.Click, AddressOf btnBrowse_Click
                    End If
                Case "Combo"
                    c = New ComboBox
                    c_Parent.Controls.Add(c)
                    c.Top = Top
                    c.Left = Left + LabelWidth
                    c.Tag = v(1)
                    c.Width = TextWidth
                    ' Any Combo becomes c_Profile here, before GetOptions decides which one holds
                    ' the profile list.
                    c_Profile = c
                Case "Check"
                    cb = New CheckBox
                    c_Parent.Controls.Add(cb)
                    cb.Top = Top
                    cb.Left = Left + LabelWidth
                    cb.Text = v(3)
                    cb.CheckAlign = ContentAlignment.MiddleLeft
                    cb.Width = TextWidth
                    cb.Tag = v(1)
                Case "Space"
                    ' With the Top += Height below, this leaves a half-row gap: with Height 25,
                    ' Top moves back 12 and then forward 25, a net 13.
                    Top = Top - (Height \ 2)


            End Select
            Top += Height
        Next

        w = Left + 60
        ' Buttons sit 15 pixels below the last row, starting 60 right of Left and 80 apart.
        For Each t In InitArray({"OK", "Cancel", "New Profile", "Select All"})
            If t = "New Profile" And c_Profile Is Nothing Then Continue For
            If t = "Select All" And Not c_ShowSelectAll Then Continue For
            b = New Button
            c_Parent.Controls.Add(b)
            b.Top = Top + 15
            b.Left = w
            w = w + 80
            b.Width = 70
            b.Text = t


            AddHandler b.Click, AddressOf btnControl_Click


        Next
        c_Parent.Height = Top + 80
        ' Values load only after every control exists, since GetOptions finds them by Tag.
        GetOptions(Ctl, False)
    End Sub
    ''' <summary>
    ''' Returns one line per bad entry, empty when all pass. Number fields must pass IsNumeric;
    ''' TextBrowse fields are trimmed in place, may be blank, and otherwise must name an existing
    ''' directory. Entries without a control, such as unnamed Space rows, are skipped.
    ''' </summary>
    Private Function CheckOptions(ByVal Ctl As String) As String
        Dim c As Control, s, v() As String
        CheckOptions = ""

        For Each s In Ctl.Split("|"c)
            v = s.Split(","c)
            c = GetControl(v(1))
            If c Is Nothing Then Continue For
            Select Case v(0)
                Case "Number"
                    If Not IsNumeric(c.Text) Then
                        CheckOptions = CheckOptions & "Option: " & v(2) & " - is not a number -->" & c.Text & vbCrLf
                    End If


                Case "Text"

                Case "TextBrowse"
                    c.Text = c.Text.Trim
                    If c.Text = "" Then Continue For
                    If Not Directory.Exists(c.Text) Then
                        CheckOptions = CheckOptions & "Option: " & v(2) & " - is not a valid Directory -->" & c.Text & vbCrLf
                    End If


                Case "Combo"

                Case "Check"


            End Select
        Next

        CheckOptions = RemoveLast(CheckOptions, 2)
    End Function
    Private Sub SaveOptions(ByVal Ctl As String)
        Dim c As Control, s, v(), name, Item As String

        For Each s In Ctl.Split("|"c)
            v = s.Split(","c)

            c = GetControl(v(1))
            If c Is Nothing Then Continue For
            ' Written for each entry with a control, so the active profile is stored even when the
            ' spec has no Profile entry.
            SaveSetting(AppName, Section, "LastProfile", c_LastProfile)

            If Not v(1).Equals("Profile") Then
                v(1) = c_LastProfile & "-" & v(1)
            End If

            Select Case v(0)
                Case "Text", "Number", "TextBrowse"
                    SaveSetting(AppName, Section, v(1), c.Text)

                Case "Combo"
                    ' The profile Combo stores its whole item list under Profiles, '|'-joined,
                    ' which GetOptions splits back.
                    If v(1).Equals("Profile") Then
                        name = ""
                        For Each Item In c_Profile.Items
                            If s.Trim.Length Then
                                name = name & Item & "|"
                            End If
                        Next
                        SaveSetting(AppName, Section, "Profiles", RemoveLast(name))

                    Else
                        SaveSetting(AppName, Section, v(1), c.Text)
                    End If

                Case "Check"
                    ' Stored as True or False, which CBool reads back in GetOptions and BoolOpt.
                    SaveSetting(AppName, Section, v(1), CType(c, CheckBox).Checked.ToString)


            End Select
        Next
        ' Values were written under the old c_LastProfile; only now does it follow the Combo text,
        ' which Changed reports.
        If Not c_Profile Is Nothing Then
            RaiseEvent Changed(c_Profile.Text)
            c_LastProfile = c_Profile.Text
        End If
    End Sub
    ''' <summary>
    ''' With Updated False the profile is the saved LastProfile (Default if none) and the profile
    ''' Combo is filled; with Updated True the profile is the Combo's current text and that Combo is
    ''' left as it is.
    ''' </summary>
    Private Sub GetOptions(ByVal Ctl As String, ByVal Updated As Boolean)
        Dim c As Control, v(), u, s As String
        Dim Items(), Item As String
        Dim I As Integer
        Dim Res As Boolean
        Dim b As String = ""


        Try

            For Each u In Ctl.Split("|"c)

                s = u
                v = s.Split(","c)
                c = GetControl(v(1))
                If c Is Nothing Then Continue For
                If Updated Then
                    b = c_Profile.Text

                Else
                    b = GetSetting(AppName, Section, "LastProfile", "Default")
                End If
                c_LastProfile = b

                ' The Profile entry keeps its bare name while c_Profile exists and is prefixed
                ' otherwise, which is why the Combo branch tests Contains rather than Equals.
                If Not c_Profile Is Nothing Then
                    If Not v(1).Equals("Profile") Then
                        v(1) = b & "-" & v(1)
                    End If
                Else
                    v(1) = b & "-" & v(1)
                End If
                Select Case v(0)
                    Case "Text", "Number", "TextBrowse"
                        c.Text = GetSetting(AppName, Section, v(1), If(v.Length > 3, v(3), ""))


                    Case "Combo"
                        If v(1).Contains("Profile") Then
                            ' Skipping on reload keeps the list and avoids attaching
                            ' ProfileChanged again, which would make each selection reload once
                            ' per attached handler.
                            If Updated Then
                                Continue For
                            End If
                            c_Profile = c
                            c_Profile.Items.Clear()
                            ' With no stored list the only profile offered is Default.
                            Items = Split(GetSetting(AppName, Section, "Profiles", "Default"), "|")
                            Array.Sort(Items)
                            For Each Item In Items
                                c_Profile.Items.Add(Item)
                            Next
                            c_Profile.Text = b
                            AddHandler CType(c, ComboBox).SelectedIndexChanged, AddressOf ProfileChanged

                        Else
                            ' Ordinary Combos list fields 4 onward as items, and the first is the
                            ' default, so such an entry needs at least one item.
                            CType(c, ComboBox).Items.Clear()
                            For I = 3 To v.Length - 1
                                CType(c, ComboBox).Items.Add(v(I))
                            Next
                            c.Text = GetSetting(AppName, Section, v(1), v(3))

                        End If


                    Case "Check"
                        Res = False
                        ' A fifth field of 1 makes the box default to checked; a stored value
                        ' CBool cannot read leaves it unchecked and is logged.
                        If v.Length >= 5 Then If CInt(v(4)) = 1 Then Res = True
                        Dim e As String = GetSetting(AppName, Section, v(1), Res.ToString)

                        Try
                            CType(c, CheckBox).Checked = CBool(e)
                        Catch ex As Exception
                            CType(c, CheckBox).Checked = False
                            Log("Invalid Option for " & v(0) & " u=" & e)
                        End Try
                End Select

            Next
            ' An exception above skips the remaining entries and this raise, and is logged with
            ' the entry being read.
            RaiseEvent Changed(b)
            If c_Profile IsNot Nothing Then c_LastProfile = c_Profile.Text
        Catch ex As Exception
            Log("GetOptions", ex, "s=" & s)
        End Try
    End Sub
    ''' <summary>
    ''' '|' is removed because the profile list is stored '|'-joined; an empty or blank name adds
    ''' nothing. The new name is stored only when OK saves.
    ''' </summary>
    Private Sub NewProfile(ByVal s As String)
        If s.Equals("") Then Exit Sub
        s = s.Replace("|", "")
        If s.Trim.Length = 0 Then Exit Sub

        c_Profile.Items.Add(s)
        c_Profile.Text = s
    End Sub
    ''' <summary>
    ''' Linear search over the form's top-level controls by Tag text; the first match wins. An empty
    ''' tag returns Nothing without logging, so callers skip unnamed entries quietly, while any
    ''' other miss is logged.
    ''' </summary>
    Private Function GetControl(ByVal Tag As String) As Control
        If Tag.Equals("") Then
            Return Nothing

        Else
            For Each c As Control In c_Parent.Controls
                If c.Tag Is Nothing Then Continue For
                If c.Tag.ToString = Tag Then
                    Return c
                End If

            Next
        End If
        Log("Error -- Could not Find Control ->" & Tag & "<-")
        Return Nothing
    End Function

End Class
