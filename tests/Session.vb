Imports System.Reflection
Imports System.Threading
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports AutoCAD_DuoTab

''' <summary>
''' One stand-in AutoCAD for all tests, started as a user starts it: the add-in loaded with /ld on
''' a.dwg, in a fresh registry (tests/run gives a new HOME). It runs on its own UI thread; message
''' boxes are answered with Answer and their texts kept in Messages.
''' </summary>
Public Module Session
    ''' <summary>Quits the stand-in after the last test, as a user would, so nothing is left for the finalizers.</summary>
    Public Sub [Stop]()
        If UiThread Is Nothing Then Exit Sub
        Ui(Sub() Host.Window.Close())
        UiThread.Join(10000)
    End Sub

    Public ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath, "duotab-" & Process.GetCurrentProcess.Id, "D:", "plans")
    Public ReadOnly Messages As New List(Of String)
    Public Answer As MsgBoxResult = MsgBoxResult.Yes
    ''' <summary>What the strip looked like right after the first load (the first run).</summary>
    Public BarsEnabledAtFirstLoad As Boolean = True
    Public SplashText As String
    Private UiThread As Thread

    Public Function Dwg(name As String, Optional version As String = "AC1015", Optional entities As String = "Line 0,0 1,1") As String
        IO.Directory.CreateDirectory(Dir)
        Dim path = IO.Path.Combine(Dir, name)
        If Not IO.File.Exists(path) Then IO.File.WriteAllText(path, version & vbLf & entities & vbLf)
        Return path
    End Function

    Public Sub Start()
        SyncLock Messages
            If UiThread IsNot Nothing Then Exit Sub
            Dim started As New ManualResetEvent(False)
            Dim addin = GetType(DuoTab).Assembly.Location
            UiThread = New Thread(Sub()
                                      Dim watcher As New System.Windows.Forms.Timer With {.Interval = 50}
                                      AddHandler watcher.Tick, AddressOf AnswerBoxes
                                      watcher.Start()
                                      Host.Start({"/ld", addin, Dwg("a.dwg")})
                                      BarsEnabledAtFirstLoad = Com.TP.DocsPanels.Enabled
                                      Dim splash = System.Windows.Forms.Application.OpenForms.OfType(Of IniApp).FirstOrDefault
                                      If splash IsNot Nothing Then SplashText = splash.Label1.Text
                                      started.Set()
                                      System.Windows.Forms.Application.Run(Host.Window)
                                  End Sub)
            UiThread.SetApartmentState(ApartmentState.STA)
            UiThread.IsBackground = True
            UiThread.Start()
            started.WaitOne()
            WaitFor(Function() Not Com.TP.NeedInit, 10000)
        End SyncLock
    End Sub

    Private Sub AnswerBoxes(sender As Object, e As EventArgs)
        For Each f In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList
            If f.GetType.Name <> "MessageBoxForm" OrElse f.DialogResult <> DialogResult.None Then Continue For
            SyncLock Messages
                Messages.Add(f.GetType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f))
            End SyncLock
            Dim buttons As MessageBoxButtons = f.GetType.GetField("msgbox_buttons", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
            f.DialogResult = If(buttons = MessageBoxButtons.OK, DialogResult.OK, CType(Answer, DialogResult))
        Next
    End Sub

    ''' <summary>Runs f on the host's UI thread and returns its result.</summary>
    Public Function Ui(Of T)(f As Func(Of T)) As T
        Start()
        Return Host.Window.Invoke(f)
    End Function

    Public Sub Ui(a As Action)
        Start()
        Host.Window.Invoke(a)
    End Sub

    ''' <summary>Lets the commands sent to the command line run.</summary>
    Public Sub Settle()
        For i = 1 To 4
            Ui(Sub() System.Windows.Forms.Application.DoEvents())
            Thread.Sleep(30)
        Next
    End Sub

    Public Function WaitFor(cond As Func(Of Boolean), Optional ms As Integer = 5000) As Boolean
        Dim until = Now.AddMilliseconds(ms)
        While Now < until
            If Host.Window.Invoke(cond) Then Return True
            Thread.Sleep(50)
        End While
        Return False
    End Function

    Public Sub Command(text As String)
        Ui(Sub() Application.DocumentManager.MdiActiveDocument.SendStringToExecute(text, True, False, False))
        Settle()
    End Sub

    ''' <summary>Leaves exactly these drawings open, the last one active.</summary>
    Public Sub Only(ParamArray paths As String())
        Ui(Sub()
               For Each d In Application.DocumentManager.ToList
                   If Not paths.Contains(d.Name) Then d.CloseAndDiscard()
               Next
               For Each p In paths
                   Application.DocumentManager.Open(p)
               Next
           End Sub)
        Settle()
    End Sub

    Public Function Tabs() As List(Of ToolstripButtonWithCloseButton)
        Return Ui(Function() Com.TP.DocsPanels.Items.OfType(Of ToolstripButtonWithCloseButton).ToList)
    End Function

    Public Function TabOf(path As String) As ToolstripButtonWithCloseButton
        Return Tabs.FirstOrDefault(Function(t) t.Tag.doc.Name = path)
    End Function

    Declare Function XOpenDisplay Lib "libX11.so.6" (n As IntPtr) As IntPtr
    Declare Function XFlush Lib "libX11.so.6" (d As IntPtr) As Integer
    Private Declare Function XTestFakeMotionEvent Lib "libXtst.so.6" (d As IntPtr, screen As Integer, x As Integer, y As Integer, delay As IntPtr) As Integer
    Private Declare Function XTestFakeButtonEvent Lib "libXtst.so.6" (d As IntPtr, button As Integer, press As Boolean, delay As IntPtr) As Integer
    Private ReadOnly Pointer As IntPtr = XOpenDisplay(IntPtr.Zero)

    ''' <summary>The user's pointer, through the X server: it moves to the screen point, then presses or releases the button (1 left, 2 middle, 3 right) when one is given.</summary>
    Public Sub XMouse(p As Point, Optional button As Integer = 0, Optional press As Boolean = False)
        XTestFakeMotionEvent(Pointer, -1, p.X, p.Y, IntPtr.Zero)
        If button > 0 Then XTestFakeButtonEvent(Pointer, button, press, IntPtr.Zero)
        XFlush(Pointer)
        Thread.Sleep(150)
    End Sub

    ''' <summary>A click of the user's at the screen point.</summary>
    Public Sub XClick(p As Point, Optional button As Integer = 1)
        XMouse(p)
        XMouse(p, button, True)
        XMouse(p, button, False)
        Settle()
    End Sub

    ''' <summary>The screen point (x, y) of an item of a strip or menu.</summary>
    Public Function At(item As ToolStripItem, x As Integer, Optional y As Integer = 5) As Point
        Return Ui(Function() item.Owner.PointToScreen(item.Bounds.Location + New Size(x, y)))
    End Function

    Public Function AppKey(Optional writable As Boolean = False) As Microsoft.Win32.RegistryKey
        Return Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD DuoTab.dll", writable)
    End Function

    ''' <summary>Raises the host's QuitWillStart, as its QUIT does before closing, without ending the session.</summary>
    Public Sub RaiseQuitWillStart()
        Dim handler = CType(GetType(Application).GetField("QuitWillStartEvent", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), EventHandler)
        Ui(Sub() handler(Nothing, EventArgs.Empty))
    End Sub

    Public Function TakeMessages() As String
        SyncLock Messages
            Dim all = String.Join(vbLf, Messages)
            Messages.Clear()
            Return all
        End SyncLock
    End Function
End Module

Public Class SessionFixture
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        Session.Stop()
    End Sub
End Class

<CollectionDefinition("AutoCAD")>
Public Class AutoCADCollection
    Implements ICollectionFixture(Of SessionFixture)
End Class
