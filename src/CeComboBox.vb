' Draws a ComboBox entirely from bitmap resources: OnPaint paints the closed box, and OnDrawItem
' paints list rows and the edit area. The CurMS field links the two halves: the dropdown and mouse
' handlers set it, and OnPaint reads it to choose the highlighted CCB* frame or the plain CCB*0
' frame. Each frame is three slices, fixed-width caps either side of a stretched middle, plus a
' small arrow bitmap. A disabled control uses L2/M2/R2 slices and gray text.
Imports System.Windows.Forms

Public Class CeComboBox
    Inherits ComboBox

    Enum MouseState
        MouseEnter
        MouseDown
        None
    End Enum

    ''' <summary>
    ''' Last state set by the handlers below; OnPaint reads it to pick the frame bitmaps, and it
    ''' starts as None, so the plain frame shows first.
    ''' </summary>
    Private CurMS As CeComboBox.MouseState = CeComboBox.MouseState.None

    ''' <summary>
    ''' UserPaint hands the closed box to OnPaint; OwnerDrawFixed makes the list raise OnDrawItem
    ''' for its rows, all of one height.
    ''' </summary>
    Public Sub New()
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.UserPaint, True)
        Me.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
    End Sub

    Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
        MyBase.OnDrawItem(e)

        Dim g As Graphics = e.Graphics

        ' DrawItemState is a flag set with Selected = 1, so Mod 2 keeps only that bit: Selected
        ' plus Focus is 1 + 16 = 17, and 17 Mod 2 = 1, which counts as selected.
        If (e.State Mod 2) = DrawItemState.Selected Then
            ' Three-slice layout: 3px left cap, Width - 6 middle, 3px right cap, so a 120px row
            ' gets x 0-3, 3-117 and 117-120.
            g.DrawImage(My.Resources.CCBl, e.Bounds.X, e.Bounds.Y, 3, e.Bounds.Height)
            g.DrawImage(My.Resources.CCBm, e.Bounds.X + 3, e.Bounds.Y, e.Bounds.Width - 6, e.Bounds.Height)
            g.DrawImage(My.Resources.CCBr, e.Bounds.X + e.Bounds.Width - 3, e.Bounds.Y, 3, e.Bounds.Height)
        Else
            ' The edit area is found by looking for the ComboBoxEdit flag name in the state's text
            ' form; it is then redrawn over the whole control through its own Graphics, not
            ' e.Bounds.
            If e.State.ToString.IndexOf(DrawItemState.ComboBoxEdit.ToString) >= 0 Then
                Dim g2 As Graphics = Me.CreateGraphics
                If Me.Enabled Then
                    g2.DrawImage(My.Resources.CCBl0, Me.ClientRectangle.X, Me.ClientRectangle.Y, 3, Me.Height)
                    g2.DrawImage(My.Resources.CCBm0, Me.ClientRectangle.X + 3, Me.ClientRectangle.Y, Me.Width - 6, Me.Height)
                    g2.DrawImage(My.Resources.CCBr0, Me.ClientRectangle.X + Me.Width - 3, Me.ClientRectangle.Y, 3, Me.Height)
                    ' (Height - 3) \ 2 centres the 3px arrow by integer division, so a 21px
                    ' control puts it at y 9, 10px in from the right edge.
                    g2.DrawImage(My.Resources.ArrowD, Me.ClientRectangle.X + Me.Width - 10, (Me.Height - 3) \ 2, 5, 3) ' Ajouter la flèche baissée
                    Try
                        g2.DrawString(Me.GetItemText(Me.SelectedItem), Me.Font, Brushes.Black, Me.ClientRectangle.X + 10, Me.ClientRectangle.Y + 3)
                    Catch ex As Exception
                    End Try
                Else
                    g2.DrawImage(My.Resources.L2, Me.ClientRectangle.X, Me.ClientRectangle.Y, 2, Me.Height)
                    g2.DrawImage(My.Resources.M2, Me.ClientRectangle.X + 2, Me.ClientRectangle.Y, Me.Width - 4, Me.Height)
                    g2.DrawImage(My.Resources.R2, Me.ClientRectangle.X + Me.Width - 2, Me.ClientRectangle.Y, 2, Me.Height)
                    g2.DrawImage(My.Resources.ArrowD, Me.ClientRectangle.X + Me.Width - 10, (Me.Height - 3) \ 2, 5, 3)
                    Try
                        g2.DrawString(Me.GetItemText(Me.SelectedItem), Me.Font, Brushes.Gray, Me.ClientRectangle.X + 10, Me.ClientRectangle.Y + 3)
                    Catch ex As Exception
                    End Try
                End If
                ' Exit Sub follows the release of the Graphics created above and skips the
                ' row-text drawing at the end.
                g2.Dispose()
                Exit Sub
            Else
                e.DrawBackground()
            End If
        End If

        ' e.Index is -1 when there is no item to draw; Items(-1) throws and the empty Catch leaves
        ' the row without text.
        Try
            g.DrawString(Me.GetItemText(Me.Items(e.Index)), Me.Font, Brushes.Black, e.Bounds.X + 10, e.Bounds.Y + 1)
        Catch ex As Exception
        End Try

    End Sub


    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        MyBase.OnPaintBackground(e)

        Dim g As Graphics = e.Graphics

        If Me.Enabled Then

            ' MouseDown and MouseEnter draw the same highlighted CCB* slices; only None uses
            ' CCB*0.
            If CurMS = CeComboBox.MouseState.MouseDown Then
                g.DrawImage(My.Resources.CCBl, Me.ClientRectangle.X, Me.ClientRectangle.Y, 3, Me.Height)
                g.DrawImage(My.Resources.CCBm, Me.ClientRectangle.X + 3, Me.ClientRectangle.Y, Me.Width - 6, Me.Height)
                g.DrawImage(My.Resources.CCBr, Me.ClientRectangle.X + Me.Width - 3, Me.ClientRectangle.Y, 3, Me.Height)
                g.DrawImage(My.Resources.ArrowD, Me.ClientRectangle.X + Me.Width - 10, (Me.Height - 3) \ 2, 5, 3) ' Ajouter la flèche baissée
            ElseIf CurMS = CeComboBox.MouseState.MouseEnter Then
                g.DrawImage(My.Resources.CCBl, Me.ClientRectangle.X, Me.ClientRectangle.Y, 3, Me.Height)
                g.DrawImage(My.Resources.CCBm, Me.ClientRectangle.X + 3, Me.ClientRectangle.Y, Me.Width - 6, Me.Height)
                g.DrawImage(My.Resources.CCBr, Me.ClientRectangle.X + Me.Width - 3, Me.ClientRectangle.Y, 3, Me.Height)
                g.DrawImage(My.Resources.ArrowD, Me.ClientRectangle.X + Me.Width - 10, (Me.Height - 3) \ 2, 5, 3) ' Ajouter la flèche baissée
            ElseIf CurMS = CeComboBox.MouseState.None Then
                g.DrawImage(My.Resources.CCBl0, Me.ClientRectangle.X, Me.ClientRectangle.Y, 3, Me.Height)
                g.DrawImage(My.Resources.CCBm0, Me.ClientRectangle.X + 3, Me.ClientRectangle.Y, Me.Width - 6, Me.Height)
                g.DrawImage(My.Resources.CCBr0, Me.ClientRectangle.X + Me.Width - 3, Me.ClientRectangle.Y, 3, Me.Height)
                g.DrawImage(My.Resources.ArrowD, Me.ClientRectangle.X + Me.Width - 10, (Me.Height - 3) \ 2, 5, 3) ' Ajouter la flèche baissée
            End If
            Try
                g.DrawString(Me.GetItemText(Me.SelectedItem), Me.Font, Brushes.Black, Me.ClientRectangle.X + 10, Me.ClientRectangle.Y + 3)
            Catch ex As Exception
            End Try
        Else
            ' Disabled look: 2px caps and a Width - 4 middle, whatever CurMS holds.
            g.DrawImage(My.Resources.L2, Me.ClientRectangle.X, Me.ClientRectangle.Y, 2, Me.Height)
            g.DrawImage(My.Resources.M2, Me.ClientRectangle.X + 2, Me.ClientRectangle.Y, Me.Width - 4, Me.Height)
            g.DrawImage(My.Resources.R2, Me.ClientRectangle.X + Me.Width - 2, Me.ClientRectangle.Y, 2, Me.Height)
            g.DrawImage(My.Resources.ArrowD, Me.ClientRectangle.X + Me.Width - 10, (Me.Height - 3) \ 2, 5, 3)
            Try
                g.DrawString(Me.GetItemText(Me.SelectedItem), Me.Font, Brushes.Gray, Me.ClientRectangle.X + 10, Me.ClientRectangle.Y + 3)
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' No invalidate here; the frame changes on the next repaint.
    ''' </summary>
    Private Sub CeComboBox_DropDown(sender As Object, e As EventArgs) Handles Me.DropDown
        CurMS = CeComboBox.MouseState.MouseDown
    End Sub

    Private Sub CeComboBox_DropDownClosed(sender As Object, e As EventArgs) Handles Me.DropDownClosed
        CurMS = CeComboBox.MouseState.None
        ' Refresh repaints at once, so the plain frame returns as soon as the list closes.
        Me.Refresh()
    End Sub

    Private Sub CeComboBox_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        CurMS = CeComboBox.MouseState.MouseEnter
        Me.Invalidate()
    End Sub

    Private Sub CeComboBox_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        CurMS = CeComboBox.MouseState.None
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Sets hover state on every move without repainting; it may overwrite MouseDown while the list
    ''' is open, which looks the same.
    ''' </summary>
    Private Sub CeComboBox_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        CurMS = CeComboBox.MouseState.MouseEnter
    End Sub
End Class
