' A draggable tile stands for one favourite drawing file in a vertical list on WGS.Panel1. A click
' on the body opens or activates the drawing, a click on the middle button zone shows the file in
' Explorer, and a click on the right zone or a long sideways drag removes the tile; a missing file
' also loses its registry entry. The mouse handlers set shared flags (Ms, InFind, IsDel, IsMoving,
' IsDelete, Deleting) that Paint reads to draw highlights and a red fade. Vertical drags reorder
' tiles through WGS.ReSortIndex, the index setter glides the tile with Timer2, and ShowAllname
' scrolls titles that are too wide.
Imports Application = Autodesk.AutoCAD.ApplicationServices.Application
Imports HostApplicationServices = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices

Public Class FileBang
    Private PreLocation As Point
    Private Title As String
    Private Length As Double
    ''' <summary>
    ''' The same font measures Title in the FileName setter and draws it in Paint, so Length matches
    ''' the drawn width.
    ''' </summary>
    Private Mfont As New Font("微软雅黑", 10, FontStyle.Bold)

    Private FileName1 As String
    Private IsMoving As Boolean = False
    Private InFind As Boolean = False
    Private IsDel As Boolean = False
    Private PrePoint As Point
    Private Tolocation As Point
    Private MoveStep As Int16 = 0
    Private DeltaY As Single
    Private Index1 As Integer
    Private Ms As MouseState = MouseState.MouseOut
    Private IsDelete As Boolean = False
    ''' <summary>
    ''' Starts at the left edge of the text area, just past the left cap image; ShowAllname lowers
    ''' it to scroll the title.
    ''' </summary>
    Private TextPosX As Integer = LL.Width
    Private Deleting As Boolean
    ''' <summary>
    ''' Opacity of the red delete fade, taken from the sideways drag offset and clamped to 0-255.
    ''' </summary>
    Private Alpha As Integer = 0
    ''' <summary>
    ''' Pause counter for scrolling: 30 ticks pass before movement starts, and it is set to -30
    ''' after the leftward pass, giving a 60-tick pause there.
    ''' </summary>
    Private WaitN As Integer = 0
    Private ScrollingLeft As Boolean = True

    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        ' Ticks with MoveStep 0 to 4 each add DeltaY to the integer Top, which rounds, so the
        ' fifth tick snaps to Tolocation to remove the accumulated error.
        If MoveStep = 5 Then
            Me.Location = Tolocation
            Timer2.Stop()
        Else
            MoveStep += 1
            Me.Top += DeltaY
        End If
    End Sub

    ''' <summary>
    ''' The FileName setter computes Title and Length, and Top is placed straight into slot ins at
    ''' spacing Height+1, with no animation because Index1 is set directly.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal ins As Integer)
        InitializeComponent()
        Me.FileName = name
        Me.Index1 = ins
        Me.Top = ins * (Me.Height + 1)
    End Sub

    Private Sub FileBang_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
        ' Acts only on left clicks while neither IsMoving nor IsDelete is set; InFind and IsDel
        ' come from the last MouseMove.
        If Not IsMoving AndAlso Not IsDelete AndAlso e.Button = Windows.Forms.MouseButtons.Left Then
            If Not InFind AndAlso Not IsDel Then
                If IO.File.Exists(Me.FileName) Then
                    ' If the docs strip already holds a document with this path, that document is
                    ' activated instead of being opened a second time; a failure while switching
                    ' just ends the click.
                    For Each docL As ToolstripButtonWithCloseButton In TP.DocsPanels.Items
                        If docL.Tag.doc.name = Me.FileName Then
                            Try
                                Application.DocumentManager.MdiActiveDocument = docL.Tag.doc
                                Exit Sub
                            Catch ex As Exception
                                Exit Sub
                            End Try
                        End If
                    Next
                    ' Reached only when no open document matched; False opens the drawing
                    ' read-write.
                    Application.DocumentManager.Open(Me.FileName, False)
                Else
                    Try
                        Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbLf & "无效的收藏文件" & vbLf)
                    Catch ex As Exception

                    End Try
                    Try
                        ' The stale entry is the value "Stick" plus the zero-padded index, for
                        ' example index 7 gives "Stick007", under WorkGroupStick below the product
                        ' root key; the key is opened writable so it can be deleted.
                        Dim REG As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\" & "AutoCAD Duotab.dll" & "\WorkGroupStick", True)
                        REG.DeleteValue("Stick" & Format(Me.index, "000"))
                        REG.Close()
                        Try
                            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbLf & "选定文件已移除" & vbLf)
                        Catch ex As Exception

                        End Try
                        IsDel = True
                        WGS.ReSortIndex(Me.index, WGS.Panel1.Controls.Count - 1)
                        Tips.Dispose()
                        Me.Dispose()
                    Catch ex As Exception
                    End Try
                End If
            ElseIf InFind Then
                Try
                    ' The path is quoted so Explorer's /select works with spaces.
                    Shell("Explorer /select,""" & Me.FileName1 & """", AppWinStyle.NormalFocus)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Else
                ' A click on the delete zone removes the tile the same way the missing-file branch
                ' does, but leaves the registry untouched.
                WGS.ReSortIndex(Me.index, WGS.Panel1.Controls.Count - 1)
                Tips.Dispose()
                Me.Dispose()
            End If

        End If
    End Sub

    Private Enum MouseState
        MouseIn = 1
        MouseOut = 0
        MouseDown = 2
    End Enum

    Private Sub FileBang_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        Ms = MouseState.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Me.BringToFront()
            ' Stored in screen coordinates because the tile moves during the drag, so client
            ' coordinates would drift.
            PrePoint = Me.PointToScreen(e.Location)
            PreLocation = Me.Location
        End If
        Me.Refresh()
    End Sub

    Private Sub FileBang_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        IsMoving = False
        Ms = MouseState.MouseIn
        Tips.Show(gettips, Me, Width + 4, 0)
        ' Width - LL.Width - 42 is the text area between the left cap and the 42-pixel button
        ' strip; scrolling starts only when the measured title is wider than that.
        If Length > Width - LL.Width - 42 Then
            ShowAllname.Start()
        Else
            Me.Refresh()
        End If
    End Sub

    Private Function gettips() As String
        If IO.File.Exists(Me.FileName1) Then
            Return "文件大小：" & BtoGB(FileIO.FileSystem.GetFileInfo(Me.FileName1).Length) & vbLf & "修改日期：" & FileIO.FileSystem.GetFileInfo(Me.FileName1).LastWriteTime.ToString & vbLf & "文件位置：" & Me.FileName1
        Else
            Return "文件不可用或已被删除"
        End If
    End Function

    Private Sub FileBang_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        Try
            ShowAllname.Stop()
        Catch ex As Exception

        End Try
        ' Resets the scroll so the next hover starts from the left edge.
        WaitN = 0
        TextPosX = LL.Width
        ScrollingLeft = True
        Tips.RemoveAll()
        Ms = MouseState.MouseOut
        Me.Refresh()
    End Sub

    Private Sub FileBang_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        ' Zones by X: 246 and beyond is the delete button, 226 to 245 the find button, below 226
        ' the body; these are fixed pixels, while Paint places the buttons relative to Width.
        If e.X >= 246 Then
            InFind = False
            IsDel = True
        ElseIf e.X < 226 Then
            IsDel = False
            InFind = False
        Else
            InFind = True
            IsDel = False
        End If
        If Not InFind AndAlso Not IsDel Then
            If Ms = MouseState.MouseDown Then
                ' In sideways mode the tile follows the pointer between 0 and Parent.Width-120. An
                ' offset of 120 or more arms Deleting, and Alpha follows the offset, for example
                ' 60 px gives 60 and 300 px caps at 255, while a leftward drag gives 0.
                If IsDelete Then
                    Dim X1 As Double = PreLocation.X + Me.PointToScreen(e.Location).X - PrePoint.X
                    Me.Left = Math.Min(Math.Max(X1, 0), Me.Parent.Width - 120)
                    Dim OffsetX = Me.PointToScreen(e.Location).X - PrePoint.X
                    If OffsetX >= 120 Then
                        Deleting = True
                    Else
                        Deleting = False
                    End If
                    Alpha = Math.Max(Math.Min(OffsetX, 255), 0)
                    Me.Refresh()
                Else
                    ' A horizontal move of 20 px before any vertical drag switches the press into
                    ' sideways delete mode; Exit skips the vertical handling for this move.
                    If Not IsMoving AndAlso Math.Abs(Me.PointToScreen(e.Location).X - PrePoint.X) >= 20 Then
                        IsDelete = True
                        IsMoving = False
                        Exit Sub
                    End If
                    Dim Y1 As Double = PreLocation.Y + Me.PointToScreen(e.Location).Y - PrePoint.Y
                    ' A 2-pixel vertical threshold marks the press as a reorder drag.
                    If Not IsMoving AndAlso Math.Abs(Me.PointToScreen(e.Location).Y - PrePoint.Y) >= 2 Then
                        IsMoving = True
                    End If
                    Me.Top = Math.Min(Math.Max(Y1, 0), Me.Parent.Height - Me.Height)
                    Dim Index2 As Integer = index
                    ' The slot comes from Y by integer division, for example Height 24 and Y 50
                    ' give slot 2, capped at the last control index.
                    Index2 = Math.Min(Me.Location.Y \ Me.Height, WGS.Panel1.Controls.Count - 1)
                    If index <> Index2 Then
                        WGS.ReSortIndex(index, Index2)
                    End If
                    ' Index1 is written directly to bypass the index setter's animation, which
                    ' keeps the dragged tile under the pointer.
                    Me.Index1 = Index2
                End If
            End If
        End If
        Me.Refresh()
    End Sub

    Private Sub FileBang_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        ' Commits the slot where the drag ended and clears the gesture flags; a release over a
        ' button leaves them set. The press ends wherever the button is released.
        If Not InFind AndAlso Not IsDel Then
            Dim Index2 As Integer = index
            Index2 = Math.Min(Me.Location.Y \ Me.Height, WGS.Panel1.Controls.Count - 1)
            If index <> Index2 Then
                WGS.ReSortIndex(index, Index2)
            End If
            Me.Index1 = Index2
            IsMoving = False
            IsDelete = False
        End If
        Ms = MouseState.MouseIn
        ' A sideways drag of 120 px or more removes the tile when the button is released.
        If Deleting Then
            WGS.ReSortIndex(Me.index, WGS.Panel1.Controls.Count - 1)
            Tips.Dispose()
            Me.Dispose()
        End If
        Me.Refresh()
    End Sub

    Private Sub FileBang_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Dim G As Graphics = e.Graphics
        G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        G.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
        Select Case Ms
            Case MouseState.MouseIn, MouseState.MouseDown
                ' The title is drawn before LL and before the ML strip at the right, so scrolled
                ' text is hidden under both caps.
                G.DrawImage(ML, LL.Width, 0, Me.Width - LL.Width - 42, Me.Height)
                Using B As New SolidBrush(IIf(TP.IsWhite, Color.White, Color.Black))
                    G.DrawString(Title, Mfont, B, New PointF(Me.TextPosX, 1))
                End Using
                G.DrawImage(LL, 0, 0, LL.Width, Me.Height)
                G.DrawImage(ML, Me.Width - 42, 0, 42 - RL.Width, Me.Height)
                G.DrawImage(RL, Me.Width - RL.Width, 0, RL.Width, Me.Height)

                If InFind Then
                    If Ms = MouseState.MouseDown Then
                        G.DrawImage(My.Resources.FavOut2, Me.Width - 42, 2, 20, 20)
                    Else
                        G.DrawImage(My.Resources.FavOut, Me.Width - 42, 2, 20, 20)
                    End If
                ElseIf IsDel Then
                    If Ms = MouseState.MouseDown Then
                        G.DrawImage(My.Resources.FavOut2, Me.Width - 22, 2, 20, 20)
                    Else
                        G.DrawImage(My.Resources.FavOut, Me.Width - 22, 2, 20, 20)
                    End If
                End If

                G.DrawImage(My.Resources.Fav_Finde, Me.Width - 40, 4, 16, 16)
                G.DrawImage(My.Resources.Fav_rem0, Me.Width - 20, 4, 16, 16)

                ' The red gradient runs from Alpha at the top-left to fully transparent at the
                ' bottom-right.
                If IsDelete Then
                    Using B As New Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(Me.Width - 1, Me.Height - 1),
                                                                      Color.FromArgb(Alpha, 255, 0, 0), Color.FromArgb(0, 255, 0, 0))
                        G.FillRectangle(B, 0, 0, Me.Width - 1, Me.Height - 1)
                    End Using
                End If
            Case Else
                Using B As New SolidBrush(IIf(TP.IsWhite, Color.White, Color.Black))
                    G.DrawString(Title, Mfont, B, New PointF(Me.TextPosX, 1))
                End Using
                ' When idle only the title is drawn, and the rightmost 5 px are filled with the
                ' parent's background colour.
                Using B As New SolidBrush(Me.Parent.BackColor)
                    G.FillRectangle(B, Me.Width - 5, 0, 5, Me.Height)
                End Using

        End Select
    End Sub

    Private Sub ShowAllname_Tick(sender As Object, e As EventArgs) Handles ShowAllname.Tick
        ' Leftward phase: after the 30-tick wait, moves 1 px per tick until the title's right end
        ' fits the text area. A 60-tick pause follows, then the title returns 6 px per tick until
        ' TextPosX reaches LL.Width or just past it, where it is reset and the timer stops.
        If ScrollingLeft Then
            If TextPosX + Length > Width - LL.Width - 42 Then
                If WaitN = 30 Then
                    TextPosX -= 1
                Else
                    WaitN += 1
                End If
            Else
                WaitN = -30
                ScrollingLeft = False
            End If
        ElseIf TextPosX < LL.Width Then
            If WaitN = 30 Then
                TextPosX += 6
            Else
                WaitN += 1
            End If
        Else
            WaitN = 0
            TextPosX = LL.Width
            ScrollingLeft = True
            ShowAllname.Stop()
        End If
        Me.Refresh()
    End Sub

    Public Property FileName As String
        Get
            Return FileName1
        End Get
        Set(value As String)
            FileName1 = value
            ' Title is the name part of the path; its width is measured once here.
            Title = FileIO.FileSystem.GetName(FileName)
            Using G As Graphics = Me.CreateGraphics
                Me.Length = G.MeasureString(Title, Mfont).Width
            End Using
        End Set
    End Property

    Public Property index As Integer
        Get
            Return Index1
        End Get
        Set(value As Integer)
            Index1 = value
            ' The tile moves to its new slot in five Timer2 steps.
            Tolocation = New Point(Left, value * (Height + 1))
            ' Splits the distance into five equal steps, for example Top 0 to a target of 50 gives
            ' 10 px per Timer2 tick.
            DeltaY = (Tolocation.Y - Top) / 5
            MoveStep = 0
            Timer2.Start()
        End Set
    End Property
End Class
