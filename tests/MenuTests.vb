Imports System.Reflection
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports AutoCAD_DuoTab
Imports WinForms = System.Windows.Forms

''' <summary>The tab menu, the main menu and the extra command buttons.</summary>
<Collection("AutoCAD")>
Public Class MenuTests
    ''' <summary>
    ''' Flags for the private instance members of ToolStripItem, FileDialog and Mono's dialog form
    ''' reached by reflection below.
    ''' </summary>
    Private Const Hidden As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
    ''' <summary>
    ''' Drive is the folder above Dir. The backup file and the probe and more folders are made
    ''' there.
    ''' </summary>
    Private Shared ReadOnly Drive As String = IO.Path.GetDirectoryName(Dir)

    ''' <summary>A right click on the tab, as the strip hands it to the tab: the code opens Rmenu.</summary>
    Private Shared Sub RightClick(path As String)
        Dim tab = TabOf(path)
        ' Calls the tab's protected OnMouseUp with a right button at (2, 2), the path the strip
        ' takes, instead of sending real input.
        Ui(Sub() GetType(ToolStripItem).GetMethod("OnMouseUp", Hidden).Invoke(tab, {New MouseEventArgs(MouseButtons.Right, 1, 2, 2, 0)}))
    End Sub

    ''' <summary>Clicks a menu item, then the menu closes as after a click.</summary>
    Private Shared Sub Choose(item As Func(Of DocumentsTabPanel, ToolStripItem), Optional panel As DocumentsTabPanel = Nothing)
        Ui(Sub()
               ' Items of a panel other than Com.TP (one made by NextStart) are clicked through
               ' that panel. Rmenu is closed explicitly because PerformClick leaves it open.
               item(If(panel, Com.TP)).PerformClick()
               Com.TP.Rmenu.Close()
           End Sub)
        Settle()
    End Sub

    Private Shared Sub Choose(path As String, item As Func(Of DocumentsTabPanel, ToolStripItem))
        ' The menu acts on the drawing last right-clicked, so the right click must come first.
        RightClick(path)
        Choose(item)
    End Sub

    Private Shared Function Changed(path As String) As Boolean
        ' The test drawings are read back as text. Change draws exactly this line, so finding it
        ' means the change was saved.
        Return IO.File.ReadAllText(path).Contains("Line 5,5 6,6")
    End Function

    Private Shared Sub Change(path As String)
        ' Makes the drawing active first, so the line command goes to it and leaves it unsaved.
        Ui(Sub() Application.DocumentManager.MdiActiveDocument = Application.DocumentManager.First(Function(d) d.Name = path))
        Command("line 5,5 6,6 ")
    End Sub

    ''' <summary>Chooses the tabs as Ctrl+click does.</summary>
    Private Shared Sub Pick(ParamArray paths As String())
        For Each t In paths.Select(AddressOf TabOf)
            ' Choosed is set directly and Checked on the UI thread, the two marks a Ctrl+click
            ' leaves on a tab.
            t.Choosed = True
            Ui(Sub() t.Checked = True)
        Next
    End Sub

    ''' <summary>Runs act in a folder holding a program of that name, found there before PATH; it returns the arguments the program got.</summary>
    Private Shared Function Probe(name As String, act As Action) As String
        Dim folder = IO.Path.Combine(Drive, "probe"), here = Environment.CurrentDirectory
        IO.Directory.CreateDirectory(folder)
        ' The script writes all its arguments to "ran" in its working directory, the probe folder.
        IO.File.WriteAllText(IO.Path.Combine(folder, name), "#!/bin/sh" & vbLf & "echo ""$*"" > ran" & vbLf)
        Process.Start("chmod", "+x """ & IO.Path.Combine(folder, name) & """").WaitForExit()
        ' The host looks up the program from the current directory before PATH, so while act runs
        ' this script answers instead of any real program of that name.
        Environment.CurrentDirectory = folder
        Try
            act()
            WaitFor(Function() IO.File.Exists("ran"))
            Return IO.File.ReadAllText("ran").Trim
        Finally
            ' "ran" is removed and the directory restored even when act or the wait fails, so the
            ' next Probe waits for a fresh file.
            IO.File.Delete("ran")
            Environment.CurrentDirectory = here
        End Try
    End Function

    <Fact>
    Public Sub TabMenu_ActsOnTheRightClickedDrawing()
        Dim m1 = Dwg("m1.dwg"), m2 = Dwg("m2.dwg")
        Only(Dwg("a.dwg"), m1, m2)
        Change(m1)
        Change(m2)
        ' Only m1 is saved, and its tab loses the "*" of an unsaved drawing. m2 stays changed for
        ' the discard at the end.
        Choose(m1, Function(p) p.SaveMe)
        Assert.True(Changed(m1))
        Assert.DoesNotContain("*", TabOf(m1).Text)

        ' Show in folder starts Explorer with "/select," and the full path.
        Assert.Equal("/select," & m1, Probe("Explorer", Sub() Choose(m1, Function(p) p.ShowInDirs)))
        Choose(m1, Function(p) p.MakeABak)
        ' The backslashes stay in the name on this file system, so the backup is one file in Drive
        ' whose name starts with the drawing's folder and name.
        Assert.Contains(IO.Directory.GetFiles(Drive), Function(f) IO.Path.GetFileName(f).StartsWith("plans\m1.dwg 备份\m1 "))
        Choose(m1, Function(p) p.CopyToSys)
        ' Copy puts the path on the clipboard under the FileNameW format as a string array.
        Assert.Equal({m1}, Ui(Function() CType(WinForms.Clipboard.GetData("FileNameW"), String())))
        Try
            Choose(m1, Function(p) p.PasteToSTicks)
            ' Pasting the same drawing twice still leaves one entry.
            Choose(m1, Function(p) p.PasteToSTicks)
            Dim sticks = AppKey.OpenSubKey("WorkGroupStick")
            Assert.Equal({m1}, sticks.GetValueNames.Select(AddressOf sticks.GetValue))
        Finally
            ' WorkGroupStick is emptied by deleting and recreating it, so later tests find it
            ' present but empty.
            AppKey(True).DeleteSubKeyTree("WorkGroupStick", False)
            AppKey(True).CreateSubKey("WorkGroupStick")
        End Try

        ' m1 was saved and closes as is. m2 is closed discarding its line, so only a.dwg keeps a
        ' tab.
        Choose(m1, Function(p) p.CloseMeExit)
        Choose(m2, Function(p) p.DisCardMeExit)
        Assert.Equal({"a.dwg"}, Tabs.Select(Function(t) t.HText))
        Assert.False(Changed(m2))
    End Sub

    <Fact>
    Public Sub TabMenu_SaveAsTakesTheNameChosenInTheDialog()
        Dim m3 = Dwg("m3.dwg"), saved = IO.Path.Combine(Dir, "m3b.dwg")
        Only(Dwg("a.dwg"), m3)
        ' The dialog is answered as a user would: a new name, then Save.
        Dim t As WinForms.Timer = Ui(Function() New WinForms.Timer With {.Interval = 100, .Enabled = True})
        ' The save dialog blocks the click, so a UI timer polls every 100 ms for Mono's dialog
        ' form and stops at the first match. It reaches the FileDialog through the form's owner
        ' field, types the name and presses the open/save button.
        AddHandler t.Tick, Sub()
                               Dim f = WinForms.Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.GetType.Name = "DialogForm")
                               If f Is Nothing Then Exit Sub
                               t.Stop()
                               Dim dialog = f.GetType.GetField("owner", Hidden).GetValue(f)
                               GetType(FileDialog).GetField("fileNameComboBox", Hidden).GetValue(dialog).Text = saved
                               GetType(FileDialog).GetField("openSaveButton", Hidden).GetValue(dialog).PerformClick()
                           End Sub
        Choose(m3, Function(p) p.SaveMeAs)
        Assert.True(IO.File.Exists(saved))
        ' The tab now shows the new file's name.
        Assert.Equal("m3b.dwg", TabOf(saved).HText)
        Only(Dwg("a.dwg"))
    End Sub

    Private Shared Function SecondAutoCAD(drawing As String) As Process
        For Each p In Process.GetProcesses
            Try
                ' /proc cmdline separates arguments with NUL, so this matches acad.exe given the
                ' drawing as its first argument. Processes that end or cannot be read throw and
                ' are skipped.
                If IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains("acad.exe" & ChrW(0) & drawing) Then Return p
            Catch
            End Try
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub OpenInNewAutoCAD_SavesClosesAndStartsAcadFromItsLocation_UnlessCancelled()
        Dim m4 = Dwg("m4.dwg")
        Only(Dwg("a.dwg"), m4)
        Change(m4)
        ' The question asked before opening is answered Cancel, so m4 keeps its tab and no second
        ' process starts. Finally puts the usual Yes back.
        Answer = MsgBoxResult.Cancel
        Try
            Choose(m4, Function(p) p.OpenInNewProcess)
        Finally
            Answer = MsgBoxResult.Yes
        End Try
        Assert.NotNull(TabOf(m4))
        Assert.Null(SecondAutoCAD(m4))

        ' Answered Yes, the drawing is saved, closed here, and opened in a second AutoCAD, which
        ' the test then kills.
        Choose(m4, Function(p) p.OpenInNewProcess)
        Assert.Null(TabOf(m4))
        Assert.True(Changed(m4))
        Assert.True(WaitFor(Function() SecondAutoCAD(m4) IsNot Nothing))
        SecondAutoCAD(m4).Kill()
        ' It may have taken the foreground already.
        Ui(Sub() Host.Activate())
        Only(Dwg("a.dwg"))
    End Sub

    <Fact>
    Public Sub TabMenu_LockIconOnlyHideCloseOthersAndSendTo()
        Dim m5 = Dwg("m5.dwg"), m6 = Dwg("m6.dwg")
        Only(Dwg("a.dwg"), m5, m6)
        Choose(m5, Function(p) p.LockMe)
        ' Locking sets CloseLock, and the next menu offers Unlock. Choosing the item again
        ' unlocks.
        Assert.True(TabOf(m5).CloseLock)
        RightClick(m5)
        Assert.Equal(AutoCAD_DuoTab.My.Resources.Resources.Unlock, Ui(Function() Com.TP.LockMe.Text))
        Choose(Function(p) p.LockMe)
        Assert.False(TabOf(m5).CloseLock)

        Choose(m5, Function(p) p.OnlyICON)
        ' Icon only switches the tab to Image, and choosing it again goes back to ImageAndText.
        Assert.Equal(ToolStripItemDisplayStyle.Image, TabOf(m5).DisplayStyle)
        RightClick(m5)
        Assert.Equal(AutoCAD_DuoTab.My.Resources.Resources.IconAndText, Ui(Function() Com.TP.OnlyICON.Text))
        Choose(Function(p) p.OnlyICON)
        Assert.Equal(ToolStripItemDisplayStyle.ImageAndText, TabOf(m5).DisplayStyle)

        Choose(m5, Function(p) p.hideMe)
        Assert.False(TabOf(m5).Available)
        Choose(Function(p) p.ShowAll)
        Assert.True(TabOf(m5).Available)

        ' No removable drive on this machine: the drop-down says so.
        RightClick(m5)
        Assert.True(Ui(Function()
                           Com.TP.SendMeTo.ShowDropDown()
                           ' With no removable drive, the send-to drop-down holds just the item
                           ' saying there is none.
                           Return Com.TP.Nothins.Available AndAlso Com.TP.RemoteDisk.Items.Count = 1
                       End Function))

        ' The right-clicked tab stays, though another drawing is the active one.
        Choose(Function(p) p.CloseOthers)
        ' The tabs close asynchronously, so the test waits until a single tab is left.
        Assert.True(WaitFor(Function() Com.TP.DocsPanels.Items.Count = 1))
        Assert.Equal("m5.dwg", Tabs.Single.HText)
        RightClick(m5)
        ' With one tab left there are no others, and the item is disabled.
        Assert.False(Ui(Function() Com.TP.CloseOthers.Enabled))
        Ui(Sub() Com.TP.Rmenu.Close())
        Only(Dwg("a.dwg"))
    End Sub

    <Fact>
    Public Sub MultiSelection_ShowsTheCommonItemsAndActsOnEveryChosenTab()
        Dim s1 = Dwg("s1.dwg"), s2 = Dwg("s2.dwg"), s3 = Dwg("s3.dwg")
        Only(Dwg("a.dwg"), s1, s2, s3)
        Pick(s1, s2)
        ' A right click outside the selection drops it.
        RightClick(s3)
        Assert.True(Ui(Function() Com.TP.ShowInDirs.Available))
        Ui(Sub() Com.TP.Rmenu.Close())
        ' The selection was dropped, so s1 is no longer chosen.
        Assert.False(TabOf(s1).Choosed)

        Change(s1)
        Change(s2)
        Pick(s1, s2)
        RightClick(s1)
        ' With several tabs chosen, the single-drawing items (folder, close others, related
        ' drawings) are hidden, while save, close and paste stay.
        Assert.Equal({False, False, False, True, True, True}, Ui(Function() {Com.TP.ShowInDirs, Com.TP.CloseOthers, Com.TP.MoreDwgs, Com.TP.SaveMe, Com.TP.CloseMeExit, Com.TP.PasteToSTicks}.Select(Function(i) i.Available)))
        Choose(Function(p) p.SaveMe)
        ' Saving both drawings ends the multi-selection, so the single-drawing items are back.
        Assert.True(Ui(Function() Com.TP.ShowInDirs.Available))
        Assert.True(Changed(s1) AndAlso Changed(s2))
        Assert.False(TabOf(s2).Choosed)

        Try
            Pick(s1, s3)
            Choose(s1, Function(p) p.PasteToSTicks)
            Dim sticks = AppKey.OpenSubKey("WorkGroupStick")
            Assert.Equal({s1, s3}, sticks.GetValueNames.Select(AddressOf sticks.GetValue).OrderBy(Function(s) s))
        Finally
            AppKey(True).DeleteSubKeyTree("WorkGroupStick", False)
            AppKey(True).CreateSubKey("WorkGroupStick")
        End Try
        Pick(s1, s3)
        Choose(s1, Function(p) p.hideMe)
        Assert.False(TabOf(s1).Available OrElse TabOf(s3).Available)
        Choose(Function(p) p.ShowAll)

        Change(s3)
        Pick(s2, s3)
        Choose(s2, Function(p) p.DisCardMeExit)
        ' s2 and s3 are both closed and s3's line is discarded.
        Assert.Null(TabOf(s3))
        Assert.False(Changed(s3))

        Change(s1)
        Pick(s1, Dwg("a.dwg"))
        Choose(s1, Function(p) p.CloseMeExit)
        Assert.Empty(Tabs)
        ' Split gives one more piece than there are matches, so 3 means three lines in the saved
        ' s1, one being the line drawn just before.
        Assert.Equal(3, Split(IO.File.ReadAllText(s1), "Line").Length - 1)
        Only(Dwg("a.dwg"))
    End Sub

    <Fact>
    Public Sub RelatedDrawings_ListTheFolderOpenTheChosenOneAndLeaveWithTheMenu()
        Dim folder = IO.Path.Combine(Drive, "more")
        IO.Directory.CreateDirectory(folder)
        Dim x = IO.Path.Combine(folder, "x.dwg"), y = IO.Path.Combine(folder, "y.dwg"), z = IO.Path.Combine(folder, "z.dxf")
        For Each f In {x, y, z}
            ' Each file has only a header line. z.dxf shows whether other drawing files of the
            ' folder are listed.
            IO.File.WriteAllText(f, "AC1015" & vbLf)
        Next
        Only(Dwg("a.dwg"), x)
        ' The related drawings are added after the menu's fixed items, so count marks where they
        ' start.
        Dim count = Ui(Function() Com.TP.Rmenu.Items.Count)
        ' Hovering over the related-drawings item fills the list, so OnMouseEnter is called
        ' directly.
        Dim hover As Action = Sub() GetType(ToolStripItem).GetMethod("OnMouseEnter", Hidden).Invoke(Com.TP.MoreDwgs, {EventArgs.Empty})
        For Each dxf In {True, False}
            If Not dxf Then IO.File.Delete(z)
            RightClick(x)
            Ui(hover)
            Assert.Equal("相关文件（more）", Ui(Function() Com.TP.MoreDwgs.Text))
            ' Each listed item's text gets "-" when disabled. The open x.dwg is disabled.
            Dim listed = Ui(Function() Com.TP.Rmenu.Items.Cast(Of ToolStripItem).Skip(count).Select(Function(i) i.Text & If(i.Enabled, "", "-")).ToList)
            ' With the dxf present, an item with no text is added as well.
            Assert.Equal(If(dxf, {"", "x.dwg-", "y.dwg", "z.dxf"}, {"x.dwg-", "y.dwg"}), listed.OrderBy(Function(s) s))
            Ui(Sub() Com.TP.Rmenu.Close())
            ' Closing the menu removes the added items, so the second round starts from the same
            ' count.
            Assert.Equal(count, Ui(Function() Com.TP.Rmenu.Items.Count))
        Next
        ' A user's right click on the tab and the pointer on the item, as Mono hands them.
        XClick(At(TabOf(x), 5), 3)
        XMouse(At(Ui(Function() Com.TP.MoreDwgs), 20))
        XClick(At(Ui(Function() Com.TP.Rmenu.Items.Cast(Of ToolStripItem).Last(Function(i) i.Text = "y.dwg")), 20))
        Assert.True(TabOf(y).Checked)
        Only(Dwg("a.dwg"))
    End Sub

    ''' <summary>The exit items end with the host's Quit; with no main window to close for it, the session lives on.</summary>
    Private Shared Sub WithoutExit(item As Func(Of DocumentsTabPanel, ToolStripItem))
        Dim main = Host.Window
        ' Host.Window is cleared on the window's own thread while the item runs, and restored in
        ' Finally. The host's private Quitting flag is reset, so later tests are not treated as
        ' quitting.
        main.Invoke(Sub()
                        Host.Window = Nothing
                        Try
                            item(Com.TP).PerformClick()
                        Finally
                            Host.Window = main
                            GetType(Host).GetField("Quitting", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, False)
                        End Try
                    End Sub)
        Settle()
    End Sub

    <Fact>
    Public Sub MainMenu_SavesClosesAndExitsAllDrawingsAndOpensTheClipboard()
        Dim m7 = Dwg("m7.dwg"), m8 = Dwg("m8.dwg"), m9 = Dwg("m9.dwg"), m10 = Dwg("m10.dwg")
        Only(Dwg("a.dwg"), m7)
        Change(m7)
        Choose(Function(p) p.SaveAll)
        Assert.True(Changed(m7))
        Assert.Equal("m7.dwg", TabOf(m7).Text)
        ' A locked file fails the direct save: the tab keeps its "*" and QSAVE saves it once the lock is gone.
        IO.File.WriteAllText(m7, "AC1015" & vbLf)
        Change(m7)
        ' A share-none stream makes the direct save fail. The lock is released inside the same UI
        ' call, right after SaveAll, so the "*" is read while the QSAVE has not yet run.
        Dim lock As New IO.FileStream(m7, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
        Assert.EndsWith("*", Ui(Function()
                                    Com.TP.SaveAll.PerformClick()
                                    lock.Dispose()
                                    Return TabOf(m7).Text
                                End Function))
        Settle()
        Assert.True(Changed(m7))
        Assert.Equal("m7.dwg", TabOf(m7).Text)

        Only(Dwg("a.dwg"), m7, m8)
        Change(m8)
        ' Closing without saving leaves no tabs, and the drawn line is lost.
        Choose(Function(p) p.CloseNotSave)
        Assert.Empty(Tabs)
        Assert.False(Changed(m8))
        Only(Dwg("a.dwg"), m8)
        Change(m8)
        Choose(Function(p) p.SaveAndCloseAll)
        Assert.Empty(Tabs)
        Assert.True(Changed(m8))

        Only(Dwg("a.dwg"), m9)
        Change(m9)
        WithoutExit(Function(p) p.NoSaveThenExit)
        ' Both exits close every document, one discarding and one saving.
        Assert.Equal(0, Ui(Function() Application.DocumentManager.Count))
        Assert.False(Changed(m9))
        Only(Dwg("a.dwg"), m10)
        Change(m10)
        WithoutExit(Function(p) p.SaveAllThenExit)
        Assert.Equal(0, Ui(Function() Application.DocumentManager.Count))
        Assert.True(Changed(m10))
        ' After an exit no drawing is left in the crash list.
        Assert.Empty(AppKey.OpenSubKey("CrashDeal").GetValueNames)

        Only(Dwg("a.dwg"))
        Choose(Function(p) p.ClipB)
        Assert.True(WaitFor(Function() CommonUse.ClipBoardPanel IsNot Nothing AndAlso CommonUse.ClipBoardPanel.Visible))
        Ui(Sub() CommonUse.ClipBoardPanel.Visible = False)
    End Sub

    ''' <summary>A panel built as at AutoCAD's next start, reading what the registry then holds.</summary>
    Private Shared Function NextStart() As DocumentsTabPanel
        ' The panel is built and its handle created on the UI thread, so its load code runs and
        ' reads the registry as it stands now.
        Dim p = Ui(Function() New DocumentsTabPanel)
        Ui(Sub() p.CreateControl())
        Return p
    End Function

    <Fact>
    Public Sub CrashFiles_ListTheDrawingsLeftOpenThatStillExist_OpenOneOrAll()
        Dim c1 = Dwg("c1.dwg"), c2 = Dwg("c2x.dwg"), gone = IO.Path.Combine(Dir, "gone.dwg")
        Only(Dwg("a.dwg"))
        Dim crash = AppKey(True).CreateSubKey("CrashDeal")
        ' gone.dwg does not exist and Drawing9.dwg has no folder. Neither should be offered.
        For Each n In {c1, c2, gone, "Drawing9.dwg"}
            crash.SetValue(n, "Opened")
        Next
        Dim p = NextStart()
        ' The menu's first two items are its fixed ones, so the drawing names start at the third.
        Dim listed = Function() Ui(Function() p.CrashFiles.Items.Cast(Of ToolStripItem).Skip(2).Select(Function(i) i.Text).ToList)
        Try
            ' Only drawings saved on a drive that still exist are offered.
            Assert.Equal({"c1.dwg", "c2x.dwg"}, listed().Intersect({"c1.dwg", "c2x.dwg", "gone.dwg", "Drawing9.dwg"}).OrderBy(Function(n) n))
            Assert.True(Ui(Function() p.Crashdeal.Enabled))

            Choose(Function(x) x.CrashFiles.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = "c1.dwg"), p)
            Assert.NotNull(TabOf(c1))
            Assert.DoesNotContain("c1.dwg", listed())
            ' Opening all empties the list, and the crash item is then disabled.
            Choose(Function(x) x.OpenAllCrashfiles, p)
            Assert.NotNull(TabOf(c2))
            Assert.False(Ui(Function() p.Crashdeal.Enabled))
        Finally
            crash = AppKey(True).OpenSubKey("CrashDeal", True)
            ' The two entries that are never opened are removed here.
            crash.DeleteValue(gone)
            crash.DeleteValue("Drawing9.dwg")
            Ui(Sub() p.Dispose())
        End Try
        Only(Dwg("a.dwg"))

        ' Exactly one such drawing is offered as well.
        crash = AppKey(True).OpenSubKey("CrashDeal", True)
        ' Entries already present are set aside, so the panel sees c1 alone. They are written back
        ' afterwards and c1 is removed.
        Dim kept = crash.GetValueNames
        crash.SetValue(c1, "Opened")
        For Each n In kept
            crash.DeleteValue(n)
        Next
        p = NextStart()
        Try
            Assert.Equal({"c1.dwg"}, listed())
            Assert.True(Ui(Function() p.Crashdeal.Enabled))
        Finally
            crash = AppKey(True).OpenSubKey("CrashDeal", True)
            For Each n In kept
                crash.SetValue(n, "Opened")
            Next
            crash.DeleteValue(c1)
            Ui(Sub() p.Dispose())
        End Try
    End Sub

    <Fact>
    Public Sub ExtraButtons_SendKeysToTheCommandLineOrStartAProgramOrFile()
        Dim m11 = Dwg("m11.dwg"), folder = Drive
        Only(Dwg("a.dwg"), m11)
        Dim script = IO.Path.Combine(folder, "extra.sh")
        IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch """ & folder & "/kind2""" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Dim extra = AppKey(True).CreateSubKey("ExtraB")
        ' Each value is name|kind|command||tooltip: 0 sends keys, 1 runs a command line, 2 starts
        ' a file. Short lacks the fields and Kind has no numeric kind, so neither gets a button,
        ' as the four tooltips below show.
        For Each v In {"Line|0|line 5,5 6,6[Enter]||draw", "Touch|1|touch " & folder & "/kind1||touch", "Script|2|" & script & "||run",
                       "Broken|2|" & folder & "/none||broken", "Short|0|line", "Kind|x|line||tips"}
            extra.SetValue(v.Split("|"c)(0), v)
        Next
        Dim p = NextStart()
        Try
            ' Buttons are found by tooltip, since the values' names are not shown on them.
            Dim buttons = Ui(Function() p.ExtraCMD.Items.Cast(Of ToolStripItem).ToDictionary(Function(b) b.ToolTipText))
            Assert.Equal({"broken", "draw", "run", "touch"}, buttons.Keys.OrderBy(Function(k) k))

            ' Keys go to the control with the focus: the command line, as after a click in it.
            Ui(Sub() Host.Window.Input.Focus())
            Choose(Function(x) buttons("draw"), p)
            ' [Enter] ends the line command, and this qsave writes it out.
            Command("qsave ")
            Assert.True(Changed(m11))

            Choose(Function(x) buttons("touch"), p)
            Choose(Function(x) buttons("run"), p)
            Assert.True(WaitFor(Function() IO.File.Exists(folder & "/kind1") AndAlso IO.File.Exists(folder & "/kind2")))
            ' Messages so far are taken and dropped, so only the broken button's message is
            ' checked.
            TakeMessages()
            Choose(Function(x) buttons("broken"), p)
            Assert.Contains("该命令已经损坏", TakeMessages())
        Finally
            ' Values are deleted one by one, so ExtraB itself stays.
            extra = AppKey(True).OpenSubKey("ExtraB", True)
            For Each n In extra.GetValueNames
                extra.DeleteValue(n)
            Next
            Ui(Sub() p.Dispose())
        End Try
        Only(Dwg("a.dwg"))
    End Sub
End Class
