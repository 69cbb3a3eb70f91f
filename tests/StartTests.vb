Imports System.Net
Imports System.Net.Sockets
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports AutoCAD_DuoTab

''' <summary>Load, first run, tabs following the drawings, AutoSweeper, quit, update notice.</summary>
<Collection("AutoCAD")>
Public Class StartTests

    <Fact>
    Public Sub Load_RegistersTheAddInAndShowsOneTabPerDrawing()
        Session.Start()
        ' The first load writes these registry values, and the asserts check their exact contents.
        Dim key = AppKey()
        Assert.Equal("DuoTab多标签", key.GetValue("DESCRIPTION"))
        Assert.Equal(14, key.GetValue("LOADCTRLS"))
        Assert.Equal(1, key.GetValue("MANAGED"))
        Assert.EndsWith("\AutoCAD DuoTab.dll", CStr(key.GetValue("LOADER")))
        Assert.Equal("0,0,0,50", key.GetValue("Theme"))
        Assert.Contains("DuoTab", Ui(Function() Host.Window.Status.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToList))
        Assert.Equal("已打开的文件", Ui(Function() Com.DTP.Name))
        ' Only opens the drawings in order, so b.dwg ends active.
        Only(Dwg("a.dwg"), Dwg("b.dwg"))
        ' The tabs follow the order in which the drawings were opened, and each one shows the file
        ' name.
        Assert.Equal({"a.dwg", "b.dwg"}, Tabs.Select(Function(t) t.HText))
        Assert.True(TabOf(Dwg("b.dwg")).Checked)
        Assert.False(TabOf(Dwg("a.dwg")).Checked)
    End Sub

    <Fact>
    Public Sub Load_RefusesOldVersionsSeveralDrawingsAndListedProfiles()
        Session.Start()
        Dim panes = Ui(Function() Host.Window.Status.Items.Count)
        TakeMessages()
        ' Initialize must refuse version 17.1; the Finally sets 18.0 again even if Initialize
        ' throws.
        Ui(Sub() Application.Version = New Version(17, 1))
        Try
            Ui(Sub() Call New DuoTab().Initialize())
        Finally
            Ui(Sub() Application.Version = New Version(18, 0))
        End Try
        Assert.Contains("仅支持AutoCAD2009", TakeMessages())

        Only(Dwg("a.dwg"), Dwg("b.dwg"))
        ' With two drawings open, Initialize must ask for a restart.
        Ui(Sub() Call New DuoTab().Initialize())
        Assert.Contains("重启AutoCAD以完成安装！", TakeMessages())

        Only(Dwg("a.dwg"))
        Dim panel = Ui(Function() Com.TP)
        ' The current profile is listed under ProFiles, so this load must be stopped.
        AppKey(True).CreateSubKey("ProFiles").SetValue("p1", Ui(Function() Application.GetSystemVariable("CPROFILE")))
        Try
            Ui(Sub() Call New DuoTab().Initialize())
        Finally
            AppKey(True).DeleteSubKeyTree("ProFiles")
        End Try
        ' A stopped load keeps the existing panel and adds no status pane.
        Assert.Same(panel, Ui(Function() Com.TP))
        Assert.Equal(panes, Ui(Function() Host.Window.Status.Items.Count))
    End Sub

    <Fact>
    Public Sub FirstRun_DisablesTheBarsUntilTheSplashWritesTheSettings_ThenTheyAreReadBack()
        Session.Start()
        ' Both values were captured in Session.Start, during the first load and before the message
        ' loop ran.
        Assert.False(BarsEnabledAtFirstLoad)
        Assert.StartsWith("正在初始化(3秒)", SplashText)
        Dim key = AppKey()
        ' The splash must have written each of these settings.
        For Each name In {"SHOWTHUM", "SHOWICON", "SHOWVER", "USEHOTKEY", "THEME", "WHITE", "THEMEICO", "ShortLab", "ONEHIDE", "MidClose", "HideExtension", "HideMenu", "BACKCLR"}
            Assert.NotNull(key.GetValue(name))
        Next
        Assert.True(Ui(Function() Com.TP.DocsPanels.Enabled))

        AppKey(True).SetValue("MidClose", 1)
        AppKey(True).SetValue("BACKCLR", "10,20,30")
        Try
            Dim again = Ui(Function()
                               Dim p As New DocumentsTabPanel
                               p.CreateControl()
                               Return p
                           End Function)
            ' A new panel must read MidClose and BACKCLR from the registry, and NeedInit is false
            ' because the settings already exist.
            Assert.True(again.MidClose)
            Assert.False(again.NeedInit)
            Assert.Equal(Color.FromArgb(10, 20, 30), again.DocsPanels.BackColor)
        Finally
            ' MidClose is set back to 0 so that the other tests see it off.
            AppKey(True).SetValue("MidClose", 0)
        End Try
    End Sub

    <Fact>
    Public Sub Tabs_FollowOpenSwitchChangeSaveAndClose()
        Only(Dwg("a.dwg"))
        ' c.dwg is written with an AC1018 header, and its tab's ver must be 25.
        Dim c = Dwg("c.dwg", "AC1018")
        Ui(Sub() Application.DocumentManager.Open(c))
        Assert.NotNull(TabOf(c))
        ' An opened drawing's path is recorded under CrashDeal.
        Assert.Contains(c, AppKey.OpenSubKey("CrashDeal").GetValueNames)
        Assert.Equal(25, TabOf(c).Tag.ver)

        Ui(Sub() Application.DocumentManager.MdiActiveDocument = Application.DocumentManager.First(Function(d) d.Name = Dwg("a.dwg")))
        Assert.True(TabOf(Dwg("a.dwg")).Checked)
        Assert.False(TabOf(c).Checked)

        Ui(Sub() Application.DocumentManager.MdiActiveDocument = Application.DocumentManager.First(Function(d) d.Name = c))
        Command("line 0,0 5,5 ")
        ' An edit marks the tab with a trailing asterisk.
        Assert.EndsWith("*", TabOf(c).Text)

        Dim saved = IO.Path.Combine(Dir, "c2.dwg")
        ' SaveBak is on only for this SAVEAS.
        Ui(Sub() Com.TP.SaveBak = True)
        Command("_saveas """ & saved & """ ")
        Ui(Sub() Com.TP.SaveBak = False)
        Assert.Equal("c2.dwg", TabOf(saved).HText)
        ' The tab follows the renamed drawing and keeps ver 25.
        Assert.Equal(25, TabOf(saved).Tag.ver)
        ' This host treats backslash as an ordinary character, so the backup path that is built
        ' with backslashes lands as one file in Dir's parent, and its name starts with
        ' "plans\c2.dwg 备份\c2 ".
        Assert.Contains(IO.Directory.GetFiles(IO.Path.GetDirectoryName(Dir)), Function(f) IO.Path.GetFileName(f).StartsWith("plans\c2.dwg 备份\c2 "))

        Command("close ")
        Assert.Null(TabOf(saved))
        Assert.Equal(saved, Ui(Function() Com.TP.ClosedFile.Last))
        ' On close the tab goes away, the path is appended to ClosedFile and removed from
        ' CrashDeal.
        Assert.DoesNotContain(saved, AppKey.OpenSubKey("CrashDeal").GetValueNames)
    End Sub

    <Fact>
    Public Sub ClosedFiles_KeepFifteenAndMoveAReclosedFileToTheEnd()
        Only(Dwg("a.dwg"))
        Ui(Sub()
               Com.TP.ClosedFile.Clear()
               For i = 1 To 15
                   Com.TP.ClosedFile.Add("old" & i)
               Next
           End Sub)
        ' Closing d.dwg makes 16 entries, so the oldest (old1) is dropped and the list stays at 15
        ' with d last.
        Only(Dwg("a.dwg"), Dwg("d.dwg"))
        Only(Dwg("a.dwg"))
        Dim list = Ui(Function() Com.TP.ClosedFile.ToList)
        Assert.Equal(15, list.Count)
        Assert.Equal("old2", list.First)
        Assert.Equal(Dwg("d.dwg"), list.Last)

        Only(Dwg("a.dwg"), Dwg("d.dwg"), Dwg("e.dwg"))
        ' d.dwg is closed again and e.dwg after it. d moves to the end without a duplicate, then e
        ' is appended and old2 is dropped, so the list ends [.., old15, d, e].
        Only(Dwg("a.dwg"), Dwg("e.dwg"))
        Only(Dwg("a.dwg"))
        list = Ui(Function() Com.TP.ClosedFile.ToList)
        Assert.Equal(15, list.Count)
        Assert.Equal(1, list.Where(Function(f) f = Dwg("d.dwg")).Count)
        Assert.Equal({Dwg("d.dwg"), Dwg("e.dwg")}, list.Skip(13))
    End Sub

    <Fact>
    Public Sub AutoSweeper_HandlesFilesBesideAnOpenedDrawingAndReportsWhatItCannot()
        Only(Dwg("a.dwg"))
        Dim folder = IO.Path.Combine(IO.Path.GetDirectoryName(Dir), "sweep")
        IO.Directory.CreateDirectory(folder)
        Dim drawing = IO.Path.Combine(folder, "s.dwg")
        IO.File.WriteAllText(drawing, "AC1015" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(folder, "acad.lsp"), "(princ)")
        IO.File.WriteAllText(IO.Path.Combine(folder, "acaddoc.lsp"), "(princ)")
        ' A folder named acaddoc.lsp.as0 takes that name, so acaddoc.lsp cannot be renamed to it.
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "acaddoc.lsp.as0"))
        TakeMessages()
        Ui(Sub() Application.DocumentManager.Open(drawing))
        Dim said = TakeMessages()
        ' Each path must be followed by a line feed and then that message's text.
        Assert.Contains(IO.Path.Combine(folder, "acad.lsp") & vbLf & "这些文件被自动处理", said)
        Assert.Contains(IO.Path.Combine(folder, "acaddoc.lsp") & vbLf & "这些文件无法自动处理", said)
        ' A handled file is renamed with .as0 appended.
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "acad.lsp.as0")))
        Assert.False(IO.File.Exists(IO.Path.Combine(folder, "acad.lsp")))
        Only(Dwg("a.dwg"))
    End Sub

    <Fact>
    Public Sub Quit_ReleasesTheHookClearsCrashDealOrCarriesOutTheUninstall()
        Only(Dwg("a.dwg"), Dwg("b.dwg"))
        Ui(Sub()
               Com.UseHotKey = True
               Com.SetHook()
           End Sub)
        ' With two drawings open, CrashDeal holds entries before the quit.
        Assert.NotEmpty(AppKey.OpenSubKey("CrashDeal").GetValueNames)
        RaiseQuitWillStart()
        ' At quit the hook value drops to 0 and CrashDeal is emptied.
        Assert.Equal(0, Ui(Function() Com.hnexthookproc))
        Assert.Empty(AppKey.OpenSubKey("CrashDeal").GetValueNames)

        Try
            Ui(Sub()
                   Com.UseHotKey = False
                   Com.Unistalled = True
                   Com.HoldInis = True
               End Sub)
            RaiseQuitWillStart()
            ' With HoldInis set, an uninstall empties LOADER but keeps the settings.
            Assert.Equal("", AppKey.GetValue("LOADER"))
            Assert.NotNull(AppKey.GetValue("SHOWTHUM"))

            Ui(Sub() Com.HoldInis = False)
            RaiseQuitWillStart()
            ' Without HoldInis the whole key is removed.
            Assert.Null(AppKey)
        Finally
            Ui(Sub()
                   Com.Unistalled = False
                   ' Initialize and Ining rebuild the add-in's state, and the next lines make the
                   ' subkeys that other tests open.
                   Call New DuoTab().Initialize()
                   Com.TP.Ining()
               End Sub)
            AppKey(True).CreateSubKey("CrashDeal")
            AppKey(True).CreateSubKey("WorkGroupStick")
            TakeMessages()
        End Try
    End Sub

    <Fact>
    Public Sub UpdateNotice_ShowsTheDownloadItemForANewerVersion()
        Session.Start()
        ' tests/run points http_proxy at this machine, so the update address is answered here.
        Dim listener As New TcpListener(IPAddress.Loopback, New Uri(Environment.GetEnvironmentVariable("http_proxy")).Port)
        listener.Start()
        Dim served = Threading.Tasks.Task.Run(Sub()
                                                  Using client = listener.AcceptTcpClient(), s = client.GetStream
                                                      Dim buf(4095) As Byte
                                                      s.Read(buf, 0, buf.Length)
                                                      Dim body = "9.9.9.9,www.example.test/duotab.zip"
                                                      ' The HTTP/1.0 reply carries Content-Length, so the
                                                      ' client knows where the body ends.
                                                      Dim reply = Text.Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & vbCrLf & body)
                                                      s.Write(reply, 0, reply.Length)
                                                  End Using
                                              End Sub)
        Try
            ' CheckUpdate must report the newer version; the listener is stopped even if it fails.
            Assert.True(Ui(Function() Com.CheckUpdate()))
        Finally
            listener.Stop()
        End Try
        ' The menu is dropped down first because a ToolStripItem reports Visible as false while
        ' its drop-down is not shown.
        Ui(Sub() Com.TP.MainMenu.ShowDropDown())
        Assert.True(Ui(Function() Com.TP.DownloadNew.Visible))
        Assert.Equal("下载新版本（9.9.9.9）", Ui(Function() Com.TP.DownloadNew.Text))
        Ui(Sub() Com.TP.MainMenu.HideDropDown())
    End Sub
End Class
