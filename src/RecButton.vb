' A 24×24 panel button that shows ImgNomal centred, swaps to ImgDown while pressed and draws a
' grey one-pixel border.
Imports System.Drawing
Imports System.Windows.Forms

Imports Microsoft.VisualBasic

Public Class RecButton
    Inherits Panel

    Public Property ImgNomal() As Bitmap
    Public Property ImgDown() As Bitmap

    ''' <summary>
    ''' Background painting is skipped here and done inside OnPaint instead.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        MyBase.OnPaintBackground(e)
        Using P As New Pen(Color.FromArgb(162, 162, 162))
            e.Graphics.DrawRectangle(P, 0, 0, Width - 1, Height - 1)
        End Using

    End Sub
    Public Sub New()
        MyBase.New()
        ImgNomal = Nothing
        ImgDown = Nothing
        [SetStyle](ControlStyles.OptimizedDoubleBuffer, True)
        Me.BackgroundImageLayout = ImageLayout.Center
        ' Both images are still Nothing here, so an ImgNomal assigned later shows only after the
        ' next mouse-up sets BackgroundImage.
        BackgroundImage = ImgNomal
        Me.Size = New Size(24, 24)
    End Sub

    Private Sub RecButton_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        BackgroundImage = ImgDown
    End Sub

    Private Sub RecButton_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        BackgroundImage = ImgNomal
    End Sub
End Class
