' Builds an options dialog from a compact control string, stores each option per named profile
' through the VB GetSetting/SaveSetting store, and answers option lookups for the rest of the
' program. The control string is a '|'-separated list of comma-separated entries: type, name,
' label, then a default or combo items, and for checks the box text. Construction lays out one
' control per entry and seeds 'Default-' keys, then GetOptions fills the controls from the last
' used profile and captures the Profile combo. The OK button validates with CheckOptions, writes
' with SaveOptions and logs Values, while the public InitOptions can overwrite values with
' config.ini lines under a 'Startup' profile. Option Compare Text makes = and <> comparisons
' case-insensitive, but the .Equals calls stay case-sensitive.
Option Compare Text

Imports System.IO
Imports System.Text

Public Class clsOptions

    ''' <summary>
    ''' Options is a class that gathers all of the options together, saves
    ''' the options, and provides the ability to set options for each control
    ''' </summary>
    ''' <remarks></remarks>

    Public Left As Integer = 25
    ''' <summary>
    ''' Used as a running cursor: each placed entry advances it by Height, so after construction it
    ''' holds the position below the last row rather than the starting margin.
    ''' </summary>
    Public Top As Integer = 20
    Public TextWidth As Integer = 200
    Public LabelWidth As Integer = 140
    Public Height As Integer = 25
    ''' <summary>
    ''' Registry section used by every GetSetting/SaveSetting call here; the constructors replace it
    ''' with their argument.
    ''' </summary>
    Public Section As String = "Options"  'Changed to what defined class is being built
    ''' <summary>
    ''' Set only by the public InitOptions, to the folder that holds config.ini.
    ''' </summary>
    Public OptionsDirectoryName As String = ""

    ''' <summary>
    ''' This is the called whenever changes is made to the options
    ''' </summary>
    ''' <param name="s">The profile used for the options</param>
    ''' <remarks>This is use to set options from the start</remarks>
    Public Delegate Sub OptionsChanged(ByVal s As String)
    ''' <summary>
    ''' Invoked with the profile name after every GetOptions load and every SaveOptions write; while
    ''' it is Nothing those calls skip it.
    ''' </summary>
    Public Changed As OptionsChanged
    Private c_Parent As Form
    Private c_Caption As String = "Options for " & AppName
    ''' <summary>
    ''' Assigned only when GetOptions meets a Combo entry named Profile; IntOpt, Values, SaveOptions
    ''' and NewProfile all dereference it, so the control string needs that entry.
    ''' </summary>
    Private c_Profile As ComboBox
    Private c_Control As String
    ''' <summary>
    ''' Profile prefix used by Opt, BoolOpt and SetOption; it is updated after the first load, on
    ''' each OK save, and to Startup by the config reader.
    ''' </summary>
    Private c_ActiveProfile As String = ""

    ''' <summary>
    ''' Initializes Options
    ''' </summary>
    ''' <param name="Parent">Parent form ,where controls should go</param>
    ''' <param name="Control">String that defines options, buttons and controls</param>
    ''' <param name="Caption">Options title caption</param>
    ''' <param name="SectionforOptions">Defines where options stored</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Parent As Form, ByVal Control As String, ByVal Caption As String, ByVal SectionforOptions As String)
        c_Caption = Caption
        c_Parent = Parent
        ' Section must be assigned before InitOptions, because the layout step reads and seeds
        ' settings under it.
        Section = SectionforOptions
        c_Control = Control
        c_Parent.Text = Caption
        InitOptions(c_Control)
    End Sub

    ''' <summary>
    ''' Options created and displaued without form set up
    ''' </summary>
    ''' <param name="Control">String that defines options, buttons and controls</param>
    ''' <param name="Caption">Options title caption</param>
    ''' <param name="SectionforOptions">Defines where options stored</param>
    ''' <param name="Show">Display Options</param>
    ''' <remarks></remarks>

    Public Sub New(ByVal Control As String, ByVal Caption As String, ByVal SectionforOptions As String, ByVal Show As Boolean)
        c_Caption = Caption
        ' A new Form hosts the controls; with Show true the constructor blocks in ShowDialog until
        ' the dialog is hidden.
        c_Parent = New Form
        Section = SectionforOptions
        c_Parent.Text = Caption
        c_Control = Control
        InitOptions(c_Control)
        If Show Then c_Parent.ShowDialog()
    End Sub

    ''' <summary>
    ''' Shows Options
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Show()
        c_Parent.Show()
    End Sub

    ''' <summary>
    '''   Shows Options
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowDialog()
        c_Parent.ShowDialog()
    End Sub

    ''' <summary>
    ''' Gets the Options and Values for printing purposes
    ''' </summary>
    ''' <returns>Returns  OPT=VALUE|OPT=VALUE|.....</returns>
    ''' <remarks></remarks>
    Public Function Values() As String
        Dim MyOpts As New StringBuilder
        ' Example: for 'Text,Host,Host,localhost|Space,,,' with profile Default shown, Host reads
        ' key 'Default-Host' and the Space entry is skipped, giving 'Host=<stored value>'.
        For Each s As String In c_Control.Split("|")
            Dim x() As String = s.Split(",")
            ' The plain name is kept because the output uses it, while x(1) becomes the prefixed
            ' store key.
            Dim OptName As String = x(1)

            If x(1).Equals("Profile") Then
                x(1) = "LastProfile"
            Else
                x(1) = c_Profile.Text & "-" & x(1)
            End If

            If x(0) <> "Space" Then
                If OptName.Equals("Password") Then
                    MyOpts.Append(OptName & "=***********|")
                Else
                    MyOpts.Append(OptName & "=" & GetSetting(AppName, Section, x(1), "") & "|")
                End If
            End If
        Next
        ' Drops the trailing '|'; this relies on at least one non-Space entry having been
        ' appended.
        MyOpts.Remove(MyOpts.Length - 1, 1)
        Return MyOpts.ToString

    End Function

    ''' <summary>
    ''' Reads in base configuration information into settings
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub InitOptions()
        Dim myoptions() As String
        ' Each line of config.ini is read as key=value. A missing file leaves stored settings
        ' untouched, while an empty file stops the application.
        Dim cfile As String = AppPath & "/config.ini"

        OptionsDirectoryName = Path.GetDirectoryName(cfile)
        If Not File.Exists(cfile) Then
            Exit Sub
        End If

        myoptions = File.ReadAllLines(cfile)
        If myoptions.Length = 0 Then  'Set Default Values
            StopNoConfigData()
            Exit Sub
        End If

        ' Debug is written first, so a Debug line in the file, saved later in the loop, overrides
        ' this False.
        SaveSetting(AppName, Section, "Startup-Debug", "False")
        Dim myopt(), Opt As String
        For Each Opt In myoptions
            ' Lines with no '=' or with more than one give a length other than 2 and are ignored;
            ' 'Port = 161' saves Startup-Port as '161', but 'a=b=c' is dropped.
            myopt = Split(Opt, "=", -1, CompareMethod.Text)
            If myopt.Length = 2 Then
                'Allows startup data to be changed
                SaveSetting(AppName, Section, "Startup-" & myopt(0).Trim, myopt(1).Trim)
            End If
        Next

        ' Making Startup the last profile is what lets the GetOptions reload below show the values
        ' just written.
        SaveSetting(AppName, Section, "LastProfile", "Startup")
        c_ActiveProfile = "Startup"

        ' Updated=False reloads the controls from LastProfile, now Startup; the combo must
        ' already exist from the form setup.
        GetOptions(c_Control, False)

    End Sub

    Public Sub StopNoConfigData()
        Log(" --------------------- No Configurtion data -----------------------")
        Log("")
        Log("                             Stopping")
        Log("")
        Log(" ------------------------------------------------------------------")
        ' Closing the main form is the only action; the caller returns right after, so no config
        ' values are applied.
        frmMain.Close()
    End Sub

    ''' <summary>
    ''' Reads under c_ActiveProfile, which may differ from what the combo currently shows. An
    ''' unknown name makes OptionValid throw straight to the caller, and a missing key gives an
    ''' empty string.
    ''' </summary>
    Public Function Opt(ByVal s As String) As String
        OptionValid(s)
        Dim x As String = GetSetting(AppName, Section, c_ActiveProfile & "-" & s, "")
        Return x
    End Function

    Public Function IntOpt(ByVal s As String) As Integer
        Dim x As Integer
        Try
            OptionValid(s)
            ' Unlike Opt, this reads the profile shown in the combo. A missing key makes CInt("")
            ' throw, so an unset key and an unknown name both return -1; Startup-Port=161 returns
            ' 161.
            x = CInt(GetSetting(AppName, Section, c_Profile.Text & "-" & s, ""))
        Catch
            Log("Error -- Unable to Convert opt=" & s & " to integer")
            Return -1
        End Try
        Return x

    End Function

    Public Function BoolOpt(ByVal s As String) As Boolean
        Dim x As String = ""
        Dim y As Boolean
        Try
            OptionValid(s)
            ' Missing keys default to 'false'; text CBool cannot convert, such as 'yes', and
            ' unknown names both log and return False.
            x = GetSetting(AppName, Section, c_ActiveProfile & "-" & s, "false")
            y = CBool(x)
        Catch
            Log("Error -- Unable to Convert opt=" & s & " to Boolean opt=" & x)
            Return False
        End Try
        Return y
    End Function

    ''' <summary>
    ''' Allows control options to be setup
    ''' </summary>
    ''' <param name="Opt">Option</param>
    ''' <param name="Value">Value for option</param>
    ''' <remarks></remarks>
    Public Sub SetOption(ByVal Opt As String, ByVal Value As String)
        Try
            OptionValid(Opt)
            ' Writes under the active profile, then reloads the controls from LastProfile, so the
            ' form shows the change when both name the same profile; any exception falls through
            ' to the log line.
            SaveSetting(AppName, Section, c_ActiveProfile & "-" & Opt, Value)
            GetOptions(c_Control, False)
            Return
        Catch
        End Try
        Log("Error -- Unable to save opt=" & Opt & " value=" & Value)

    End Sub

    Private Sub ProfileChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' True reloads every control except the Profile combo itself for the newly selected
        ' profile, without saving anything.
        GetOptions(c_Control, True)
    End Sub

    Private Sub btnNewProfile_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        NewProfile(InputBox("New Profile Name"))
    End Sub

    ''' <summary>
    ''' Handles browse button to bring up a dialogue
    ''' </summary>
    ''' <param name="sender">Button control that called</param>
    ''' <param name="e">Not used</param>
    ''' <remarks></remarks>
    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim x As New FolderBrowserDialog
        Dim b As Button = sender
        ' The browse button carries the same Tag as its text box; GetControl returns the first
        ' match, and the box is added to Controls before the button, so the box is found.
        Dim tb As TextBox = GetControl(b.Tag.ToString)
        Dim d As String = tb.Text
        If Directory.Exists(d) Then
            x.SelectedPath = d
        Else
            x.RootFolder = Environment.SpecialFolder.MyComputer
        End If

        If x.ShowDialog = Windows.Forms.DialogResult.OK Then
            If Directory.Exists(x.SelectedPath) Then
                tb.Text = x.SelectedPath
            Else
                MsgBox("Path " & x.SelectedPath & " does not exist", MsgBoxStyle.Critical, "Try Again")
                ' A selection that no longer exists resets the box to AppPath instead of keeping
                ' the old text.
                tb.Text = AppPath
            End If
        End If
        x.Dispose()
    End Sub
    Private Sub btnControl_Click(ByVal Sender As Object, ByVal e As System.EventArgs)
        Dim c, Err As String
        Dim b As Button = Sender

        ' Buttons are told apart only by caption, so these strings must match the captions created
        ' in InitOptions.
        If b.Text.Equals("New Profile") Then
            NewProfile(InputBox("New Profile Name"))
        End If

        Log("Hit " & b.Text & " for Options=" & c_Caption & " for Profile=" & c_Profile.Text)

        If b.Text.Equals("Cancel") Then
            ' Cancel only hides the form; edited controls keep their text, and nothing is stored
            ' until a later OK.
            c_Parent.Visible = False
        End If
        If b.Text.Equals("OK") Then
            Err = CheckOptions(c_Control)
            ' Any validation message keeps the dialog open and stores nothing.
            If Not Err = "" Then
                MsgBox(Err, MsgBoxStyle.Critical, "Error in Options")
                Exit Sub
            End If
            SaveOptions(c_Control)

            ' Values rereads the store, so the logged text reflects what SaveOptions just wrote,
            ' with the password masked.
            c = Values()
            LogSplit("New Options -> " & c, "|", 80)  'Put this where it would print to log file
            c_Parent.Visible = False
        End If

    End Sub


    Private Sub InitOptions(ByVal Ctl As String)
        ' Example: with the defaults the form is 200 + 140 + 100 = 440 pixels wide.
        c_Parent.Width = TextWidth + LabelWidth + 100
        For Each Control As String In Ctl.Split("|")
            Dim ctl2() As String = Control.Split(",")
            ' A label is placed only when the third field is non-blank; every entry therefore
            ' needs at least three fields, and non-Space entries need a fourth for the default.
            If Not ctl2(2).Trim.Equals("") Then  'View Label
                Dim lbl As New Label
                c_Parent.Controls.Add(lbl)
                lbl.Top = Top - 3
                lbl.TextAlign = ContentAlignment.MiddleRight
                lbl.Left = Left - 5
                lbl.Text = ctl2(2) & ":"
                lbl.Width = LabelWidth
            End If

            Select Case ctl2(0)
                Case "Text", "Number", "TextBrowse"

                    Dim txt As New TextBox
                    c_Parent.Controls.Add(txt)
                    txt.Top = Top
                    txt.Left = Left + LabelWidth
                    txt.Width = TextWidth
                    ' The option name goes in Tag so GetControl can find this box later.
                    txt.Tag = ctl2(1)
                    If ctl2(1).Equals("Password") Then txt.PasswordChar = "*"
                    If ctl2(0).Equals("TextBrowse") Then
                        Dim btn As New Button
                        c_Parent.Controls.Add(btn)
                        btn.Top = Top
                        btn.Left = txt.Left + txt.Width + 20
                        btn.Width = 30
                        btn.Tag = ctl2(1)
                        btn.Text = ".."
                        AddHandler btn.Click, AddressOf btnBrowse_Click
                    End If

                Case "Combo"
                    Dim cbo As New ComboBox
                    c_Parent.Controls.Add(cbo)
                    cbo.Top = Top
                    cbo.Left = Left + LabelWidth
                    cbo.Tag = ctl2(1)
                    cbo.Width = TextWidth

                Case "Check"
                    Dim chk As New CheckBox
                    c_Parent.Controls.Add(chk)
                    chk.Top = Top
                    chk.Left = Left + LabelWidth
                    ' Check entries need a fifth field for the box text.
                    chk.Text = ctl2(4)
                    chk.CheckAlign = ContentAlignment.MiddleLeft

                    chk.Width = TextWidth
                    chk.Tag = ctl2(1)

                Case "Space"
                    ' The later Top increment adds Height back, so a Space leaves a net half row:
                    ' with Height 25, Top moves by 25 - 12 = 13 pixels.
                    Top = Top - Height \ 2

            End Select
            If Not ctl2(0) = "Space" Then  'Set up as defaults
                ' Seeds 'Default-<name>' with the stored value or, the first time, the entry's
                ' default, so a Default profile exists; the Profile entry is stored under its bare
                ' name.
                If Not ctl2(1).Equals("Profile") Then ctl2(1) = "Default-" & ctl2(1)
                ' 'me' as a TextBrowse default stands for the application's own folder.
                If ctl2(0) = "TextBrowse" And ctl2(3) = "me" Then
                    ctl2(3) = My.Application.Info.DirectoryPath
                End If
                ctl2(3) = GetSetting(AppName, Section, ctl2(1), ctl2(3))
                SaveSetting(AppName, Section, ctl2(1), ctl2(3))
            End If

            Top = Top + Height
        Next

        Dim xStart As Integer
        xStart = Left + 60
        ' Three buttons 70 wide, 80 pixels apart, 15 pixels below the last row.
        For Each x As String In InitArray("OK", "Cancel", "New Profile")
            Dim btnControl As New Button
            c_Parent.Controls.Add(btnControl)
            btnControl.Top = Top + 15
            btnControl.Left = xStart
            xStart += 80
            btnControl.Width = 70
            btnControl.Text = x
            AddHandler btnControl.Click, AddressOf btnControl_Click
        Next
        c_Parent.Height = Top + 80

        'Load options
        GetOptions(Ctl, False)
        ' c_Profile exists only after GetOptions has met the Profile combo, so this assignment
        ' must follow it.
        c_ActiveProfile = c_Profile.Text

    End Sub

    Public Sub OptionValid(ByVal Opt As String)
        For Each x As String In c_Control.Split("|")
            ' Linear scan over the entries; the match is case-insensitive under Option Compare
            ' Text.
            If x.Split(",")(1) = Opt Then
                Return
            End If
        Next
        Log("Invalid Option=" & Opt & " was requested")
        ' Opt lets this propagate, while IntOpt, BoolOpt and SetOption catch it.
        Throw New Exception("Invalid Option Requested ->" & Opt)

    End Sub

    Private Function CheckOptions(ByVal Ctl As String) As String
        Dim c As Control
        Dim Err As String = ""

        For Each ctlx As String In Ctl.Split("|")
            Dim x() As String = ctlx.Split(",")
            c = GetControl(x(1))
            If c Is Nothing Then
                Continue For
            End If
            Select Case x(0)
                Case "Number"
                    ' Messages accumulate one per line, so the user sees every problem at once.
                    If Not IsNumeric(c.Text) Then Err &= "Option: " & x(2) & " - is not a number -->" & c.Text & vbNewLine
                Case "Text"

                Case "TextBrowse"
                    ' The trimmed path is written back into the box, so the saved value is
                    ' trimmed; an empty box passes.
                    c.Text = c.Text.Trim
                    If c.Text = "" Then Continue For
                    If Not Directory.Exists(c.Text) Then Err &= "Option: " & x(2) & " - is not a valid Directory -->" & c.Text & vbNewLine

                Case "Combo"

                Case "Check"

            End Select


        Next
        ' Removes the final two-character vbNewLine; with no errors the caller checks for an empty
        ' result.
        Return RemoveLast(Err, 2)
    End Function

    Private Sub SaveOptions(ByVal Ctl As String)
        Dim c As Control
        Dim xc, cx As String
        ' The combo's text becomes the active profile, so choosing a profile and pressing OK both
        ' switches to it and stores under it.
        c_ActiveProfile = c_Profile.Text
        c_ActiveProfile = c_Profile.Text
        For Each ctlx As String In Ctl.Split("|")
            Dim x() As String = ctlx.Split(",")
            c = GetControl(x(1))
            If c Is Nothing Then
                Continue For
            End If
            SaveSetting(AppName, Section, "LastProfile", c_ActiveProfile)
            ' Example: with profile 'Lab' the Host box is stored under 'Lab-Host'.
            If Not x(1).Equals("Profile") Then x(1) = c_ActiveProfile & "-" & x(1)

            Select Case x(0)
                Case "Text", "Number", "TextBrowse"  'Direct

                    SaveSetting(AppName, Section, x(1), c.Text)
                Case "Combo"
                    If x(1).Equals("Profile") Then
                        xc = ""
                        ' The whole profile list is stored as one '|'-joined value under Profiles,
                        ' which GetOptions splits back, and why NewProfile strips '|' from names.
                        For Each cx In c_Profile.Items
                            If (ctlx.Trim.Length <> 0) Then
                                xc = xc & cx & "|"
                            End If
                        Next
                        SaveSetting(AppName, Section, "Profiles", RemoveLast(xc))
                    Else
                        SaveSetting(AppName, Section, x(1), c.Text)
                    End If
                Case "Check"
                    SaveSetting(AppName, Section, x(1), CType(c, CheckBox).Checked.ToString)
            End Select

        Next

        If Changed IsNot Nothing Then Changed(c_Profile.Text)
    End Sub

    Private Sub GetOptions(ByVal ctl As String, ByVal Updated As Boolean)
        Dim c As Control
        Dim tProfile As String = ""

        For Each ctlx As String In ctl.Split("|")
            Dim x() As String = ctlx.Split(",")
            c = GetControl(x(1))
            If c Is Nothing Then Continue For

            ' True means the user switched the combo, so that profile is loaded; False uses the
            ' stored LastProfile, falling back to 'Default'.
            If Updated Then
                tProfile = c_Profile.Text
            Else
                tProfile = GetSetting(AppName, Section, "LastProfile", "Default")
            End If
            If Not x(1).Equals("Profile") Then x(1) = tProfile & "-" & x(1)

            Select Case x(0)
                Case "Text", "Number", "TextBrowse"  'Direct
                    c.Text = GetSetting(AppName, Section, x(1), "")
                Case "Combo"
                    ' On a profile switch the profile list is left as it is; the other controls
                    ' are reloaded for the selected profile.
                    If Updated And x(1).Equals("Profile") Then Continue For  'Don't update profiles since might delete one currently
                    If x(1).Equals("Profile") Then
                        c_Profile = c
                        c_Profile.Items.Clear()
                        For Each v As String In Split(GetSetting(AppName, Section, "Profiles", "Default"), "|", -1, CompareMethod.Text)
                            c_Profile.Items.Add(v)
                        Next
                        c_Profile.Text = tProfile
                        RemoveHandler c_Profile.SelectedIndexChanged, AddressOf ProfileChanged
                        ' Removing before adding keeps exactly one ProfileChanged subscription
                        ' across repeated loads.
                        AddHandler c_Profile.SelectedIndexChanged, AddressOf ProfileChanged

                    Else
                        ' Items come from field 3 onward, and field 3 also serves as the default;
                        ' 'Combo,Level,Level,Info,Warn' offers Info and Warn and starts on Info.
                        Dim combosx As Integer = 2
                        CType(c, ComboBox).Items.Clear()
                        For index As Integer = combosx + 1 To x.Length - 1
                            CType(c, ComboBox).Items.Add(x(index))
                        Next
                        c.Text = GetSetting(AppName, Section, x(1), x(3))

                    End If
                Case "Check"
                    CType(c, CheckBox).Checked = CBool(GetSetting(AppName, Section, x(1), "False"))

            End Select

        Next
        ' tProfile stays empty if no entry matched a control.
        If Changed IsNot Nothing Then Changed(tProfile)
    End Sub

    Private Sub NewProfile(ByVal s As String)
        If s.Equals("") Then Exit Sub
        ' '|' is removed because profile names are stored '|'-joined; a name that is empty or only
        ' spaces afterwards is ignored.
        s = s.Replace("|", "")
        If (s.Trim.Length <> 0) Then

            c_Profile.Items.Add(s)
            c_Profile.Text = s
        End If
    End Sub

    Private Function GetControl(ByVal Tag As String) As Control
        Dim xdata As String

        ' An empty tag, as on Space entries, returns Nothing without logging.
        If Tag.Equals("") Then Return Nothing
        For Each c As Control In c_Parent.Controls
            If c.Tag Is Nothing Then Continue For
            xdata = c.Tag.ToString
            If c.Tag.ToString = Tag Then
                Return c
            End If
        Next
        Log("---Error-- Could not Find Control ->" & Tag & "<-")
        Return Nothing
    End Function

End Class
