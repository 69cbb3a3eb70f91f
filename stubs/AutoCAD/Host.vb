' Stand-in for the AutoCAD program itself (the host that loads the add-in): a main window with a
' plain drawing area listing the active drawing's entities, a command line and a status bar. It
' opens the drawings named on its command line, loads the registered .NET applications and runs
' its own few commands and the add-ins' CommandMethods.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD

    Public Class MainForm
        Inherits Form
        Public ReadOnly Status As New StatusStrip
        Public ReadOnly Drawing As New ListBox With {.Dock = DockStyle.Fill, .SelectionMode = SelectionMode.MultiExtended, .IntegralHeight = False}
        Public ReadOnly History As New TextBox With {.Dock = DockStyle.Bottom, .Multiline = True, .ReadOnly = True, .Height = 90, .ScrollBars = ScrollBars.Vertical}
        Public ReadOnly Input As New TextBox With {.Dock = DockStyle.Bottom}
        Friend ReadOnly Progress As New ToolStripProgressBar With {.Visible = False}
        Friend Filling As Boolean

        Public Sub New()
            Text = "AutoCAD"
            Size = New Size(1000, 700)
            Padding = New Padding(0, 50, 0, 0)
            Controls.Add(Drawing)
            Controls.Add(History)
            Controls.Add(Input)
            Controls.Add(Status)
            Status.Items.Add(Progress)
            ' Enter's character runs the line: keys sent to the window (SendKeys) have their characters
            ' queued after all the key presses, so at Enter's key press the line is not yet typed.
            AddHandler Input.KeyPress, Sub(s, e)
                                           If e.KeyChar = vbCr Then
                                               Dim text = Input.Text
                                               Input.Clear()
                                               e.Handled = True
                                               Host.Run(Application.DocumentManager.MdiActiveDocument, text)
                                           End If
                                       End Sub
            ActiveControl = Input
            AddHandler Drawing.SelectedIndexChanged, Sub()
                                                         Dim doc = Application.DocumentManager.MdiActiveDocument
                                                         If Filling OrElse doc Is Nothing Then Exit Sub
                                                         doc.Editor.SetImpliedSelection(Drawing.SelectedItems.Cast(Of Entity).Select(Function(en) en.ObjectId).ToArray)
                                                     End Sub
            AddHandler FormClosing, Sub() Host.Closing()
        End Sub
    End Class

    Public Module Host
        Public Window As MainForm
        Public ReadOnly Palettes As New List(Of Windows.PaletteSet)
        Private ReadOnly Commands As New Dictionary(Of String, Action(Of Document, Queue(Of String)))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Loaded As New List(Of Assembly)
        Private Quitting As Boolean

        ' The Windows stand-in's entry points that the host itself calls, named by the stand-in's file.
        <DllImport("libwinstub.so")>
        Private Function CallKeyboardHooks(vk As Integer, flags As Integer) As Integer
        End Function

        <DllImport("libwinstub.so")>
        Private Function ClipboardListeners(<Out> hwnds As IntPtr(), max As Integer) As Integer
        End Function

        <DllImport("libwinstub.so")>
        Private Function SetParent(child As IntPtr, parent As IntPtr) As IntPtr
        End Function

        Private Delegate Function Reparenter(child As IntPtr, parent As IntPtr) As IntPtr
        <DllImport("libwinstub.so")>
        Private Sub SetParentHook(hook As Reparenter)
        End Sub
        ''' <summary>A form that SetParent gives a parent window of the host becomes a child control there, as on Windows, and a child has no owner; Mono then gives it a new handle, which the stand-in keeps.</summary>
        Private ReadOnly Reparent As Reparenter = Function(child, parent)
                                                      Dim f = TryCast(Control.FromHandle(child), Form), p = Control.FromHandle(parent)
                                                      If f Is Nothing OrElse p Is Nothing Then Return child
                                                      Dim shown = f.Visible
                                                      f.Owner = Nothing
                                                      f.TopLevel = False
                                                      p.Controls.Add(f)
                                                      f.Visible = shown
                                                      Return f.Handle
                                                  End Function

        ''' <summary>An open drawing's window is a child of the drawing area, as AutoCAD's MDI children are; a closed one has no parent.</summary>
        Friend Sub ParentDocWindow(doc As Document, open As Boolean)
            SetParent(doc.Window.Handle, If(open, Window.Drawing.Handle, IntPtr.Zero))
        End Sub

        <DllImport("libwinstub.so")>
        Private Function ClipboardSets() As Integer
        End Function

        <DllImport("libX11.so.6")>
        Private Function XOpenDisplay(name As IntPtr) As IntPtr
        End Function
        <DllImport("libX11.so.6")>
        Private Function XInternAtom(display As IntPtr, name As String, onlyIfExists As Boolean) As IntPtr
        End Function
        <DllImport("libX11.so.6")>
        Private Function XDefaultRootWindow(display As IntPtr) As IntPtr
        End Function
        <DllImport("libX11.so.6")>
        Private Function XChangeProperty(display As IntPtr, w As IntPtr, prop As IntPtr, type As IntPtr, format As Integer, mode As Integer, data As IntPtr(), n As Integer) As Integer
        End Function
        <DllImport("libX11.so.6")>
        Private Function XCloseDisplay(display As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Makes the main window the active one, as AutoCAD's frame is in the foreground on Windows. No
        ''' window manager runs under Xvfb to do it, and keys sent to the active window (SendKeys) go
        ''' nowhere without one.
        ''' </summary>
        Public Sub Activate()
            Dim d = XOpenDisplay(IntPtr.Zero)
            XChangeProperty(d, XDefaultRootWindow(d), XInternAtom(d, "_NET_ACTIVE_WINDOW", False), New IntPtr(33), 32, 0, {Window.Handle}, 1)
            XCloseDisplay(d)
        End Sub

        <STAThread>
        Public Sub Main(args As String())
            Start(args)
            System.Windows.Forms.Application.Run(Window)
        End Sub

        ''' <summary>
        ''' Opens the first drawing named (or a new one), loads the registered .NET applications and those
        ''' named by /ld, then opens the other drawings and runs the /b script.
        ''' </summary>
        Public Sub Start(args As String())
            ' Mono's X input method crashes on some key events under Xvfb; keys are read without it.
            If Environment.GetEnvironmentVariable("MONO_WINFORMS_XIM_STYLE") Is Nothing Then Environment.SetEnvironmentVariable("MONO_WINFORMS_XIM_STYLE", "disabled")
            Window = New MainForm
            SetParentHook(Reparent)
            Window.Show()
            Activate()
            System.Windows.Forms.Application.AddMessageFilter(New KeyFilter)
            ' An add-in's unhandled exception is reported and AutoCAD goes on (Mono would end the program).
            AddHandler System.Windows.Forms.Application.ThreadException, Sub(s, e) WriteLine(e.Exception.ToString)
            ' The clipboard's listeners hear of each set of the clipboard, as Windows tells them. Mono sets
            ' the clipboard in several owner changes, so they are told once the changes have stopped coming.
            Clip.CarryBitmaps()
            ClipboardSets()
            Dim watch As New Timer With {.Interval = 100}, heard = False
            AddHandler watch.Tick, Sub()
                                       If ClipboardSets() > 0 Then
                                           heard = True
                                       ElseIf heard Then
                                           heard = False
                                           ClipboardChanged()
                                       End If
                                   End Sub
            watch.Start()
            Dim dwgs As New List(Of String), loads As New List(Of String), script As String = Nothing
            For i = 0 To args.Length - 1
                Select Case LCase(args(i))
                    Case "/b" : i += 1 : script = args(i)
                    Case "/ld" : i += 1 : loads.Add(args(i))
                    Case Else : dwgs.Add(args(i))
                End Select
            Next
            Dim root = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(HostApplicationServices.Current.RegistryProductRootKey)
            root.CreateSubKey("Applications").Close()
            root.CreateSubKey("Profiles\<<未命名配置>>").Close()
            If root.OpenSubKey("Profiles").GetValue("") Is Nothing Then root.CreateSubKey("Profiles").SetValue("", "<<未命名配置>>")
            root.Close()
            ' Where AutoCAD is installed, as its setup records it for the machine. The closing "/" keeps
            ' a "\acad.exe" joined to it inside this folder, so a program started so finds its own files.
            Microsoft.Win32.Registry.LocalMachine.CreateSubKey(HostApplicationServices.Current.RegistryProductRootKey).SetValue("AcadLocation", IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location) & "/")
            ' The drawing file types, as AutoCAD's setup registers them.
            For Each ext In {".dwg", ".dwt", ".dws", ".dxf"}
                Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(ext).SetValue("", "AutoCAD" & ext)
                Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("AutoCAD" & ext & "\DefaultIcon").SetValue("", Assembly.GetExecutingAssembly.Location & ",0")
            Next
            Register()
            If dwgs.Count > 0 Then Application.DocumentManager.Open(dwgs(0)) Else Application.DocumentManager.Add("")
            Dim apps = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications")
            For Each name In apps.GetSubKeyNames
                Dim app = apps.OpenSubKey(name)
                If (CInt(app.GetValue("LOADCTRLS", 0)) And 2) <> 0 AndAlso CStr(app.GetValue("LOADER", "")) <> "" Then loads.Insert(0, app.GetValue("LOADER"))
            Next
            For Each dll In loads.Distinct
                Try
                    NetLoad(dll)
                Catch ex As System.Exception
                    WriteLine("无法加载程序集: " & dll & " " & ex.Message)
                End Try
            Next
            For Each d In dwgs.Skip(1)
                Application.DocumentManager.Open(d)
            Next
            If script IsNot Nothing Then Queue(Application.DocumentManager.MdiActiveDocument, "_script """ & script & """ ")
        End Sub

        ''' <summary>The registry stores a LOADER path as Windows writes it; a "\" joined on this machine is a "/".</summary>
        Public Sub NetLoad(path As String)
            If Not IO.File.Exists(path) Then path = path.Replace("\", "/")
            Dim asm = Assembly.LoadFrom(IO.Path.GetFullPath(path))
            If Loaded.Contains(asm) Then Exit Sub
            Loaded.Add(asm)
            For Each t In asm.GetTypes
                For Each m In t.GetMethods
                    For Each a As Runtime.CommandMethodAttribute In m.GetCustomAttributes(GetType(Runtime.CommandMethodAttribute), False)
                        Dim method = m, type = t
                        Commands(a.GlobalName) = Sub(d, args) method.Invoke(If(method.IsStatic, Nothing, Activator.CreateInstance(type)), Nothing)
                    Next
                Next
                If GetType(Runtime.IExtensionApplication).IsAssignableFrom(t) AndAlso Not t.IsAbstract Then
                    CType(Activator.CreateInstance(t), Runtime.IExtensionApplication).Initialize()
                End If
            Next
        End Sub

        Public ReadOnly Property CurrentProfile As String
            Get
                Return Microsoft.Win32.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Profiles").GetValue("")
            End Get
        End Property

        Private Function Arg(args As Queue(Of String)) As String
            Return If(args.Count > 0, args.Dequeue, "")
        End Function

        Private Sub Register()
            If Commands.Count > 0 Then Exit Sub
            Commands("NEW") = Sub(d, a) Application.DocumentManager.Add("acadiso.dwt")
            Commands("OPEN") = Sub(d, a) Application.DocumentManager.Open(Arg(a))
            Commands("SAVE") = Sub(d, a) d.AcadDocument.Save()
            Commands("QSAVE") = Commands("SAVE")
            Commands("SAVEAS") = Sub(d, a) d.AcadDocument.SaveAs(Arg(a))
            Commands("CLOSE") = Sub(d, a) d.CloseAndDiscard()
            Commands("QUIT") = Sub(d, a) Application.Quit()
            Commands("EXIT") = Commands("QUIT")
            Commands("LINE") = Sub(d, a) d.Database.AddEntity("Line " & Arg(a) & " " & Arg(a), True)
            Commands("CIRCLE") = Sub(d, a) d.Database.AddEntity("Circle " & Arg(a) & " " & Arg(a), True)
            Commands("SELECT") = Sub(d, a) d.Editor.SetImpliedSelection(d.Database.Entities.Select(Function(en) en.ObjectId).ToArray)
            Commands("ERASE") = Sub(d, a)
                                    Dim gone = d.Editor.SelectImplied
                                    If gone.Value Is Nothing Then Exit Sub
                                    For Each id In gone.Value.GetObjectIds
                                        d.Database.Entities.Remove(d.Database.Find(id.Handle))
                                    Next
                                    d.Editor.SetImpliedSelection({})
                                    d.AcadDocument.Saved = False
                                End Sub
            Commands("COPYCLIP") = Sub(d, a) Clip.Copy(d)
            Commands("PASTECLIP") = Sub(d, a) Clip.Paste(d)
            Commands("SCRIPT") = Sub(d, a) Run(d, String.Join(vbLf, IO.File.ReadAllLines(Arg(a)).Where(Function(l) Not l.StartsWith(";"))))
            Commands("NETLOAD") = Sub(d, a) NetLoad(Arg(a))
        End Sub

        ''' <summary>Splits command-line text at spaces and line ends; "quoted text" stays one input.</summary>
        Public Function Tokens(text As String) As Queue(Of String)
            Dim q As New Queue(Of String)
            For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(text, """([^""]*)""|(\S+)")
                q.Enqueue(If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value))
            Next
            Return q
        End Function

        ''' <summary>Runs each command of the text in turn on the drawing; unknown names are reported.</summary>
        Public Sub Run(doc As Document, text As String)
            Dim q = Tokens(text)
            While q.Count > 0
                Dim name = q.Dequeue.TrimStart("_"c, "."c, "-"c).ToUpper
                If doc Is Nothing AndAlso name <> "NEW" AndAlso name <> "OPEN" AndAlso name <> "QUIT" Then Exit Sub
                WriteLine("命令: " & name)
                Dim cmd As Action(Of Document, Queue(Of String)) = Nothing
                If Not Commands.TryGetValue(name, cmd) Then
                    WriteLine("未知命令""" & name & """。")
                    Continue While
                End If
                If doc IsNot Nothing Then doc.RaiseCommand(name, False)
                Try
                    cmd(doc, q)
                Catch ex As System.Exception
                    WriteLine(If(ex.InnerException, ex).Message)
                End Try
                If doc IsNot Nothing AndAlso Application.DocumentManager.Contains(doc) Then doc.RaiseCommand(name, True)
                doc = Application.DocumentManager.MdiActiveDocument
            End While
            ' The drawing area shows what the commands drew.
            RefreshDrawing()
        End Sub

        ''' <summary>Text sent to a drawing runs when the host is idle, in that drawing.</summary>
        Public Sub Queue(doc As Document, text As String)
            Window.BeginInvoke(New Action(Sub()
                                            Application.DocumentManager.MdiActiveDocument = doc
                                            Run(doc, text)
                                        End Sub))
        End Sub

        Public Sub Write(text As String)
            Console.Write(text.Replace(vbCr, ""))
            If Window IsNot Nothing Then Window.History.AppendText(text.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
        End Sub

        Public Sub WriteLine(text As String)
            Write(text & vbLf)
        End Sub

        Friend Sub ShowProgress(message As String, percent As Integer)
            Window.Progress.Visible = percent >= 0
            If percent >= 0 Then Window.Progress.Value = percent
        End Sub

        ''' <summary>The drawing area lists the active drawing's entities; the pick-first set is selected.</summary>
        Public Sub RefreshDrawing()
            If Window Is Nothing Then Exit Sub
            Dim doc = Application.DocumentManager.MdiActiveDocument
            Window.Filling = True
            Window.Drawing.Items.Clear()
            Window.Text = "AutoCAD" & If(doc Is Nothing, "", " - [" & doc.Name & "]")
            If doc IsNot Nothing Then
                Window.Drawing.Items.AddRange(doc.Database.Entities.ToArray)
                For Each id In doc.Editor.Selection
                    Dim i = doc.Database.Entities.IndexOf(doc.Database.Find(id.Handle))
                    If i >= 0 Then Window.Drawing.SetSelected(i, True)
                Next
            End If
            Window.Filling = False
        End Sub

        ''' <summary>Sends WM_CLIPBOARDUPDATE to each window registered with AddClipboardFormatListener.</summary>
        Public Sub ClipboardChanged()
            ' Mono answers Nothing for an empty clipboard, where Windows gives an empty data object.
            If Clipboard.GetDataObject Is Nothing Then Exit Sub
            Dim hwnds(63) As IntPtr
            Dim n = ClipboardListeners(hwnds, hwnds.Length)
            For i = 0 To n - 1
                Dim c = Control.FromHandle(hwnds(i))
                If c Is Nothing Then Continue For
                Dim m = Message.Create(hwnds(i), &H31D, IntPtr.Zero, IntPtr.Zero)
                Try
                    GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, New Object() {m})
                Catch ex As TargetInvocationException
                    WriteLine(ex.InnerException.ToString)
                End Try
            Next
        End Sub

        ''' <summary>Calls the keyboard hooks with the key and the flags a WH_KEYBOARD hook gets: repeat count 1, bit 30 on repeat, bit 31 on release.</summary>
        Public Function KeyHook(vk As Integer, down As Boolean, repeat As Boolean) As Boolean
            Dim flags As Integer = 1
            If repeat Then flags = flags Or &H40000000
            If Not down Then flags = flags Or &H80000000
            Return CallKeyboardHooks(vk, flags) <> 0
        End Function

        Private Class KeyFilter
            Implements IMessageFilter
            Private ReadOnly Down As New HashSet(Of Integer)
            Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
                If m.Msg < &H100 OrElse m.Msg > &H105 OrElse m.Msg = &H102 OrElse m.Msg = &H103 Then Return False
                Dim vk = m.WParam.ToInt32 And &HFFFF
                Dim isDown = (m.Msg = &H100 OrElse m.Msg = &H104)
                Dim rep = isDown AndAlso Not Down.Add(vk)
                If Not isDown Then Down.Remove(vk)
                Return KeyHook(vk, isDown, rep)
            End Function
        End Class

        Friend Sub Closing()
            If Not Quitting Then
                Quitting = True
                Application.Quit()
            End If
        End Sub

        Friend Sub Close()
            Quitting = True
            If Window IsNot Nothing AndAlso Window.Visible Then Window.Close()
        End Sub
    End Module

End Namespace

Namespace Autodesk.AutoCAD
    ''' <summary>COPYCLIP and PASTECLIP: the selected entities go on the clipboard under AutoCAD's own format with a picture of them.</summary>
    Public Module Clip
        Public ReadOnly Property Format As String
            Get
                Return "AutoCAD.r" & ApplicationServices.Application.Version.Major
            End Get
        End Property

        Public Sub Copy(doc As ApplicationServices.Document)
            Dim sel = doc.Editor.SelectImplied
            If sel.Value Is Nothing Then Exit Sub
            Dim text = String.Join(vbLf, sel.Value.GetObjectIds.Select(Function(i) doc.Database.Find(i.Handle).ToString))
            Dim data As New DataObject
            data.SetData(Format, text)
            Dim pic As New Bitmap(120, 20 + 14 * sel.Value.Count)
            Using g = Graphics.FromImage(pic), f As New Font(FontFamily.GenericSansSerif, 8)
                g.Clear(Color.Black)
                g.DrawString(text, f, Brushes.White, 2, 2)
            End Using
            data.SetData(DataFormats.Bitmap, pic)
            Clipboard.SetDataObject(data, True)
        End Sub

        ''' <summary>Mono's X11 clipboard hands back nothing for the Bitmap format (X's BITMAP atom), so
        ''' Clipboard.GetImage would find no picture. The format gets a named atom of its own, which Mono
        ''' carries serialized like other data; a Bitmap set on its own is found by its type's name.</summary>
        Public Sub CarryBitmaps()
            Dim byType = DataFormats.GetFormat(GetType(Bitmap).FullName)
            For Each f In {DataFormats.GetFormat(DataFormats.Bitmap), byType}
                f.GetType.GetField("id", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, byType.Id)
                f.GetType.GetField("is_serializable", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, True)
            Next
        End Sub

        Public Sub Paste(doc As ApplicationServices.Document)
            Dim data = Clipboard.GetDataObject
            If data Is Nothing OrElse Not data.GetDataPresent(Format) Then
                Host.WriteLine("剪贴板中没有 AutoCAD 数据。")
                Exit Sub
            End If
            For Each l In CStr(data.GetData(Format)).Split(vbLf)
                If l.Trim <> "" Then doc.Database.AddEntity(l.Trim, True)
            Next
            Host.RefreshDrawing()
        End Sub
    End Module
End Namespace
