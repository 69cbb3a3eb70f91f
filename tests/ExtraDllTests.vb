Imports Autodesk.AutoCAD
Imports AutoCAD_DuoTab

''' <summary>The extra command editor and the extra add-in manager, as the main menu and the strip open them.</summary>
<Collection("AutoCAD")>
Public Class ExtraDllTests

    ''' <summary>Runs the click from a queued call, so the modal dialog it shows does not hold the test, and returns the form it shows.</summary>
    Private Function Opened(click As Action) As Form
        ' The open forms are recorded first, so the form found later is a visible one that was not
        ' open before; LastOrDefault takes the most recently opened.
        Dim before = Ui(Function() Application.OpenForms.Cast(Of Form).ToList)
        Ui(Sub() Host.Window.BeginInvoke(click))
        Dim f As Form = Nothing
        Assert.True(WaitFor(Function()
                                f = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(o) o.Visible AndAlso Not before.Contains(o))
                                Return f IsNot Nothing
                            End Function))
        Return f
    End Function

    Private Function Btn(f As Form, text As String) As Button
        ' Buttons are matched by their caption, so the tests depend on the Chinese labels as they
        ' stand.
        Return f.Controls.OfType(Of CeButton).Single(Function(b) b.Text = text)
    End Function

    Private Function Rows(f As Form) As List(Of String)
        ' Each row becomes its sub-item texts joined by "|", the same separator as the stored
        ' entries.
        Return Ui(Function() f.Controls.OfType(Of CeListView).Single.Items.Cast(Of ListViewItem).Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToList)
    End Function

    Private Function ExtraB() As Microsoft.Win32.RegistryKey
        ' CreateSubKey opens the key or creates it; each value holds one entry as fields joined by
        ' "|".
        Return AppKey(True).CreateSubKey("ExtraB")
    End Function

    Private Function Bar() As List(Of ToolStripItem)
        Return Ui(Function() Com.TP.ExtraCMD.Items.Cast(Of ToolStripItem).ToList)
    End Function

    <Fact>
    Public Sub Editor_AddsChangesAndRemovesEntries_AndTheStripShowsThemAsSaved()
        Session.Start()
        Dim ed = Opened(Sub() Com.TP.ExTraButtons.PerformClick())
        Ui(Sub()
               ' box(2) stays empty, which is the empty fourth field of the stored entry; combo
               ' index 1 shows as 运行程序 in the list and is stored as 1.
               Dim box = ed.Controls.OfType(Of CeTextbox).ToList
               box(0).Text = "n" : box(1).Text = "prog" : box(3).Text = "t"
               ed.Controls.OfType(Of CeComboBox).Single.SelectedIndex = 1
               Btn(ed, "添加").PerformClick()
               box(3).Text = "t2"
               ' Modify rewrites the chosen entry rather than adding one, so a single row with
               ' tooltip t2 remains.
               Btn(ed, "修改").PerformClick()
           End Sub)
        Assert.Equal({"n|运行程序|prog|t2"}, Rows(ed))
        Assert.Equal({"n|1|prog||t2"}, ExtraB.GetValueNames.Select(Function(v) ExtraB.GetValue(v)))
        Ui(Sub() Btn(ed, "关闭").PerformClick())
        ' After Close the strip is rebuilt from the stored entries: the last field is the tooltip,
        ' the program field goes to Tag.Args, and the strip shows only while it has buttons.
        Assert.Equal({"t2"}, Bar.Select(Function(b) b.ToolTipText))
        Assert.Equal("prog", Bar(0).Tag.Args)
        Assert.True(Ui(Function() Com.TP.ExtraCMD.Visible))

        ed = Opened(Sub() Com.TP.CmdEditer.PerformClick())
        ' Choosing a row fills the text boxes from it; Delete then removes it from the list and
        ' from the registry.
        Ui(Sub() ed.Controls.OfType(Of CeListView).Single.Items(0).Selected = True)
        Assert.Equal("n", Ui(Function() ed.Controls.OfType(Of CeTextbox).First.Text))
        Ui(Sub() Btn(ed, "删除").PerformClick())
        Assert.Empty(Rows(ed))
        Assert.Empty(ExtraB.GetValueNames)
        Ui(Sub() Btn(ed, "关闭").PerformClick())
        Assert.Empty(Bar)
        Assert.False(Ui(Function() Com.TP.ExtraCMD.Visible))
    End Sub

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (name As IntPtr) As IntPtr
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (d As IntPtr) As Integer
    Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (d As IntPtr) As IntPtr
    Private Declare Function XInternAtom Lib "libX11.so.6" (d As IntPtr, name As String, onlyIfExists As Boolean) As IntPtr
    Private Declare Function XChangeProperty Lib "libX11.so.6" (d As IntPtr, w As IntPtr, prop As IntPtr, type As IntPtr, format As Integer, mode As Integer, data As IntPtr(), n As Integer) As Integer
    Private Declare Function XDeleteProperty Lib "libX11.so.6" (d As IntPtr, w As IntPtr, prop As IntPtr) As Integer

    ''' <summary>
    ''' Marks the AutoCAD window active, or no window, as a window manager does (Xvfb runs none); SendKeys
    ''' types into the active window.
    ''' </summary>
    Private Sub ActivateHostWindow(active As Boolean)
        ' 33 is the X atom type WINDOW; format 32 with mode 0 replaces the root window's
        ' _NET_ACTIVE_WINDOW with the host window's handle.
        Dim d = XOpenDisplay(IntPtr.Zero), atom = XInternAtom(d, "_NET_ACTIVE_WINDOW", False)
        If active Then XChangeProperty(d, XDefaultRootWindow(d), atom, New IntPtr(33), 32, 0, {Ui(Function() Host.Window.Handle)}, 1) Else XDeleteProperty(d, XDefaultRootWindow(d), atom)
        XCloseDisplay(d)
    End Sub

    <Fact>
    Public Sub Strip_SkipsMalformedEntries_AndSendsKeysEscapedAsExtraButtonClickDoes()
        Session.Start()
        ' Short has three fields, Six has six and Kind a non-numeric kind; the editor lists all
        ' four rows, but only the Keys entry gets a strip button.
        ExtraB.SetValue("Short", "short|0|x")
        ExtraB.SetValue("Six", "six|0|y||z|w")
        ExtraB.SetValue("Kind", "kind|x|y||z")
        ExtraB.SetValue("Keys", "keys|0|a+b%c^d[Shift]e||k")
        Try
            Dim ed = Opened(Sub() Com.TP.ExTraButtons.PerformClick())
            Assert.Equal(4, Rows(ed).Count)
            Ui(Sub() Btn(ed, "关闭").PerformClick())
            Assert.Equal({"k"}, Bar.Select(Function(b) b.ToolTipText))
            ' SendKeys types into whichever window is marked active, so the host window is marked
            ' first.
            ActivateHostWindow(True)
            ' "+", "%" and "^" would be the SendKeys modifiers for Shift, Alt and Ctrl; sent
            ' escaped, b, c and d stay lower case, while [Shift] shifts e, giving abcdE.
            Ui(Sub()
                   Host.Window.Input.Focus()
                   Bar(0).PerformClick()
               End Sub)
            ' Mono's SendKeys types no shifted symbol such as "+"; the letters show what was sent as a key and what as Shift.
            Assert.True(WaitFor(Function() Host.Window.Input.Text.Replace("+", "").Replace("%", "").Replace("^", "") = "abcdE"), Ui(Function() Host.Window.Input.Text))
        Finally
            ' The active mark, the input, the four entries and the strip are all reset, the strip
            ' being rebuilt from the registry.
            ActivateHostWindow(False)
            Ui(Sub() Host.Window.Input.Clear())
            For Each v In {"Short", "Six", "Kind", "Keys"}
                ExtraB.DeleteValue(v)
            Next
            Ui(Sub()
                   Com.TP.ExtraCMD.Items.Clear()
                   Com.TP.LoadExtraButton()
               End Sub)
        End Try
    End Sub

    ''' <summary>A tiny .NET application for AutoCAD whose Initialize says that it was loaded.</summary>
    Private Shared ReadOnly Tiny As String = Compile()

    Private Shared Function Compile() As String
        ' The dll goes two folders above Session.Dir.
        Dim dll = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(Session.Dir)), "tiny.dll")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(dll))
        ' Only the host assembly is referenced, for IExtensionApplication; Initialize prints "tiny
        ' loaded" to standard output, which NextStart reads.
        Dim r = New Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(New CodeDom.Compiler.CompilerParameters({GetType(Host).Assembly.Location}, dll),
            "public class Tiny : Autodesk.AutoCAD.Runtime.IExtensionApplication { public void Initialize() { System.Console.WriteLine(""tiny loaded""); } public void Terminate() { } }")
        Assert.False(r.Errors.HasErrors)
        Return dll
    End Function

    ''' <summary>Adds the tiny application with the manager's Add button, choosing it in the file dialog.</summary>
    Private Sub AddTiny(man As Form)
        Dim ofd = Opened(Sub() Btn(man, "添加").PerformClick())
        Ui(Sub()
               ' The path is typed into the file dialog's editable combo box, then the dialog's
               ' accept button confirms it.
               ofd.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = Tiny
               CType(ofd.AcceptButton, Button).PerformClick()
           End Sub)
        Assert.True(WaitFor(Function() Not ofd.Visible))
    End Sub

    Private Function TinyKey() As Microsoft.Win32.RegistryKey
        ' Returns Nothing once the application's key is gone, which the Null assert after Delete
        ' relies on.
        Return Microsoft.Win32.Registry.CurrentUser.OpenSubKey(DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\tiny.dll")
    End Function

    <Fact>
    Public Sub Manager_ListsAddsDisablesAndRemovesApplications()
        Session.Start()
        Dim man = Opened(Sub() Com.TP.DllMan.PerformClick())
        Assert.Empty(Rows(man))
        AddTiny(man)
        Assert.Equal({"tiny.dll|启用|tiny|" & Tiny}, Rows(man))
        ' The added application is stored with LOADCTRLS 2, MANAGED 1, its path as LOADER and its
        ' name as DESCRIPTION; Disable sets LOADCTRLS to 0 and Enable back to 2.
        Assert.Equal({2, 1, Tiny, "tiny"}, {"LOADCTRLS", "MANAGED", "LOADER", "DESCRIPTION"}.Select(Function(v) TinyKey.GetValue(v)))
        Ui(Sub() Btn(man, "禁用").PerformClick())
        Assert.Equal("tiny.dll|禁用|tiny|" & Tiny, Rows(man).Single)
        Assert.Equal(0, TinyKey.GetValue("LOADCTRLS"))
        Ui(Sub() Btn(man, "启用").PerformClick())
        Assert.Equal(2, TinyKey.GetValue("LOADCTRLS"))
        Ui(Sub() Btn(man, "删除").PerformClick())
        Assert.Empty(Rows(man))
        Assert.Null(TinyKey)
        Ui(Sub() Btn(man, "关闭").PerformClick())
    End Sub

    ''' <summary>Starts AutoCAD again as a user would, on a copy of this registry without the add-in, and returns what it wrote.</summary>
    Private Function NextStart() As String
        ' Pending registry changes are flushed so the copied registry holds the latest state of
        ' tiny.dll.
        TinyKey.Flush()
        Dim home = IO.Path.Combine(IO.Path.GetTempPath, "duotab-next-" & Guid.NewGuid.ToString("N"))
        FileIO.FileSystem.CopyDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".mono", "registry"), IO.Path.Combine(home, ".mono", "registry"))
        ' Every "autocad duotab.dll" folder is removed from the copy, so the new start loads
        ' tiny.dll but not the add-in under test.
        For Each d In IO.Directory.GetDirectories(home, "autocad duotab.dll", IO.SearchOption.AllDirectories)
            IO.Directory.Delete(d, True)
        Next
        Dim scr = IO.Path.Combine(home, "quit.scr")
        IO.File.WriteAllText(scr, "quit" & vbLf)
        ' Standard output is read asynchronously before waiting, so a full pipe cannot stall the
        ' child; after 30 s it is killed, and the second WaitForExit makes sure it has ended
        ' before the result is read.
        Dim psi As New ProcessStartInfo("mono", """" & GetType(Host).Assembly.Location & """ /b """ & scr & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("HOME") = home
        Try
            Using p = Process.Start(psi)
                Dim out = p.StandardOutput.ReadToEndAsync
                If Not p.WaitForExit(30000) Then p.Kill()
                p.WaitForExit()
                Return out.Result
            End Using
        Finally
            IO.Directory.Delete(home, True)
        End Try
    End Function

    <Fact>
    Public Sub Manager_AnAddedApplicationLoadsAtTheNextStart_ADisabledOneDoesNot()
        Session.Start()
        Dim man = Opened(Sub() Com.TP.DllMan.PerformClick())
        AddTiny(man)
        Try
            ' An enabled application must print its line on the next start, and a disabled one
            ' must not; Finally removes it and closes the manager.
            Assert.Contains("tiny loaded", NextStart())
            Ui(Sub() Btn(man, "禁用").PerformClick())
            Assert.DoesNotContain("tiny loaded", NextStart())
        Finally
            Ui(Sub() Btn(man, "删除").PerformClick())
            Ui(Sub() Btn(man, "关闭").PerformClick())
        End Try
    End Sub
End Class
