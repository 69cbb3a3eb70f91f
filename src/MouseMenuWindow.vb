Imports Microsoft.Win32
Imports AutoCAD_DuoTab.MouseMenu

''' <summary>
''' 悬浮菜单窗口。Key为对象类型名、"Other"或"SoMany"，命令取自MouseMenu下同名子键，
''' 通用命令（子键"通用对象"）按CommonCommand放在前面或后面。每个命令一个按钮，
''' 单击后隐藏窗口并在当前图形执行该命令。
''' </summary>
Public Class MouseMenuWindow
    Inherits Form

    ''' <summary>
    ''' 存放所有菜单共用命令的子键。以"对象"结尾，LoadMMSet不把它算作对象类型。
    ''' </summary>
    Friend Const CommonKey As String = "通用对象"

    ''' <summary>
    ''' Key1 is set once in the constructor, and the buttons built from it never change afterwards.
    ''' A window must be recreated to pick up new commands.
    ''' </summary>
    Private Key1 As String
    Public ReadOnly Property Key() As String
        Get
            Return Key1
        End Get
    End Property

    ''' <summary>
    ''' CloseBox sits in the 16-pixel strip above the buttons, and AniTimer drives the fade-in. Btns
    ''' keeps the buttons in display order for layout.
    ''' </summary>
    Private WithEvents CloseBox As New PictureBox
    Private WithEvents AniTimer As New Timer
    Private Tips As New ToolTip
    Private Btns As New List(Of CeButton)

    Public Sub New(ByVal Key As String)
        Key1 = Key
        Me.Font = New Font("微软雅黑", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CType(134, Byte))
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.ShowIcon = False
        Me.StartPosition = FormStartPosition.Manual
        Me.TopMost = True
        Me.BackColor = Color.White
        ' A 20 ms tick over eight steps gives a fade-in of about 160 ms.
        AniTimer.Interval = 20

        CloseBox.Image = My.Resources.MMClose0
        CloseBox.SizeMode = PictureBoxSizeMode.StretchImage
        CloseBox.Size = New Size(12, 12)
        Me.Controls.Add(CloseBox)

        ' LoadButtons reads the registry and the MM_ settings now, so later changes to them don't
        ' affect this window's buttons or size.
        LoadButtons()
    End Sub

    ''' <summary>
    ''' MouseMenu键，LoadMMSet读取的同一个键；不存在时为Nothing。
    ''' </summary>
    Friend Shared Function MMKey(Optional ByVal Writable As Boolean = False) As RegistryKey
        Return My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll\MouseMenu", Writable)
    End Function

    ''' <summary>
    ''' 读出一个子键的命令。值名为序号"0"、"1"…，按序号排列；值为"命令|图标|提示"。
    ''' 子键不存在时返回空菜单。
    ''' </summary>
    Friend Shared Function ReadMenu(ByVal MMR As RegistryKey, ByVal Name As String) As MouseMenuClass
        Dim MC As New MouseMenuClass(Name)
        If MMR Is Nothing Then Return MC
        Dim K As RegistryKey = MMR.OpenSubKey(Name)
        If K Is Nothing Then Return MC
        Dim Ns As New List(Of String)(K.GetValueNames)
        ' Names are sorted by numeric value, so "10" follows "9" instead of "1" as a string sort
        ' would put it. A non-numeric name counts as 0.
        Ns.Sort(Function(A, B) Val(A).CompareTo(Val(B)))
        For Each N As String In Ns
            Dim F() As String = CStr(K.GetValue(N)).Split("|")
            ' A value with fewer than three fields is padded with Nothing. "LINE" alone therefore
            ' gives no icon and no tip instead of an index error.
            If F.Length < 3 Then ReDim Preserve F(2)
            MC.Items.Add(New CMDClass(F(0), F(1), F(2)))
        Next
        K.Close()
        Return MC
    End Function

    ''' <summary>
    ''' 按MM_CPos排好命令（0不显示通用命令，1在前，2在后），每行MM_Max个按钮。
    ''' 有图标的按钮只显示图标，否则显示命令名；提示为提示文字，没有时为命令名。
    ''' </summary>
    Private Sub LoadButtons()
        Dim Cmds As New List(Of CMDClass)
        Dim MMR As RegistryKey = MMKey()
        Dim Own As MouseMenuClass = ReadMenu(MMR, Key1)
        Dim Common As MouseMenuClass = ReadMenu(MMR, CommonKey)
        If MMR IsNot Nothing Then MMR.Close()
        If MM_CPos = 1 Then Cmds.AddRange(Common.Items)
        Cmds.AddRange(Own.Items)
        If MM_CPos = 2 Then Cmds.AddRange(Common.Items)

        ' All buttons share one size. Cw starts at 28 and widens to the widest text label plus 12;
        ' Ch stays at 24.
        Dim Cw As Integer = 28, Ch As Integer = 24
        For Each C As CMDClass In Cmds
            Dim B As New CeButton
            B.Font = Me.Font
            B.Tag = C
            Dim Img As Image = Nothing
            If Not String.IsNullOrEmpty(C.IconPath) Then
                Try
                    ' The file image is copied into a 16 by 16 bitmap and the source is disposed,
                    ' which releases the file. Any load error leaves Img empty, and the button
                    ' then shows the command name.
                    Dim Src As Image = Image.FromFile(C.IconPath)
                    Img = New Bitmap(Src, 16, 16)
                    Src.Dispose()
                Catch ex As Exception
                End Try
            End If
            If Img Is Nothing Then
                B.Text = C.CMDName
                Cw = Math.Max(Cw, TextRenderer.MeasureText(C.CMDName, Me.Font).Width + 12)
            Else
                B.Image = Img
            End If
            Tips.SetToolTip(B, IIf(String.IsNullOrEmpty(C.InfoMessage), C.CMDName, C.InfoMessage))
            AddHandler B.Click, AddressOf Cmd_Click
            Btns.Add(B)
        Next

        ' Example: 5 buttons with MM_Max 3 give Cols 3 and Rows 2. Button 4 lands in column 1, row
        ' 1, at X = 2 + (Cw + 2) and Y = 16 + 26 = 42.
        Dim Cols As Integer = Math.Max(1, Math.Min(CInt(MM_Max), Btns.Count))
        Dim Rows As Integer = Math.Max(1, CInt(Math.Ceiling(Btns.Count / Cols)))
        For i As Integer = 0 To Btns.Count - 1
            Btns(i).SetBounds(2 + (i Mod Cols) * (Cw + 2), 16 + (i \ Cols) * (Ch + 2), Cw, Ch)
        Next
        Me.Controls.AddRange(Btns.ToArray)
        ' The width is at least 80 so the title and close box fit. The height is the 16-pixel
        ' title strip plus 26 pixels per row, which is 68 for two rows.
        Me.ClientSize = New Size(Math.Max(2 + Cols * (Cw + 2), 80), 16 + Rows * (Ch + 2))
        CloseBox.Location = New Point(Me.ClientSize.Width - 14, 2)
    End Sub

    ''' <summary>
    ''' AtMouse为True时以当前鼠标位置为准并记入LastPoint，否则用上次的LastPoint。
    ''' 窗口按MMPos（0左上，1右上，2右下，3左下）放在离该点MM_Dis像素处，不出屏幕；
    ''' 不透明度为MM_Op%，MM_Ani时淡入。没有命令时不显示。
    ''' </summary>
    Public Sub ReShow(ByVal panel As Control, Optional ByVal AtMouse As Boolean = True)
        If Btns.Count = 0 Then Exit Sub
        If AtMouse Then LastPoint = Control.MousePosition
        Dim Off As Integer = MM_Dis
        Dim X, Y As Integer
        Select Case MMPos
            ' Example: point (500, 400), offset 10 and a 100 by 60 window give (390, 330), which
            ' puts the window's lower right corner 10 pixels up and left of the point.
            Case 0
                X = LastPoint.X - Off - Me.Width : Y = LastPoint.Y - Off - Me.Height
            Case 1
                X = LastPoint.X + Off : Y = LastPoint.Y - Off - Me.Height
            Case 3
                X = LastPoint.X - Off - Me.Width : Y = LastPoint.Y + Off
            ' Index 2 and any other value fall here, placing the window below and to the right of
            ' the point.
            Case Else
                X = LastPoint.X + Off : Y = LastPoint.Y + Off
        End Select
        Dim WA As Rectangle = Screen.FromPoint(LastPoint).WorkingArea
        ' The window is clamped to the working area of the screen that contains the point. Near an
        ' edge it slides inside, and the offset is not kept.
        X = Math.Max(WA.Left, Math.Min(X, WA.Right - Me.Width))
        Y = Math.Max(WA.Top, Math.Min(Y, WA.Bottom - Me.Height))
        Me.Location = New Point(X, Y)

        ' Stopping first makes a re-show during a running fade start again from 0.
        AniTimer.Stop()
        If MM_Ani Then
            Me.Opacity = 0
            AniTimer.Start()
        Else
            Me.Opacity = MM_Op / 100
        End If
        ' Show is called only for a hidden window; a visible one is just moved and has its opacity
        ' reset.
        If Not Me.Visible Then Me.Show(panel)
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            ' The window appears without taking focus, so keyboard input stays with the drawing.
            Return True
        End Get
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.DrawRectangle(Pens.Orange, 0, 0, Me.Width - 1, Me.Height - 1)
        Dim T As String = Key1
        ' The two special keys get readable titles; any other key is drawn as it is.
        If Key1 = "Other" Then T = "其他对象"
        If Key1 = "SoMany" Then T = "多种对象"
        e.Graphics.DrawString(T, SystemFonts.DefaultFont, Brushes.Gray, 2, 1)
    End Sub

    Private Sub AniTimer_Tick(sender As Object, e As EventArgs) Handles AniTimer.Tick
        ' 约八步淡入到MM_Op%。
        Dim Target As Double = MM_Op / 100
        ' Example: MM_Op 80 gives a target of 0.8 and steps of 0.1. The last step snaps to exactly
        ' 0.8 and stops the timer instead of overshooting.
        If Me.Opacity + Target / 8 >= Target Then
            Me.Opacity = Target
            AniTimer.Stop()
        Else
            Me.Opacity += Target / 8
        End If
    End Sub

    Private Sub MouseMenuWindow_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        ' Hiding the window, by a command or by the close box, stops any fade still in progress.
        If Not Me.Visible Then AniTimer.Stop()
    End Sub

    Private Sub Cmd_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Tag holds the CMDClass that LoadButtons stored on the button.
        Dim C As CMDClass = CType(sender, Control).Tag
        ' The window is hidden before the command is sent, so it doesn't cover the drawing while
        ' the command runs.
        Me.Hide()
        ' 末尾的空格相当于回车。
        Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.SendStringToExecute(C.CMDName & " ", True, False, False)
    End Sub

    Private Sub CloseBox_Click(sender As Object, e As EventArgs) Handles CloseBox.Click
        Me.Hide()
    End Sub

    Private Sub CloseBox_MouseEnter(sender As Object, e As EventArgs) Handles CloseBox.MouseEnter
        ' MMClose0, MMClose1 and MMClose2 are the normal, hover and pressed images.
        CloseBox.Image = My.Resources.MMClose1
    End Sub

    Private Sub CloseBox_MouseLeave(sender As Object, e As EventArgs) Handles CloseBox.MouseLeave
        CloseBox.Image = My.Resources.MMClose0
    End Sub

    Private Sub CloseBox_MouseDown(sender As Object, e As MouseEventArgs) Handles CloseBox.MouseDown
        CloseBox.Image = My.Resources.MMClose2
    End Sub
End Class
