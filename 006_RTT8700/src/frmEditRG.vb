' Dialog for adding, modifying or deleting an RG, which is a name paired with an IP address. The
' caller sets m_Action, plus m_OrigRGName and m_RGIPAddress for Modify, before the form loads, and
' Load fills the fields from them. OK validates the name pattern, the IP form and uniqueness
' through CheckOption lookups on "RGs". It then stores m_FinalRGName and m_RGIPAddress and passes
' the form to frmMain.AddRGComplete. Option Compare Text makes every string comparison here
' case-insensitive.
Option Compare Text
Imports System.Text.RegularExpressions

Public Class frmEditRG

    ''' <summary>
    ''' Set by the caller before showing. OK switches it to Delete once the user confirms deletion.
    ''' </summary>
    Public m_Action As Action

    Public m_OrigRGName As String
    Public m_FinalRGName As String
    ''' <summary>
    ''' Holds the original address on entry and the trimmed final address after a successful OK. The
    ''' no-change test compares it with the text box.
    ''' </summary>
    Public m_RGIPAddress As String

    Enum Action
        None
        Add
        Modify
        Delete
        Cancel
    End Enum

    Private Sub frmEditRG_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (m_Action = Action.Modify) Then
            txtRGName.Text = m_OrigRGName
            txtRGIPAddress.Text = m_RGIPAddress
            Me.Text = "Modify existing RG for Tracing"
        End If
        If (m_Action = Action.Add) Then
            Me.Text = "Add New RG for Tracing"
            ' With the box hidden, chkDeleteRG stays unchecked, so only Modify can lead to a
            ' delete.
            chkDeleteRG.Visible = False
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        ' Validation
        If txtRGName.Text = "" Or txtRGIPAddress.Text = "" Then
            MsgBox("Please fill in Name and IP Addrees for the RG", vbCritical, "Need Name and IP Address")
        Else
            ' The pattern is anchored and needs at least one character. "rg_1" and "RG-2" pass,
            ' while "rg 1" fails on the space.
            Dim allowed_characters As String = "^[a-zA-Z0-9\-_]+$"
            If Regex.IsMatch(txtRGName.Text, allowed_characters) = False Then
                MsgBox("Only alphanumeric and ""-"" and ""_"" allowed in RG Name field.", vbCritical, "Need Name and IP Address")
                Exit Sub
            End If

            ' A delete still has to pass the name checks above.
            If chkDeleteRG.Checked = True Then
                ' If checkbox is checked, Make sure that really they want to delete
                If (MsgBox("Are you sure that you want to delete RG->" & m_OrigRGName & "?", MsgBoxStyle.OkCancel, "Are you sure?") = MsgBoxResult.Cancel) Then
                    chkDeleteRG.Checked = False
                    Exit Sub
                Else
                    m_Action = Action.Delete
                    Lg.Log("frmRGEdit -- OK Hit with delete for name=" & txtRGName.Text)
                End If
            End If

            ' If there are no changes, nop has been hit - so return
            If (m_OrigRGName = txtRGName.Text And m_RGIPAddress = txtRGIPAddress.Text And chkDeleteRG.Checked = False) Then
                ' Because comparison is case-insensitive, changing only the letter case of the
                ' name counts as no change, so the form closes without calling AddRGComplete.
                Lg.Log("frmRGEdit -- OK Hit with no changes")
                Me.Close()
            Else
                ' A zero result from IPtoUint is taken as malformed. The check is skipped when
                ' deleting.
                If IPtoUint(txtRGIPAddress.Text) = 0 And chkDeleteRG.Checked = False Then
                    MsgBox("The IP Address is not of the form xxx.xxx.xxx.xxx", vbCritical, "Please Correct and try again")
                Else
                    ' Checks to make:
                    ' 1. Is the new name already in use in case of Add or Modify?
                    ' 2. Is the IP Address already in use?
                    If CheckOption("RGs", txtRGName.Text, False) <> "" And txtRGName.Text <> m_OrigRGName Then
                        MsgBox("RG with name " & txtRGName.Text & " exists", vbCritical, "Please correct and try again")
                    Else
                        ' For Add, any CheckOption hit on the address rejects it.
                        If CheckOption("RGs", txtRGIPAddress.Text, True) <> "" And m_Action <> Action.Modify And chkDeleteRG.Checked = False Then
                            MsgBox("IP " & txtRGIPAddress.Text & " already in use", vbCritical, "Please correct and try again")
                        Else
                            ' For Modify, a hit is accepted only when the value CheckOption
                            ' returns equals the RG's original address.
                            If CheckOption("RGs", txtRGIPAddress.Text, True) <> "" And CheckOption("RGs", txtRGIPAddress.Text, True) <> m_RGIPAddress And m_Action = Action.Modify And chkDeleteRG.Checked = False Then
                                MsgBox("IP " & txtRGIPAddress.Text & " already in use", vbCritical, "Please correct and try again")
                            Else
                                ' So at this point, store away the stuff in calling class
                                m_FinalRGName = CleanName(Trim(txtRGName.Text))
                                m_RGIPAddress = Trim(txtRGIPAddress.Text)       ' RGIPAddress is module variable
                                Lg.Log("Add new RG - " & m_FinalRGName & " with address " & m_RGIPAddress)
                                ' The final fields are set first because AddRGComplete receives
                                ' the form itself.
                                frmMain.AddRGComplete(Me)
                                Me.Close()
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        m_Action = Action.Delete
        Me.Close()
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub txtRGIPAddress_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtRGIPAddress.KeyPress
        ' Enter in the address box runs the same validation as OK. The handler never reads its
        ' event arguments, so Nothing is passed.
        If e.KeyChar = Chr(Keys.Enter) Then btnOK_Click(Me, Nothing)
    End Sub

End Class
