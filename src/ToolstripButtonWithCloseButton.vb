''' <summary>
''' A tool-strip button that serves as a document tab with a close box in its top-right 14-pixel
''' corner. The mouse move, down and up handlers paint one of the three Com.CloseB images straight
''' onto the parent strip and record whether the pointer is over the close box. A press inside the
''' box starts a background thread that keeps repainting the pressed image until MouseUp or
''' MouseLeave clears MouseHeld. CloseLock switches all of this mouse handling off. ValuedWidth
''' builds the visible Text from HText and adds "*" when the document's saved flag, read late-bound
''' from Tag, is false; when labels are shortened, it trims the name until the button fits the
''' average width.
''' </summary>
Public Class ToolstripButtonWithCloseButton
    Inherits ToolStripButton
#Region "字段定义"
    ''' <summary>
    ''' A new thread is created for each press inside the close box. MouseUp and MouseLeave try to
    ''' abort it and ignore the exception raised when the field is still Nothing.
    ''' </summary>
    Private DrawThread As Threading.Thread
    ''' <summary>
    ''' MouseHeld is set by any press and cleared by MouseUp or MouseLeave. It is also the loop
    ''' condition for Drawme.
    ''' </summary>
    Dim MouseHeld, InCloseBox, ShowAni As Boolean
    Dim WW As Double
    Public HTextS As String



#End Region

#Region "属性定义"
    ReadOnly Property InCloseRegion As Boolean
        Get
            Return InCloseBox
        End Get

    End Property

    ReadOnly Property IsMouseHeld As Boolean
        Get
            Return MouseHeld
        End Get

    End Property
    Public Property HText As String
        Get
            Return HTextS
        End Get
        Set(value As String)
            HTextS = value
            ' Raised on every assignment, even when the value is unchanged. The setter does not
            ' rebuild Text, so callers must call ValuedWidth themselves.
            RaiseEvent HtextChanged(Me, New EventArgs)
           

        End Set
    End Property

    Public Property Choosed As Boolean
        Get
            Return ChoosedX
        End Get
        Set(value As Boolean)
            ChoosedX = value

        End Set
    End Property
    Dim ChoosedX As Boolean
    Dim ActiveDoc1 As Boolean
    Public Property ActiveDoc As Boolean
        Get
            Return ActiveDoc1
        End Get
        Set(value As Boolean)
            ActiveDoc1 = value

        End Set
    End Property
    Dim CloseLock1 As Boolean
    Public Property CloseLock As Boolean
        Get
            Return CloseLock1
        End Get
        Set(value As Boolean)
            CloseLock1 = value

        End Set
    End Property
    Dim Chained1 As Boolean
    Public Property Chained As Boolean
        Get
            Return Chained1
        End Get
        Set(value As Boolean)
            If value Then
                ' Keeps the current family and size but replaces any other style with bold alone.
                Font = New Font(Font.FontFamily, Font.Size, FontStyle.Bold)
            Else
                ' Turning this off takes the parent strip's font rather than the earlier one, and
                ' it dereferences Parent, so the button must already be on a strip.
                Font = Parent.Font
            End If
            Chained1 = value
        End Set
    End Property
    Dim OldEntityCount1 As Long
    Public Property OldEntityCount As Long
        Get
            Return OldEntityCount1
        End Get
        Set(value As Long)
            OldEntityCount1 = value

        End Set
    End Property
    Dim NowEntityCount1 As Long
    Public Property NewEntityCount As Long
        Get
            Return NowEntityCount1
        End Get
        Set(value As Long)
            NowEntityCount1 = value

        End Set
    End Property

    Event HtextChanged(sender As Object, e As EventArgs)

#End Region
    Friend Sub ValuedWidth()
        ' Re-read on every call, so each branch below appends "*" only while the document is
        ' unsaved.
        Dim Saved As Boolean = CBool(Tag.doc.AcadDocument.saved)
        ' Shortening happens only when ShortLab is set and Averagewidth is positive; otherwise the
        ' full name is shown.
        If Com.TP.ShortLab AndAlso Com.TP.Averagewidth > 0 Then
            With Me.HText
                ' The last dot-separated piece is treated as the extension. A name with no dot
                ' gives one piece, so FirstPart stays empty and only tmp = 0 is tried.
                Dim DD() As String = .Split(CChar(".")), FirstPart, LastPart, Str As String, tMP As Integer
                FirstPart = ""
                LastPart = DD(DD.Length - 1)
                If Not Com.TP.HideExtension Then
                    If Saved Then
                        Str = LastPart
                    Else
                        Str = LastPart & "*"
                    End If
                    For I As Integer = 0 To DD.Length - 2
                        FirstPart &= DD(I) & "."
                    Next
                    ' Drops one character at a time from the right. For example, "plan.dwg" gives
                    ' FirstPart "plan.", so the labels tried are "plan.dwg", then "plan...dwg",
                    ' then "pla...dwg", and so on. The loop stops at the first Width within
                    ' Averagewidth. At tmp = 0 the label "...dwg" is kept even if it is still too
                    ' wide.
                    For tmp = FirstPart.Length To 0 Step -1
                        If tmp < FirstPart.Length Then
                            If Saved Then
                                Str = "..." & LastPart
                            Else
                                Str = "..." & LastPart & "*"
                            End If

                        End If
                        Me.Text = FirstPart.Substring(0, tmp) & Str
                        If Me.Width <= Com.TP.Averagewidth Then
                            Exit For
                        End If
                    Next
                Else
                    If Saved Then
                        Str = ""
                    Else
                        Str = "*"
                    End If
                    ' With the extension hidden, the pieces are joined without their dots, so
                    ' "a.b.dwg" becomes "ab" before trimming.
                    For I As Integer = 0 To DD.Length - 2
                        FirstPart &= DD(I)
                    Next
                    For tmp = FirstPart.Length To 0 Step -1
                        If tmp < FirstPart.Length Then
                            If Saved Then
                                Str = "..."
                            Else
                                Str = "..." & "*"
                            End If

                        End If
                        Me.Text = FirstPart.Substring(0, tmp) & Str
                        If Me.Width <= Com.TP.Averagewidth Then
                            Exit For
                        End If


                    Next
                End If

            End With
        Else
            If Saved Then
                If Com.TP.HideExtension Then
                    ' Removes a fixed four characters, so "plan.dwg" becomes "plan". HText must be
                    ' at least four characters long.
                    Me.Text = Me.HText.Substring(0, Me.HText.Length - 4)
                Else
                    Me.Text = Me.HText
                End If
            Else
                If Com.TP.HideExtension Then
                    Me.Text = Me.HText.Substring(0, Me.HText.Length - 4) & "*"
                Else
                    Me.Text = Me.HText & "*"
                End If
            End If
        End If

    End Sub



    Public Property Ani As Boolean
        Get
            Return ShowAni
        End Get
        Set(value As Boolean)
            ShowAni = value
        End Set
    End Property

    ''' <summary>
    ''' Runs on a background thread, redrawing the CloseB(2) image while MouseHeld stays True. Any
    ''' exception ends the loop silently.
    ''' </summary>
    Private Sub Drawme()
        Try
            Do While MouseHeld

                Using g As System.Drawing.Graphics = Me.GetCurrentParent.CreateGraphics

                    g.DrawImage(Com.CloseB(2), Me.Bounds.Left + Me.Width - 15, Me.Bounds.Top + 1, 14, 14)
                End Using
            Loop
        Catch ex As Exception

        End Try
    End Sub
    Private Sub ToolstripButtonWithCloseButton_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown


        ' While locked, every mouse handler returns at once, so no close-box image is drawn and
        ' InCloseBox and MouseHeld keep their old values.
        If CloseLock1 Then
            Exit Sub
        Else
            If IsInCloseRegion(e.Location) Then
                MouseHeld = True
                Try
                    DrawThread = New System.Threading.Thread(AddressOf Drawme)
                    DrawThread.IsBackground = True
                    DrawThread.Start()

                Catch ex As Exception

                End Try
                InCloseBox = True

            Else
                ' MouseHeld means the mouse is pressed anywhere on the button; the drawing thread starts
                ' only for presses inside the close box.
                MouseHeld = True
                InCloseBox = False
            End If
        End If
    End Sub

    Private Sub ToolstripButtonWithCloseButton_MouseUp(sender As Object, e As MouseEventArgs) Handles MyBase.MouseUp

        If CloseLock1 Then
            Exit Sub
        Else
            ' A fresh Graphics is taken from the parent for each event and disposed after drawing,
            ' because the images are painted outside the button's own paint cycle.
            Dim g As System.Drawing.Graphics = Me.GetCurrentParent.CreateGraphics
            If IsInCloseRegion(e.Location) Then
                ' CloseB(1) is the hover image and CloseB(0) the normal image; Drawme paints
                ' CloseB(2) while the button is held.
                g.DrawImage(Com.CloseB(1), Me.Bounds.Left + Me.Width - 15, Me.Bounds.Top + 1, 14, 14)
                InCloseBox = True
            Else
                g.DrawImage(Com.CloseB(0), Me.Bounds.Left + Me.Width - 15, Me.Bounds.Top + 1, 14, 14)
                InCloseBox = False
            End If
            g.Dispose()
            ' Clearing MouseHeld stops the Drawme loop even if Abort fails.
            MouseHeld = False
            Try
                ' After a press outside the close box, DrawThread is Nothing or an older thread,
                ' and any exception from Abort is ignored.
                DrawThread.Abort()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub ToolstripButtonWithCloseButton_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove

        If CloseLock1 Then
            Exit Sub
        Else


            Dim g As System.Drawing.Graphics = Me.GetCurrentParent.CreateGraphics

            If IsInCloseRegion(e.Location) Then
                g.DrawImage(Com.CloseB(1), Me.Bounds.Left + Me.Width - 15, Me.Bounds.Top + 1, 14, 14)
                InCloseBox = True

            Else
                g.DrawImage(Com.CloseB(0), Me.Bounds.Left + Me.Width - 15, Me.Bounds.Top + 1, 14, 14)
                InCloseBox = False
            End If
            g.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Top-right 14-pixel square in button coordinates. The images are drawn at the same spot in
    ''' parent coordinates, offset by Bounds. The point is the pointer's, relative to the button, as
    ''' Windows hands it in the mouse events (Mono hands them in the strip's coordinates).
    ''' </summary>
    Function IsInCloseRegion(loc As Point) As Boolean
        If Me.Parent Is Nothing Then Return False
        ' The incoming point is discarded. The pointer is re-read from the screen, converted to
        ' the parent's client coordinates, and shifted by the button's location. For example, with
        ' the button at x = 100 and 80 wide, a pointer at parent x = 170 gives loc.X = 70, which
        ' is at least 66, so it counts as inside when loc.Y is 14 or less.
        loc = Me.Parent.PointToClient(Control.MousePosition) - New Size(Me.Bounds.Location)
        ' Only the right-hand and top limits are tested, so points to the left of or above the
        ' button can also pass.
        If loc.X >= Me.Width - 14 AndAlso loc.Y <= 14 Then

            Return True
        Else
            Return False
        End If
    End Function

    Private Sub ToolstripButtonWithCloseButton_MouseLeave(sender As Object, e As EventArgs) Handles MyBase.MouseLeave
        If CloseLock1 Then
            Exit Sub
        Else


            ' Leaving resets both flags, so a press that drags out of the button never counts as a
            ' close-box release.
            InCloseBox = False
            MouseHeld = False
            Try
                DrawThread.Abort()
            Catch ex As Exception

            End Try
            ' Close-box images are drawn straight onto the parent, so a refresh is needed to erase
            ' them. A tab that was closed under the pointer has no parent any more.
            If Me.Parent IsNot Nothing Then Me.Parent.Refresh()
        End If
    End Sub
    Public Sub New()
        ' Enables the drag-and-drop events on the tab.
        AllowDrop = True

    End Sub
End Class
