' Options dialog that shows the stored "options" settings in its controls, lets the user edit them
' and saves them back. On load the stored table is kept in origHT and shown, or defaults are shown
' when it is empty. OK runs the numeric check and the file-minutes range check, asks for
' confirmation only when the ring buffer is newly switched on, then saves every control and
' refreshes LogOpts. Cancel closes without saving.
Option Compare Text

Public Class frmOptions

    Dim origHT As System.Collections.Hashtable

    Private Sub frmOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        origHT = GetOptions("options")
        HTtoForm(origHT)
        ' A stored capture folder that no longer exists is replaced by LogPath, so the form never
        ' shows a missing folder.
        If (Not System.IO.Directory.Exists(txtCaptureDirectory.Text)) Then txtCaptureDirectory.Text = LogPath
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim newHT As Hashtable
        If Not ParmsValid() Then Exit Sub

        If chkNextFileMinutes.Checked Then
            ' Val returns a Double that is converted to Integer, so "15.6" becomes 16 and is
            ' written back to the box.
            Dim mins As Integer = Val(txtNextFileMinutes.Text)
            If (mins <= 0) Or (mins >= 120) Then
                MsgBox("File Minutes must be greater than 0 but less than 120 Mintutes", MsgBoxStyle.Critical, "Please Correct")
                Exit Sub
            Else
                txtNextFileMinutes.Text = mins
            End If
        End If

        If chkRingBuffer.Checked Then
            ' Compared with the value stored when the form opened, so the warning appears only
            ' when turning the ring buffer on, not when it was already on.
            If Not CBool(origHT("chkRingBuffer")) Then
                If MsgBox("Setting a Ring Buffer my cause loss of existing trace data", MsgBoxStyle.OkCancel, "Are you sure you want to proceed?") = MsgBoxResult.Cancel Then
                    Lg.Log("Cancel Change Ring Files")
                    Exit Sub
                End If
            End If

        End If
        newHT = New Hashtable
        ControlstoHT(newHT, Me)
        SaveOptions(newHT, "options")
        ' LogOpts is reread from the stored options rather than taken from newHT.
        LogOpts = GetOptions("options")
        Lg.Log("Changed Options")
        Lg.Log(newHT)
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnBrowseDirectory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseDirectory.Click
        Dim Dir As String = txtCaptureDirectory.Text
        ' Same LogPath fallback as on load, so the dialog starts in an existing folder.
        If Not System.IO.Directory.Exists(Dir) Then Dir = LogPath
        With FolderBrowserDialog1
            .SelectedPath = Dir
            Dim result As System.Windows.Forms.DialogResult
            result = .ShowDialog()
            ' Cancelling the dialog leaves the text box unchanged.
            If result <> Windows.Forms.DialogResult.OK Then Exit Sub
            If System.IO.Directory.Exists(.SelectedPath) Then
                txtCaptureDirectory.Text = .SelectedPath
                Try
                    ' If this delete throws, the chosen folder text is still kept.
                    DeleteSetting(AppName, "Logging_File")
                Catch
                End Try
            Else
                txtCaptureDirectory.Text = LogPath
            End If
        End With
    End Sub

    Public Function HTtoForm(ByVal ht As Hashtable) As Boolean
        ' An empty table means nothing was saved yet, so defaults are shown instead.
        If ht.Count = 0 Then
            SetDefaults()
            Return False
        End If
        HTtoControls(ht, Me)
    End Function

    Public Sub SetDefaults()
        Dim ht As New Hashtable
        SetDefaultstoStartUpwithPath(ht)
        HTtoControls(ht, Me)
    End Sub

    Public Function ParmsValid() As Boolean
        ' Only these six boxes are checked, and IsNumeric rejects empty text, so a blank field
        ' blocks the save.
        Dim numbers() As TextBox = New TextBox() {txtNextFileMegs, txtNextFileMinutes, txtRingFiles, txtMaxLoggingSize, txtStatusSeconds, txtTimeOffset}
        Dim c As TextBox
        Dim errMessage As String
        For Each c In numbers
            If Not IsNumeric(c.Text) Then
                ' Option Compare Text makes Replace case-insensitive, so "txtRingFiles" is
                ' reported as "RingFiles".
                errMessage = "Field " & Replace(c.Name, "txt", "") & " with value =" & c.Text & " is not numeric"
                MsgBox(errMessage, MsgBoxStyle.Critical, "Invalid Option")
                Return False
            End If
        Next
        Return True
    End Function

End Class
