' Shows one clipboard history entry as an owner-painted button: a 90×90 thumbnail on the left, the
' text beside it, and a close glyph at the top-right while hovered. The constructor picks the
' thumbnail by ClipStyle. For drawing data, getViewImg runs on a worker thread: it trims the
' transparent border using the Get* scans, fits the crop with StrechImg and posts the result back.
' Mouse handlers keep MS and InClearAct current, and OnPaint draws from them. Double-click puts
' the stored data back on the system clipboard.
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Public Class ClipLabel
    Inherits Button
    ''' <summary>
    ''' 鼠标状态枚举
    ''' </summary>
    Enum MouseState
        MouseEnter
        MouseNone
        MouseDown
    End Enum
    ''' <summary>
    ''' 图像对象
    ''' </summary>
    Friend Image0 As Bitmap
    ''' <summary>
    ''' 关闭图像显示
    ''' </summary>
    Dim InClearAct As Boolean = False
    ''' <summary>
    ''' 记录当前类型
    ''' </summary>
    Friend ClipS As ClipBoardContent.ClipStyle


    ''' <summary>
    ''' 剪贴板控件左键数据
    ''' </summary>
    ''' <value>DataObject类型的数据</value>
    ''' <returns>DataObject类型的数据</returns>
    Friend Property ClipData As DataObject
    ''' <summary>
    ''' 鼠标当前状态
    ''' </summary>
    Private MS As MouseState = MouseState.MouseNone
    ''' <summary>
    ''' 图像对象，用于缩略显示
    ''' </summary>
    Private MySnapShot As Bitmap = Nothing

    ''' <summary>
    ''' Must run on the UI thread, because the SynchronizationContext.Current captured here is where
    ''' getViewImg posts the finished thumbnail. An Image item keeps Img as Image0 and disposes it
    ''' with itself. An AutoCADData item with no image, or whose worker has not finished, has no
    ''' MySnapShot, so only the black square is painted.
    ''' </summary>
    Public Sub New(ByVal Img As Bitmap, ByVal Style As ClipBoardContent.ClipStyle)
        MyBase.New()
        SetStyle(ControlStyles.StandardClick, True)
        SetStyle(ControlStyles.StandardDoubleClick, True)
        SetStyle(ControlStyles.UserPaint, True)
        AutoEllipsis = True

        ' For drawing data the thumbnail is built on a worker thread, which hands the snapshot
        ' and the refresh back to this (the UI) thread. This setting turns off the cross-thread
        ' check for every control.
        Control.CheckForIllegalCrossThreadCalls = False

        AutoSize = False
        ' The 101-pixel left padding keeps the text clear of the thumbnail drawn from x = 5 to x =
        ' 95.
        Padding = New Padding(101, 1, 1, 1)
        Margin = New Padding(0, 2, 0, 2)
        TextAlign = ContentAlignment.MiddleLeft
        ' The close-glyph zone and glyph positions are computed from Width, so they follow any
        ' later resize.
        Size = New Size(120 * 2, 51 * 2)
        ClipS = Style
        Select Case Style
            Case ClipBoardContent.ClipStyle.Image
                Image0 = Img
                MySnapShot = StrechImg(Img)
            Case ClipBoardContent.ClipStyle.AutoCADData
                If Not Img Is Nothing Then
                    Dim T As New System.Threading.Thread(AddressOf getViewImg)
                    ' The image and the UI context travel in one array because a parameterized
                    ' thread start takes a single argument.
                    T.Start(New Object() {Img, System.Threading.SynchronizationContext.Current})
                End If
            Case ClipBoardContent.ClipStyle.Text
                MySnapShot = StrechImg(My.Resources.invoice)

        End Select

    End Sub

    ''' <summary>
    ''' Repaints only when pressed over the close glyph, so OnPaint can switch it to the ClearDown
    ''' image.
    ''' </summary>
    Private Sub ClipLabel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        MS = MouseState.MouseDown
        If InClearAct Then
            Refresh()
        End If
    End Sub

    Private Sub ClipLabel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ' Releasing while still over the glyph removes the item: Dispose(True) frees Image0 and
        ' MySnapShot and disposes the control, which takes it out of its parent.
        If InClearAct Then
            Dispose(True)
        End If
        MS = MouseState.MouseEnter
        Refresh()
    End Sub

    Private Sub ClipLabel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseEnter
        MS = MouseState.MouseEnter
        BackColor = Color.FromArgb(230, 230, 230)
    End Sub

    Private Sub ClipLabel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        ' Clearing InClearAct means that leaving through the glyph corner does not keep the item
        ' armed for deletion. A Parent is needed here for its BackColor.
        MS = MouseState.MouseNone
        InClearAct = False
        BackColor = Me.Parent.BackColor
    End Sub

    Private Sub ClipLabel_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ' The hot zone is the 20×20 top-right square, and the glyph is drawn 18×18 inside it; with
        ' Width 240 the zone spans x 220–240, y 0–20. Refresh runs only when the pointer enters or
        ' leaves the zone, not on every move.
        If e.X >= (Width - 20) AndAlso e.X <= Width AndAlso e.Y <= 20 AndAlso e.Y >= 0 Then
            If Not InClearAct Then
                InClearAct = True
                Refresh()
            End If
        Else
            If InClearAct Then
                InClearAct = False
                Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Image0 and MySnapShot are disposed only on the disposing path.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Image0 IsNot Nothing Then Image0.Dispose()
            If MySnapShot IsNot Nothing Then MySnapShot.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Dim G As Graphics = e.Graphics
        ' A black backing square sits under the thumbnail, so transparent areas and a missing
        ' thumbnail show black.
        G.FillRectangle(Brushes.Black, 5, 5, 90, 90)
        ' DrawImage throws while MySnapShot is still Nothing; the exception is swallowed so the
        ' separator, outline and glyph still paint.
        Try
            G.DrawImage(MySnapShot, 5, 5, 90, 90)
        Catch ex As Exception

        End Try
        ' The separator is drawn in every state; the outline and close glyph appear only when the
        ' item is hovered or pressed.
        G.DrawLine(SlecetionLabel.LinePen, 0, Height - 1, Width - 2, Height - 1)
        Select Case MS
            Case MouseState.MouseEnter
                G.DrawRectangle(SlecetionLabel.LinePen, 0, 0, Width - 1, Height - 1)
                If Not InClearAct Then
                    G.DrawImage(SlecetionLabel.ClearNone, Width - 18, 0, 18, 18)
                Else
                    G.DrawImage(SlecetionLabel.ClearOn, Width - 18, 0, 18, 18)
                End If
            Case MouseState.MouseDown
                G.DrawRectangle(SlecetionLabel.LinePen, 0, 0, Width - 1, Height - 1)
                If Not InClearAct Then
                    G.DrawImage(SlecetionLabel.ClearNone, Width - 18, 0, 18, 18)
                Else
                    G.DrawImage(SlecetionLabel.ClearDown, Width - 18, 0, 18, 18)
                End If
        End Select
    End Sub
    ''' <summary>
    ''' These hold the size of the working thumbnail built in getViewImg. The Get* scans read them,
    ''' so they are valid only after getViewImg sets them and only for a bitmap of that size.
    ''' </summary>
    Private ImgW As Integer
    Private ImgH As Integer
    ''' <summary>
    ''' The corner background colour is made transparent, and the image is shrunk by an integer
    ''' factor to about 120 pixels wide for cheaper GetPixel scans. The opaque bounds found there
    ''' are scaled back, cropped from the full image and fitted to 90×90. Example: 600×300 gives
    ''' factor 5 and a 120×60 scan; opaque columns 10 to 99 map to x 50 to 500, a 450-wide crop.
    ''' </summary>
    Public Sub getViewImg(ByVal ThreadArgs() As Object)
        Dim Img0 As Bitmap = ThreadArgs(0)
        Dim BackC As Color = GetBackColor(Img0)
        Img0.MakeTransparent(BackC)
        ' The Int16 conversion rounds, and the factor is raised to at least 1, so an image
        ' narrower than 180 pixels is scanned at full size.
        Dim RateSizeR As Int16 = Img0.Width / 120
        If RateSizeR < 1 Then RateSizeR = 1
        ImgW = Img0.Width / RateSizeR
        ImgH = Img0.Height / RateSizeR
        Dim ImgThum As Bitmap = Img0.GetThumbnailImage(ImgW, ImgH, Nothing, Nothing)
        Dim ActLeft As New Point With {.X = Me.GetLeft(ImgThum) * RateSizeR, .Y = Me.GetUp(ImgThum) * RateSizeR}
        ' Right and bottom are clamped because rounding in the factor can push the scaled edge
        ' past the image.
        Dim ActRight As New Point With {.X = Math.Min(Img0.Width, Me.GetRight(ImgThum) * RateSizeR), .Y = Math.Min(Img0.Height, Me.GetBottom(ImgThum) * RateSizeR)}
        Dim ActWidth As Int32 = ActRight.X - ActLeft.X
        Dim ActHeight As Int32 = ActRight.Y - ActLeft.Y
        Dim ImgOp As New Bitmap(ActWidth, ActHeight)
        Dim CloneRect As New Rectangle(ActLeft.X, ActLeft.Y, ActWidth, ActHeight)
        Dim cloneBitmap As Bitmap = Img0.Clone(CloneRect, Img0.PixelFormat)
        Dim Snap As Bitmap = StrechImg(cloneBitmap, True)
        ImgOp.Dispose()
        ImgThum.Dispose()
        cloneBitmap.Dispose()
        ' The snapshot is set and painted on the UI thread that created this item.
        CType(ThreadArgs(1), System.Threading.SynchronizationContext).Post(Sub()
                                                                        MySnapShot = Snap
                                                                        Refresh()
                                                                    End Sub, Nothing)
    End Sub
    ''' <summary>
    ''' The first corner whose colour matches an earlier corner wins; if none match, top-left is
    ''' used. Example: white top-left with black top-right and bottom-left returns black.
    ''' </summary>
    Public Function GetBackColor(ByVal img As Bitmap) As Color
        Dim CA(3) As Color
        CA(0) = img.GetPixel(0, 0)
        CA(1) = img.GetPixel(img.Width - 1, 0)
        CA(2) = img.GetPixel(0, img.Height - 1)
        CA(3) = img.GetPixel(img.Width - 1, img.Height - 1)
        If CA(1) = CA(0) Then
            Return CA(0)
        ElseIf CA(2) = CA(0) OrElse CA(2) = CA(1) Then
            Return CA(2)
        ElseIf CA(3) = CA(0) OrElse CA(3) = CA(1) OrElse CA(3) = CA(2) Then
            Return CA(3)
        Else
            Return CA(0)
        End If

    End Function
    ''' <summary>
    ''' Scans rows from the top and returns the first one holding any non-transparent pixel; a fully
    ''' transparent image gives 0.
    ''' </summary>
    Public Function GetUp(ByVal imgs As Bitmap) As Integer
        For i = 0 To ImgH - 1
            For j = 0 To ImgW - 1
                If imgs.GetPixel(j, i).A <> 0 Then
                    Return Math.Max(0, i)
                End If
            Next
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Scans columns from the left in the same way, returning the first opaque column, or 0.
    ''' </summary>
    Public Function GetLeft(ByVal imgs As Bitmap) As Integer
        For j = 0 To ImgW - 1
            For i = 0 To ImgH - 1
                If imgs.GetPixel(j, i).A <> 0 Then
                    Return Math.Max(0, j)
                End If
            Next
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Returns one past the last opaque column, at most ImgW. A fully transparent image gives
    ''' ImgW - 1.
    ''' </summary>
    Public Function GetRight(ByVal imgs As Bitmap) As Integer
        For j = ImgW - 1 To 0 Step -1
            For i = ImgH - 1 To 0 Step -1
                If imgs.GetPixel(j, i).A <> 0 Then
                    Return Math.Min(ImgW, j + 1)
                End If
            Next
        Next
        Return ImgW - 1
    End Function
    ''' <summary>
    ''' Returns one past the last opaque row, at most ImgH; a fully transparent image gives ImgH -
    ''' 1.
    ''' </summary>
    Public Function GetBottom(ByVal imgs As Bitmap) As Integer
        For i = ImgH - 1 To 0 Step -1
            For j = 0 To ImgW - 1
                If imgs.GetPixel(j, i).A <> 0 Then
                    Return Math.Min(ImgH, i + 1)
                End If
            Next
        Next
        Return ImgH - 1
    End Function
    ''' <summary>
    ''' Fits img into a new 90×90 bitmap, keeping the aspect ratio and centring it. An image within
    ''' 90 on both sides is drawn at native size. Example: 450×180 scales by 0.2 to 90×36 and is
    ''' placed at y = 27.
    ''' </summary>
    Public Function StrechImg(ByVal img As Bitmap, ByVal Op As Boolean) As Bitmap
        Dim dW As Int32 = img.Width
        Dim dH As Int32 = img.Height
        Dim ImgX As New Bitmap(90, 90)
        Dim imgS As Bitmap = Nothing
        Dim g As Graphics = Graphics.FromImage(ImgX)
        g.CompositingQuality = CompositingQuality.HighSpeed
        g.CompositingMode = CompositingMode.SourceOver
        Dim RateDis As Double = 1
        If dW <= 90 AndAlso dH <= 90 Then
            imgS = img.GetThumbnailImage(dW, dH, Nothing, Nothing)
            g.DrawImage(imgS, CSng(Math.Ceiling((90 - dW) / 2)), CSng(Math.Ceiling((90 - dH) / 2)), dW, dH)
        ElseIf dW >= dH Then
            RateDis = 90 / dW
            Dim drH As Int32 = Math.Ceiling(dH * RateDis)
            Dim Yup As Int32 = Math.Ceiling((90 - dH * RateDis) / 2)
            imgS = img.GetThumbnailImage(90, drH, Nothing, Nothing)
            ' The identical draw repeats dW/90 + 1 times (6 for width 450). Under SourceOver each
            ' pass composites over the last, so partly transparent pixels grow more opaque.
            For i As Double = 0 To dW / 90
                g.DrawImage(imgS, 0, Yup, 90, drH)
            Next
        ElseIf dW < dH Then
            RateDis = 90 / dH
            Dim drW As Int32 = Math.Ceiling(dW * RateDis)
            Dim Xup As Int32 = Math.Ceiling((90 - dW * RateDis) / 2)
            imgS = img.GetThumbnailImage(drW, 90, Nothing, Nothing)
            For i As Double = 0 To dH / 90
                g.DrawImage(imgS, Xup, 0, drW, 90)
            Next
        End If
        g.Dispose()
        imgS.Dispose()
        Return ImgX

    End Function
    ''' <summary>
    ''' 缩放图像
    ''' </summary>
    ''' <param name="img">输入的图像</param>
    ''' <returns>90*90的图像</returns>
    Public Function StrechImg(ByVal img As Bitmap) As Bitmap
        ' Produces the same fit without Math.Ceiling, so offsets stay fractional, and with one
        ' draw. Example: 300×600 scales by 0.15 to 45×90, drawn from x = 22.5.
        Dim dW As Int32 = img.Width
        Dim dH As Int32 = img.Height
        Dim ImgX As New Bitmap(90, 90)
        Dim imgS As Bitmap = Nothing
        Dim g As Graphics = Graphics.FromImage(ImgX)
        Dim RateDis As Double = 1
        If dW <= 90 AndAlso dH <= 90 Then
            imgS = img.GetThumbnailImage(dW, dH, Nothing, Nothing)
            g.DrawImage(imgS, CSng((90 - dW) / 2), CSng((90 - dH) / 2), dW, dH)
        ElseIf dW >= dH Then
            RateDis = 90 / dW
            imgS = img.GetThumbnailImage(90, dH * RateDis, Nothing, Nothing)
            g.DrawImage(imgS, 0, CSng((90 - dH * RateDis) / 2), 90, CSng(dH * RateDis))
        ElseIf dW < dH Then
            RateDis = 90 / dH
            imgS = img.GetThumbnailImage(dW * RateDis, 90, Nothing, Nothing)
            g.DrawImage(imgS, CSng((90 - dW * RateDis) / 2), 0, CSng(dW * RateDis), 90)
        End If
        g.Dispose()
        imgS.Dispose()
        Return ImgX
    End Function

    ''' <summary>
    ''' Puts the stored content back by style: the DataObject for drawing data, a copy of Image0 for
    ''' images, and the label text for text. Any failure writes a message and returns before
    ''' pasting.
    ''' </summary>
    Private Sub ClipLabel_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick
        ClipApi.GetClipBoard = False
        Try
            Select Case ClipS
                Case ClipBoardContent.ClipStyle.AutoCADData
                    Clipboard.SetDataObject(ClipData)

                Case ClipBoardContent.ClipStyle.Image
                    ' A copy goes on the clipboard, which keeps it after this item and its Image0 are disposed.
                    Clipboard.SetDataObject(New Bitmap(Image0))

                Case ClipBoardContent.ClipStyle.Text
                    Clipboard.SetDataObject(Text)
            End Select
        Catch ex As Exception
            Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbLf & "End-All：数据填充失败，已清除" & vbLf)
            Exit Sub
        End Try
        ' DbMode 1 sends _pasteclip to the active document so the clipboard content is pasted into
        ' the drawing. Other values only report that the clipboard was refilled.
        If DbMode = 1 Then
            Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.SendStringToExecute("_pasteclip ", True, False, True)
        Else
            Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbLf & "End-All：选定项已重新填充到系统剪贴板" & vbLf)
        End If
    End Sub
End Class
