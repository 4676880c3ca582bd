' Tree view with checkboxes that draws each node normally, then hides the checkbox of nodes whose
' tag is "NoCheckBox"; Option Compare Text makes that tag match case-insensitive.
Option Compare Text
Imports System.Drawing

Public Class MyTreeView
    Inherits TreeView
    Public Sub New()
        MyBase.DrawMode = TreeViewDrawMode.OwnerDrawText
        MyBase.CheckBoxes = True
    End Sub

    Protected Overrides Sub OnDrawNode(ByVal e As DrawTreeNodeEventArgs)
        e.DrawDefault = True
        MyBase.OnDrawNode(e)

        If If(e.Node.Tag, "").ToString() = "NoCheckBox" Then
            Using brush As New SolidBrush(MyBase.BackColor)
                ' Covers a 16-pixel strip left of the node's text bounds with the control's back
                ' colour.
                e.Graphics.FillRectangle(brush, e.Bounds.Left - 16, e.Bounds.Top, 16, e.Bounds.Height)
            End Using
        End If
    End Sub
End Class
