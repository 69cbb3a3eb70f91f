Imports System.Collections.Specialized
Imports System.Reflection
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports AutoCAD_DuoTab
Imports Mb = System.Windows.Forms.MouseButtons

''' <summary>The tabs' mouse work, the strip's buttons and the favourites.</summary>
<Collection("AutoCAD")>
Public Class TabStripTests
    Const Flags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    ''' <summary>
    ''' The X11 calls send synthetic events straight to the main window, so Mono handles them as it
    ''' would a user's input, with its real key state and pointer position.
    ''' </summary>
    Declare Function XSendEvent Lib "libX11.so.6" (d As IntPtr, w As IntPtr, p As Boolean, m As IntPtr, e As Long()) As Integer
    Declare Function XKeysymToKeycode Lib "libX11.so.6" (d As IntPtr, s As IntPtr) As Byte
    ''' <summary>
    ''' One display connection, opened once with a null name (Xlib then reads DISPLAY), serves every
    ''' event these tests send.
    ''' </summary>
    Private Shared ReadOnly Xd As IntPtr = XOpenDisplay(IntPtr.Zero)

    ''' <summary>An X event to the main window (2/3 key press/release, 5 button release), as a user's comes.</summary>
    Private Shared Sub SendX(type As Integer, detail As Integer, state As Integer)
        Dim w = Ui(Function() Host.Window.Handle)
        Dim ev(23) As Long
        ' The event is sent as 24 longs. State and detail share the same 64-bit slot, with state
        ' in the low 32 bits and detail in the high 32.
        ev(0) = type : ev(3) = Xd.ToInt64 : ev(4) = w.ToInt64 : ev(10) = state Or (CLng(detail) << 32) : ev(11) = 1
        XSendEvent(Xd, w, False, IntPtr.Zero, ev)
        XFlush(Xd)
        ' The pause and Settle let the X server deliver the event and the UI loop handle it before
        ' the caller asserts anything.
        Threading.Thread.Sleep(150)
        Settle()
    End Sub

    ''' <summary>The control's own On... method raises the event the code handles.</summary>
    Private Shared Sub Raise(target As Object, name As String, Optional e As EventArgs = Nothing)
        ' The overload is chosen by the runtime type of e. A MouseEventArgs finds
        ' OnMouseDown(MouseEventArgs), and a missing e looks up the EventArgs overload.
        e = If(e, EventArgs.Empty)
        Ui(Sub() target.GetType.GetMethod(name, Flags, Nothing, {e.GetType}, Nothing).Invoke(target, {e}))
    End Sub

    Private Shared Sub Mouse(target As Object, name As String, btn As Mb, x As Integer, Optional y As Integer = 5)
        ' The click count is 1 and the wheel delta is 0. Only x and y matter to the handlers
        ' exercised here.
        Raise(target, name, New MouseEventArgs(btn, 1, x, y, 0))
    End Sub

    ''' <summary>A left click on a tab, as Mono hands a user's: the press starts the tab's drag, the button's release ends it.</summary>
    Private Shared Sub LeftClick(tab As ToolstripButtonWithCloseButton, Optional x As Integer = 5)
        XClick(At(tab, x))
    End Sub

    Private Shared Sub CtrlClick(ParamArray tabs As ToolstripButtonWithCloseButton())
        ' The keysym is turned into this display's keycode. Its press and release bracket each
        ' click, and the release carries state 4.
        Dim key = XKeysymToKeycode(Xd, New IntPtr(&HFFE3))
        For Each t In tabs
            ' The pointer is moved over the tab first, so the key events arrive while it is there.
            ' The click itself is raised directly between the key events, so it runs while Mono
            ' sees the key held.
            XMouse(At(t, 5))
            SendX(2, key, 0)
            Mouse(t, "OnMouseDown", Mb.Left, 5)
            Mouse(t, "OnMouseUp", Mb.Left, 5)
            SendX(3, key, 4)
        Next
    End Sub

    Private Shared Sub CloseBox(tab As ToolstripButtonWithCloseButton, Optional btn As Integer = 1)
        ' The close box sits at the tab's right edge, so the click lands 5 pixels in from it. The
        ' button number is X's: 1 is the left button and 2 is the middle one.
        XClick(At(tab, Ui(Function() tab.Width - 5)), btn)
    End Sub

    ''' <summary>The window a ToolTip shows (Mono keeps it in tooltip_window).</summary>
    Private Shared Function TipWindow(t As ToolTip) As Control
        ' The tooltip's window is a private Mono field, reached by reflection, so its text and
        ' visibility can be checked.
        Return GetType(ToolTip).GetField("tooltip_window", Flags).GetValue(t)
    End Function

    Private Shared Function Active() As String
        ' This is compared with the paths returned by Dwg, or with a generated name for a new
        ' drawing.
        Return Ui(Function() Application.DocumentManager.MdiActiveDocument.Name)
    End Function

    ''' <summary>The favourites' key (StartTests' uninstall removes it), emptied when asked.</summary>
    Private Shared Function Sticks(Optional clear As Boolean = False) As Microsoft.Win32.RegistryKey
        Dim k = AppKey(True).CreateSubKey("WorkGroupStick")
        ' Without clear, the loop runs over an empty array and the key keeps its values.
        For Each n In If(clear, k.GetValueNames, {})
            k.DeleteValue(n)
        Next
        Return k
    End Function

    Private Shared Function Saved() As String()
        Dim k = Sticks()
        ' Values come out ordered by their names. Zero-padded names such as Stick000, Stick001 and
        ' Stick002 therefore give the stored order.
        Return k.GetValueNames.OrderBy(Function(n) n).Select(Function(n) CStr(k.GetValue(n))).ToArray
    End Function

    Private Shared Sub Pin(tab As ToolstripButtonWithCloseButton)
        ' A right-button release opens the tab's context menu, whose pin item is then clicked.
        Mouse(tab, "OnMouseUp", Mb.Right, 5)
        Ui(Sub()
               Com.TP.PasteToSTicks.PerformClick()
               Com.TP.Rmenu.Close()
           End Sub)
    End Sub

    Private Shared Sub PickFirst(menu As ContextMenuStrip)
        Ui(Sub()
               menu.Items(0).PerformClick()
               menu.Close()
           End Sub)
    End Sub

    Private Shared Function Tiles() As List(Of FileBang)
        ' Tiles are ordered by their index field, not by their Top, so a test can compare the
        ' logical order with the positions separately.
        Return Ui(Function() Com.WGS.Panel1.Controls.OfType(Of FileBang).OrderBy(Function(f) f.index).ToList)
    End Function

    <Fact>
    Public Sub TabMouseWork()
        Dim a = Dwg("a.dwg"), b = Dwg("t1.dwg"), c = Dwg("t2.dwg")
        Only(a, b, c)
        LeftClick(TabOf(a))
        Assert.Equal(a, Active)

        ' Hovering shows two tooltips: one with the tab's full path, and one with the thumbnail
        ' held in the panel's HBitmap field.
        Raise(TabOf(b), "OnMouseHover")
        Assert.Equal(b, Ui(Function() TipWindow(Com.TP.ToolTip1).Text))
        Assert.True(Ui(Function() TipWindow(Com.TP.ImgToolTips1).Visible))
        Assert.Same(TabOf(b).Tag.thum, Ui(Function() GetType(DocumentsTabPanel).GetField("HBitmap", Flags).GetValue(Com.TP)))
        Raise(TabOf(b), "OnMouseLeave")
        Assert.False(Ui(Function() TipWindow(Com.TP.ToolTip1).Visible Or TipWindow(Com.TP.ImgToolTips1).Visible))

        ' A Ctrl click marks b as chosen and checked while a stays the active drawing.
        CtrlClick(TabOf(b))
        Assert.True(TabOf(b).Choosed And TabOf(b).Checked)
        Assert.Equal(a, Active)
        ' While MidClose is not set, a middle click on the close box leaves the tab open.
        CloseBox(TabOf(c), 2)
        Assert.NotNull(TabOf(c))

        ' The version icon is drawn as the strip's renderer draws a tab's image (the icons are blank).
        Dim drawn As New List(Of ToolStripItem)
        Ui(Sub()
               ' The handler records every item whose image the strip's renderer draws, and
               ' DrawToBitmap triggers a full paint.
               AddHandler Com.TP.DocsPanels.Renderer.RenderItemImage, Sub(s, e) drawn.Add(e.Item)
               Com.TP.DocsPanels.DrawToBitmap(New Bitmap(600, 30), New Rectangle(0, 0, 600, 30))
           End Sub)
        Assert.Contains(TabOf(c), drawn)

        ' Editing a makes the close box prompt. Cancel keeps the tab, No closes it without saving,
        ' and Yes on c saves the line to its file.
        Command("line 0,0 2,2 ")
        TakeMessages()
        Session.Answer = MsgBoxResult.Cancel
        CloseBox(TabOf(a))
        Assert.Equal("是否保存对 a.dwg 的更改？", TakeMessages())
        Assert.NotNull(TabOf(a))
        Session.Answer = MsgBoxResult.No
        CloseBox(TabOf(a))
        Assert.Null(TabOf(a))
        Assert.DoesNotContain("2,2", IO.File.ReadAllText(a))
        Ui(Sub() Application.DocumentManager.MdiActiveDocument = Application.DocumentManager.First(Function(d) d.Name = c))
        Command("line 0,0 2,2 ")
        Session.Answer = MsgBoxResult.Yes
        CloseBox(TabOf(c))
        Assert.Null(TabOf(c))
        Assert.Contains("2,2", IO.File.ReadAllText(c))

        Only(a, b)
        ' A locked tab survives a left click on its close area and a middle click with MidClose
        ' set. Once it is unlocked, the middle click closes it.
        TabOf(b).CloseLock = True
        LeftClick(TabOf(b), Ui(Function() TabOf(b).Width - 5))
        Ui(Sub() Com.TP.MidClose = True)
        CloseBox(TabOf(b), 2)
        Assert.NotNull(TabOf(b))
        TabOf(b).CloseLock = False
        CloseBox(TabOf(b), 2)
        Ui(Sub() Com.TP.MidClose = False)
        Assert.Null(TabOf(b))
        Only(a)
    End Sub

    <Fact>
    Public Sub AddArea_ClipboardDrawings_LongPressReopens()
        Dim a = Dwg("a.dwg"), c = Dwg("t1.dwg"), txt = IO.Path.Combine(Dir, "notes.txt")
        Only(a)
        Dim strip = Ui(Function() Com.TP.DocsPanels), menu = Ui(Function() Com.TP.SysDwg)
        ' This point lies 10 pixels right of the last tab, on empty strip, where a left click
        ' creates a new drawing.
        Dim x = Ui(Function() TabOf(a).Bounds.Right + 10)
        Dim onStrip = Function(dx As Integer) Ui(Function() strip.PointToScreen(New Point(x + dx, 5)))
        XClick(onStrip(0))
        Assert.Matches("^Drawing\d+\.dwg$", Active)
        Assert.Equal(2, Tabs.Count)

        IO.File.WriteAllText(txt, "")
        ' The file list holds an existing drawing, a text file and a missing drawing. Only the
        ' existing .dwg appears in the menu that the right click opens.
        Ui(Sub() Clipboard.SetFileDropList(New StringCollection From {c, txt, IO.Path.Combine(Dir, "none.dwg")}))
        XClick(onStrip(300), 3)
        ' The clipboard is cleared once the menu is built, so the later right click finds no file
        ' list.
        Ui(Sub() Clipboard.Clear())
        Assert.Equal({"t1.dwg"}, Ui(Function() menu.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray))
        PickFirst(menu)
        Assert.Equal(c, Active)

        Only(a)
        ' With no file list on the clipboard the right click lists nothing and throws nothing.
        Dim heard = Ui(Function() Host.Window.History.TextLength)
        XClick(onStrip(300), 3)
        Assert.Equal("", Ui(Function() Host.Window.History.Text.Substring(heard)))
        ' Holding the left button opens the same menu within two seconds. It now lists t1.dwg,
        ' which Only closed, and reopening it removes the file from ClosedFile.
        XMouse(onStrip(50))
        XMouse(onStrip(50), 1, True)
        Assert.True(WaitFor(Function() menu.Visible, 2000))
        XMouse(onStrip(50), 1, False)
        Assert.Equal("t1.dwg", Ui(Function() menu.Items(0).Text))
        PickFirst(menu)
        Assert.Equal(c, Active)
        Assert.DoesNotContain(c, Ui(Function() Com.TP.ClosedFile.ToList))
        Only(a)
    End Sub

    <Fact>
    Public Sub Favourites()
        Dim a = Dwg("a.dwg"), b = Dwg("t1.dwg"), gone = Dwg("gone.dwg")
        Only(a, b, gone)
        ' The panel's Load makes the key that pinning and the favourites open.
        AppKey(True).DeleteSubKeyTree("WorkGroupStick", False)
        ' Creating the control runs the panel's Load, which recreates the deleted key.
        Ui(Sub() Call New DocumentsTabPanel().CreateControl())
        Assert.NotNull(AppKey.OpenSubKey("WorkGroupStick"))
        For Each f In {a, b, gone}
            Pin(TabOf(f))
        Next
        Only(b)
        IO.File.Delete(gone)
        Ui(Sub() Com.TP.WorkGroup.PerformClick())
        Assert.Equal({a, gone, b}, Tiles.Select(Function(t) t.FileName).OrderBy(Function(f) f))

        Dim click = Sub(file As String, x As Integer)
                        Dim tile = Tiles.First(Function(t) t.FileName = file)
                        ' Moving first tells the tile where the pointer is. x = 50 lands on the
                        ' body and opens the file, while x = 230 lands on the find button.
                        Mouse(tile, "OnMouseMove", Mb.None, x)
                        Mouse(tile, "OnMouseClick", Mb.Left, x)
                    End Sub
        click(a, 50)
        ' The second click finds the drawing already open, so there are two tabs, b and a, not
        ' three.
        click(a, 50)
        Assert.Equal(a, Active)
        Assert.Equal(2, Tabs.Count)

        ' Find: the Explorer stand-in on PATH prints the file; a failure would show a message.
        TakeMessages()
        click(b, 230)
        Assert.Equal("", TakeMessages())

        ' Clicking a favourite whose file was deleted writes a message to the command history and
        ' removes that tile.
        click(gone, 50)
        Assert.Contains("无效的收藏文件", Ui(Function() Host.Window.History.Text))
        Assert.Equal({a, b}, Tiles.Select(Function(t) t.FileName).OrderBy(Function(f) f))

        Dim order = Tiles.Select(Function(t) t.FileName).ToArray
        ' Deactivating the favourites window writes the tiles' current order back to the key.
        Raise(Ui(Function() Com.WGS), "OnDeactivate")
        Assert.Equal(order, Saved)
        Sticks(True)
        Only(a)
    End Sub

    <Fact>
    Public Sub DragDrop_PutsTheTabBeforeTheTarget_OrLast_NotOnItselfOrTheNext()
        Dim a = Dwg("a.dwg"), b = Dwg("t1.dwg"), c = Dwg("t2.dwg"), d = Dwg("t3.dwg")
        Only(a, b, c, d)
        Dim drop = Sub(target As Object, path As String) Raise(target, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {path}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
        Dim names = Function() String.Join(" ", Tabs.Select(Function(t) t.HText))
        Dim tb = TabOf(b)
        LeftClick(tb)
        ' Dropping b on itself or on the tab after it changes nothing. The same tab object stays
        ' in place.
        drop(tb, b)
        LeftClick(tb)
        drop(TabOf(c), b)
        Assert.Same(tb, TabOf(b))
        Assert.Equal("a.dwg t1.dwg t2.dwg t3.dwg", names())

        LeftClick(TabOf(c))
        ' Dropping c on a moves c before a and makes it the active tab. Dropping c on the bare
        ' strip then moves it last: from "t2 a t1 t3" to "a t1 t3 t2".
        drop(TabOf(a), c)
        Assert.Equal("t2.dwg a.dwg t1.dwg t3.dwg", names())
        Assert.Same(TabOf(c), Ui(Function() Com.TP.ActiveTbn))
        LeftClick(TabOf(c))
        drop(Ui(Function() Com.TP.DocsPanels), c)
        Assert.Equal("a.dwg t1.dwg t3.dwg t2.dwg", names())

        ' A user's drag: Mono hands the drop to the strip, which gives it to the tab under the pointer.
        Dim from = At(TabOf(d), 5), onto = At(TabOf(a), 5)
        XMouse(from)
        XMouse(from, 1, True)
        ' The drag crosses in four equal steps from d's tab to a's, so each step delivers a move
        ' event before the release drops d before a.
        For s = 1 To 4
            XMouse(New Point(from.X + (onto.X - from.X) * s \ 4, from.Y))
        Next
        XMouse(onto, 1, False)
        Settle()
        Assert.Equal("t3.dwg a.dwg t1.dwg t2.dwg", names())
        Only(a)
    End Sub

    <Fact>
    Public Sub CloseBox_OnASelection_AsksEach_CancelKeepsItUnselected()
        Dim a = Dwg("a.dwg"), b = Dwg("t1.dwg"), c = Dwg("t3.dwg")
        Only(a, b, c)
        Command("line 0,0 3,3 ")
        Ui(Sub() Application.DocumentManager.MdiActiveDocument = Application.DocumentManager.First(Function(x) x.Name = b))
        Command("line 0,0 3,3 ")
        ' b and c are selected while b is active.
        CtrlClick(TabOf(b), TabOf(c))
        TakeMessages()
        Session.Answer = MsgBoxResult.Cancel
        ' The close box on a selection prompts for each selected drawing in tab order, and a,
        ' being unselected, is not asked about. Cancel keeps all three tabs and clears the
        ' selection, while b stays checked as the active tab.
        CloseBox(TabOf(c))
        Assert.Equal("是否保存对 t1.dwg 的更改？" & vbLf & "是否保存对 t3.dwg 的更改？", TakeMessages())
        Assert.Equal(3, Tabs.Count)
        Assert.False(TabOf(b).Choosed Or TabOf(c).Choosed Or TabOf(c).Checked)
        Assert.True(TabOf(b).Checked)

        CtrlClick(TabOf(a), TabOf(c))
        ' With a and c selected and the answer No, both close unsaved and only b remains. The
        ' later Yes comes after the close and plays no part.
        Session.Answer = MsgBoxResult.No
        CloseBox(TabOf(a))
        Session.Answer = MsgBoxResult.Yes
        Assert.Equal("是否保存对 t3.dwg 的更改？", TakeMessages())
        Assert.Equal({b}, Tabs.Select(Function(t) CStr(t.Tag.doc.Name)))
        Assert.DoesNotContain("3,3", IO.File.ReadAllText(c))
        Only(a)
    End Sub

    <Fact>
    Public Sub PasteToTicks_NamesStickAndCount_OnceADrawing_OnlySavedFromASelection()
        Dim a = Dwg("a.dwg"), b = Dwg("t1.dwg")
        Only(a, b)
        ' The existing Stick000 is kept. Pinning a twice stores it once as Stick001. Pinning from
        ' a selection of b and an unsaved new drawing stores only b, as Stick002, and clears the
        ' selection.
        Sticks(True).SetValue("Stick000", "x")
        Pin(TabOf(a))
        Pin(TabOf(a))
        Ui(Sub() Application.DocumentManager.Add("acadiso.dwt"))
        Dim fresh = Tabs.Last
        CtrlClick(TabOf(b), fresh)
        Pin(TabOf(b))
        Assert.Equal({"Stick000", "Stick001", "Stick002"}, Sticks.GetValueNames.OrderBy(Function(n) n))
        Assert.Equal({"x", a, b}, Saved)
        Assert.False(TabOf(b).Choosed Or fresh.Choosed)
        Sticks(True)
        Only(a)
    End Sub

    <Fact>
    Public Sub FavGroup_DragSwipeRemove_RenumberAndMoveTiles_SavedWithoutGaps()
        Session.Start()
        Sticks(True)
        For i = 0 To 3
            Sticks.SetValue("Stick00" & i, Dwg("f" & i & ".dwg"))
        Next
        Ui(Sub() Com.TP.WorkGroup.PerformClick())
        Dim t = Tiles()
        Dim files = t.Select(Function(f) f.FileName).ToList
        Assert.Equal(Enumerable.Range(0, 4).Select(Function(i) Dwg("f" & i & ".dwg")), files)
        ' The press at y = 10 and the move to y = 65 drag the tile 55 pixels down. Tile 0 gets
        ' index 2, tiles 1 and 2 move up to indexes 0 and 1, and the tiles then slide to Tops 0
        ' and 25.
        Mouse(t(0), "OnMouseDown", Mb.Left, 50, 10)
        Mouse(t(0), "OnMouseMove", Mb.Left, 50, 65)
        Mouse(t(0), "OnMouseUp", Mb.Left, 50, 10)
        Assert.Equal({2, 0, 1, 3}, t.Select(Function(f) f.index))
        Assert.True(WaitFor(Function() t(1).Top = 0 AndAlso t(2).Top = 25))
        ' A press released on the find button ends there: moving on over the body drags nothing.
        Mouse(t(3), "OnMouseMove", Mb.None, 230, 10)
        Mouse(t(3), "OnMouseDown", Mb.Left, 230, 10)
        Mouse(t(3), "OnMouseUp", Mb.Left, 230, 10)
        Mouse(t(3), "OnMouseMove", Mb.None, 215, 10)
        Mouse(t(3), "OnMouseMove", Mb.None, 215, -40)
        Assert.Equal({75, 3}, Ui(Function() {t(3).Top, t(3).index}))

        ' A sideways drag from x = 50 to x = 200 removes t(3), and the click at x = 250 removes
        ' t(1). The two tiles left are renumbered 1 and 0, with no gap, and slide to match.
        Mouse(t(3), "OnMouseDown", Mb.Left, 50, 10)
        Mouse(t(3), "OnMouseMove", Mb.Left, 75, 10)
        Mouse(t(3), "OnMouseMove", Mb.Left, 200, 10)
        Mouse(t(3), "OnMouseUp", Mb.Left, 200, 10)
        Mouse(t(1), "OnMouseMove", Mb.None, 250)
        Mouse(t(1), "OnMouseClick", Mb.Left, 250)
        Assert.True(t(3).IsDisposed And t(1).IsDisposed)
        Assert.Equal({1, 0}, {t(0).index, t(2).index})
        Assert.True(WaitFor(Function() t(2).Top = 0 AndAlso t(0).Top = 25))

        Raise(Ui(Function() Com.WGS), "OnDeactivate")
        ' The saved values follow the new indexes: files(2) first, then files(0).
        Assert.Equal({files(2), files(0)}, Saved)

        ' Twenty favourites load; those past them are saved again after the tiles, not lost.
        Dim many = Enumerable.Range(0, 22).Select(Function(i) "f" & i & ".dwg").ToArray
        For i = 0 To 21
            ' The "000" format keeps the value names sortable, so Saved returns them in numeric
            ' order.
            Sticks.SetValue("Stick" & i.ToString("000"), many(i))
        Next
        Ui(Sub() Com.TP.WorkGroup.PerformClick())
        ' Only twenty tiles load, yet deactivation saves all twenty-two favourites in their
        ' original order.
        Assert.Equal(20, Tiles.Count)
        Raise(Ui(Function() Com.WGS), "OnDeactivate")
        Assert.Equal(many, Saved)
        Sticks(True)
    End Sub

    <Fact>
    Public Sub Labels_ShortenToFit_KeepExtensionAndStar_OrHideExtension()
        Dim p = Dwg("a_rather_long_name.dwg")
        Only(Dwg("a.dwg"), p)
        Dim t = TabOf(p)
        Dim label = Function(w As Integer, sl As Boolean, he As Boolean) Ui(Function()
                ' Each call sets the shortening, extension-hiding and average-width settings, then
                ' lets ValuedWidth recompute the tab's text and width.
                Com.TP.ShortLab = sl : Com.TP.HideExtension = he : Com.TP.Averagewidth = w
                t.ValuedWidth()
                Return t.Text
            End Function)
        Assert.Equal("a_rather_long_name.dwg", label(1000, True, False))
        Dim full = Ui(Function() t.Width)
        ' Thirty pixels narrower, the name is cut and "..." is placed before the kept extension,
        ' and the tab fits the given width.
        Assert.Matches("^a_rather_lo[a-z_]*\.\.\.dwg$", label(full - 30, True, False))
        Assert.True(Ui(Function() t.Width) <= full - 30)
        Assert.Matches("^a_rather_l[a-z_]*\.\.\.$", label(full - 60, True, True))
        ' With shortening off, hiding the extension gives the whole stem whatever the width.
        Assert.Equal("a_rather_long_name", label(full - 30, False, True))
        Command("line 0,0 1,1 ")
        ' After an edit, a "*" follows the extension in the shortened label.
        Assert.Matches("^a_rather_lo[a-z_]*\.\.\.dwg\*$", label(full - 30, True, False))
        Only(Dwg("a.dwg"))
    End Sub
End Class
