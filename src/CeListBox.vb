' Draws ListBox rows with bitmap selection bars, plus a Force switch that makes the selected row
' always use the active bar. Row text is the item itself or, when DisplayMember is set, the public
' property of that name read by reflection. OnDrawItem paints rows in normal drawing; DrawSelect
' repaints only the selected row straight onto the control when Force changes.
Imports System.Windows.Forms
Imports System.Reflection

Public Class CeListBox
    Inherits ListBox

    Public Property Force As Boolean
        Get
            Return Force1
        End Get
        Set(value As Boolean)
            ' Repaints the selected row only when the value actually changes.
            If Force1 <> value Then
                Force1 = value
                DrawSelect()
            End If
        End Set
    End Property
    Private Force1 As Boolean

    Friend Sub DrawSelect()
        Dim idx As Integer = SelectedIndex
        If idx = -1 Then Exit Sub

        Dim itemText As String = ""
        If DisplayMember = "" Then
            itemText = Items(idx)
        Else
            ' Public properties are scanned for one named DisplayMember; if none matches, the text
            ' stays empty.
            Dim PIs As PropertyInfo() = Items(idx).GetType.GetProperties()
            For Each PI As PropertyInfo In PIs
                If PI.Name = DisplayMember Then
                    itemText = PI.GetValue(Items(idx), Nothing)
                End If
            Next
        End If

        Dim area As Rectangle = GetItemRectangle(idx)
        Dim g2 As Graphics = Me.CreateGraphics
        g2.FillRectangle(Brushes.White, area)

        ' Inactive L2/M2/R2 bar when Force is off and the list is unfocused or disabled, else the
        ' active CCB*0 bar; both are inset 1px top and bottom, so a 20px row gets an 18px bar.
        If Not Force AndAlso (Not Focused OrElse Not Enabled) Then
            g2.DrawImage(My.Resources.L2, area.X, area.Y + 1, 2, area.Height - 2)
            g2.DrawImage(My.Resources.M2, area.X + 2, area.Y + 1, area.Width - 2, area.Height - 2)
            g2.DrawImage(My.Resources.R2, area.X + area.Width - 2, area.Y + 1, 2, area.Height - 2)
        Else
            g2.DrawImage(My.Resources.CCBl0, area.X, area.Y + 1, 3, area.Height - 2)
            g2.DrawImage(My.Resources.CCBm0, area.X + 3, area.Y + 1, area.Width - 3, area.Height - 2)
            g2.DrawImage(My.Resources.CCBr0, area.X + area.Width - 3, area.Y + 1, 3, area.Height - 2)
        End If
        g2.DrawString(itemText, Font, Brushes.Black, area.Left + 1, area.Top + 1)
        g2.Dispose()
    End Sub

    Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
        ' The empty Catch covers the whole body, so a bad index such as -1 on an empty list leaves
        ' the row undrawn.
        Try
            Dim itemText As String = ""
            If DisplayMember = "" Then
                itemText = Items(e.Index)
            Else
                Dim PIs As PropertyInfo() = Items(e.Index).GetType.GetProperties()
                For Each PI As PropertyInfo In PIs
                    If PI.Name = DisplayMember Then
                        itemText = PI.GetValue(Items(e.Index), Nothing)
                    End If
                Next
            End If

            MyBase.OnDrawItem(e)
            Dim g As Graphics = e.Graphics

            ' Mod 2 isolates the Selected flag (value 1).
            If (e.State Mod 2) = DrawItemState.Selected Then
                If Not Force AndAlso (Not Focused OrElse Not Enabled) Then
                    g.DrawImage(My.Resources.L2, e.Bounds.X, e.Bounds.Y + 1, 2, e.Bounds.Height - 2)
                    g.DrawImage(My.Resources.M2, e.Bounds.X + 2, e.Bounds.Y + 1, e.Bounds.Width - 2, e.Bounds.Height - 2)
                    g.DrawImage(My.Resources.R2, e.Bounds.X + e.Bounds.Width - 2, e.Bounds.Y + 1, 2, e.Bounds.Height - 2)
                Else
                    g.DrawImage(My.Resources.CCBl0, e.Bounds.X, e.Bounds.Y + 1, 3, e.Bounds.Height - 2)
                    g.DrawImage(My.Resources.CCBm0, e.Bounds.X + 3, e.Bounds.Y + 1, e.Bounds.Width - 3, e.Bounds.Height - 2)
                    ' The middle slice reaches the row's right edge; the right cap is drawn after
                    ' it and covers the middle's last 3px.
                    g.DrawImage(My.Resources.CCBr0, e.Bounds.X + e.Bounds.Width - 3, e.Bounds.Y + 1, 3, e.Bounds.Height - 2)
                End If
            Else
                e.DrawBackground()
            End If
            g.DrawString(itemText, Font, Brushes.Black, e.Bounds.Left + 1, e.Bounds.Top + 1)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        ItemHeight = 20
    End Sub
End Class
