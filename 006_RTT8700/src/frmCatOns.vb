' Lets the user pick up to eight categories for the tracer named in ActiveRg. The choice is stored
' in the application settings as a space-separated list of numbers, under "CatOns-" plus that
' name. Load checks the items that are already stored.
Option Compare Text
Option Strict On
Option Explicit On
Public Class frmCatOns
    Public ActiveRg As String = ""

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim caton As String = ""
        Dim order As Integer = 0
        Dim s As String
        For Each s In lstCats.CheckedItems
            order += 1
            If order > 8 Then
                ' The ninth checked item stops the loop, and the message shows the eight numbers
                ' kept so far.
                MsgBox("Too Many Cats Specified wll truncate to -->" & caton, MsgBoxStyle.Critical)
                Exit For
            End If
            ' Val keeps the leading number of an item such as "12<tab>desc", so only the number is
            ' saved.
            caton &= CStr(Val(s)) & " "
        Next
        caton = caton.Trim
        Lg.Log("Hit OK for Catons -> Active Cats=<" & caton & ">")
        SaveSetting(AppName, "Setting", "CatOns-" & ActiveRg, caton)
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnClearAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearAll.Click
        Dim i As Integer

        For Each i In lstCats.CheckedIndices
            lstCats.SetItemChecked(i, False)
        Next
    End Sub

    Private Sub frmCatOns_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ln As String
        Dim ind As Integer
        Dim VS As String
        lstCats.Items.Clear()
        ' Padding both the stored list and each number with spaces makes the search match whole
        ' numbers only, so " 3 " is not found inside " 13 ".
        Dim catons As String = " " & GetSetting(AppName, "Setting", "CatOns-" & ActiveRg, "").Trim & " "
        For Each ln In GetCatOnAr()
            ' Each GetCatOnAr line is "number,description", and the item shows both parts joined
            ' by a tab.
            ind = lstCats.Items.Add(ln.Split(","c)(0).Trim & vbTab & ln.Split(","c)(1).Trim)
            VS = " " & ln.Split(","c)(0).Trim & " "
            If InStr(catons, VS, CompareMethod.Text) > 0 Then
                lstCats.SetItemChecked(ind, True)
            End If
        Next
    End Sub

    Private Sub lstCats_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstCats.SelectedIndexChanged
        Dim i As Integer
        i = lstCats.SelectedIndex
        ' Selecting an item flips its check state, so clicking the text also toggles it.
        If Me.lstCats.GetItemChecked(i) = True Then
            Me.lstCats.SetItemChecked(i, False)
        Else
            Me.lstCats.SetItemChecked(i, True)
        End If

    End Sub

    Private Sub btnSetAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim i As Integer
        For i = 0 To (Me.lstCats.Items.Count - 1)
            Me.lstCats.SetItemChecked(i, True)
        Next i
    End Sub

End Class
