' Replaces the system look of Windows Forms buttons and a check box with bitmap skins. CeButton
' records the pointer state in CurMS from its own mouse and focus handlers and paints a
' three-slice skin chosen by that state. Its text is centred using TxtS, which is re-measured
' whenever Text or Font changes. CeCheckButton reuses CeButton's state, shared bitmaps and TxtS,
' toggles Checked on each Click and lays a translucent tint over the skin while checked.
' CeCheckBox is separate: it picks one of seven 13 by 13 glyphs from Checked, Enabled and its own
' mouse state.
Imports System.Drawing.Drawing2D

Public Class CeCheckButton
    Inherits CeButton

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Because the event is Shared, one subscription hears every CeCheckButton, and handlers tell
    ''' the buttons apart by Sender.
    ''' </summary>
    Public Shared Event CheckedChanged(ByVal Sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Public backing field for Checked. Writing it directly changes the tint at the next paint but
    ''' neither refreshes nor raises CheckedChanged.
    ''' </summary>
    Public Checked1 As Boolean = False
    ''' <summary>
    ''' One brush with alpha 120 is shared by all instances, so the skin shows through the tint. No
    ''' instance owns it.
    ''' </summary>
    Private Shared ReadOnly Tint As New SolidBrush(Color.FromArgb(120, 250, 140, 180))
    Public Property Checked() As Boolean
        Get
            Return Checked1
        End Get
        Set(ByVal value As Boolean)
            ' Assigning the current value does nothing, so CheckedChanged fires only on a real
            ' change, after the repaint.
            If Checked <> value Then
                Checked1 = value
                Me.Refresh()
                RaiseEvent CheckedChanged(Me, New EventArgs)
            End If
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        ' MyBase.OnPaint is CeButton's painter. Whatever it and any Paint handlers draw is wiped
        ' by the Clear below and redrawn here with the tint added.
        MyBase.OnPaint(pevent)

        Dim G As Graphics = pevent.Graphics
        G.Clear(Me.BackColor)
        If Me.Enabled Then
            Select Case Me.CurMS
                Case CeButton.MouseState.MouseEnter
                    ' Fixed 3 px caps sit on either side of a stretched middle. For Width 75, the
                    ' left cap covers x 0 to 3, the middle 3 to 72 (69 px) and the right cap 72 to
                    ' 75.
                    G.DrawImage(CCBl, Me.ClientRectangle.X, Me.ClientRectangle.Y, 3, Me.Height)
                    G.DrawImage(CCBm, Me.ClientRectangle.X + 3, Me.ClientRectangle.Y, Me.Width - 6, Me.Height)
                    G.DrawImage(CCBr, Me.ClientRectangle.X + Me.Width - 3, Me.ClientRectangle.Y, 3, Me.Height)
                Case CeButton.MouseState.MouseDown
                    G.DrawImage(CCBl1, Me.ClientRectangle.X, Me.ClientRectangle.Y, 3, Me.Height)
                    G.DrawImage(CCBm1, Me.ClientRectangle.X + 3, Me.ClientRectangle.Y, Me.Width - 6, Me.Height)
                    G.DrawImage(CCBr1, Me.ClientRectangle.X + Me.Width - 3, Me.ClientRectangle.Y, 3, Me.Height)
                Case CeButton.MouseState.None
                    G.DrawImage(CCBl0, Me.ClientRectangle.X, Me.ClientRectangle.Y, 3, Me.Height)
                    G.DrawImage(CCBm0, Me.ClientRectangle.X + 3, Me.ClientRectangle.Y, Me.Width - 6, Me.Height)
                    G.DrawImage(CCBr0, Me.ClientRectangle.X + Me.Width - 3, Me.ClientRectangle.Y, 3, Me.Height)
            End Select
            ' The tint is inset 2 px on every side, so a 75 by 23 button gets a 71 by 19 rectangle
            ' at (2, 2).
            If Checked1 Then G.FillRectangle(Tint, 2, 2, Me.Width - 4, Me.Height - 4)
            Using B As New SolidBrush(Me.ForeColor)
                G.DrawString(Me.Text, Me.Font, B, (Me.Width - TxtS.Width) / 2, (Me.Height - TxtS.Height) / 2)
            End Using
        Else
            ' The disabled skin uses 2 px caps, so its middle stretches over Width - 4.
            G.DrawImage(L2, Me.ClientRectangle.X, Me.ClientRectangle.Y, 2, Me.Height)
            G.DrawImage(M2, Me.ClientRectangle.X + 2, Me.ClientRectangle.Y, Me.Width - 4, Me.Height)
            G.DrawImage(R2, Me.ClientRectangle.X + Me.Width - 2, Me.ClientRectangle.Y, 2, Me.Height)
            If Checked1 Then G.FillRectangle(Tint, 2, 2, Me.Width - 4, Me.Height - 4)
            G.DrawString(Me.Text, Me.Font, Brushes.Gray, (Me.Width - TxtS.Width) / 2, (Me.Height - TxtS.Height) / 2)
        End If

        ' The image is centred with integer division and drawn over the text. A 16 px image on a
        ' 75 px button starts at (75 - 16) \ 2 = 29.
        If Not Me.Image Is Nothing Then
            G.DrawImage(Me.Image, (Me.Width - Me.Image.Width) \ 2, (Me.Height - Me.Image.Height) \ 2, Me.Image.Width, Me.Image.Height)
        End If
    End Sub

    ''' <summary>
    ''' Anything that raises Click on a Button, including keyboard activation and PerformClick,
    ''' toggles Checked once.
    ''' </summary>
    Public Overridable Sub CeCheckButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Click
        Checked = Not Checked
    End Sub
End Class

Public Class CeCheckBox
    Inherits CheckBox
    ''' <summary>
    ''' The values start at 1, so MESTATE's default of 0 matches no member and paints like NORMAL
    ''' through the Else branches until the pointer first enters.
    ''' </summary>
    Private Enum State As Integer
        NORMAL = 1
        HOVER = 2
        DOWN = 3
    End Enum
    Sub New()
        With Me
            .SetStyle(ControlStyles.UserPaint, True)
            .SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            .SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
            .SetStyle(ControlStyles.ResizeRedraw, True)
            .SetStyle(ControlStyles.SupportsTransparentBackColor, True)
            .BackColor = Color.FromKnownColor(KnownColor.Control)
            .ForeColor = Color.Black
        End With
    End Sub
    Private MESTATE As State
    ''' <summary>
    ''' Each CeCheckBox loads its own seven bitmaps rather than sharing them like CeButton: checked
    ''' hover, down and normal, the same three unchecked, and one unchecked disabled.
    ''' </summary>
    Private CBCH As Bitmap = My.Resources.CheckBoxCheckHot
    Private CBCD As Bitmap = My.Resources.CheckBoxCheckDN
    Private CBC As Bitmap = My.Resources.CheckBoxCheck

    Private CBUH As Bitmap = My.Resources.CheckBoxUnCheckHot
    Private CBUD As Bitmap = My.Resources.CheckBoxUnCheckDN
    Private CBU As Bitmap = My.Resources.CheckBoxUncheck

    Private CBUU As Bitmap = My.Resources.CheckBoxUncheckUnEnable
    Protected Overloads Overrides Sub OnPaint(ByVal pevent As PaintEventArgs)
        MyBase.OnPaint(pevent)
        MyBase.OnPaintBackground(pevent)
        Dim G As Graphics = pevent.Graphics

        G.Clear(Me.BackColor)
        ' Checked is True for both the Checked and Indeterminate CheckState, so an indeterminate
        ' box shows the checked glyph. This branch ignores Enabled, so a disabled checked box
        ' still follows the mouse state.
        If Checked Then
            If MESTATE = State.HOVER Then
                G.DrawImage(CBCH, 2, 2, 13, 13)
            ElseIf MESTATE = State.DOWN Then
                G.DrawImage(CBCD, 2, 2, 13, 13)
            Else
                G.DrawImage(CBC, 2, 2, 13, 13)
            End If
        Else
            If Me.Enabled Then
                If MESTATE = State.HOVER Then
                    G.DrawImage(CBUH, 2, 2, 13, 13)
                ElseIf MESTATE = State.DOWN Then
                    G.DrawImage(CBUD, 2, 2, 13, 13)
                Else
                    G.DrawImage(CBU, 2, 2, 13, 13)
                End If
            Else
                G.DrawImage(CBUU, 2, 2, 13, 13)
            End If
        End If

        ' Text starts at x 17, just past the 13 px glyph at x 2 plus a 2 px gap. IIf returns
        ' Object, which is converted back to Color for the brush.
        Using B As New SolidBrush(IIf(Me.Enabled, Me.ForeColor, Color.Gray))
            G.DrawString(Me.Text, Me.Font, B, 17, 0)
        End Using
    End Sub
    Protected Overloads Overrides Sub OnMouseEnter(ByVal eventargs As EventArgs)
        ' The mouse overrides only record the state. OnMouseUp alone forces an immediate repaint
        ' with Refresh.
        MESTATE = State.HOVER
        MyBase.OnMouseEnter(eventargs)
    End Sub
    Protected Overloads Overrides Sub OnMouseLeave(ByVal eventargs As EventArgs)
        MyBase.OnMouseLeave(eventargs)
        MESTATE = State.NORMAL
    End Sub
    Protected Overloads Overrides Sub OnMouseDown(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(mevent)
        MESTATE = State.DOWN
    End Sub
    Protected Overloads Overrides Sub OnMouseUp(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(mevent)
        MESTATE = State.HOVER
        Me.Refresh()
    End Sub
End Class

Public Class CeButton
    Inherits Button
    Sub New()
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.UserPaint, True)
    End Sub
    Public Enum MouseState As Integer
        MouseEnter = 0
        MouseDown = 1
        None = 2
    End Enum
    ''' <summary>
    ''' TxtS is set only on TextChanged and FontChanged and stays 0x0 until then, so text is
    ''' drawn from the centre point.
    ''' </summary>
    Friend TxtS As Size
    ''' <summary>
    ''' Friend so that CeCheckButton's painter can read it. It starts as None, so a new button
    ''' paints the idle skin.
    ''' </summary>
    Friend CurMS As MouseState = MouseState.None
    ''' <summary>
    ''' Each read of My.Resources makes a new bitmap, so the skins are read once and shared by
    ''' every button.
    ''' </summary>
    Friend Shared ReadOnly CCBl As Bitmap = My.Resources.CCBl, CCBm As Bitmap = My.Resources.CCBm, CCBr As Bitmap = My.Resources.CCBr
    ''' <summary>
    ''' Suffix 1 is the pressed skin and suffix 0 the idle one, while CCBl, CCBm and CCBr above are
    ''' the hover skin. Each set is a left cap, a stretched middle and a right cap.
    ''' </summary>
    Friend Shared ReadOnly CCBl1 As Bitmap = My.Resources.CCBl1, CCBm1 As Bitmap = My.Resources.CCBm1, CCBr1 As Bitmap = My.Resources.CCBr1
    Friend Shared ReadOnly CCBl0 As Bitmap = My.Resources.CCBl0, CCBm0 As Bitmap = My.Resources.CCBm0, CCBr0 As Bitmap = My.Resources.CCBr0
    ''' <summary>
    ''' Disabled skin. Every button draws from these shared bitmaps, so no single button owns them.
    ''' </summary>
    Friend Shared ReadOnly L2 As Bitmap = My.Resources.L2, M2 As Bitmap = My.Resources.M2, R2 As Bitmap = My.Resources.R2

    Protected Overrides Sub OnPaint(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(pevent)

        Dim G As Graphics = pevent.Graphics
        G.Clear(Me.BackColor)
        If Me.Enabled Then
            Select Case Me.CurMS
                Case MouseState.MouseEnter
                    G.DrawImage(CCBl, Me.ClientRectangle.X, Me.ClientRectangle.Y, 3, Me.Height)
                    G.DrawImage(CCBm, Me.ClientRectangle.X + 3, Me.ClientRectangle.Y, Me.Width - 6, Me.Height)
                    G.DrawImage(CCBr, Me.ClientRectangle.X + Me.Width - 3, Me.ClientRectangle.Y, 3, Me.Height)
                Case MouseState.MouseDown
                    G.DrawImage(CCBl1, Me.ClientRectangle.X, Me.ClientRectangle.Y, 3, Me.Height)
                    G.DrawImage(CCBm1, Me.ClientRectangle.X + 3, Me.ClientRectangle.Y, Me.Width - 6, Me.Height)
                    G.DrawImage(CCBr1, Me.ClientRectangle.X + Me.Width - 3, Me.ClientRectangle.Y, 3, Me.Height)
                Case MouseState.None
                    G.DrawImage(CCBl0, Me.ClientRectangle.X, Me.ClientRectangle.Y, 3, Me.Height)
                    G.DrawImage(CCBm0, Me.ClientRectangle.X + 3, Me.ClientRectangle.Y, Me.Width - 6, Me.Height)
                    G.DrawImage(CCBr0, Me.ClientRectangle.X + Me.Width - 3, Me.ClientRectangle.Y, 3, Me.Height)
            End Select
            Using B As New SolidBrush(Me.ForeColor)
                ' Dividing with / gives a fractional origin: text measured 40 by 15 on a 75 by 23
                ' button starts at (17.5, 4).
                G.DrawString(Me.Text, Me.Font, B, (Me.Width - TxtS.Width) / 2, (Me.Height - TxtS.Height) / 2)
            End Using
        Else
            G.DrawImage(L2, Me.ClientRectangle.X, Me.ClientRectangle.Y, 2, Me.Height)
            G.DrawImage(M2, Me.ClientRectangle.X + 2, Me.ClientRectangle.Y, Me.Width - 4, Me.Height)
            G.DrawImage(R2, Me.ClientRectangle.X + Me.Width - 2, Me.ClientRectangle.Y, 2, Me.Height)
            G.DrawString(Me.Text, Me.Font, Brushes.Gray, (Me.Width - TxtS.Width) / 2, (Me.Height - TxtS.Height) / 2)
        End If

        If Not Me.Image Is Nothing Then
            G.DrawImage(Me.Image, (Me.Width - Me.Image.Width) \ 2, (Me.Height - Me.Image.Height) \ 2, Me.Image.Width, Me.Image.Height)
        End If
    End Sub
#Region " Events "
    ''' <summary>
    ''' Losing focus returns the skin to idle and repaints at once.
    ''' </summary>
    Private Sub CeButton_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        CurMS = MouseState.None
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' MouseDown, MouseEnter and MouseLeave only set CurMS, and the new skin appears at the next
    ''' paint. MouseUp and LostFocus call Refresh to repaint immediately.
    ''' </summary>
    Private Sub CeButton_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        CurMS = MouseState.MouseDown
    End Sub
    Private Sub CeButton_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        CurMS = MouseState.MouseEnter
    End Sub
    Private Sub CeButton_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        CurMS = MouseState.None
    End Sub
    Private Sub CeButton_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        CurMS = MouseState.MouseEnter
        Me.Refresh()
    End Sub
    Private Sub CeButton_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.TextChanged, Me.FontChanged
        Using G As Graphics = Me.CreateGraphics
            ' SizeF.ToSize truncates, so a measured 40.7 by 15.2 becomes 40 by 15. Both painters
            ' centre the text from this size.
            TxtS = G.MeasureString(Me.Text, Me.Font).ToSize
        End Using
    End Sub
#End Region

End Class
