' Draws a ListView whose selected rows show a rounded bar built from three images: a 3-pixel left
' cap, a stretched middle and a 3-pixel right cap. Column headers get the middle image as
' background, with an orange divider and aligned text. Unselected cells are filled white.
Imports System.Windows.Forms
Imports System.Drawing
Public Class CeListView : Inherits ListView
    ''' <summary>
    ''' Shared by every instance and created once, so each header paint reuses it rather than
    ''' allocating a brush.
    ''' </summary>
    Private Shared ReadOnly HeadBrush As New SolidBrush(Color.FromArgb(21, 66, 139))
    Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawListViewItemEventArgs)
        MyBase.OnDrawItem(e)
        Dim g As Graphics = e.Graphics
        ' Selected is flag value 1, so Mod 2 tests that bit whatever other flags are set; Selected
        ' plus Focused is 17, and 17 Mod 2 = 1.
        If e.State Mod 2 = ListViewItemStates.Selected Then
            ' Each image is inset one pixel at top and bottom so adjacent selected rows stay
            ' visually separate.
            g.DrawImage(My.Resources.CCBl0, e.Bounds.X, e.Bounds.Y + 1, 3, e.Bounds.Height - 2)
            g.DrawImage(My.Resources.CCBm0, e.Bounds.X + 3, e.Bounds.Y + 1, e.Bounds.Width - 3, e.Bounds.Height - 2)
            g.DrawImage(My.Resources.CCBr0, e.Bounds.X + e.Bounds.Width - 3, e.Bounds.Y + 1, 3, e.Bounds.Height - 2)
        End If
    End Sub

    Protected Overrides Sub OnDrawColumnHeader(ByVal e As System.Windows.Forms.DrawListViewColumnHeaderEventArgs)
        MyBase.OnDrawColumnHeader(e)
        ' The background stops one pixel short of the right edge, where the orange divider line is
        ' drawn.
        e.Graphics.DrawImage(My.Resources.CCBm0, e.Bounds.X, e.Bounds.Y, e.Bounds.Width - 1, e.Bounds.Height)
        e.Graphics.DrawLine(Pens.Orange, e.Bounds.Right - 1, e.Bounds.Top, e.Bounds.Right - 1, e.Bounds.Bottom)

        ' Width is capped at 300, so longer captions are measured as wrapped.
        Dim textSize As SizeF = e.Graphics.MeasureString(e.Header.Text, Me.Font, 300)

        If e.Header.TextAlign = HorizontalAlignment.Left Then
            ' Left align the text
            e.Graphics.DrawString( _
                    e.Header.Text, _
                    Me.Font, _
                    HeadBrush, _
                    e.Bounds.X + 4, _
                    e.Bounds.Y + 2)
        ElseIf e.Header.TextAlign = HorizontalAlignment.Right Then
            ' Right align the text
            e.Graphics.DrawString( _
                    e.Header.Text, _
                    Me.Font, _
                    HeadBrush, _
                    e.Bounds.X + e.Bounds.Width - 4 - textSize.Width, _
                    e.Bounds.Y + 2)
        ElseIf e.Header.TextAlign = HorizontalAlignment.Center Then
            ' Center the text
            e.Graphics.DrawString( _
                    e.Header.Text, _
                    Me.Font, _
                    HeadBrush, _
                    e.Bounds.X + (e.Bounds.Width - textSize.Width) / 2, _
                    e.Bounds.Y + 2)
        End If
    End Sub

    Protected Overrides Sub OnDrawSubItem(ByVal e As System.Windows.Forms.DrawListViewSubItemEventArgs)
        MyBase.OnDrawSubItem(e)

        If e.Item.Selected = False Then
            e.Graphics.FillRectangle(Brushes.White, e.Bounds)
        Else
            ' The first column gets the left cap and the last column the right cap, so the cells
            ' of a selected row form one continuous bar.
            Select Case e.ColumnIndex
                Case 0
                    e.Graphics.DrawImage(My.Resources.CCBl0, e.Bounds.X, e.Bounds.Y + 1, 3, e.Bounds.Height - 2)
                    e.Graphics.DrawImage(My.Resources.CCBm0, e.Bounds.X + 3, e.Bounds.Y + 1, e.Bounds.Width - 3, e.Bounds.Height - 2)
                    ' The only column is also the last one, so it gets the right cap as well.
                    If Me.Columns.Count = 1 Then e.Graphics.DrawImage(My.Resources.CCBr0, e.Bounds.X + e.Bounds.Width - 3, e.Bounds.Y + 1, 3, e.Bounds.Height - 2)
                Case Is < Me.Columns.Count - 1
                    e.Graphics.DrawImage(My.Resources.CCBm0, e.Bounds.X, e.Bounds.Y + 1, e.Bounds.Width, e.Bounds.Height - 2)
                Case Else
                    e.Graphics.DrawImage(My.Resources.CCBm0, e.Bounds.X, e.Bounds.Y + 1, e.Bounds.Width - 3, e.Bounds.Height - 2)
                    e.Graphics.DrawImage(My.Resources.CCBr0, e.Bounds.X + e.Bounds.Width - 3, e.Bounds.Y + 1, 3, e.Bounds.Height - 2)
            End Select
        End If
        ' Text is drawn last so the background does not cover it.
        e.DrawText()
    End Sub

    Sub New()
        ' Double buffering reduces flicker while the cells are repainted.
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
    End Sub
End Class
