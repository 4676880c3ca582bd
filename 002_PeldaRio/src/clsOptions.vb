' Builds an options form at run time from a control string and keeps each option in the per-user
' settings store through GetSetting and SaveSetting. Each value is stored under the application
' name, a section, and a key made of a profile name, a hyphen and the option name. The control
' string lists entries separated by "|". Each entry is a comma list of kind, tag, label and extra
' fields; the constructors lay out controls from it, then GetOptions fills them from the store, OK
' validates with CheckOptions and writes back with SaveOptions, and a profile switch reloads every
' field. Opt, IntOpt, BoolOpt, OptionstoStr and OptionstoHT read under c_LastProfile, so a load
' must have set it first.
Option Compare Text
Imports System.IO
Public Class clsOptions

    ''' <summary>
    ''' Uses a form the caller owns: sets its caption and adds the controls to it, but leaves
    ''' showing it to the caller through Show or ShowDialog.
    ''' </summary>
    Public Sub New(ByVal Parent As Form _
                   , ByVal Control As String _
                   , ByVal Caption As String _
                   , ByVal SectionforOptions As String)

        c_Caption = Caption
        c_Parent = Parent
        Section = SectionforOptions
        ControlString = Control

        c_Parent.Text = Caption
        InitOptions(ControlString)

    End Sub

    ''' <summary>
    ''' Creates its own empty form. With Show True it opens the form modally from inside the
    ''' constructor, so the call returns only after the dialog closes. ShowSelectAllButton is stored
    ''' before InitOptions because the button row is built there.
    ''' </summary>
    Public Sub New(ByVal Control As String _
                   , ByVal Caption As String _
                   , ByVal SectionforOptions As String _
                   , ByVal Show As Boolean _
                   , Optional ByVal ShowSelectAllButton As Boolean = False)

        c_Caption = Caption
        c_Parent = New Form
        c_ShowSelectAll = ShowSelectAllButton
        Section = SectionforOptions

        c_Parent.Text = Caption
        ControlString = Control
        InitOptions(ControlString)
        If Show Then
            c_Parent.ShowDialog()
        End If
    End Sub

    Public Sub Show()

        c_Parent.Show()

    End Sub

    Public Sub ShowDialog()

        c_Parent.ShowDialog()

    End Sub

    Private c_Parent As Form
    ''' <summary>
    ''' Both constructors overwrite this with their Caption argument, which is the name
    ''' btnControl_Click writes to the log.
    ''' </summary>
    Private c_Caption As String = "Options for " & AppName
    ''' <summary>
    ''' Nothing when the control string has no Combo entry; that hides the New Profile button and
    ''' makes GetOptions prefix every tag, "Profile" included.
    ''' </summary>
    Private c_Profile As ComboBox
    ''' <summary>
    ''' Profile prefix for every key read or written; GetOptions, SaveOptions, ProfileChanged and
    ''' the file-based InitOptions change it.
    ''' </summary>
    Private c_LastProfile As String = "Default"
    Private c_ShowSelectAll As Boolean = False

#Region "Options"

    ''' <summary>
    ''' Layout values in pixels, read only while the constructor builds the form, so changing them
    ''' afterwards moves nothing. Top is advanced row by row and ends below the last row.
    ''' </summary>
    Public Left As Integer = 25
    Public Top As Integer = 20
    Public TextWidth As Integer = 200
    Public LabelWidth As Integer = 120
    Public Height As Integer = 25
    Public Section As String = "Options"

    ''' <summary>
    ''' Called with the profile name after GetOptions loads the fields and after SaveOptions writes
    ''' them; no call is made while it is Nothing.
    ''' </summary>
    Public Delegate Sub OptionsChanged(ByVal s As String)
    Public Changed As OptionsChanged

    Public OptionsDirectoryName As String
    Public ControlString As String

    ''' <summary>
    ''' Builds name=value pairs for each non-Space entry from the current profile, while the Profile
    ''' entry reads the LastProfile key. Every entry, Space included, needs at least two comma
    ''' fields or the index throws. Example: with profile Default and entries Text,Host and
    ''' Text,Password, the log form is "Host=" plus the value of Default-Host, then
    ''' "|Password=***********". With IniFormat the real password is shown and each pair sits on its
    ''' own line.
    ''' </summary>
    Public Function OptionstoStr(ByVal IniFormat As Boolean) As String
        Dim sb As New System.Text.StringBuilder
        Dim Lines As String() = ControlString.Split("|"c)
        For Each Line As String In Lines
            Dim ParameterLine As String() = Line.Split(","c)
            Dim s As String = ParameterLine(1)
            If ParameterLine(1).Equals("Profile") Then
                ParameterLine(1) = "LastProfile"
            Else
                ParameterLine(1) = c_LastProfile & "-" & ParameterLine(1)
            End If
            If Not ParameterLine(0) = "Space" Then
                If s.Equals("Password") And Not IniFormat Then
                    sb.Append(s & "=" & "***********" & "|")
                Else
                    sb.Append(s & "=" & GetSetting(AppName, Section, ParameterLine(1), "") & "|")
                End If
            End If
        Next
        ' Drops the "|" appended after the last pair.
        Dim opt As String = sb.Remove(sb.Length - 1, 1).ToString
        If IniFormat Then opt = opt.Replace("|", vbCrLf)
        Return opt
    End Function

    ''' <summary>
    ''' Same keys as OptionstoStr, returned as a dictionary keyed by the lowercased option name,
    ''' with [Default] for unset keys. Two names differing only in case make Add throw.
    ''' </summary>
    Public Function OptionstoHT(ByVal [Default] As String) As Dictionary(Of String, String)
        Dim OptHT As New Dictionary(Of String, String)
        Dim Lines As String() = ControlString.Split("|"c)
        For Each Line As String In Lines
            Dim ParameterLine As String() = Line.Split(","c)
            Dim s As String = ParameterLine(1)
            If ParameterLine(1).Equals("Profile") Then
                ParameterLine(1) = "LastProfile"
            Else
                ParameterLine(1) = c_LastProfile & "-" & ParameterLine(1)
            End If
            If Not ParameterLine(0) = "Space" Then OptHT.Add(s.ToLower, GetSetting(AppName, Section, ParameterLine(1), [Default]))
        Next
        Return OptHT
    End Function

    ''' <summary>
    ''' Imports a key=value file into the profile "Startup". Each line that splits into exactly two
    ''' parts on "=" is stored as Startup-key with both sides trimmed, so " port = 80 " becomes
    ''' Startup-port = "80" and "a=b=c" is skipped. A missing or empty file goes to
    ''' StopNoConfigData. It reads c_Profile.Text at the end, so it needs a profile combo.
    ''' </summary>
    Public Sub InitOptions(ByVal OptFileName As String _
                            , ByVal Startup As Boolean)

        If Not File.Exists(OptFileName) Then
            StopNoConfigData(Startup)
            Exit Sub
        End If
        Dim s As String() = File.ReadAllLines(OptFileName)
        If s.Length = 0 Then
            StopNoConfigData(Startup)
            Exit Sub
        End If

        Dim Ary As String()
        For Each Line As String In s
            Ary = Split(Line, "=")
            If Ary.Length = 2 Then SaveSetting(AppName, Section, "Startup-" & Ary(0).Trim, Ary(1).Trim)
        Next

        If Startup Then
            SaveSetting(AppName, Section, "LastProfile", "Startup")
            c_Profile.Text = "Startup"
        End If

        c_LastProfile = c_Profile.Text

    End Sub

    ''' <summary>
    ''' The file name is appended to AppPath directly, with no separator added.
    ''' </summary>
    Public Sub InitOptions(ByVal StartUp As Boolean)
        Dim OptFileName As String = AppPath & "config.ini"
        InitOptions(OptFileName, StartUp)
    End Sub

    ''' <summary>
    ''' With True it logs a banner and closes frmMain; otherwise it only logs one line.
    ''' </summary>
    Public Sub StopNoConfigData(ByVal StopifNoConfig As Boolean)
        If StopifNoConfig Then
            Log(" --------------------- No Configurtion data -----------------------")
            Log("")
            Log("                             Stopping")
            Log("")
            Log(" ------------------------------------------------------------------")
            frmMain.Close()
        Else
            Log("No Configurtion data")
        End If
    End Sub

    ''' <summary>
    ''' An unset option reads as "".
    ''' </summary>
    Public Function Opt(ByVal s As String) As String
        Return GetSetting(AppName, Section, c_LastProfile & "-" & s, "")
    End Function

    ''' <summary>
    ''' An unset or non-numeric value makes CInt throw, so the result is -1 after a logged error;
    ''' callers cannot tell this from a stored -1.
    ''' </summary>
    Public Function IntOpt(ByVal s As String) As Integer
        Try
            Return CInt(GetSetting(AppName, Section, c_LastProfile & "-" & s, ""))
        Catch
            Log("Error -- Unable to Convert opt=" & s & " to integer")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' An unset option reads as False without logging. CBool takes True/False text or numbers, any
    ''' nonzero number giving True; anything else is logged and read as False.
    ''' </summary>
    Public Function BoolOpt(ByVal s As String) As Boolean
        Dim Val As String = ""
        Try
            Val = GetSetting(AppName, Section, c_LastProfile & "-" & s, "")
            If Val.Equals("") Then Return False
            Return CBool(Val)
        Catch
            Log("Error -- Unable to Convert opt=" & s & " to Boolean opt=" & Val)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fires when the profile combo's selection changes. It switches the key prefix and reloads all
    ''' fields with Updated True, which takes the profile from the combo and leaves its item list
    ''' alone.
    ''' </summary>
    Private Sub ProfileChanged(ByVal sender As Object _
                              , ByVal e As System.EventArgs)

        c_LastProfile = CType(sender, ComboBox).Text
        GetOptions(ControlString, True)

    End Sub

    Private Sub btnNewProfile_Click(ByVal sender As System.Object _
                                   , ByVal e As System.EventArgs)
        NewProfile(InputBox("New Profile Name"))

    End Sub

    ''' <summary>
    ''' The browse button's Tag equals its text box's Tag. GetControl returns the first control in
    ''' the form's collection with that tag, and the text box is added before its button, so the
    ''' cast finds the box.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As System.Object _
                               , ByVal e As System.EventArgs)

        Dim b As Button
        Dim t As TextBox
        Dim s As String
        Dim FileBrowzer As New FolderBrowserDialog
        b = CType(sender, Button)
        t = CType(GetControl(b.Tag.ToString), TextBox)
        s = t.Text
        If Directory.Exists(s) Then
            FileBrowzer.SelectedPath = s
        Else
            FileBrowzer.RootFolder = Environment.SpecialFolder.MyComputer
        End If
        ' Cancelling leaves the text box unchanged.
        If FileBrowzer.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub

        If Directory.Exists(FileBrowzer.SelectedPath) Then
            t.Text = FileBrowzer.SelectedPath
        Else
            MsgBox("Path " & FileBrowzer.SelectedPath & " does not exist", MsgBoxStyle.Critical, "Try Again")
            ' A chosen folder that does not exist is replaced by AppPath.
            t.Text = AppPath
        End If
        FileBrowzer = Nothing

    End Sub

    ''' <summary>
    ''' Same lookup as btnBrowse_Click, but for a file; the dialog opens in the folder of the
    ''' current file when that file exists.
    ''' </summary>
    Private Sub btnBrowseFile_Click(ByVal sender As System.Object _
                                   , ByVal e As System.EventArgs)

        Dim b As Button
        Dim t As TextBox
        Dim s As String
        Dim FileBrowzer As New OpenFileDialog
        b = CType(sender, Button)
        t = CType(GetControl(b.Tag.ToString), TextBox)
        s = t.Text

        If File.Exists(s) Then
            FileBrowzer.InitialDirectory = IO.Path.GetDirectoryName(IO.Path.GetFullPath(s))
        Else
            FileBrowzer.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyComputer)
        End If
        If FileBrowzer.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub
        If File.Exists(FileBrowzer.FileName) Then
            t.Text = FileBrowzer.FileName
        Else
            MsgBox("Path " & FileBrowzer.FileName & " does not exist", MsgBoxStyle.Critical, "Try Again")
            t.Text = AppPath
        End If
        FileBrowzer = Nothing

    End Sub

    ''' <summary>
    ''' Hides the form. A dialog ends through its DialogResult, which hides it as well: Mono enables
    ''' the main window again only then.
    ''' </summary>
    Private Sub HideParent(ByVal Result As DialogResult)
        If c_Parent.Modal Then c_Parent.DialogResult = Result Else c_Parent.Visible = False
    End Sub

    ''' <summary>
    ''' Every button in the row shares this handler and is told apart by its caption. Under Option
    ''' Compare Text the = test for "Select All" ignores case, while the .Equals tests do not.
    ''' </summary>
    Private Sub btnControl_Click(ByVal Sender As System.Object _
                                , ByVal e As System.EventArgs)

        Dim b As Button
        b = CType(Sender, Button)
        If b.Text.Equals("New Profile") Then NewProfile(InputBox("New Profile Name"))
        If c_Profile Is Nothing Then
            Log("Hit " & b.Text & " for Options=" & c_Caption)
        Else
            Log("Hit " & b.Text & " for Options=" & c_Caption & " for Profile=" & c_Profile.Text)
        End If

        If b.Text.Equals("Cancel") Then HideParent(DialogResult.Cancel)

        If b.Text.Equals("OK") Then
            Dim s As String = CheckOptions(ControlString)
            ' Choosing OK in the error box saves anyway; Cancel keeps the form open for edits.
            If Not s = "" Then
                If MsgBox(s, MsgBoxStyle.OkCancel, "Error in Options") = MsgBoxResult.Cancel Then Exit Sub
            End If
            SaveOptions(ControlString)
            ' The values are read back from the store, so the log shows what was saved, with the
            ' password masked.
            lg.LogSplit("New Options -> " & OptionstoStr(False), "|"c, 80)
            HideParent(DialogResult.OK)

        End If
        ' Ticks every Check entry's box; nothing is stored until OK.
        If b.Text = "Select All" Then
            Dim Parameter As String()
            Dim Lines As String() = ControlString.Split("|"c)
            For Each Line As String In Lines
                Parameter = Line.Split(","c)
                If Parameter(0).Equals("Check") Then
                    Dim Ctl As CheckBox
                    Ctl = CType(GetControl(Parameter(1)), CheckBox)
                    Ctl.Checked = True
                End If
            Next

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Lays out one row per entry, top to bottom. Field 0 picks the control and field 1 becomes its
    ''' Tag, which GetControl uses to find it. Field 2 is the label, skipped when blank. Check
    ''' entries take their box text from field 3, so they need at least four fields.
    ''' </summary>
    Private Sub InitOptions(ByVal Ctl As String)

        ' With the default widths the form is 200 + 120 + 100 = 420 pixels wide.
        c_Parent.Width = TextWidth + LabelWidth + 100
        Dim Parameter As String()
        For Each Line As String In Ctl.Split("|"c)
            Parameter = Line.Split(","c)

            If Not Parameter(2).Trim.Equals("") Then
                Dim Lbl As New Label
                c_Parent.Controls.Add(Lbl)
                ' The label spans Left - 5 to Left - 5 + LabelWidth and is right-aligned, so its
                ' text ends 5 pixels before the input at Left + LabelWidth.
                Lbl.Top = Top - 3
                Lbl.TextAlign = ContentAlignment.MiddleRight
                Lbl.Left = Left - 5
                Lbl.Text = Parameter(2) & ":"
                Lbl.Width = LabelWidth
            End If

            Select Case Parameter(0)
                Case "Text", "Number", "TextBrowse", "TextBrowseFile"
                    Dim txt As New TextBox
                    c_Parent.Controls.Add(txt)
                    txt.Top = Top
                    txt.Left = Left + LabelWidth
                    txt.Width = TextWidth
                    txt.Tag = Parameter(1)
                    ' Only the tag "Password" gets a masked box; OptionstoStr masks the same tag.
                    If Parameter(1).Equals("Password") Then txt.PasswordChar = "*"c
                    If Parameter(0).Equals("TextBrowse") Or Parameter(0).Equals("TextBrowseFile") Then
                        Dim BrowseButton As New Button
                        c_Parent.Controls.Add(BrowseButton)
                        BrowseButton.Top = Top
                        BrowseButton.Left = txt.Left + txt.Width + 20
                        BrowseButton.Width = 30
                        BrowseButton.Tag = Parameter(1)
                        BrowseButton.Text = ".."
                        If Parameter(0).Equals("TextBrowse") Then
                            AddHandler BrowseButton.Click, AddressOf btnBrowse_Click
                        Else
                            AddHandler BrowseButton.Click, AddressOf btnBrowseFile_Click
                        End If
                    End If
                Case "Combo"
                    Dim Cmb As New ComboBox
                    c_Parent.Controls.Add(Cmb)
                    Cmb.Top = Top
                    Cmb.Left = Left + LabelWidth
                    Cmb.Tag = Parameter(1)
                    Cmb.Width = TextWidth
                    ' Every Combo entry lands here, so the last combo built is c_Profile until
                    ' GetOptions picks the one tagged Profile.
                    c_Profile = Cmb
                Case "Check"
                    Dim Cmb As New CheckBox
                    c_Parent.Controls.Add(Cmb)
                    Cmb.Top = Top
                    Cmb.Left = Left + LabelWidth
                    Cmb.Text = Parameter(3)
                    Cmb.CheckAlign = ContentAlignment.MiddleLeft
                    Cmb.Width = TextWidth
                    Cmb.Tag = Parameter(1)
                Case "Space"
                    ' Together with the Top += Height below, a Space row advances by Height -
                    ' Height \ 2, which is 13 pixels at the default 25.
                    Top = Top - (Height \ 2)
            End Select
            Top += Height
        Next

        ' Buttons are 70 wide and 80 apart from Left + 60, and a skipped button takes no slot.
        ' With the defaults, OK sits at 85, Cancel at 165 and the next shown one at 245.
        Dim BtnLeft As Integer = Left + 60
        Dim Bt As Button
        For Each b As String In InitArray(New String() {"OK", "Cancel", "New Profile", "Select All"})
            If b = "New Profile" And c_Profile Is Nothing Then Continue For
            If b = "Select All" And Not c_ShowSelectAll Then Continue For
            Bt = New Button
            c_Parent.Controls.Add(Bt)
            Bt.Top = Top + 15
            Bt.Left = BtnLeft
            BtnLeft += 80
            Bt.Width = 70
            Bt.Text = b
            AddHandler Bt.Click, AddressOf btnControl_Click
        Next
        ' Example: three rows from Top 20 leave Top at 95, buttons at 110 and a form 175 high.
        c_Parent.Height = Top + 80
        GetOptions(Ctl, False)
    End Sub

    ''' <summary>
    ''' Number fields must pass IsNumeric. Browse fields are trimmed in place, so SaveOptions stores
    ''' the trimmed text, and an empty browse field passes. Text, Combo and Check entries are not
    ''' checked.
    ''' </summary>
    Private Function CheckOptions(ByVal Ctl As String) As String
        Dim Msg As String = ""
        Dim Parameter As String()
        Dim ctrl As Control
        For Each Line As String In Ctl.Split("|"c)
            Parameter = Line.Split(","c)
            ctrl = GetControl(Parameter(1))
            If ctrl Is Nothing Then Continue For
            Select Case Parameter(0)
                Case "Number"
                    If Not IsNumeric(ctrl.Text) Then Msg &= "Option: " & Parameter(2) & " - is not a number -->" & ctrl.Text & vbCrLf
                Case "Text"
                Case "TextBrowse"
                    ctrl.Text = ctrl.Text.Trim
                    If ctrl.Text = "" Then Continue For
                    If Not Directory.Exists(ctrl.Text) Then Msg &= "Option: " & Parameter(2) & " - is not a valid Directory -->" & ctrl.Text & vbCrLf
                Case "TextBrowseFile"
                    ctrl.Text = ctrl.Text.Trim
                    If ctrl.Text = "" Then Continue For
                    If Not File.Exists(ctrl.Text) Then Msg &= "Option: " & Parameter(2) & " - is not a valid File -->" & ctrl.Text & vbCrLf
                Case "Combo"
                Case "Check"
            End Select
        Next
        Return RemoveLast(Msg, 2)
    End Function

    ''' <summary>
    ''' Entries without a matching control, such as Space rows with an empty tag, are skipped.
    ''' Text-like fields store their text and check boxes store "True" or "False". The Profile combo
    ''' stores its item list joined by "|" under Profiles.
    ''' </summary>
    Private Sub SaveOptions(ByVal Ctl As String)

        Dim ctrl As Control
        Dim Parameter As String()
        For Each Line As String In Ctl.Split("|"c)
            Parameter = Line.Split(","c)
            ctrl = GetControl(Parameter(1))
            If ctrl Is Nothing Then Continue For
            ' Each entry with a control writes this same value again.
            SaveSetting(AppName, Section, "LastProfile", c_LastProfile)
            If Not Parameter(1).Equals("Profile") Then Parameter(1) = c_LastProfile & "-" & Parameter(1)
            Select Case Parameter(0)
                Case "Text", "Number", "TextBrowse", "TextBrowseFile"
                    SaveSetting(AppName, Section, Parameter(1), ctrl.Text)
                Case "Combo"
                    If Parameter(1).Equals("Profile") Then
                        Dim Profiles As String = ""
                        For Each i As String In c_Profile.Items
                            If Line.Trim.Length <> 0 Then Profiles &= i & "|"
                        Next
                        SaveSetting(AppName, Section, "Profiles", RemoveLast(Profiles))
                    Else
                        SaveSetting(AppName, Section, Parameter(1), ctrl.Text)
                    End If
                Case "Check"
                    SaveSetting(AppName, Section, Parameter(1), CType(ctrl, CheckBox).Checked.ToString)

            End Select

        Next
        ' The combo's current text becomes the prefix used by Opt and the other readers, and
        ' Changed is told of it.
        If Not c_Profile Is Nothing Then
            If Not Changed Is Nothing Then Changed(c_Profile.Text)
            c_LastProfile = c_Profile.Text
        End If
    End Sub

    ''' <summary>
    ''' Updated False is the first load: the profile comes from the stored LastProfile, "Default" if
    ''' unset, and the Profile combo is filled and hooked up. Updated True follows a profile switch
    ''' and takes the name from the combo. Any exception stops the load and is logged with the entry
    ''' being read.
    ''' </summary>
    Private Sub GetOptions(ByVal Ctl As String _
                           , ByVal Updated As Boolean)

        Dim ProfileName As String = ""
        Dim OptionName As String = ""

        Try

            For Each OptionName In Ctl.Split("|"c)
                Dim Parameter As String() = OptionName.Split(","c)
                Dim ctrl As Control = GetControl(Parameter(1))
                If ctrl Is Nothing Then Continue For

                If Updated Then
                    ProfileName = c_Profile.Text
                Else
                    ProfileName = GetSetting(AppName, Section, "LastProfile", "Default")
                End If

                c_LastProfile = ProfileName

                ' Without a profile combo no entry is special, so even the tag Profile gets the
                ' prefix.
                If c_Profile Is Nothing Then
                    Parameter(1) = ProfileName & "-" & Parameter(1)
                Else
                    If Not Parameter(1).Equals("Profile") Then Parameter(1) = ProfileName & "-" & Parameter(1)
                End If


                Select Case Parameter(0)
                    Case "Text", "Number", "TextBrowse", "TextBrowseFile"
                        Dim DefaultOption As String = ""
                        ' A fourth field, when present, is the default shown for an unset option.
                        If Parameter.Length > 3 Then
                            DefaultOption = Parameter(3)
                        Else
                            DefaultOption = GetOptionDefault(GetSubstr(Parameter(1), "-"), False)
                        End If
                        ctrl.Text = GetSetting(AppName, Section, Parameter(1), DefaultOption)
                    Case "Combo"

                        If Parameter(1).Contains("Profile") Then
                            ' On a profile switch the list and handler stay as they are;
                            ' AddHandler again would attach ProfileChanged a second time.
                            If Updated Then Continue For
                            c_Profile = CType(ctrl, ComboBox)
                            c_Profile.Items.Clear()
                            ' With no stored list the combo holds the single item "Default";
                            ' stored names are sorted before display.
                            Dim s As String = GetSetting(AppName, Section, "Profiles", "Default")
                            Dim ary As String() = Split(s, "|")
                            Array.Sort(ary)
                            For Each i As String In ary
                                c_Profile.Items.Add(i)
                            Next
                            ' The text is set before AddHandler, so this first selection does not
                            ' run ProfileChanged.
                            c_Profile.Text = ProfileName
                            AddHandler c_Profile.SelectedIndexChanged, AddressOf ProfileChanged
                        Else
                            CType(ctrl, ComboBox).Items.Clear()
                            ' For other combos fields 3 onward are the choices, and field 3 is
                            ' also the default, so such an entry needs at least four fields.
                            For i As Integer = 3 To Parameter.Length - 1
                                CType(ctrl, ComboBox).Items.Add(Parameter(i))
                            Next
                            ctrl.Text = GetSetting(AppName, Section, Parameter(1), Parameter(3))
                        End If

                    Case "Check"
                        Dim b As Boolean = False
                        ' A fifth field of 1 makes the box default to checked, so
                        ' Check,Verbose,Verbose,More logging,1 falls back to True when
                        ' Default-Verbose is unset. A non-numeric fifth field throws into the
                        ' outer handler and ends the load.
                        If Not Parameter.Length < 5 Then If CInt(Parameter(4)) = 1 Then b = True
                        Dim sBool As String = GetSetting(AppName, Section, Parameter(1), b.ToString)
                        Try
                            CType(ctrl, CheckBox).Checked = CBool(sBool)
                        Catch ex As Exception
                            CType(ctrl, CheckBox).Checked = False
                            Log("Invalid Option for " & Parameter(0) & " u=" & sBool)
                        End Try
                End Select

            Next
            ' Changed gets the last profile name read; if every entry was skipped it is "".
            If Not Changed Is Nothing Then Changed(ProfileName)
            If Not c_Profile Is Nothing Then c_LastProfile = c_Profile.Text

        Catch ex As Exception
            Log("GetOptions", ex, "s=" & OptionName)
        End Try

    End Sub

    ''' <summary>
    ''' InputBox returns "" when cancelled, so nothing is added. "|" is stripped because the
    ''' Profiles setting is "|"-joined. Whitespace-only names are dropped, but a name already listed
    ''' is added again.
    ''' </summary>
    Private Sub NewProfile(ByVal s As String)
        If s.Equals("") Then Exit Sub
        s = s.Replace("|", "")
        If s.Trim.Length <> 0 Then
            c_Profile.Items.Add(s)
            c_Profile.Text = s
        End If
    End Sub

    ''' <summary>
    ''' Tags are compared with = under Option Compare Text, so case is ignored. An empty tag returns
    ''' Nothing silently; any other missing tag is logged.
    ''' </summary>
    Private Function GetControl(ByVal Tag As String) As Control
        If Tag.Equals("") Then Return Nothing
        Dim ctrl As Control
        For Each ctrl In c_Parent.Controls
            If ctrl.Tag Is Nothing Then Continue For
            If ctrl.Tag.ToString = Tag Then Return ctrl
        Next
        Log("Error -- Could not Find Control ->" & Tag & "<-")
        Return Nothing
    End Function

    Public Function OptDir(ByVal s As String) As String
        Return ""
    End Function

    Public Function AllOpts() As String
        Return ""
    End Function


End Class
