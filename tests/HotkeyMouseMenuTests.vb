Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports AutoCAD_DuoTab

''' <summary>The mouse menu and its settings, the hotkeys of the keyboard hook.</summary>
<Collection("AutoCAD")>
Public Class HotkeyMouseMenuTests

#Region " Keys: X key events sent to the host's window; Mono makes them the key messages the host hands to the hook "
    ''' <summary>
    ''' Mirrors X11's XKeyEvent field for field in sequential order. X's Window, Time and pointer
    ''' members are IntPtr so the layout also matches a 64-bit libX11.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure XKeyEvent
        Public type As Integer, serial As IntPtr, send_event As Integer, display, window, root, subwindow, time As IntPtr
        Public x, y, x_root, y_root As Integer, state, keycode As UInteger, same_screen As Integer
    End Structure
    ''' <summary>
    ''' XSendEvent copies a whole XEvent union, so the struct is padded to 192 bytes, the union's
    ''' size with 8-byte longs. Only the key member at offset 0 is filled.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Size:=192)>
    Private Structure XEvent
        <FieldOffset(0)> Public key As XKeyEvent
    End Structure
    Private Declare Function XOpenDisplay Lib "libX11.so.6" (name As IntPtr) As IntPtr
    Private Declare Function XKeysymToKeycode Lib "libX11.so.6" (d As IntPtr, sym As IntPtr) As Integer
    Private Declare Function XSendEvent Lib "libX11.so.6" (d As IntPtr, w As IntPtr, propagate As Boolean, mask As IntPtr, ByRef e As XEvent) As Integer
    Private Declare Function XFlush Lib "libX11.so.6" (d As IntPtr) As Integer
    ''' <summary>
    ''' Dpy is opened on first use and kept for the whole run. Held is the X modifier mask of the
    ''' keys sent down and not yet up, so each later event reports them in its state.
    ''' </summary>
    Private Shared Dpy As IntPtr, Held As UInteger
    ''' <summary>
    ''' Standard X keysyms for the left Control, Shift and Alt keys, Up and Tab. XKeysymToKeycode
    ''' turns them into the keycodes of this display.
    ''' </summary>
    Const Ctrl = &HFFE3, Shift = &HFFE1, Alt = &HFFE9, Up = &HFF52, Tab = &HFF09

    ''' <summary>
    ''' Sends one press (type 2) or release (type 3) to the host's main window with mask 3, key
    ''' press and release. The state field carries Held from before this key. So a Ctrl press
    ''' reports no Ctrl bit, but the Up sent after it reports 4.
    ''' </summary>
    Private Shared Sub Key(sym As Integer, down As Boolean)
        If Dpy = IntPtr.Zero Then Dpy = XOpenDisplay(IntPtr.Zero)
        Dim e As New XEvent
        e.key.type = If(down, 2, 3)
        e.key.display = Dpy
        e.key.window = Ui(Function() Host.Window.Handle)
        e.key.state = Held
        ' Latin-1 keysyms equal their character codes, so AscW("1") passed as sym yields the
        ' keycode of the 1 key.
        e.key.keycode = XKeysymToKeycode(Dpy, New IntPtr(sym))
        e.key.same_screen = 1
        XSendEvent(Dpy, e.key.window, True, New IntPtr(3), e)
        XFlush(Dpy)
        ' Shift, Control and Mod1 (Alt) are X mask bits 1, 4 and 8. Any other key leaves Held
        ' unchanged.
        Dim mask As UInteger = If(sym = Shift, 1UI, If(sym = Ctrl, 4UI, If(sym = Alt, 8UI, 0UI)))
        Held = If(down, Held Or mask, Held And Not mask)
    End Sub

    ''' <summary>Holds the modifiers down while the action runs.</summary>
    Private Shared Sub Holding(mods As Integer(), action As Action)
        ' Presses the modifiers in the given order and releases them in reverse. The release runs
        ' in Finally, so a failed assertion inside the action cannot leave a bit in Held that
        ' every later key event would report.
        For Each m In mods : Key(m, True) : Next
        Settle()
        Try
            action()
        Finally
            For Each m In mods.Reverse : Key(m, False) : Next
            Settle()
        End Try
    End Sub

    Private Shared Sub Tap(sym As Integer)
        Key(sym, True) : Key(sym, False) : Settle()
    End Sub

    ''' <summary>A key handed to the hook as the host's key filter does.</summary>
    Private Shared Function Hook(vk As Integer, Optional down As Boolean = True, Optional repeat As Boolean = False) As Boolean
        ' Calls the hook directly with a Windows virtual-key code (38 Up, 18 Alt, 192 the backtick
        ' key, 48 the 0 key, 9 Tab). The modifiers it sees are the ones Holding sent through X.
        ' The tests read the result as whether the hook took the key.
        Return Ui(Function() Host.KeyHook(vk, down, repeat))
    End Function

    Private Shared Sub HotKeys(onOff As Boolean)
        ' Turning hotkeys on installs the hook and turning them off removes it. Focus then goes
        ' back to the drawing area, so the X key events the tests send land in the drawing rather
        ' than in another control.
        Ui(Sub()
            Com.UseHotKey = onOff
            If onOff Then Com.SetHook() Else Com.UnHook()
            Host.Window.Drawing.Focus()
        End Sub)
    End Sub

    Private Shared Function Active() As Document
        Return Ui(Function() Application.DocumentManager.MdiActiveDocument)
    End Function
#End Region

    <Fact>
    Public Sub Hotkeys_KeysPressedInTheHostReachTheHook()
        Only(Dwg("a.dwg"), Dwg("b.dwg"))
        HotKeys(True)
        Try
            ' Ctrl+Up opens a new unnamed drawing, Shift+Tab moves to the next layout, and Alt+1
            ' goes to the first tab.
            Holding({Ctrl}, Sub() Tap(Up))
            Assert.StartsWith("Drawing", Active.Name)
            Holding({Shift}, Sub() Tap(Tab))
            Assert.Equal("Layout1", Ui(Function() Active.AcadDocument.ActiveLayout.Name))
            Holding({Alt}, Sub() Tap(AscW("1")))
            Assert.Equal(Dwg("a.dwg"), Active.Name)
        Finally
            HotKeys(False)
            Only(Dwg("a.dwg"))
        End Try
    End Sub

    <Fact>
    Public Sub Hotkeys_OnlyAFreshPressWithExactlyItsModifierActs()
        Only(Dwg("a.dwg"))
        HotKeys(True)
        ' Ctrl+Up opens a drawing, so the document count shows whether the hotkey acted.
        Dim count = Function() Ui(Function() Application.DocumentManager.Count)
        Try
            Holding({Ctrl}, Sub()
                ' An auto-repeat and a key-up of Up must neither act nor be taken. Only the fresh
                ' press below raises the count from 1 to 2.
                Assert.False(Hook(38, repeat:=True))
                Assert.False(Hook(38, down:=False))
                Assert.Equal(1, count())
                Assert.True(Hook(38))
            End Sub)
            Assert.Equal(2, count())
            ' With Shift held as well, the modifiers no longer match exactly, so the same key is
            ' let through and no drawing opens.
            Holding({Ctrl, Shift}, Sub() Assert.False(Hook(38)))
            Assert.Equal(2, count())
        Finally
            HotKeys(False)
            Only(Dwg("a.dwg"))
        End Try
    End Sub

    <Fact>
    Public Sub Hotkeys_AltHeldShowsTheNumbersUntilItIsReleased()
        Only(Dwg("a.dwg"))
        HotKeys(True)
        ' The real badge is kept to be put back in Finally. A solid red 16×16 bitmap stands in
        ' while the test runs, so one screen pixel can tell whether the badge is drawn.
        Dim badge = Ui(Function() Com.MsgBoxIcon(0))
        Dim red As New Bitmap(16, 16)
        Using g = Graphics.FromImage(red)
            g.Clear(Color.Red)
        End Using
        Dim shown = Function() Ui(Function()
            ' Samples the screen 8 pixels right of and below the first tab's corner, in screen
            ' coordinates. The pixel is red only when the badge is painted there.
            Dim p = Com.TP.DocsPanels.PointToScreen(Com.TP.DocsPanels.Items(0).Bounds.Location + New Size(8, 8))
            Using b As New Bitmap(1, 1), g = Graphics.FromImage(b)
                g.CopyFromScreen(p, Point.Empty, New Size(1, 1))
                Return b.GetPixel(0, 0).ToArgb = Color.Red.ToArgb
            End Using
        End Function)
        Try
            Ui(Sub() Com.MsgBoxIcon(0) = red)
            Holding({Alt}, Sub()
                Ui(Sub() Com.TP.DocsPanels.Refresh())
                ' Alt alone, sent through X, does not show the numbers. The hook's Alt repeat
                ' shows them without taking the key, and the release hides them again.
                Assert.False(shown())
                Assert.False(Hook(18, repeat:=True))
                Assert.True(shown())
            End Sub)
            Assert.False(shown())
        Finally
            Ui(Sub() Com.MsgBoxIcon(0) = badge)
            HotKeys(False)
        End Try
    End Sub

    <Fact>
    Public Sub Hotkeys_TogglesAreKeptAndShiftTabWrapsToModel()
        Only(Dwg("a.dwg"))
        HotKeys(True)
        ' CInt of a missing value (Nothing) gives 0.
        Dim reg = Function(name As String) CInt(AppKey.GetValue(name))
        Dim bars = Function() Ui(Function() {Com.TP.HideMenu, Com.TP.MenuBa.Visible, Com.TP.ExtraCMD.Visible})
        ' Records whether UseMM existed before the test, so Finally deletes it only when the test
        ' created it.
        Dim hadUseMM = AppKey.GetValue("UseMM") IsNot Nothing
        Try
            Holding({Ctrl}, Sub()
                ' Ctrl+backtick flips HideMenu. Hiding also hides the menu bar and the extra
                ' command strip, and each flip is written to the registry at once.
                Assert.True(Hook(192))
                Assert.Equal({True, False, False}, bars())
                Assert.Equal(1, reg("HideMenu"))
                Assert.True(Hook(192))
                Assert.Equal({False, True, True}, bars())
                Assert.Equal(0, reg("HideMenu"))
            End Sub)
            Holding({Alt}, Sub()
                ' Alt+backtick flips the mouse menu on and off, with the same write-through to
                ' UseMM.
                Assert.True(Hook(192))
                Assert.True(Ui(Function() MouseMenuMod.UseMM))
                Assert.Equal(1, reg("UseMM"))
                Assert.True(Hook(192))
                Assert.False(Ui(Function() MouseMenuMod.UseMM))
                Assert.Equal(0, reg("UseMM"))
                ' Alt+0 is the tenth tab: with one tab the key is still swallowed.
                Assert.True(Hook(48))
            End Sub)
            Dim layouts As New List(Of String)
            Holding({Shift}, Sub()
                ' Three Shift+Tab presses on a drawing with two layouts give Layout1, Layout2 and
                ' then Model again. The hook takes every press.
                For i = 1 To 3
                    Assert.True(Hook(9))
                    layouts.Add(Ui(Function() Active.AcadDocument.ActiveLayout.Name))
                Next
            End Sub)
            Assert.Equal({"Layout1", "Layout2", "Model"}, layouts)
        Finally
            If Not hadUseMM Then AppKey(True).DeleteValue("UseMM", False)
            HotKeys(False)
        End Try
    End Sub

#Region " Mouse menu "
    ''' <summary>A private field of the window; a WithEvents one is kept under "_" and its name.</summary>
    Private Shared Function Field(o As Object, name As String) As Object
        ' VB keeps a WithEvents field as a property over a private field named with a leading
        ' underscore, so the plain name is tried first and then "_" & name. If neither exists, If
        ' gives Nothing and GetValue throws.
        Dim f = o.GetType.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic)
        Return If(f, o.GetType.GetField("_" & name, BindingFlags.Instance Or BindingFlags.NonPublic)).GetValue(o)
    End Function

    ''' <summary>Selects these rows of the host's drawing area; gives the key of the menu then shown.</summary>
    Private Shared Function Pick(ParamArray rows As Integer()) As String
        ' Selection is rebuilt from nothing on each call, so the result depends only on rows. An
        ' example is Pick(0, 2) → "SoMany". No menu gives Nothing, and a menu that exists but is
        ' not visible gives its key plus " hidden".
        Return Ui(Function()
            Host.Window.Drawing.ClearSelected()
            For Each r In rows
                Host.Window.Drawing.SetSelected(r, True)
            Next
            Dim m = MouseMenuMod.CurrentMM
            Return If(m Is Nothing, Nothing, m.Key & If(m.Visible, "", " hidden"))
        End Function)
    End Function

    Private Shared Sub LoadMMSet()
        ' LoadMMSet is a private instance method of the panel, so it is reached by reflection on
        ' Com.TP.
        GetType(DocumentsTabPanel).GetMethod("LoadMMSet", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Com.TP, Nothing)
    End Sub

    Private Shared Sub ResetMouseMenu()
        ' The settings window is closed and every menu window disposed before the dictionary is
        ' cleared. The module fields are then set back to fixed values (position 2, nine rows,
        ' common commands at 1, opacity 80, offset 50, animation on), so each test starts from the
        ' same state.
        Ui(Sub()
            If MouseMenuMod.MMS IsNot Nothing Then MouseMenuMod.MMS.Close()
            For Each w As MouseMenuWindow In MouseMenuMod.MMWindow.Values
                w.Dispose()
            Next
            MouseMenuMod.MMWindow.Clear()
            MouseMenuMod.CurrentMM = Nothing
            MouseMenuMod.MM_Keys.Clear()
            MouseMenuMod.UseMM = False
            MouseMenuMod.MMPos = 2 : MouseMenuMod.MM_Max = 9 : MouseMenuMod.MM_CPos = 1
            MouseMenuMod.MM_Op = 80 : MouseMenuMod.MM_Dis = 50 : MouseMenuMod.MM_Ani = True
            MouseMenuMod.LastPoint = Point.Empty
        End Sub)
        ' Removes the saved settings as well, so no test reads back another test's MouseMenu key.
        AppKey(True).DeleteSubKeyTree("MouseMenu", False)
        Only(Dwg("a.dwg"))
    End Sub
#End Region

    <Fact>
    Public Sub MouseMenu_ASelectionShowsTheCommandsOfItsKindAndAClickRunsOne()
        Only(Dwg("mm.dwg", entities:="Line 0,0 1,1" & vbLf & "Circle 0,0 1"))
        Try
            Ui(Sub()
                MouseMenuMod.UseMM = True
                ' The MouseMenu button opens the settings window in MMS. The steps below add the
                ' kind Line with the single command ERASE, then save with OK.
                Com.TP.MouseMenu.PerformClick()
                Dim s = MouseMenuMod.MMS
                Field(s, "NewKind").Text = "Line"
                Field(s, "AddKindB").PerformClick()
                Field(s, "CName").Text = "ERASE"
                Field(s, "AddB").PerformClick()
                Field(s, "OkB").PerformClick()
            End Sub)
            Assert.Equal("Line", Pick(0))
            ' Line has one command, so its window holds exactly one CeButton. Clicking it runs
            ' ERASE on the selected line.
            Ui(Sub() MouseMenuMod.CurrentMM.Controls.OfType(Of CeButton).Single.PerformClick())
            Settle()
            ' Only the circle is left in the drawing's list, and the menu hides itself after the
            ' command.
            Assert.Equal({"Circle 0,0 1"}, Ui(Function() Host.Window.Drawing.Items.Cast(Of Object).Select(Function(o) o.ToString).ToArray))
            Assert.False(Ui(Function() MouseMenuMod.MMWindow("Line").Visible))
        Finally
            ResetMouseMenu()
        End Try
    End Sub

    <Fact>
    Public Sub MouseMenu_ListedKindOtherKindMixedKindsOrNothing()
        ' Settings as LoadMMSet reads them back from this registry, which gives the subkey names in lower case.
        Dim mm = AppKey(True).CreateSubKey("MouseMenu")
        ' Every setting is 0 except nine rows. Each of the three kinds gets one REGEN command
        ' under value name "0".
        For Each v In {"Loction", "RowCount", "CommonCommand", "Opacity", "Offset", "Ani"}
            mm.SetValue(v, If(v = "RowCount", 9, 0))
        Next
        For Each k In {"Line", "Other", "SoMany"}
            mm.CreateSubKey(k).SetValue("0", "REGEN||")
        Next
        Only(Dwg("mixed.dwg", entities:="Line 0,0 1,1" & vbLf & "Line 2,2 3,3" & vbLf & "Circle 0,0 1"))
        Try
            Ui(Sub()
                LoadMMSet()
                MouseMenuMod.UseMM = True
            End Sub)
            ' Row 0 is a line and row 2 the circle. Two lines still give Line, a line with a
            ' circle gives SoMany, and no selection gives no menu and hides the SoMany window.
            Assert.Equal("Line", Pick(0))
            Assert.Equal("Other", Pick(2))
            Assert.Equal("Line", Pick(0, 1))
            Assert.Equal("SoMany", Pick(0, 2))
            Assert.Null(Pick())
            Assert.False(Ui(Function() MouseMenuMod.MMWindow("SoMany").Visible))
            Ui(Sub() MouseMenuMod.UseMM = False)
            ' With UseMM off, a selection shows no menu at all.
            Assert.Null(Pick(2))
        Finally
            ResetMouseMenu()
        End Try
    End Sub

    <Fact>
    Public Sub MouseMenuSettings_WhatTheWindowSavesIsWhatLoadMMSetAndTheMenuRead()
        Try
            Ui(Sub()
                Com.TP.MouseMenu.PerformClick()
                Dim s = MouseMenuMod.MMS
                ' A second click on the button reuses the open settings window instead of making a
                ' new one.
                Com.TP.MouseMenu.PerformClick()
                Assert.Same(s, MouseMenuMod.MMS)
                Field(s, "PosBox").SelectedIndex = 0
                Field(s, "RowBox").Value = 2
                Field(s, "CPosBox").SelectedIndex = 2
                Field(s, "OpBar").Value = 60
                Field(s, "OffBox").Value = 10
                Field(s, "AniBox").Checked = False
                ' Selects the common kind, whose COPYCLIP follows each kind's own commands when
                ' CommonCommand is 2.
                Field(s, "KindBox").SelectedItem = "通用对象"
                Field(s, "CName").Text = "COPYCLIP"
                Field(s, "AddB").PerformClick()
                Field(s, "NewKind").Text = "Line"
                Field(s, "AddKindB").PerformClick()
                For Each c In {"ERASE", "SELECT"}
                    Field(s, "CName").Text = c
                    Field(s, "AddB").PerformClick()
                Next
                ' OK saves and closes, leaving MMS empty. Every field is then overwritten with 9
                ' before LoadMMSet, so the assertions below can only pass if the values come back
                ' from the registry.
                Field(s, "OkB").PerformClick()
                Assert.Null(MouseMenuMod.MMS)
                MouseMenuMod.MMPos = 9 : MouseMenuMod.MM_Max = 9 : MouseMenuMod.MM_CPos = 9
                MouseMenuMod.MM_Op = 9 : MouseMenuMod.MM_Dis = 9 : MouseMenuMod.MM_Ani = True
                MouseMenuMod.MM_Keys.Clear()
                LoadMMSet()
            End Sub)
            Assert.Equal({0, 2, 2, 60, 10}, Ui(Function() New Integer() {MouseMenuMod.MMPos, MouseMenuMod.MM_Max, MouseMenuMod.MM_CPos, MouseMenuMod.MM_Op, MouseMenuMod.MM_Dis}))
            Assert.False(Ui(Function() MouseMenuMod.MM_Ani))
            Assert.Equal({"line", "other", "somany"}, Ui(Function() MouseMenuMod.MM_Keys.Select(Function(k) k.ToLower).OrderBy(Function(k) k).ToArray))
            ' The kind's commands, then (CommonCommand 2) the common ones, two a row, above and left of the point.
            Ui(Sub()
                Dim w As New MouseMenuWindow("Line")
                Dim b = w.Controls.OfType(Of CeButton).ToList
                Assert.Equal({"ERASE", "SELECT", "COPYCLIP"}, b.Select(Function(x) x.Text))
                ' Two buttons a row: SELECT sits right of ERASE, and COPYCLIP starts a second row
                ' under ERASE.
                Assert.True(b(1).Left > b(0).Left AndAlso b(2).Top > b(0).Top AndAlso b(2).Left = b(0).Left)
                MouseMenuMod.LastPoint = New Point(700, 600)
                w.ReShow(Com.TP, False)
                ' Position 0 with offset 10 puts the window's bottom-right corner 10 pixels above
                ' and left of LastPoint. With point (700, 600) that is (690 - Width, 590 -
                ' Height), and opacity 60 becomes 0.6.
                Assert.Equal(New Point(700 - 10 - w.Width, 600 - 10 - w.Height), w.Location)
                Assert.Equal(0.6, w.Opacity, 2)
                w.Dispose()
            End Sub)
        Finally
            ResetMouseMenu()
        End Try
    End Sub
End Class
