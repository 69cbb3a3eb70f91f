Imports System.Windows.Forms

Public Class CeTabControl
    Inherits TabControl

    Public Sub New()
        MyBase.New()
        Me.DrawMode = TabDrawMode.OwnerDrawFixed

        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim TabRect As Rectangle = Me.ClientRectangle

        ' The whole client area is filled first, because with UserPaint the control paints its own
        ' background.
        g.FillRectangle(SystemBrushes.Control, TabRect)
        Dim TotalTabs As Integer = Me.TabPages.Count - 1

        For i As Integer = 0 To TotalTabs
            TabRect = Me.GetTabRect(i)
            Dim ThisTab As TabPage = Me.TabPages(i)

            If Me.SelectedIndex = i Then
                g.DrawImage(My.Resources.CCBl, TabRect.X, TabRect.Y, 3, TabRect.Height)
                ' The middle tile spans X + 3 to X + W - 5 and the right cap ends at X + W - 2.
                ' With W = 60 the tab covers 0..58.
                g.DrawImage(My.Resources.CCBm, TabRect.X + 3, TabRect.Y, TabRect.Width - 8, TabRect.Height)
                g.DrawImage(My.Resources.CCBr, TabRect.X + TabRect.Width - 5, TabRect.Y, 3, TabRect.Height)
            Else
                g.DrawImage(My.Resources.CCBl0, TabRect.X, TabRect.Y, 3, TabRect.Height)
                g.DrawImage(My.Resources.CCBm0, TabRect.X + 3, TabRect.Y, TabRect.Width - 8, TabRect.Height)
                g.DrawImage(My.Resources.CCBr0, TabRect.X + TabRect.Width - 5, TabRect.Y, 3, TabRect.Height)
            End If
            g.DrawRectangle(Pens.Orange, New Rectangle(Me.GetTabRect(0).X, TabRect.Height + 1, ThisTab.Width + Me.GetTabRect(0).X, ThisTab.Bounds.Height + Me.GetTabRect(0).X + 2))

            g.DrawString(ThisTab.Text, Me.Font, Brushes.Black, TabRect.X + 2, TabRect.Y + 2)
        Next


        ' The selected tab's underline is drawn in a second pass, after all tiles, so no later
        ' tile covers it.
        For i As Integer = 0 To TotalTabs
            TabRect = Me.GetTabRect(i)
            If Me.SelectedIndex = i Then
                g.DrawLine(Pens.Orange, TabRect.X + 1, TabRect.Y + TabRect.Height - 1, TabRect.X + TabRect.Width - 4, TabRect.Y + TabRect.Height - 1)
            End If

        Next

        ' The Paint event is raised after the custom drawing.
        MyBase.OnPaint(e)
    End Sub
End Class

Public Class CeTextbox
    Inherits TextBox

    Private Const WM_NCPAINT As Integer = &H85
    Private Const WM_PAINT As Integer = &HF

    Private m_BorderColor As Color = Color.Orange

    Private Declare Function GetWindowDC Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Function ReleaseDC Lib "user32" (ByVal hwnd As Integer, ByVal hdc As Integer) As Integer

    Public Sub New()
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim hdc As Integer
        Dim g As Graphics
        Dim p As Pen
        ' Default painting runs first so the border is drawn over it.
        MyBase.WndProc(m)

        If m.Msg = WM_NCPAINT OrElse m.Msg = WM_PAINT Then
            p = New Pen(Me.BorderColor)

            ' The window DC covers the non-client area, so 0,0 is the outer corner where the fixed
            ' single border sits.
            hdc = GetWindowDC(m.HWnd)
            g = Graphics.FromHdc(hdc)

            ' A disabled box is always gray, whatever BorderColor holds.
            If Me.Enabled Then
                g.DrawRectangle(p, 0, 0, Me.Width - 1, Me.Height - 1)
            Else
                g.DrawRectangle(Pens.Gray, 0, 0, Me.Width - 1, Me.Height - 1)
            End If


            ReleaseDC(m.HWnd, hdc)
            g.Dispose()
            p.Dispose()
        End If

    End Sub

    Public Property BorderColor() As Color
        Get
            Return m_BorderColor
        End Get
        Set(ByVal value As Color)
            m_BorderColor = value
            ' Refresh repaints at once, so the hover colour changes show as soon as the mouse
            ' enters or leaves.
            Me.Refresh()
        End Set
    End Property

    Private Sub CeTextbox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        BorderColor = Color.OrangeRed
    End Sub

    Private Sub CeTextbox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        BorderColor = Color.Orange
    End Sub
End Class

Public Class CeTrackBar
    Inherits TrackBar

#Region "Variables"
    Private BarPos As Point
    Enum MouseState
        MouseEnter
        MouseDown
        None
    End Enum

    Private CurMS As MouseState = MouseState.None
#End Region

#Region "Constructor"
    Public Sub New()

        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
    End Sub
#End Region
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics

        g.DrawLine(Pens.Orange, 9, CInt(Me.Height / 2), Me.Width - 9, CInt(Me.Height / 2))

        Select Case CurMS
            Case MouseState.None
                g.DrawImage(My.Resources.NM0, BarPos.X, BarPos.Y, 9, 14)

            Case MouseState.MouseEnter
                g.DrawImage(My.Resources.NM1, BarPos.X, BarPos.Y, 9, 14)
        End Select

    End Sub

#Region "Events"
    Private Sub CeTrackBar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' The hit box is 9 by 14 px from BarPos, the size the thumb is drawn at. Any point outside
        ' it sets None.
        If e.Y - BarPos.Y <= 14 Then
            If e.Y - BarPos.Y >= 0 Then
                If e.X - BarPos.X <= 9 Then
                    If e.X - BarPos.X >= 0 Then
                        CurMS = MouseState.MouseEnter
                    Else
                        CurMS = MouseState.None
                    End If
                Else
                    CurMS = MouseState.None
                End If
            Else
                CurMS = MouseState.None
            End If
        Else
            CurMS = MouseState.None
        End If
        Refresh()
    End Sub

    Private Sub CeTrackBar_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        ' The thumb's left edge runs from 9 to Width - 18, so its 9 px image ends at Width - 9,
        ' where the track line ends. Example: Value 50 in 0..100, Width 127 gives 0.5 * 100 + 9 =
        ' 59.
        BarPos.X = CInt(((Me.Value - Me.Minimum) / (Me.Maximum - Me.Minimum)) * (Me.Width - 27)) + 9
        BarPos.Y = CInt(Me.Height / 2) - 6
    End Sub

    Private Sub CeTrackBar_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ValueChanged
        ' Only X depends on Value. Y changes only with height.
        BarPos.X = CInt(((Me.Value - Me.Minimum) / (Me.Maximum - Me.Minimum)) * (Me.Width - 27)) + 9
        Refresh()
    End Sub
#End Region
End Class
