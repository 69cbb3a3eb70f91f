' Holds shared state and helpers for an AutoCAD add-in that shows a document tab panel. Public
' fields hold the palette sets, the tab panel (TP), toolbar bitmaps, colours and update flags that
' other code reads and writes. The image helpers recolour bitmaps through GDI+ colour matrices,
' and they pull 16×16 shell icons by reading registry DefaultIcon entries and calling
' ExtractIconEx. Small utilities convert DWG version codes, byte counts, point distances and UTF-8
' text, and CheckUpdate reads a remote version line. SetHook installs a thread keyboard hook whose
' callback, MyKeyboardProc, turns Ctrl, Shift and Alt key combinations into document, layout and
' menu actions, so TP must be assigned before the hook fires.
Imports Autodesk.AutoCAD.Windows
Imports System.Drawing.Drawing2D
Imports Microsoft.Win32
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Module Com

    ''' <summary>
    ''' The return value is not checked anywhere in this module, so a failed activation passes
    ''' silently.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetForegroundWindow")>
    Public Function SetForegroundWindow(ByVal hwnd As IntPtr) As Integer
    End Function

#Region "getIcon"
    <DllImport("shell32.dll", EntryPoint:="ExtractIcon")>
    Public Function ExtractIcon(ByVal src As IntPtr, ByVal strFileName As String, ByVal uiIconIndex As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' hIconLarge is declared as Integer so that callers can pass 0, which asks for no large icon.
    ''' The single small icon comes back through the ByRef hIconSmall handle.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="ExtractIconEx")>
    Public Function ExtractIconEx(ByVal fileName As String, ByVal index As Integer, ByVal hIconLarge As Integer, ByRef hIconSmall As IntPtr, ByVal nIcons As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Every icon helper below calls this on the native handle once it has built a managed 16×16
    ''' Icon from that handle.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="DestroyIcon")>
    Public Function DestroyIcon(ByVal hIcon As IntPtr) As Integer
    End Function
#End Region

#Region "Settings"
    Structure ExtraButtonInfo
        Dim Name As String          '命令名
        Dim Kind As Short           '按钮类型：1全局按钮；2样板专属按钮；3非pure布局按钮
        Dim Args As String          '命令参数
        Dim ICO As String           '按钮图标名
        Dim Tips As String          '按钮提示

        Public Sub New(ByVal Nam As String, ByVal Kin As Short, ByVal Arg As String, ByVal IC As String, ByVal Tip As String)
            Name = Nam
            Kind = Kin      '英文逗号与尖括号被占用
            Args = Arg      ' <命令名，类型，功能，图标>
            ICO = IC
            Tips = Tip
        End Sub
    End Structure
#End Region

    Public DTP As PaletteSet

#Region "卸载"
    Public Unistalled As Boolean = False
    Public HoldInis As Boolean = False
#End Region

    ''' <summary>
    ''' The keyboard hook and GetFileIcon both dereference this without a null check, so it must be
    ''' assigned before either runs.
    ''' </summary>
    Public TP As DocumentsTabPanel

#Region "工具条底色"
    Public C_R, C_G, C_B, C_W As Single
    Public LL As Bitmap = My.Resources.L
    Public ML As Bitmap = My.Resources.M
    Public RL As Bitmap = My.Resources.R
    Public LL2 As Bitmap = My.Resources.L2
    Public ML2 As Bitmap = My.Resources.M2
    Public RL2 As Bitmap = My.Resources.R2
    ''' <summary>
    ''' Dimensioning with -1 creates an empty array rather than Nothing, so Length is 0 until
    ''' something fills it.
    ''' </summary>
    Public ASFiles(-1) As String        '存储如何处理.as0文件！
#End Region

#Region "ASHandleStyle"

    Public ASHStyle As AutoSweeperClass.ASHandleStyle
    Public Rm_Color() As Color = {Color.Black, Color.Black}
    Public CloseB As Bitmap() = {My.Resources.Close0, My.Resources.Close1, My.Resources.Close2}
    Public WG As Bitmap() = {My.Resources.WorkGrou, My.Resources.WorkGrouBig1, My.Resources.WorkGrouBig2, My.Resources.WorkGrouBig3}
    Public BTpadding As Padding
    Public WGS As FavGroup
#End Region

    Public PM As Autodesk.AutoCAD.Runtime.ProgressMeter

#Region "记忆笔"
    ''' <summary>
    ''' Index bound 2 gives three colour slots, indices 0 through 1 through 2.
    ''' </summary>
    Public RecPen(2) As Color
#End Region

    Public BBclr As Color

    Public ChangeShow As New Pane           '为修改提示框

#Region "新版本检测"
    Public FindNewVersion As Boolean = False
    ''' <summary>
    ''' CheckUpdate fills both slots from the remote text, putting the version in slot 0 and the
    ''' text after the first comma in slot 1.
    ''' </summary>
    Public NewVersion As String() = {"", ""}

#End Region


    Public UseHotKey As Boolean = False
    ''' <summary>
    ''' The ten badges line up with the first ten tabs. Entry i is drawn on tab i, and the last
    ''' entry (icon0) sits on tab 9, which Alt+0 selects.
    ''' </summary>
    Public MsgBoxIcon As Bitmap() = {My.Resources.msgbox_icon1, My.Resources.msgbox_icon2, My.Resources.msgbox_icon3, _
           My.Resources.msgbox_icon4, My.Resources.msgbox_icon5, My.Resources.msgbox_icon6, _
           My.Resources.msgbox_icon7, My.Resources.msgbox_icon8, My.Resources.msgbox_icon9, My.Resources.msgbox_icon0}

    Public JSPanel As PaletteSet
    Public ZipPackaging As IO.Packaging.ZipPackage

    ''' <summary>
    ''' These are the Windows hook IDs for the thread keyboard hook and the low-level keyboard hook.
    ''' SetHook uses only WH_KEYBOARD.
    ''' </summary>
    Public Enum HookType
        WH_KEYBOARD = 2
        WH_KEYBOARD_LL = 13
    End Enum

    Public HasRecPen As Boolean            '有无记忆笔

    Public PureN As Form

    Public IsBase As Boolean = False

    Public hHook As Integer = 0
    ''' <summary>
    ''' Keeping the delegate in a module field holds a live reference, so the garbage collector does
    ''' not reclaim it while native code still calls through the function pointer.
    ''' </summary>
    Public HookProc As CallBack 'Declare CallBack type variable that is passed to SetWindowsHookEx()
    ''' <summary>
    ''' This is the handle returned by SetWindowsHookEx. Zero means no hook is installed, and both
    ''' SetHook and UnHook rely on that.
    ''' </summary>
    Public hnexthookproc As Integer

    Declare Function GetCurrentThreadId Lib "kernel32" () As Integer
    Declare Function SetWindowsHookEx Lib "user32" Alias "SetWindowsHookExA" (ByVal idHook As HookType, ByVal lpfn As CallBack, ByVal hmod As Integer, ByVal dwThreadId As Integer) As Integer
    Declare Function UnhookWindowsHookEx Lib "user32" (ByVal hHook As Integer) As Integer
    Declare Function CallNextHookEx Lib "user32" (ByVal hHook As Integer, ByVal ncode As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' The image is drawn onto itself through a matrix whose diagonal triples R, G and B, so
    ''' channels brighten and clip at 255. The input image is changed in place, and the same
    ''' instance is returned.
    ''' </summary>
    Function ColorMatrixBrightness(ByVal img As Image) As Image
        Dim g As Graphics = Graphics.FromImage(img)    '从图片获取画笔，这样才能画到img上
        Dim ia As New ImageAttributes        '画笔属性，需要设画笔矩阵
        Dim cm As New ColorMatrix(New Single()() _
           {New Single() {3, 0, 0, 0, -1 * &H100}, _ 'R
            New Single() {0, 3, 0, 0, -1 * &H100}, _ 'G
            New Single() {0, 0, 3, 0, -1 * &H100}, _ 'B
            New Single() {0, 0, 0, 1, 0}, _ 'alpha
            New Single() {0, 0, 0, 0, 1}}) '偏移
        ia.SetColorMatrix(cm, ColorMatrixFlag.Default, ColorAdjustType.Default)
        g.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, ia)
        g.Dispose()
        ColorMatrixBrightness = img
    End Function

    ''' <summary>
    ''' Applies a channel-mixing matrix to a copy of the image. offset must hold at least four
    ''' values: offset(0) to offset(2) are mixing weights, and offset(3) scales the whole result.
    ''' For example, {0,0,0,1} gives the identity, and {0,0,0,0.5} halves every colour channel. A
    ''' Nothing image returns Nothing.
    ''' </summary>
    Function ColorChange(ByVal img As Bitmap, ByVal offset As Single()) As Bitmap
        If img Is Nothing Then
            Return Nothing
        End If
        ' Cloning first leaves the caller's bitmap untouched. Only the copy is redrawn and
        ' returned.
        Dim dst As Bitmap = CType(img.Clone(), Bitmap)
        Dim g As Graphics = Graphics.FromImage(dst)    '从图片获取画笔，这样才能画到img上
        Dim ia As New ImageAttributes()    '画笔属性，需要设画笔矩阵
        ' With GDI+ row vectors, output R = o3·((1−o1−o2)·r + o0·g + o0·b). Likewise G = o3·(o1·r
        ' + (1−o0−o2)·g + o1·b) and B = o3·(o2·r + o2·g + (1−o0−o1)·b). Alpha passes through
        ' unchanged.
        Dim cm As New ColorMatrix(New Single()() _
           {New Single() {(1 - offset(1) - offset(2)) * offset(3), offset(1) * offset(3), offset(2) * offset(3), 0, 0}, _ 'R
            New Single() {offset(0) * offset(3), (1 - offset(0) - offset(2)) * offset(3), offset(2) * offset(3), 0, 0}, _ 'G
            New Single() {offset(0) * offset(3), offset(1) * offset(3), (1 - offset(0) - offset(1)) * offset(3), 0, 0}, _ 'B
            New Single() {0, 0, 0, 1, 0}, _ 'alpha
            New Single() {0, 0, 0, 0, 1}})  '偏移
        ia.SetColorMatrix(cm, ColorMatrixFlag.Default, ColorAdjustType.Default)
        g.DrawImage(dst, New Rectangle(0, 0, dst.Width, dst.Height), 0, 0, dst.Width, dst.Height, GraphicsUnit.Pixel, ia)
        g.Dispose()
        Return dst
    End Function

    ''' <summary>
    ''' Resolves an extension such as ".dwg" to its ProgID under HKEY_CLASSES_ROOT, then reads that
    ''' ProgID's DefaultIcon value. It extracts the small icon and stores it in TP.FileIcon, keyed
    ''' by the extension.
    ''' </summary>
    Sub GetFileIcon(ByVal FileType As String)
        Dim FileTypeD As String = My.Computer.Registry.GetValue("Hkey_classes_root\" + FileType, Nothing, Nothing)
        Dim IconLoc As String = My.Computer.Registry.GetValue("Hkey_classes_root\" + FileTypeD + "\DefaultIcon", Nothing, Nothing)
        ' DefaultIcon has the form "path,index"; for example, "C:\x.dll,3" splits into the path
        ' and index 3.
        Dim sL As String() = IconLoc.Split(",")
        IconLoc = sL(0)
        ' When no index is given, the resize adds a Nothing element. Convert.ToInt32 turns a null
        ' string into 0, so the first icon in the file is used.
        If sL.Length = 1 Then
            ReDim Preserve sL(1)
        End If
        Dim fileHandle As IntPtr
        ExtractIconEx(IconLoc, Convert.ToInt32(sL(1)), 0, fileHandle, 1)
        Dim ico As New System.Drawing.Icon(Icon.FromHandle(fileHandle), 16, 16)
        DestroyIcon(fileHandle)
        ' Adding the same FileType key twice puts a second image into the ImageList under that
        ' key.
        TP.FileIcon.Images.Add(FileType, ico.ToBitmap())
    End Sub

    ''' <summary>
    ''' Takes icon index 0, which is the first icon resource in the executable, and returns it as a
    ''' 16×16 bitmap.
    ''' </summary>
    Function GetExeIcon(ByVal Exe As String) As Bitmap

        Dim fileHandle As IntPtr
        ExtractIconEx(Exe, 0, 0, fileHandle, 1)
        Dim ico As New System.Drawing.Icon(Icon.FromHandle(fileHandle), 16, 16)
        DestroyIcon(fileHandle)
        Return ico.ToBitmap()

    End Function

    ''' <summary>
    ''' Follows the same registry-to-icon path as GetFileIcon, but returns the bitmap to the caller
    ''' instead of adding it to TP.FileIcon.
    ''' </summary>
    Function GetFileIconEx(ByVal FileType As String) As Bitmap
        Dim FileTypeD As String = My.Computer.Registry.GetValue("Hkey_classes_root\" + FileType, Nothing, Nothing)
        Dim IconLoc As String = My.Computer.Registry.GetValue("Hkey_classes_root\" + FileTypeD + "\DefaultIcon", Nothing, Nothing)
        Dim sL As String() = IconLoc.Split(",")
        IconLoc = sL(0)
        If sL.Length = 1 Then
            ReDim Preserve sL(1)
        End If
        Dim fileHandle As IntPtr
        ExtractIconEx(IconLoc, Convert.ToInt32(sL(1)), 0, fileHandle, 1)
        Dim ico As New System.Drawing.Icon(Icon.FromHandle(fileHandle), 16, 16)
        DestroyIcon(fileHandle)
        GetFileIconEx = ico.ToBitmap()
    End Function

    ''' <summary>
    ''' Reads HKEY_CLASSES_ROOT\Directory\DefaultIcon directly, because folders have no extension to
    ''' resolve, and then extracts the icon in the same way.
    ''' </summary>
    Function GetDirectoryIcon() As Bitmap
        Dim FileTypeD As String = My.Computer.Registry.GetValue("Hkey_classes_root\Directory", Nothing, Nothing)
        Dim IconLoc As String = My.Computer.Registry.GetValue("Hkey_classes_root\Directory\DefaultIcon", Nothing, Nothing)
        Dim sL As String() = IconLoc.Split(",")
        IconLoc = sL(0)
        If sL.Length = 1 Then
            ReDim Preserve sL(1)
        End If
        Dim fileHandle As IntPtr
        ExtractIconEx(IconLoc, Convert.ToInt32(sL(1)), 0, fileHandle, 1)
        Dim ico As New System.Drawing.Icon(Icon.FromHandle(fileHandle), 16, 16)
        DestroyIcon(fileHandle)
        GetDirectoryIcon = ico.ToBitmap()
    End Function

    ''' <summary>
    ''' Maps the version code from a DWG file header to its release name. UCase makes the match
    ''' case-insensitive, so "ac1018" gives "2004". Any code not listed here returns "未知".
    ''' </summary>
    Public Function ConvertVersion(ByVal S As String) As String
        Select Case UCase(S)
            Case "AC1009"
                Return "R12"
            Case "AC1014"
                Return "R14"
            Case "AC1015"
                Return "2000"
            Case "AC1018"
                Return "2004"
            Case "AC1021"
                Return "2007"
            Case "AC1024"
                Return "2010"
            Case Else
                Return "未知"
        End Select
    End Function

    ''' <summary>
    ''' Euclidean distance between two points; for example, (0,0) and (3,4) give 5.
    ''' </summary>
    Function Point2Point(ByVal A As Point, ByVal B As Point) As Double
        Point2Point = Math.Sqrt(Math.Pow((A.X - B.X), 2) + Math.Pow((A.Y - B.Y), 2))
    End Function

    Public Function StringToByte(ByVal s As String) As Byte()
        Return System.Text.Encoding.UTF8.GetBytes(s)
    End Function

    ''' <summary>
    ''' This is the inverse of StringToByte, so a string converted to UTF-8 bytes and back comes out
    ''' unchanged.
    ''' </summary>
    Public Function ByteToString(ByVal b As Byte()) As String
        Return New String(System.Text.Encoding.UTF8.GetChars(b))
    End Function

    ''' <summary>
    ''' Uses 1024-based units with two decimals. For example, 1536 gives "1.50 KB" and 1048576 gives
    ''' "1.00 MB", while values under 1024, including negatives, keep a plain " B" suffix.
    ''' </summary>
    Public Function BtoGB(ByVal B As Long) As String
        ' Assigning the number 0 to a String stores "0". A size of 1099511627776 or more matches
        ' no branch, so it returns "0".
        Dim sizeText As String = 0
        If B < 1024 Then
            sizeText = B & " B"
        ElseIf B >= 1024 And B < 1048576 Then
            sizeText = Format((B / 1024), "#0.00 KB")
        ElseIf B >= 1048576 And B < 1073741824 Then
            sizeText = Format((B / 1024 / 1024), "#0.00 MB")
        ElseIf B >= 1073741824 And B < 1099511627776.0 Then
            sizeText = Format((B / 1024 / 1024 / 1024), "#0.00 GB")
        End If
        Return sizeText
    End Function

    ''' <summary>
    ''' Returns True only when the network is up, the download succeeds and the remote version
    ''' number is larger. In that case it also sets FindNewVersion and NewVersion. Any exception is
    ''' swallowed, and the function returns False.
    ''' </summary>
    Public Function CheckUpdate() As Boolean
        If My.Computer.Network.IsAvailable Then
            Try
                Dim tmpFileName As String = My.Computer.FileSystem.GetTempFileName()
                ' GetTempFileName creates an empty file, and DownloadFile does not overwrite by
                ' default, so the file is deleted first to let the download write to that path.
                If My.Computer.FileSystem.FileExists(tmpFileName) Then
                    My.Computer.FileSystem.DeleteFile(tmpFileName)
                End If
                My.Computer.Network.DownloadFile("http://www.updates.example/update/Duotab.txt", tmpFileName)
                Dim strContent As String = My.Computer.FileSystem.ReadAllText(tmpFileName, System.Text.Encoding.ASCII)
                Dim SL As String()
                Dim CurVerNum As Short = My.Application.Info.Version.ToString.Replace(".", "")
                SL = strContent.Split(",")
                If CShort(SL(0).Replace(".", "")) > CurVerNum Then
                    FindNewVersion = True
                    NewVersion(0) = SL(0)
                    NewVersion(1) = SL(1)
                    Return True
                End If
            Catch ex As Exception
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' This signature matches the native hook procedure: nCode tells whether to process the
    ''' message, wParam carries the virtual-key code, and lParam carries the keystroke flags.
    ''' </summary>
    Delegate Function CallBack(ByVal nCode As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Public Const Key_UP As Integer = &H8000

    ''' <summary>
    ''' Integer division by 65536 followed by a mask keeps bits 16 to 31; for example,
    ''' &amp;H12345678 gives &amp;H1234.
    ''' </summary>
    Private Function HIWORD(ByVal lparam As Long) As Long
        '<returns>hiword of the lParam</returns>
        Return (lparam \ 65536) And 65535
    End Function

    ''' <summary>
    ''' Masking with 65535 keeps bits 0 to 15; for example, &amp;H12345678 gives &amp;H5678.
    ''' </summary>
    Private Function LOWORD(ByVal lparam As Long) As Long
        '<returns>loword of the lParam</returns>
        Return lparam And 65535
    End Function

    ''' <summary>
    ''' Zeroing the handle after unhooking makes repeated calls do nothing and lets SetHook install
    ''' the hook again.
    ''' </summary>
    Public Sub UnHook()
        If Not hnexthookproc = 0 Then
            UnhookWindowsHookEx(hnexthookproc)
            hnexthookproc = 0
        End If
    End Sub


    Public Sub SetHook()
        ' The early return stops a second hook from being chained while one is already active.
        If hnexthookproc <> 0 Then
            Return
        End If

        HookProc = New CallBack(AddressOf MyKeyboardProc)
        ' A WH_KEYBOARD hook bound to the calling thread's ID sees only keystrokes queued to that
        ' thread. A thread-specific hook needs no module handle, so zero is passed.
        hnexthookproc = SetWindowsHookEx(HookType.WH_KEYBOARD, HookProc, _
                                         CInt(System.IntPtr.Zero), _
                                         GetCurrentThreadId())
    End Sub


    ''' <summary>
    ''' Returning 1 swallows the keystroke, while a result of 0 is forwarded to the next hook at the
    ''' end. Only exact modifier states match, because ModifierKeys is compared for equality, so
    ''' Ctrl+Shift+Up triggers nothing.
    ''' </summary>
    Public Function MyKeyboardProc(ByVal nCode As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        MyKeyboardProc = 0
        ' Windows requires a negative nCode to be passed straight on without processing.
        If nCode < 0 Then
            MyKeyboardProc = CallNextHookEx(hnexthookproc, nCode, wParam, lParam)
        Else
            ' lParam > 0 means bit 31 is clear, so the key is going down. A mask result of 1 also
            ' requires bit 30 clear (the key was not already down) and a repeat count of 1.
            ' Together these select the first press and skip auto-repeat.
            If ((lParam > 0) And ((lParam And &HC0000001) = 1)) Then
                Select Case Control.ModifierKeys
                    Case Keys.Control
                        Select Case wParam
                            Case Keys.Up   'ctrl+up
                                Try
                                    ' Opens a new drawing from the acadiso.dwt template. Failures
                                    ' are ignored, and the key is still swallowed.
                                    Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Add("acadiso.dwt")

                                Catch ex As Exception

                                End Try

                                MyKeyboardProc = 1

                            Case Keys.Oemtilde     'ctrl+`
                                ' The flag is saved under the product's registry root so the
                                ' chosen menu visibility persists, written as 0 for shown and 1
                                ' for hidden.
                                Dim reg As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey + "\Applications\AutoCAD Duotab.dll", True)
                                If TP.HideMenu Then
                                    reg.SetValue("HideMenu", 0)
                                    TP.HideMenu = False
                                    TP.MenuBa.Visible = True
                                    TP.ExtraCMD.Visible = True

                                Else
                                    reg.SetValue("HideMenu", 1)
                                    TP.HideMenu = True
                                    TP.MenuBa.Visible = False
                                    TP.ExtraCMD.Visible = False
                                End If
                                reg.Close()
                                MyKeyboardProc = 1
                        End Select
                    Case Keys.Shift
                        Select Case wParam
                            Case Keys.Tab    'shift+tab
                                Try
                                    Dim IsorgBase As Boolean = False
                                    Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
                                    Dim docObj As Object = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.AcadDocument

                                    Dim ls As Object = docObj.layouts

                                    Dim layoutMgr As Autodesk.AutoCAD.DatabaseServices.LayoutManager = Autodesk.AutoCAD.DatabaseServices.LayoutManager.Current
                                    ' TabOrder 0 is model space. For example, with two layouts,
                                    ' LayoutCount is 3: tab 2 wraps to model, and tab 0 moves to
                                    ' the layout whose TabOrder is 1.
                                    Dim i As Integer = docObj.ActiveLayout.TabOrder
                                    ' Changing the current layout writes to the drawing. The hook
                                    ' runs outside any command, so the document must be locked
                                    ' first.
                                    Using docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = acDoc.LockDocument
                                        If i = layoutMgr.LayoutCount - 1 Then
                                            layoutMgr.CurrentLayout = "model"     '设定当前布局
                                        Else
                                            i = i + 1
                                            For Each LayoutItem In ls
                                                If LayoutItem.TabOrder = i Then
                                                    layoutMgr.CurrentLayout = LayoutItem.name     '设定当前布局
                                                    Exit For
                                                End If
                                            Next
                                        End If

                                    End Using
                                Catch ex As Exception
                                    MsgBox(ex.Message)

                                End Try
                                MyKeyboardProc = 1
                        End Select
                    Case Keys.Alt
                        Select Case wParam
                            Case Keys.D1 To Keys.D9   'alt+num1~9
                                Try
                                    ' Keys.D1 to Keys.D9 are consecutive key codes, so wParam −
                                    ' Keys.D1 gives tab index 0 to 8. A missing tab raises an
                                    ' exception, which is caught and ignored.
                                    Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument = TP.DocsPanels.Items(wParam - Keys.D1).Tag.doc
                                Catch ex As Exception

                                End Try

                                MyKeyboardProc = 1
                            Case Keys.D0     'alt+num0
                                Try
                                    Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument = TP.DocsPanels.Items(9).Tag.doc
                                Catch ex As Exception

                                End Try

                                MyKeyboardProc = 1
                            ' Any other key while Alt is held paints the numbered badges and the
                            ' mouse-menu indicator directly onto the controls. The key is
                            ' swallowed only when it is the backtick.
                            Case Else      'alt+~
                                Dim Gp As Graphics = TP.DocsPanels.CreateGraphics()
                                For i As Integer = 0 To TP.DocsPanels.Items.Count - 1
                                    ' Stops after ten tabs because MsgBoxIcon has only ten
                                    ' entries.
                                    If i > 9 Then
                                        Exit For
                                    End If
                                    Dim bTmp As ToolstripButtonWithCloseButton = TP.DocsPanels.Items(i)
                                    Gp.DrawImage(MsgBoxIcon(i), bTmp.Bounds.Location.X, bTmp.Bounds.Y, 16, 16)
                                Next
                                Gp.Dispose()

                                Gp = TP.MenuBa.CreateGraphics()
                                ' Draws the 5×5 on/off dot for the mouse-menu mode at the menu
                                ' bar's top-left corner.
                                If MouseMenuMod.UseMM Then
                                    Gp.DrawImage(My.Resources.MMon, 2, 1, 5, 5)

                                Else
                                    Gp.DrawImage(My.Resources.MMoff, 2, 1, 5, 5)

                                End If

                                ' Alt+` toggles MouseMenuMod.UseMM and saves it as 1 or 0. Turning
                                ' the mode off hides and clears the current menu; turning it on
                                ' calls SelectChange.
                                If wParam = Keys.Oemtilde Then
                                    MouseMenuMod.UseMM = Not MouseMenuMod.UseMM
                                    Try
                                        Dim regUseMM As RegistryKey

                                        regUseMM = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey + "\Applications\AutoCAD Duotab.dll", True)
                                        regUseMM.SetValue("UseMM", IIf(MouseMenuMod.UseMM, 1, 0))
                                        regUseMM.Close()
                                    Catch ex As Exception

                                    End Try

                                    Try

                                        If Not MouseMenuMod.UseMM Then
                                            Try
                                                MouseMenuMod.CurrentMM.Hide()
                                            Catch ex As Exception

                                            End Try

                                            MouseMenuMod.CurrentMM = Nothing
                                        Else
                                            MouseMenuMod.SelectChange(Nothing, Nothing, True)

                                        End If

                                    Catch ex As Exception

                                    End Try
                                    ' Refresh wipes the painted overlay, so the dot is drawn again
                                    ' afterwards to show the new state.
                                    TP.MenuBa.Refresh()
                                    If MouseMenuMod.UseMM Then
                                        Gp.DrawImage(My.Resources.MMon, 2, 1, 5, 5)

                                    Else
                                        Gp.DrawImage(My.Resources.MMoff, 2, 1, 5, 5)

                                    End If


                                    MyKeyboardProc = 1
                                End If
                                Gp.Dispose()
                        End Select
                End Select
            ElseIf ((lParam > 0) And ((lParam And &H40000000) = &H40000000)) Then
                ' This branch handles auto-repeat: bit 30 is set while the key is held. Painting
                ' through CreateGraphics does not survive a repaint, so the badges are redrawn on
                ' each repeat while Alt stays down.
                If Control.ModifierKeys = Keys.Alt Then
                    Dim Gp As Graphics = TP.DocsPanels.CreateGraphics()
                    Dim bTmp As ToolstripButtonWithCloseButton
                    For i As Integer = 0 To TP.DocsPanels.Items.Count - 1
                        If i > 9 Then
                            Exit For
                        End If
                        bTmp = TP.DocsPanels.Items(i)
                        Gp.DrawImage(MsgBoxIcon(i), bTmp.Bounds.Location.X, bTmp.Bounds.Y, 16, 16)

                    Next
                    Gp.Dispose()
                End If
            Else
                ' This branch handles key release and other transitions. If Alt is still held, the
                ' badges and the indicator are painted again.
                If Control.ModifierKeys = Keys.Alt Then
                    Dim Gp As Graphics = TP.DocsPanels.CreateGraphics()
                    Dim bTmp As ToolstripButtonWithCloseButton
                    For i As Integer = 0 To TP.DocsPanels.Items.Count - 1
                        If i > 9 Then
                            Exit For
                        End If
                        bTmp = TP.DocsPanels.Items(i)
                        Gp.DrawImage(MsgBoxIcon(i), bTmp.Bounds.Location.X, bTmp.Bounds.Y, 16, 16)

                    Next
                    Gp.Dispose()
                    Gp = TP.MenuBa.CreateGraphics()
                    If MouseMenuMod.UseMM Then
                        Gp.DrawImage(My.Resources.MMon, 2, 1, 5, 5)

                    Else
                        Gp.DrawImage(My.Resources.MMoff, 2, 1, 5, 5)

                    End If
                    Gp.Dispose()
                ElseIf Control.ModifierKeys <> Keys.Alt Then
                    ' Once Alt is no longer held, refreshing both controls erases the painted
                    ' badges and the indicator.
                    TP.DocsPanels.Refresh()
                    TP.MenuBa.Refresh()
                End If

            End If
            ' A key the hook does not swallow goes on to the next hook.
            If MyKeyboardProc = 0 Then MyKeyboardProc = CallNextHookEx(hnexthookproc, nCode, wParam, lParam)
        End If
    End Function

End Module
