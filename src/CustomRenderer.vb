' A ToolStripRenderer paints menus, drop-downs, toolbar buttons and the overflow button from
' shared images and colors held in Com, and a few small controls draw their own one-pixel borders.
' Highlighted items are drawn in three image pieces: a left piece at its own width, a middle piece
' stretched across the item, and a right piece at its own width. The one piece of state, Hasleft,
' is fixed by the constructor and only changes how drop-down backgrounds are filled. Most
' overrides paint first and then call the base method, so base drawing such as text and arrows
' lands on top.
Imports System.Drawing.Drawing2D

Public Class CeMenuStripRenderer
    Inherits ToolStripRenderer
    Dim Hasleft As Boolean
    ''' <summary>
    ''' Pressed uses the Com.LL, Com.ML, Com.RL set one pixel taller than the item; Selected uses
    ''' the LL2 set at item height. With item width 80 and side pieces 4 wide, the middle is 71 wide
    ''' at x+4 and the right piece starts at x+75, so the band spans x to x+78.
    ''' </summary>
    Protected Overrides Sub OnRenderDropDownButtonBackground(ByVal e As System.Windows.Forms.ToolStripItemRenderEventArgs)
        '绘制背景
        If e.Item.Pressed Then
            e.Graphics.DrawImage(Com.LL, e.ToolStrip.ClientRectangle.X, e.ToolStrip.ClientRectangle.Y, Com.LL.Width, e.Item.Bounds.Height + 1) '左
            e.Graphics.DrawImage(Com.ML, e.ToolStrip.ClientRectangle.X + Com.LL.Width, e.ToolStrip.ClientRectangle.Y, e.Item.Bounds.Width - Com.LL.Width - Com.RL.Width - 1, e.Item.Bounds.Height + 1) '中
            e.Graphics.DrawImage(Com.RL, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - 1 - Com.RL.Width, e.ToolStrip.ClientRectangle.Y, Com.RL.Width, e.Item.Bounds.Height + 1) '右
        ElseIf e.Item.Selected Then
            e.Graphics.DrawImage(Com.LL2, e.ToolStrip.ClientRectangle.X, e.ToolStrip.ClientRectangle.Y, Com.LL2.Width, e.Item.Bounds.Height)
            e.Graphics.DrawImage(Com.ML2, e.ToolStrip.ClientRectangle.X + Com.LL2.Width, e.ToolStrip.ClientRectangle.Y, e.Item.Bounds.Width - Com.LL2.Width - Com.RL2.Width - 1, e.Item.Bounds.Height)
            e.Graphics.DrawImage(Com.RL2, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - 1 - Com.RL2.Width, e.ToolStrip.ClientRectangle.Y, Com.RL2.Width, e.Item.Bounds.Height)
        End If

        MyBase.OnRenderDropDownButtonBackground(e)
    End Sub
    ''' <summary>
    ''' Drop-down separators start at x+28, just right of the 27-pixel left band that
    ''' OnRenderToolStripBackground fills when Hasleft is set.
    ''' </summary>
    Protected Overrides Sub OnRenderSeparator(ByVal e As System.Windows.Forms.ToolStripSeparatorRenderEventArgs)
        Dim ts As ToolStrip
        ts = e.ToolStrip
        If ts.IsDropDown Then
            Using pn As New Pen(Com.RecPen(0), 1)
                e.Graphics.DrawLine(pn, ts.ClientRectangle.X + 28, ts.ClientRectangle.Y + 2, ts.ClientRectangle.Width - 4, ts.ClientRectangle.Y + 2)
            End Using
        Else
            Using pn As New Pen(Com.RecPen(0), 1)
                ' In a horizontal toolbar the separator is a vertical line two pixels in from the
                ' left; other layouts get a horizontal line two pixels down.
                If ts.LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow Then
                    e.Graphics.DrawLine(pn, ts.ClientRectangle.X + 2, ts.ClientRectangle.Y, ts.ClientRectangle.X + 2, ts.ClientRectangle.Height)
                Else
                    e.Graphics.DrawLine(pn, ts.ClientRectangle.X, ts.ClientRectangle.Y + 2, ts.ClientRectangle.Width - 4, ts.ClientRectangle.Y + 2)
                End If
            End Using
        End If
        MyBase.OnRenderSeparator(e)
    End Sub
    ''' <summary>
    ''' Only drop-downs are painted here; other strips are left to the base renderer.
    ''' </summary>
    Protected Overrides Sub OnRenderToolStripBackground(ByVal e As System.Windows.Forms.ToolStripRenderEventArgs)
        Dim ts As ToolStrip
        ts = e.ToolStrip
        If ts.IsDropDown Then '菜单
            ' BackColor is reassigned on every paint, so a value set elsewhere on a drop-down is
            ' overwritten on its next paint.
            ts.BackColor = Com.RecPen(2)
            ' With Hasleft only the 27-pixel left band is filled, leaving the rest to BackColor;
            ' without it the whole client area takes Com.BBclr.
            If Hasleft Then
                Using br As New SolidBrush(Com.RecPen(1))
                    e.Graphics.FillRectangle(br, ts.ClientRectangle.X, ts.ClientRectangle.Y, 27, ts.ClientRectangle.Height - 1)
                End Using
            Else
                Using br As New SolidBrush(Com.BBclr)
                    e.Graphics.FillRectangle(br, ts.ClientRectangle.X, ts.ClientRectangle.Y, ts.ClientRectangle.Width, ts.ClientRectangle.Height)
                End Using
            End If
            Using pn As New Pen(Com.RecPen(0), 1)
                ' Width and height are reduced by one because DrawRectangle covers one pixel more
                ' than its size, which keeps the right and bottom edges inside the strip.
                e.Graphics.DrawRectangle(pn, ts.ClientRectangle.X, ts.ClientRectangle.Y, ts.ClientRectangle.Width - 1, ts.ClientRectangle.Height - 1)
            End Using
        End If
        MyBase.OnRenderToolStripBackground(e)
    End Sub
    Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As System.Windows.Forms.ToolStripItemRenderEventArgs)
        Dim Ite As ToolStripItem
        Ite = e.Item
        ' ForeColor is reset on every paint, so an item that stops being pressed or selected
        ' returns to Com.Rm_Color(0) and does not keep the highlight color.
        Ite.ForeColor = Com.Rm_Color(0)
        ' An item whose Tag is "T" always gets a flat fill in Com.RecPen(1), whatever its pressed
        ' or selected state.
        If Ite.Tag = "T" Then
            Using br As New System.Drawing.SolidBrush(Com.RecPen(1))
                e.Graphics.FillRectangle(br, e.ToolStrip.ClientRectangle.X + 2, e.ToolStrip.ClientRectangle.Y, e.Item.Bounds.Width - 4, e.Item.Bounds.Height)
            End Using
        Else
            If Ite.Pressed Then
                ' The cast to ContextMenuStrip fails for other drop-downs, and the catch reads
                ' Opacity through ToolStripDropDown instead; the highlight text color is used only
                ' when the drop-down is fully opaque.
                Try
                    If CType(e.ToolStrip, ContextMenuStrip).Opacity = 1 Then
                        Ite.ForeColor = Com.Rm_Color(1)
                    End If
                Catch ex As Exception
                    If CType(e.ToolStrip, ToolStripDropDown).Opacity = 1 Then
                        Ite.ForeColor = Com.Rm_Color(1)
                    End If
                End Try
                ' Menu pieces are inset two pixels from each side, so for an item 100 wide with
                ' side pieces 4 wide the middle is 88 wide and the right piece starts at x+94.
                e.Graphics.DrawImage(Com.LL, e.ToolStrip.ClientRectangle.X + 2, e.ToolStrip.ClientRectangle.Y, Com.LL.Width, e.Item.Bounds.Height)
                e.Graphics.DrawImage(Com.ML, e.ToolStrip.ClientRectangle.X + 2 + Com.LL.Width, e.ToolStrip.ClientRectangle.Y, e.Item.Bounds.Width - 4 - Com.LL.Width - Com.RL.Width, e.Item.Bounds.Height)
                e.Graphics.DrawImage(Com.RL, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - 2 - Com.RL.Width, e.ToolStrip.ClientRectangle.Y, Com.RL.Width, e.Item.Bounds.Height)
            ElseIf e.Item.Selected Then
                Try
                    If CType(e.ToolStrip, ContextMenuStrip).Opacity = 1 Then
                        Ite.ForeColor = Com.Rm_Color(1)
                    End If
                Catch ex As Exception
                    If CType(e.ToolStrip, ToolStripDropDown).Opacity = 1 Then
                        Ite.ForeColor = Com.Rm_Color(1)
                    End If
                End Try
                e.Graphics.DrawImage(Com.LL2, e.ToolStrip.ClientRectangle.X + 2, e.ToolStrip.ClientRectangle.Y, Com.LL2.Width, e.Item.Bounds.Height)
                e.Graphics.DrawImage(Com.ML2, e.ToolStrip.ClientRectangle.X + 2 + Com.LL2.Width, e.ToolStrip.ClientRectangle.Y, e.Item.Bounds.Width - 4 - Com.LL2.Width - Com.RL2.Width, e.Item.Bounds.Height)
                e.Graphics.DrawImage(Com.RL2, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - 2 - Com.RL2.Width, e.ToolStrip.ClientRectangle.Y, Com.RL2.Width, e.Item.Bounds.Height)
            End If
        End If
        MyBase.OnRenderMenuItemBackground(e)
    End Sub
    ''' <summary>
    ''' The connected image-margin area gets the same Com.RecPen(1) fill as the drop-down left band,
    ''' so the two read as one strip.
    ''' </summary>
    Protected Overrides Sub OnRenderImageMargin(ByVal e As System.Windows.Forms.ToolStripRenderEventArgs)
        Using br As New SolidBrush(Com.RecPen(1))
            e.Graphics.FillRectangle(br, e.ConnectedArea)
        End Using
        MyBase.OnRenderImageMargin(e)
    End Sub

    ''' <summary>
    ''' Two layers are drawn: first by pressed or selected state, then, if Checked, a second layer
    ''' over it. A close-button item uses the LL set when ActiveDoc is true and the LL2 set
    ''' otherwise; plain buttons use LL when pressed.
    ''' </summary>
    Protected Overrides Sub OnRenderButtonBackground(ByVal e As System.Windows.Forms.ToolStripItemRenderEventArgs)
        Dim b As ToolStripButton
        b = e.Item
        If b.Pressed Then
            If TypeOf b Is ToolstripButtonWithCloseButton Then
                If CType(b, ToolstripButtonWithCloseButton).ActiveDoc Then
                    e.Graphics.DrawImage(Com.LL, e.ToolStrip.ClientRectangle.X + 1, e.ToolStrip.ClientRectangle.Y, Com.LL.Width, e.Item.Bounds.Height)
                    e.Graphics.DrawImage(Com.ML, e.ToolStrip.ClientRectangle.X + 1 + Com.LL.Width, e.ToolStrip.ClientRectangle.Y, e.Item.Bounds.Width - 2 - Com.LL.Width - Com.RL.Width, e.Item.Bounds.Height)
                    e.Graphics.DrawImage(Com.RL, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - 1 - Com.RL.Width, e.ToolStrip.ClientRectangle.Y, Com.RL.Width, e.Item.Bounds.Height)
                Else
                    e.Graphics.DrawImage(Com.LL2, e.ToolStrip.ClientRectangle.X + 1, e.ToolStrip.ClientRectangle.Y, Com.LL2.Width, e.Item.Bounds.Height)
                    e.Graphics.DrawImage(Com.ML2, e.ToolStrip.ClientRectangle.X + 1 + Com.LL2.Width, e.ToolStrip.ClientRectangle.Y, e.Item.Bounds.Width - 2 - Com.LL2.Width - Com.RL2.Width, e.Item.Bounds.Height)
                    e.Graphics.DrawImage(Com.RL2, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - 1 - Com.RL2.Width, e.ToolStrip.ClientRectangle.Y, Com.RL2.Width, e.Item.Bounds.Height)
                End If
            Else
                e.Graphics.DrawImage(Com.LL, e.ToolStrip.ClientRectangle.X + 1, e.ToolStrip.ClientRectangle.Y, Com.LL.Width, e.Item.Bounds.Height)
                e.Graphics.DrawImage(Com.ML, e.ToolStrip.ClientRectangle.X + 1 + Com.LL.Width, e.ToolStrip.ClientRectangle.Y, e.Item.Bounds.Width - 2 - Com.LL.Width - Com.RL.Width, e.Item.Bounds.Height)
                e.Graphics.DrawImage(Com.RL, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - 1 - Com.RL.Width, e.ToolStrip.ClientRectangle.Y, Com.RL.Width, e.Item.Bounds.Height)
            End If
        ElseIf b.Selected Then
            e.Graphics.DrawImage(Com.LL2, e.ToolStrip.ClientRectangle.X + 1, e.ToolStrip.ClientRectangle.Y, Com.LL2.Width, e.Item.Bounds.Height)
            e.Graphics.DrawImage(Com.ML2, e.ToolStrip.ClientRectangle.X + 1 + Com.LL2.Width, e.ToolStrip.ClientRectangle.Y, e.Item.Bounds.Width - 2 - Com.LL2.Width - Com.RL2.Width, e.Item.Bounds.Height)
            e.Graphics.DrawImage(Com.RL2, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - 1 - Com.RL2.Width, e.ToolStrip.ClientRectangle.Y, Com.RL2.Width, e.Item.Bounds.Height)
        End If

        ' Because this block runs after the pressed and selected block, a checked button shows its
        ' checked look even while hovered.
        If b.Checked Then
            If TypeOf b Is ToolstripButtonWithCloseButton Then
                Dim tb As ToolstripButtonWithCloseButton
                tb = b
                If tb.ActiveDoc Then
                    e.Graphics.DrawImage(Com.LL, e.ToolStrip.ClientRectangle.X + 1, e.ToolStrip.ClientRectangle.Y, Com.LL.Width, e.Item.Bounds.Height)
                    e.Graphics.DrawImage(Com.ML, e.ToolStrip.ClientRectangle.X + 1 + Com.LL.Width, e.ToolStrip.ClientRectangle.Y, e.Item.Bounds.Width - 2 - Com.LL.Width - Com.RL.Width, e.Item.Bounds.Height)
                    e.Graphics.DrawImage(Com.RL, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - 1 - Com.RL.Width, e.ToolStrip.ClientRectangle.Y, Com.RL.Width, e.Item.Bounds.Height)
                Else
                    e.Graphics.DrawImage(Com.LL2, e.ToolStrip.ClientRectangle.X + 1, e.ToolStrip.ClientRectangle.Y, Com.LL2.Width, e.Item.Bounds.Height)
                    e.Graphics.DrawImage(Com.ML2, e.ToolStrip.ClientRectangle.X + 1 + Com.LL2.Width, e.ToolStrip.ClientRectangle.Y, e.Item.Bounds.Width - 2 - Com.LL2.Width - Com.RL2.Width, e.Item.Bounds.Height)
                    e.Graphics.DrawImage(Com.RL2, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - 1 - Com.RL2.Width, e.ToolStrip.ClientRectangle.Y, Com.RL2.Width, e.Item.Bounds.Height)
                End If
                ' Choosed adds red pieces over the checked look: 2 pixels at x+1, a middle from
                ' x+3 that is six pixels narrower than the item, and a right piece at x+W-3 with
                ' the width of Com.RL.
                If tb.Choosed Then
                    e.Graphics.DrawImage(My.Resources.L_red, e.ToolStrip.ClientRectangle.X + 1, e.ToolStrip.ClientRectangle.Y, 2, e.Item.Bounds.Height)
                    e.Graphics.DrawImage(My.Resources.M_red, e.ToolStrip.ClientRectangle.X + 3, e.ToolStrip.ClientRectangle.Y, e.Item.Bounds.Width - 6, e.Item.Bounds.Height)
                    e.Graphics.DrawImage(My.Resources.R_red, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - 3, e.ToolStrip.ClientRectangle.Y, Com.RL.Width, e.Item.Bounds.Height)
                End If
            Else
                e.Graphics.DrawImage(Com.LL, e.ToolStrip.ClientRectangle.X + 1, e.ToolStrip.ClientRectangle.Y, Com.LL.Width, e.Item.Bounds.Height)
                e.Graphics.DrawImage(Com.ML, e.ToolStrip.ClientRectangle.X + 1 + Com.LL.Width, e.ToolStrip.ClientRectangle.Y, e.Item.Bounds.Width - 2 - Com.LL.Width - Com.RL.Width, e.Item.Bounds.Height)
                e.Graphics.DrawImage(Com.RL, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - 1 - Com.RL.Width, e.ToolStrip.ClientRectangle.Y, Com.RL.Width, e.Item.Bounds.Height)
            End If
        End If
        MyBase.OnRenderButtonBackground(e)
    End Sub
    ''' <summary>
    ''' Unlike the other overrides, the base is called first, so these images cover whatever the
    ''' base painted.
    ''' </summary>
    Protected Overrides Sub OnRenderOverflowButtonBackground(ByVal e As System.Windows.Forms.ToolStripItemRenderEventArgs)
        MyBase.OnRenderOverflowButtonBackground(e)
        If e.Item.Pressed Then
            ' The overflow highlight is one pixel shorter at top and bottom and has no side inset,
            ' so the right piece ends exactly at the item's right edge.
            e.Graphics.DrawImage(Com.LL, e.ToolStrip.ClientRectangle.X, e.ToolStrip.ClientRectangle.Y + 1, Com.LL.Width, e.Item.Bounds.Height - 2)
            e.Graphics.DrawImage(Com.ML, e.ToolStrip.ClientRectangle.X + Com.LL.Width, e.ToolStrip.ClientRectangle.Y + 1, e.Item.Bounds.Width - Com.LL.Width - Com.RL.Width, e.Item.Bounds.Height - 2)
            e.Graphics.DrawImage(Com.RL, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - Com.RL.Width, e.ToolStrip.ClientRectangle.Y + 1, Com.RL.Width, e.Item.Bounds.Height - 2)
        ElseIf e.Item.Selected Then
            e.Graphics.DrawImage(Com.LL2, e.ToolStrip.ClientRectangle.X, e.ToolStrip.ClientRectangle.Y + 1, Com.LL2.Width, e.Item.Bounds.Height - 2)
            e.Graphics.DrawImage(Com.ML2, e.ToolStrip.ClientRectangle.X + Com.LL2.Width, e.ToolStrip.ClientRectangle.Y + 1, e.Item.Bounds.Width - Com.LL2.Width - Com.RL2.Width, e.Item.Bounds.Height - 2)
            e.Graphics.DrawImage(Com.RL2, e.ToolStrip.ClientRectangle.X + e.Item.Bounds.Width - Com.RL2.Width, e.ToolStrip.ClientRectangle.Y + 1, Com.RL2.Width, e.Item.Bounds.Height - 2)
        End If
        ' The arrow image is drawn at a fixed 12 by 24 size at y 0 in every state, after the
        ' highlight, so it stays visible on top.
        e.Graphics.DrawImage(My.Resources.Arrow, e.ToolStrip.ClientRectangle.X + 2, 0, 12, 24)
    End Sub
    ''' <summary>
    ''' ArrowColor is set before the base call because the base draws the arrow with that color:
    ''' Com.RecPen(0) when enabled and selected, light gray when enabled otherwise, gray when
    ''' disabled.
    ''' </summary>
    Protected Overrides Sub OnRenderArrow(ByVal e As System.Windows.Forms.ToolStripArrowRenderEventArgs)
        If e.Item.Enabled Then
            If e.Item.Selected Then
                e.ArrowColor = Com.RecPen(0)
            Else
                e.ArrowColor = Color.LightGray
            End If
        Else
            e.ArrowColor = Color.Gray
        End If
        MyBase.OnRenderArrow(e)
    End Sub
    ''' <summary>
    ''' The flag is read on every background paint, so it applies for the renderer's whole life.
    ''' </summary>
    Public Sub New(ByVal HasLeftColor As Boolean)
        Me.Hasleft = HasLeftColor
    End Sub
    ''' <summary>
    ''' This handler runs when the base renderer raises RenderItemImage, and only for close-button
    ''' items when both Com.TP.IsShowFileIcon and Com.TP.ShowVer are true.
    ''' </summary>
    Private Sub CeMenuStripRenderer_RenderItemImage(sender As Object, e As System.Windows.Forms.ToolStripItemImageRenderEventArgs) Handles Me.RenderItemImage
        '版本标识
        If TypeOf e.Item Is ToolstripButtonWithCloseButton AndAlso Com.TP.IsShowFileIcon AndAlso Com.TP.ShowVer Then
            Dim G As Graphics
            Dim x As Int16 = 3
            ' The 16-pixel icon is centered vertically: an item 24 high gives y = (24 - 16) \ 2 =
            ' 4.
            Dim y As Int16 = (e.Item.Height - 16) \ 2
            G = e.Graphics

            ' The late-bound ver value on the item's Tag picks the icon; any value not listed
            ' draws nothing.
            Select Case e.Item.Tag.ver
                Case 21
                    G.DrawImage(My.Resources.VerR14, x, y, 16, 16)
                Case 23
                    G.DrawImage(My.Resources.Ver2000, x, y, 16, 16)
                Case 25
                    G.DrawImage(My.Resources.Ver2004, x, y, 16, 16)
                Case 27
                    G.DrawImage(My.Resources.Ver2007, x, y, 16, 16)
                Case 29
                    G.DrawImage(My.Resources.Ver2010, x, y, 16, 16)
                Case 31
                    G.DrawImage(My.Resources.Ver2013, x, y, 16, 16)
            End Select

        End If
    End Sub
End Class

''' <summary>
''' A NumericUpDown that paints an orange one-pixel border over the base drawing.
''' </summary>
Public Class CeNumericUpDown
    Inherits NumericUpDown

    Sub New()

        ' UserPaint with AllPaintingInWmPaint routes painting through OnPaint, and
        ' OptimizedDoubleBuffer draws it off-screen first to avoid flicker.
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The border is drawn after the base paint so nothing the base draws covers it; the minus
        ' one keeps the right and bottom lines inside the control.
        e.Graphics.DrawRectangle(Pens.Orange, 0, 0, Me.Width - 1, Me.Height - 1)
    End Sub
End Class

''' <summary>
''' A Panel that draws a one-pixel outline in OutColor when enabled and in gray when disabled.
''' </summary>
Public Class CePanel
    Inherits Panel

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Backing field for OutColor, black until set; OnPaint reads it directly.
    ''' </summary>
    Dim OColor As Color = Color.Black
    ''' <summary>
    ''' Setting OutColor does not call Invalidate, so the new color appears only on the next
    ''' repaint.
    ''' </summary>
    Public Property OutColor As Color
        Get
            Return OColor
        End Get
        Set(value As Color)
            OColor = value
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Disabled panels ignore OutColor and always show a gray outline.
        If Me.Enabled Then
            Using pn As New Pen(OColor)
                e.Graphics.DrawRectangle(pn, 0, 0, Me.Width - 1, Me.Height - 1)
            End Using
        Else
            Using pn As New Pen(Brushes.Gray)
                e.Graphics.DrawRectangle(pn, 0, 0, Me.Width - 1, Me.Height - 1)
            End Using
        End If

    End Sub
End Class

''' <summary>
''' A CeCheckButton from AutoCAD_DuoTab whose click handler is replaced.
''' </summary>
Public Class CeRadioButton
    Inherits AutoCAD_DuoTab.CeCheckButton

    Public Sub New()

    End Sub

    ''' <summary>
    ''' This override has an empty body, so calls to CeCheckButton_Click on this type do nothing and
    ''' the base click handling does not run.
    ''' </summary>
    Public Overrides Sub CeCheckButton_Click(sender As Object, e As System.EventArgs)

    End Sub
End Class
