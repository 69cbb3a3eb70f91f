Imports System.IO
Imports System.IO.Packaging

''' <summary>
''' 主题图标：ThemeFolder下的"主题名.zip"（IO.Packaging包），其中的png替换Com里工具条所用的图片
''' （L M R L2 M2 R2 Close0~2 WorkGrou WorkGrouBig1~3，缺少的保留默认），
''' 可带RecPen.txt（三行"R,G,B"：边框、左栏、菜单底色），有则HasRecPen为True。
''' </summary>
Public Class ThemeClass

    ''' <summary>
    ''' Rebuilt on each read from the application's folder; SetTheme looks for Name &amp; ".zip"
    ''' directly inside it.
    ''' </summary>
    Friend Shared ReadOnly Property ThemeFolder As String
        Get
            Return My.Application.Info.DirectoryPath & "\AutoCAD DuoTab Theme"
        End Get
    End Property

    ''' <summary>
    ''' 载入主题，包不存在或无法读取时返回False。
    ''' </summary>
    Public Shared Function SetTheme(ByVal Name As String) As Boolean
        Dim F As String = ThemeFolder & "\" & Name & ".zip"
        ' A missing package returns False before ResetTheme runs, so the theme already loaded
        ' stays in use.
        If Not File.Exists(F) Then Return False
        ' ResetTheme closes any earlier package and restores every default first, so images a new
        ' theme lacks fall back to the defaults, not to the previous theme's.
        ResetTheme()
        Try
            ' The package stays open in Com.ZipPackaging after return, until the next ResetTheme;
            ' ReadImage reads through it, so it must be set before any ReadImage call.
            Com.ZipPackaging = CType(Package.Open(F, FileMode.Open, FileAccess.Read), ZipPackage)
            Com.LL = ReadImage("L", Com.LL)
            Com.ML = ReadImage("M", Com.ML)
            Com.RL = ReadImage("R", Com.RL)
            Com.LL2 = ReadImage("L2", Com.LL2)
            Com.ML2 = ReadImage("M2", Com.ML2)
            Com.RL2 = ReadImage("R2", Com.RL2)
            For i As Integer = 0 To 2
                Com.CloseB(i) = ReadImage("Close" & i, Com.CloseB(i))
            Next
            Com.WG(0) = ReadImage("WorkGrou", Com.WG(0))
            For i As Integer = 1 To 3
                Com.WG(i) = ReadImage("WorkGrouBig" & i, Com.WG(i))
            Next
            Dim U As Uri = PackUriHelper.CreatePartUri(New Uri("RecPen.txt", UriKind.Relative))
            If Com.ZipPackaging.PartExists(U) Then
                Dim Lines() As String
                Using SR As New StreamReader(Com.ZipPackaging.GetPart(U).GetStream(FileMode.Open, FileAccess.Read))
                    ' Splitting on both CR and LF with empty entries removed skips blank lines and
                    ' treats CRLF and LF endings alike; with fewer than three nonblank lines,
                    ' Lines(i) throws and the Catch returns False.
                    Lines = SR.ReadToEnd.Split(New Char() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                End Using
                For i As Integer = 0 To 2
                    Dim C() As String = Lines(i).Split(",")
                    ' For example "200,30,40" gives an opaque color with red 200; a component
                    ' outside 0 to 255 makes FromArgb throw, which also ends in False after the
                    ' earlier colors were stored.
                    Com.RecPen(i) = Color.FromArgb(CInt(C(0)), CInt(C(1)), CInt(C(2)))
                Next
                Com.HasRecPen = True
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 恢复默认图片，关闭主题包，清除记忆笔。
    ''' </summary>
    Public Shared Sub ResetTheme()
        If Com.ZipPackaging IsNot Nothing Then
            Com.ZipPackaging.Close()
            Com.ZipPackaging = Nothing
        End If
        Com.LL = My.Resources.L
        Com.ML = My.Resources.M
        Com.RL = My.Resources.R
        Com.LL2 = My.Resources.L2
        Com.ML2 = My.Resources.M2
        Com.RL2 = My.Resources.R2
        Com.CloseB = New Bitmap() {My.Resources.Close0, My.Resources.Close1, My.Resources.Close2}
        Com.WG = New Bitmap() {My.Resources.WorkGrou, My.Resources.WorkGrouBig1, My.Resources.WorkGrouBig2, My.Resources.WorkGrouBig3}
        Com.RecPen = New Color(2) {}
        Com.HasRecPen = False
    End Sub

    ''' <summary>
    ''' 读包中的"Na.png"，没有时返回Old。图片复制出来，不依赖包的流。
    ''' </summary>
    Private Shared Function ReadImage(ByVal Na As String, ByVal Old As Bitmap) As Bitmap
        ' For example Na "Close1" maps to the part "/Close1.png" at the package root; the package
        ' must be open, as SetTheme ensures.
        Dim U As Uri = PackUriHelper.CreatePartUri(New Uri(Na & ".png", UriKind.Relative))
        If Not Com.ZipPackaging.PartExists(U) Then Return Old
        Using S As Stream = Com.ZipPackaging.GetPart(U).GetStream(FileMode.Open, FileAccess.Read)
            Using B As New Bitmap(S)
                Return New Bitmap(B)
            End Using
        End Using
    End Function

End Class
