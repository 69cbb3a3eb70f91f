Imports System.IO.Packaging
Imports System.Reflection
Imports System.Threading
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports AutoCAD_DuoTab

''' <summary>AboutTab (settings, theme, About) and ProFileSet (profiles, uninstall), and the uninstall branch of quitting.</summary>
<Collection("AutoCAD")>
Public Class SettingsTests

    ''' <summary>Runs open on the UI thread as the program does (it blocks in ShowDialog), acts on the dialog while it is shown, then closes it.</summary>
    Private Shared Sub Dialog(Of T As Form)(open As Action, act As Action(Of T))
        ' Dialog starts the session so Host.Window exists, then uses BeginInvoke rather than
        ' Invoke because open blocks in ShowDialog on the UI thread and this thread must stay free
        ' to find and work the dialog.
        Session.Start()
        ' done is set once open returns, which is after the dialog closes or open throws; err
        ' carries an exception from the UI thread so it fails the test here.
        Dim done As New ManualResetEventSlim, err As Exception = Nothing
        Host.Window.BeginInvoke(New Action(Sub()
                                               Try
                                                   open()
                                               Catch ex As Exception
                                                   err = ex
                                               End Try
                                               done.Set()
                                           End Sub))
        Dim f As Form = Nothing
        WaitFor(Function()
                    ' Message boxes are left out because Session's timer answers them; the poll
                    ' also stops once open has returned, so f can stay Nothing when no dialog was
                    ' shown.
                    f = System.Windows.Forms.Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Modal AndAlso x.Visible AndAlso x.GetType.Name <> "MessageBoxForm")
                    Return f IsNot Nothing OrElse done.IsSet
                End Function)
        Try
            ' A failure inside open is reported first, since it explains why no dialog is found.
            Assert.Null(err)
            ' IsType also fails when f is Nothing.
            Assert.IsType(Of T)(f)
            ' act touches controls, so it runs on the UI thread.
            Ui(Sub() act(f))
        Finally
            ' Closing the form ends ShowDialog, so open returns and done is set; this runs even
            ' after a failed assert, so the UI thread is not left blocked in the dialog for later
            ' tests.
            If f IsNot Nothing Then Ui(Sub() f.Close())
            Assert.True(done.Wait(5000))
        End Try
    End Sub

    ''' <summary>A press on the status pane "DuoTab", as the host raises Pane.MouseDown from its label.</summary>
    Private Shared Sub ClickPane()
        ' ClickPane is passed as open to Dialog, so it runs on the UI thread; First throws if no
        ' status label reads "DuoTab".
        Dim label = Host.Window.Status.Items.OfType(Of ToolStripStatusLabel).First(Function(l) l.Text = "DuoTab")
        ' OnMouseDown is protected, so it is called through reflection to raise MouseDown as a
        ' real press would.
        GetType(ToolStripItem).GetMethod("OnMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(label, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
    End Sub

    ''' <summary>
    ''' Boxes searches depth-first through every nested container and gathers each CeCheckBox in
    ''' Controls order; it does not search inside a checkbox's own children.
    ''' </summary>
    Private Shared Function Boxes(c As Control) As List(Of CeCheckBox)
        Dim l As New List(Of CeCheckBox)
        For Each x As Control In c.Controls
            If TypeOf x Is CeCheckBox Then l.Add(x) Else l.AddRange(Boxes(x))
        Next
        Return l
    End Function

    ''' <summary>The settings as a panel holds them, by their registry names.</summary>
    Private Shared Function Flags(p As DocumentsTabPanel) As Dictionary(Of String, Boolean)
        ' USEHOTKEY and UseMM come from shared state rather than from p, so two panels always
        ' agree on those two entries.
        Return New Dictionary(Of String, Boolean) From {
            {"SHOWTHUM", p.IsShowThum}, {"SHOWICON", p.IsShowFileIcon}, {"SHOWVER", p.ShowVer}, {"WHITE", p.IsWhite},
            {"ShortLab", p.ShortLab}, {"HideExtension", p.HideExtension}, {"ONEHIDE", p.OneHide}, {"HideMenu", p.HideMenu},
            {"ShowMenuAni", p.ShowMenuAni}, {"USEHOTKEY", Com.UseHotKey}, {"MidClose", p.MidClose}, {"SaveBak", p.SaveBak},
            {"UseMM", MouseMenuMod.UseMM}}
    End Function

    Private Shared Function Loaded() As DocumentsTabPanel
        Return Ui(Function()
                      ' The new panel is made on the UI thread and CreateControl gives it a
                      ' handle; the tests use it to see what a freshly created panel reads back
                      ' from the registry.
                      Dim p As New DocumentsTabPanel
                      p.CreateControl()
                      Return p
                  End Function)
    End Function

    <Fact>
    Public Sub Settings_FromMenuAndPane_AreKeptAppliedToTheStripAndReadBackByLoad()
        Only(Dwg("a.dwg"))
        Dim before = Ui(Function() Flags(Com.TP))
        ' Restore sets each box to its value in before; a box whose Tag is not a key of before,
        ' such as SaveOrNotInNewProcess or BASEST, ends unchecked.
        Dim Restore As Action(Of AboutTab) = Sub(f) Boxes(f).ForEach(Sub(c) c.Checked = before.ContainsKey(c.Tag) AndAlso before(c.Tag))
        Dim shown As New Dictionary(Of String, Boolean)
        Try
            Dialog(Of AboutTab)(Sub() Com.TP.Settings.PerformClick(),
                                Sub(f)
                                    For Each c In Boxes(f)
                                        ' The state shown on opening is recorded before the
                                        ' toggle, so shown must equal the panel's settings from
                                        ' before.
                                        shown(c.Tag) = c.Checked
                                        c.Checked = Not c.Checked
                                    Next
                                End Sub)
            For Each k In before.Keys
                Assert.Equal(before(k), shown(k))
            Next
            ' These two boxes are on the page but not in Flags, and they must open unchecked.
            Assert.False(shown("SaveOrNotInNewProcess") OrElse shown("BASEST"))
            For Each k In shown.Keys
                ' After the toggle the registry holds 1 for a ticked box and 0 for an unticked
                ' one; a box shown ticked is unticked, so its value must be 0.
                Assert.Equal(If(shown(k), 0, 1), AppKey.GetValue(k))
            Next
            Dim tb = TabOf(Dwg("a.dwg"))
            ' The toggled settings reach the existing tab straight away, without a reload.
            Assert.Equal(Color.White, Ui(Function() tb.ForeColor))
            Assert.Equal(ToolStripItemDisplayStyle.Text, Ui(Function() tb.DisplayStyle))
            Assert.False(Ui(Function() Com.DTP.Visible))
            ' A nonzero hnexthookproc after the toggle shows that the hook was set.
            Assert.NotEqual(0, Ui(Function() Com.hnexthookproc))
            Dim again = Loaded()
            ' A new panel must read back every flag inverted, which shows that load reads the same
            ' registry names that the dialog writes.
            Assert.Equal(before.ToDictionary(Function(p) p.Key, Function(p) Not p.Value), Ui(Function() Flags(again)))

            ' With the menu hidden the status pane opens the settings; setting them back restores the strip.
            Dialog(AddressOf ClickPane, Restore)
            ' Setting the boxes back through the pane's dialog must bring back every flag and
            ' clear the hook value.
            Assert.Equal(before, Ui(Function() Flags(Com.TP)))
            Assert.True(Ui(Function() Com.DTP.Visible AndAlso Com.TP.MenuBa.Visible AndAlso tb.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText))
            Assert.Equal(0, Ui(Function() Com.hnexthookproc))
        Finally
            ' The settings are restored only when the test stopped before doing it, so a passing
            ' run opens no third dialog.
            If Not before.SequenceEqual(Ui(Function() Flags(Com.TP))) Then Dialog(Sub() Com.TP.Settings.PerformClick(), Restore)
        End Try
    End Sub

    <Fact>
    Public Sub About_OpensOnItsPageWithVersionBuildTimeAndChangeLog()
        Only(Dwg("a.dwg"))
        Dim texts As String = Nothing
        Dialog(Of AboutTab)(Sub() Com.TP.AboutTab.PerformClick(),
                            Sub(f) texts = If(f.AboutTabControl.SelectedIndex = 3, String.Join("|", f.AboutTabControl.SelectedTab.Controls.Cast(Of Control).Select(Function(c) c.Text)), ""))
        ' The version must have four dot-separated numbers, for example 1.2.3.4.
        Assert.Matches("版本 \d+(\.\d+){3}", texts)
        Assert.Contains(Global.AutoCAD_DuoTab.My.Resources.BuildTime, texts)
        Assert.Contains(Global.AutoCAD_DuoTab.My.Resources.DouTabChangelog, texts)
    End Sub

    <Fact>
    Public Sub Theme_IconsComeFromTheNamedPackage_AMissingOneFallsBackToTheDefault()
        Only(Dwg("a.dwg"))
        ' The theme folder is beside the entry program (the test runner here); the name is this run's own.
        Dim name = "t" & Process.GetCurrentProcess.Id, pack = ThemeClass.ThemeFolder & "\" & name & ".zip"
        ' The package holds a 3×3 WorkGrou.png and a three-line RecPen.txt; the widths and colours
        ' checked below come from these parts.
        Using p = Package.Open(pack, IO.FileMode.Create)
            Using b As New Bitmap(3, 3), s = p.CreatePart(PackUriHelper.CreatePartUri(New Uri("WorkGrou.png", UriKind.Relative)), "image/png").GetStream
                b.Save(s, Imaging.ImageFormat.Png)
            End Using
            Using w As New IO.StreamWriter(p.CreatePart(PackUriHelper.CreatePartUri(New Uri("RecPen.txt", UriKind.Relative)), "text/plain").GetStream)
                w.Write("1,2,3" & vbCrLf & "4,5,6" & vbCrLf & "7,8,9")
            End Using
        End Using
        ' Apply sets the theme from page 2 of the settings dialog and clicks its apply button.
        Dim Apply = Sub(theme As String) Dialog(Of AboutTab)(Sub() Com.TP.Settings.PerformClick(),
                                                             Sub(f)
                                                                 f.AboutTabControl.SelectedIndex = 2
                                                                 f.ThemeName.Text = theme
                                                                 f.ThemeApply.PerformClick()
                                                             End Sub)
        ' The tab menu's fill by its left edge: the theme's left colour, or the strip's without a RecPen.
        Dim fill = Function() Ui(Function()
                                     Using b As New Bitmap(40, 20)
                                         ' The menu is drawn into a 40×20 bitmap, and pixel
                                         ' (10,10) is taken as the fill at its left edge.
                                         Com.TP.Rmenu.DrawToBitmap(b, New Rectangle(0, 0, 40, 20))
                                         Return b.GetPixel(10, 10).ToArgb
                                     End Using
                                 End Function)
        ' Before the package is applied, the fill equals Com.BBclr, the strip's colour.
        Assert.Equal(Ui(Function() Com.BBclr.ToArgb), fill())
        Try
            Apply(name)
            Assert.Equal(Color.FromArgb(4, 5, 6).ToArgb, fill())
            Assert.Equal(name, AppKey.GetValue("THEMEICO"))
            ' A width of 3 shows that the WorkGroup icon came from the package bitmap.
            Assert.Equal(3, Ui(Function() Com.TP.WorkGroup.Image.Width))
            Assert.Equal(Color.FromArgb(7, 8, 9), Ui(Function() Com.RecPen(2)))
            Ui(Sub() ThemeClass.ResetTheme())
            ' After ResetTheme, a new panel must load the theme again from THEMEICO and bring back
            ' both the RecPen and the 3-wide icon.
            Loaded()
            Assert.True(Ui(Function() Com.HasRecPen AndAlso Com.WG(0).Width = 3))
        Finally
            ' Old messages are cleared so that the later check sees only what Apply("t2") reports.
            TakeMessages()
            ' The inner Finally deletes the package even if the fallback apply fails.
            Try
                Apply("t2")
            Finally
                IO.File.Delete(pack)
            End Try
        End Try
        ' No package named t2 was made in this test, and applying it must report the failure,
        ' write DEFAULT and drop both the RecPen and the package icon.
        Assert.Contains("无法加载主题""t2""", TakeMessages())
        Assert.Equal("DEFAULT", AppKey.GetValue("THEMEICO"))
        Assert.False(Ui(Function() Com.HasRecPen OrElse Com.TP.WorkGroup.Image.Width = 3))
        Assert.Equal(Ui(Function() Com.BBclr.ToArgb), fill())
    End Sub

    <Fact>
    Public Sub Colours_AreKeptAppliedAndReadBack_OnlyWhenLoadCanReadThem()
        Only(Dwg("a.dwg"))
        ' The current colour values are kept for the restore in Finally.
        Dim theme = AppKey.GetValue("THEME"), back = AppKey.GetValue("BACKCLR")
        Dim Save = Sub(th As String, bc As String) Dialog(Of AboutTab)(Sub() Com.TP.Settings.PerformClick(),
                                                                       Sub(f)
                                                                           f.AboutTabControl.SelectedIndex = 2
                                                                           f.ThemeColor.Text = th
                                                                           f.BackClr.Text = bc
                                                                           f.ColorApply.PerformClick()
                                                                       End Sub)
        Try
            TakeMessages()
            ' The first save has a three-part THEME and the second has a component of 300 in
            ' BACKCLR, so both must be refused.
            Save("1,2,3", "10,20,30")
            Save("1,2,3,4", "10,20,300")
            ' Each refused save must add exactly one message, so joining them gives two lines.
            Assert.Equal(2, TakeMessages.Split(vbLf).Length)
            ' Refused values must not reach the registry.
            Assert.Equal({theme, back}, {AppKey.GetValue("THEME"), AppKey.GetValue("BACKCLR")})
            Save("1,2,3,4", "10,20,30")
            Assert.Equal({"1,2,3,4", "10,20,30"}, {AppKey.GetValue("THEME"), AppKey.GetValue("BACKCLR")})
            Assert.Equal(Color.FromArgb(10, 20, 30), Ui(Function() Com.TP.DocsPanels.BackColor))
            ' A new panel must read back BACKCLR as its menu colour.
            Assert.Equal(Color.FromArgb(10, 20, 30), Loaded.MenuBa.BackColor)
            ' The fourth part of THEME, 4 in "1,2,3,4", becomes C_W.
            Assert.Equal(4.0F, Ui(Function() Com.C_W))
        Finally
            Save(theme, back)
        End Try
    End Sub

    <Fact>
    Public Sub ProFiles_AProfileTickedInTheDialogStopsTheNextLoad()
        Only(Dwg("a.dwg"))
        ' The host's Profiles key has the current profile as its default value.
        Dim profiles = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Profiles", True)
        Dim first = CStr(profiles.GetValue(""))
        profiles.CreateSubKey("Drafting").Close()
        ' Drafting is created and made the current profile; first keeps the old one for the
        ' Finally.
        profiles.SetValue("", "Drafting")
        Try
            Dim listed As List(Of String) = Nothing
            Dialog(Of ProFileSet)(AddressOf ClickPane,
                                  Sub(f)
                                      listed = Boxes(f.ProList).Select(Function(c) CStr(c.Tag)).ToList
                                      Boxes(f.ProList).First(Function(c) c.Tag = "Drafting").Checked = True
                                  End Sub)
            ' OrderBy with n <> first puts first ahead, since False sorts before True; the dialog
            ' must list exactly these two profiles.
            Assert.Equal({first, "Drafting"}, listed.OrderBy(Function(n) n <> first))
            Dim kept = AppKey.OpenSubKey("ProFiles")
            ' Only the ticked profile is stored under ProFiles.
            Assert.Equal({"Drafting"}, kept.GetValueNames.Select(Function(n) CStr(kept.GetValue(n))))

            Dim panel = Ui(Function() Com.TP)
            Dim panes = Ui(Function() Host.Window.Status.Items.Count)
            ' The current profile is now listed, so Initialize must not replace Com.TP or add a
            ' status pane.
            Ui(Sub() Call New DuoTab().Initialize())
            Assert.Same(panel, Ui(Function() Com.TP))
            Assert.Equal(panes, Ui(Function() Host.Window.Status.Items.Count))

            Dialog(Of ProFileSet)(AddressOf ClickPane,
                                  Sub(f)
                                      Dim c = Boxes(f.ProList).First(Function(x) x.Tag = "Drafting")
                                      ' On reopening, the box must show the stored tick.
                                      Assert.True(c.Checked)
                                      c.Checked = False
                                  End Sub)
            ' Unticking the box removes the stored value.
            Assert.Empty(AppKey.OpenSubKey("ProFiles").GetValueNames)
        Finally
            profiles.SetValue("", first)
            profiles.DeleteSubKey("Drafting")
            ' False lets the delete pass quietly if ProFiles is already gone.
            AppKey(True).DeleteSubKey("ProFiles", False)
        End Try
    End Sub

    <Fact>
    Public Sub Uninstall_IsAskedFor_ThenCarriedOutAtQuitWhileTheDrawingsClose()
        ' Three drawings are open so that u.dwg can be closed after the quit.
        Only(Dwg("a.dwg"), Dwg("b.dwg"), Dwg("u.dwg"))
        Try
            Session.Answer = MsgBoxResult.No
            Dialog(Of ProFileSet)(AddressOf ClickPane, Sub(f) f.UnInstall.PerformClick())
            ' Answering No to the confirmation must leave the add-in installed.
            Assert.False(Ui(Function() Com.Unistalled))
            Session.Answer = MsgBoxResult.Yes
            Dialog(Of ProFileSet)(AddressOf ClickPane, Sub(f) f.UnInstall.PerformClick())
            ' Answering Yes marks the uninstall, clears HoldInis and hides the tab window.
            Assert.True(Ui(Function() Com.Unistalled AndAlso Not Com.HoldInis AndAlso Not Com.DTP.Visible))
            RaiseQuitWillStart()
            ' At quit the add-in's whole registry key is removed.
            Assert.Null(AppKey)
            Ui(Sub() Application.DocumentManager.First(Function(d) d.Name = Dwg("u.dwg")).CloseAndDiscard())
            ' Closing a drawing afterwards must not write the key again.
            Assert.Null(AppKey)
        Finally
            ' Two drawings are open, so Initialize writes the key again and leaves the session's panel as it is.
            Session.Answer = MsgBoxResult.Yes
            Only(Dwg("a.dwg"), Dwg("b.dwg"))
            Ui(Sub()
                   ' Every flag and hidden window from the uninstall is reset before Initialize
                   ' and Ining build the add-in's state again.
                   Com.Unistalled = False
                   Com.DTP.Visible = True
                   Call New DuoTab().Initialize()
                   Com.TP.Ining()
               End Sub)
            ' Initialize does not create these subkeys here, and other tests open them.
            AppKey(True).CreateSubKey("CrashDeal")
            AppKey(True).CreateSubKey("WorkGroupStick")
            ' This clears the messages raised while the state was rebuilt.
            TakeMessages()
            Only(Dwg("a.dwg"))
        End Try
    End Sub
End Class
