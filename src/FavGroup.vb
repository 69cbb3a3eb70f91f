' A borderless popup that shows up to twenty file tiles read from the WorkGroupStick registry key,
' fades in while sliding down, and writes the list back when it loses activation. Load builds
' FileBang tiles whose Index is their position and keeps any overflow values in Rest. ReSortIndex
' shifts tile indexes when a tile moves. Deactivate rebuilds the order by Index, saves the tiles
' and then Rest, and disposes the form.
Imports System.Drawing.Drawing2D
Imports Autodesk.AutoCAD.DatabaseServices
Public Class FavGroup
    ''' <summary>
    ''' Number of tiles created at load; it sizes the slot array in Deactivate, one slot per index.
    ''' </summary>
    Private OrigenCount As Integer
    ''' <summary>
    ''' Registry values beyond the twenty loaded, written back after the tiles.
    ''' </summary>
    Private Rest As String()
    Private Const CS_DROPSHADOW = &H20000
    Private Const GCL_STYLE = (-26)
    Public Declare Function GetClassLong Lib "user32" Alias "GetClassLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
    Public Declare Function SetClassLong Lib "user32" Alias "SetClassLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Private Sub Panels_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panels.Paint
        Dim g As Graphics
        g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' The vertices run along y=8 with a peak at (13,0) that forms the top-left notch; the
        ' right and bottom edges sit one pixel inside so the pen stroke stays within the window.
        Dim p(6) As Point
        p(0) = New Point(0, 8)
        p(1) = New Point(6, 8)
        p(2) = New Point(13, 0)
        p(3) = New Point(20, 8)
        p(4) = New Point(Me.Width - 1, 8)
        p(5) = New Point(Me.Width - 1, Me.Height - 1)
        p(6) = New Point(0, Me.Height - 1)
        Using B As New SolidBrush(Color.Black), P1 As New Pen(B)
            g.DrawPolygon(P1, p)
        End Using
    End Sub
    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()
        Me.Panels.BackColor = BBclr
        Me.Panel1.BackColor = BBclr
        ' 在 InitializeComponent() 调用之后添加任何初始化。
        Dim rPath As System.Drawing.Drawing2D.GraphicsPath
        Dim rPoints As System.Drawing.PointF()
        ' Same outline as the painted one, but ending at Width and Height rather than minus one,
        ' so the drawn border falls inside the clipped area.
        ReDim rPoints(6)
        rPoints(0) = New Point(0, 8)
        rPoints(1) = New Point(6, 8)
        rPoints(2) = New PointF(13, 0)
        rPoints(3) = New Point(21, 8)
        rPoints(4) = New Point(Me.Width, 8)
        rPoints(5) = New Point(Me.Width, Me.Height)
        rPoints(6) = New Point(0, Me.Height)
        rPath = New GraphicsPath
        rPath.AddPolygon(rPoints)
        ' The window is clipped to this notched shape.
        Me.Region = New System.Drawing.Region(rPath)
    End Sub

    Private Sub FavGroup_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        CType(TP.MenuBa.Items(1), ToolStripButton).Checked = False
        Dim reg As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll\WorkGroupStick", True)
        ' All old values are deleted first, so higher-numbered names don't linger when fewer
        ' entries are written.
        Dim keys As String() = reg.GetValueNames()
        For i = 0 To keys.Length - 1
            reg.DeleteValue(keys(i))
        Next
        ' A slot with no tile stays Nothing, which VB treats as equal to "", so it is skipped and
        ' the names stay gapless. Example: slots A, Nothing, C give Stick000=A and Stick001=C, and
        ' Rest starts at Stick002.
        Dim Filenames(OrigenCount - 1) As String
        For Each FBG As FileBang In Panel1.Controls
            Filenames(FBG.Index) = FBG.FileName
        Next
        Dim count As Integer = 0
        For i = 0 To Filenames.Length - 1
            If Filenames(i) <> "" Then
                ' The three-digit padding keeps the names in numeric order when Load sorts them.
                reg.SetValue("Stick" & Format(count, "000"), Filenames(i))
                count = count + 1
            End If
        Next
        For Each F In Rest
            reg.SetValue("Stick" & Format(count, "000"), F)
            count = count + 1
        Next
        reg.Close()
        ' The form disposes itself, so each showing needs a new instance.
        Me.Dispose()
    End Sub

    Private Sub St_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles St.Tick
        ' Each tick moves the form down one pixel and adds 0.1 opacity until opacity passes 0.9.
        If Me.Opacity > 0.9 Then
            St.Stop()
        Else
            Me.Top = Me.Top + 1
            Me.Opacity = Me.Opacity + 0.1
        End If
    End Sub
    Private Sub FavGroup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim reg As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll\WorkGroupStick", True)
        Dim keys As String() = reg.GetValueNames()
        ' The names are numbered as saved (Stick000 first); sorted, the tiles keep that order.
        Array.Sort(keys)
        ' Caps the tiles at twenty, indexes 0 to 19.
        For i = 0 To Math.Min(keys.Length - 1, 19)
            Dim FB As New FileBang(CStr(reg.GetValue(keys(i))), i)
            FB.Visible = True
            Me.Panel1.Controls.Add(FB)
        Next
        ' The values past those loaded are kept, to be saved again after the tiles.
        Rest = keys.Skip(Panel1.Controls.Count).Select(Function(k) CStr(reg.GetValue(k))).ToArray
        reg.Close()
        OrigenCount = Panel1.Controls.Count
        St.Start()
    End Sub
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' WS_EX_NOACTIVATE stops the window from taking activation when shown.
            Const WS_EX_NOACTIVATE As Int32 = 134217728
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or WS_EX_NOACTIVATE
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' Tiles between the old and new positions shift one step toward the vacated slot, and the
    ''' moving tile's own index is left unchanged. Example: OrIndex=1, ToIndex=3 turns indexes 2 and
    ''' 3 into 1 and 2. When the two are equal, no index changes.
    ''' </summary>
    Friend Sub ReSortIndex(ByVal OrIndex As Integer, ByVal ToIndex As Integer)
        If OrIndex < ToIndex Then
            For Each FB As FileBang In Panel1.Controls
                If FB.index > OrIndex AndAlso FB.index <= ToIndex Then
                    FB.index -= 1
                End If
            Next
        ElseIf OrIndex > ToIndex Then
            For Each FB As FileBang In Panel1.Controls
                If FB.index >= ToIndex AndAlso FB.index < OrIndex Then
                    FB.index += 1
                End If
            Next
        Else
            For Each FB As FileBang In Panel1.Controls
                If FB.index >= ToIndex Then
                    FB.index = FB.index
                End If
            Next
        End If
    End Sub

    Private Sub Panel1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panel1.Paint
        Using B As New SolidBrush(Color.FromArgb(50, 0, 0, 0))
            e.Graphics.DrawString("向右拖动移除文件", Me.Font, B, 160, 460)
        End Using
    End Sub
End Class
