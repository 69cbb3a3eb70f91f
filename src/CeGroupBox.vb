''' <summary>
''' Paints a GroupBox by hand: the caption at x 6 and a one-pixel frame whose top edge runs at
''' FrameTop, derived by the TextChanged handler from the measured caption. The frame uses the
''' Fcolor colour while enabled; a disabled box is drawn gray.
''' </summary>
Public Class CeGroupBox
    Inherits GroupBox

    Private textL As Size
    Private FrameTop As Int16


    Public Sub New()
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.UserPaint, True)
    End Sub

    Private CCs As Color = Color.Orange

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim gr As Graphics = e.Graphics
        gr.Clear(Me.BackColor)

        ' Open polyline from x 4 on the top edge, round the left, bottom and right sides, back to
        ' 6 + caption width, leaving a gap for the text; a 50px caption resumes the top line at x
        ' 56.
        Dim lineP(5) As PointF
        lineP(0) = CType(New Point(4, FrameTop), PointF)
        lineP(1) = CType(New Point(0, FrameTop), PointF)
        lineP(2) = CType(New Point(0, Height - 2), PointF)
        lineP(3) = CType(New Point(Width - 1, Height - 2), PointF)
        lineP(4) = CType(New Point(Width - 1, FrameTop), PointF)
        lineP(5) = CType(New Point(6 + textL.Width, FrameTop), PointF)

        If Me.Enabled Then
            Using P As New Pen(CCs), B As New SolidBrush(Me.ForeColor)
                gr.DrawLines(P, lineP)
                gr.DrawString(Me.Text, Me.Font, B, 6, 0)
            End Using
        Else
            gr.DrawLines(Pens.Gray, lineP)
            gr.DrawString(Me.Text, Me.Font, Brushes.Gray, 6, 0)
        End If
    End Sub

    ''' <summary>
    ''' Frame colour, orange by default; the setter does not invalidate, so a new colour shows on
    ''' the next repaint.
    ''' </summary>
    Public Property Fcolor As Color
        Get
            Return CCs
        End Get
        Set(value As Color)
            CCs = value
        End Set
    End Property


    ''' <summary>
    ''' Caption size and frame top are recomputed only here. Until Text is set, FrameTop is 0 and the top
    ''' line sits at y 0.
    ''' </summary>
    Private Sub CeGroupBox_TextChanged(sender As Object, e As EventArgs) Handles Me.TextChanged
        Using G As Graphics = Me.CreateGraphics
            textL = G.MeasureString(Me.Text, Me.Font).ToSize
        End Using
        ' A caption 14px high gives FrameTop = 7 + 1 = 8.
        FrameTop = CType(CInt(textL.Height / 2) + 1, Int16)
    End Sub


End Class
