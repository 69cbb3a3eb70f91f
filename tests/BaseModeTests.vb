Imports Autodesk.AutoCAD
Imports AutoCAD_DuoTab
Imports System.Runtime.InteropServices

''' <summary>
''' Base mode. A load with BASEST = 1 needs an AutoCAD of its own: a second stand-in is
''' started with a fresh HOME that holds the session's settings plus BASEST, runs a /b script and
''' reports the strip through TABSNOW (this assembly, loaded with /ld) on its standard output.
''' </summary>
<Collection("AutoCAD")>
Public Class BaseModeTests

    ''' <summary>Where the strip is, whether it and the palette show, whether the drawing area was found, the top of the client rectangle after WM_NCCALCSIZE, and the tabs (+ marks the checked one).</summary>
    <Runtime.CommandMethod("TABSNOW")>
    Public Shared Sub TabsNow()
        Host.WriteLine(String.Join(" ", "TABS", Com.TP.Parent.GetType.Name, Com.PureN.Parent Is Host.Window, Com.PureN.Visible, Com.DTP.Visible,
                                   PureSpace.Common.acClientHwnd = Host.Window.Drawing.Handle, NcCalcSize(),
                                   String.Join(",", Com.TP.DocsPanels.Items.OfType(Of ToolstripButtonWithCloseButton).Select(Function(t) t.HText & If(t.Checked, "+", "")))))
    End Sub

    ''' <summary>WM_NCCALCSIZE with wParam 1, as Windows sends it, through the drawing area's window procedure: lParam holds three
    ''' rectangles with top 100 and a WINDOWPOS pointer. Answers the first top, which the strip's band lowers, or what was thrown.</summary>
    Private Shared Function NcCalcSize() As String
        Dim block = Marshal.AllocHGlobal(56)
        Try
            For i = 0 To 11 : Marshal.WriteInt32(block, i * 4, 100) : Next
            Marshal.WriteIntPtr(block, 48, IntPtr.Zero)
            GetType(PureSpace.Common).GetMethod("ctCallWndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, {IntPtr.Zero, &H83, New IntPtr(1), block})
            Return CStr(Marshal.ReadInt32(block, 4))
        Catch ex As Exception
            Return ex.GetBaseException.GetType.Name
        Finally
            Marshal.FreeHGlobal(block)
        End Try
    End Function

    <Fact>
    Public Sub BaseMode_PutsTheStripInPureNiceAndItsTabsFollowTheDrawings()
        Session.Start()
        Dim home = IO.Path.Combine(Environ("HOME"), "base")
        Dim plans = IO.Path.Combine(home, "D:", "plans")
        IO.Directory.CreateDirectory(plans)
        For Each n In {"a.dwg", "b.dwg"}
            IO.File.WriteAllText(IO.Path.Combine(plans, n), "AC1015" & vbLf & "Line 0,0 1,1" & vbLf)
        Next
        Dim key = AppKey(True)
        key.SetValue("BASEST", 1)
        key.Flush()
        Try
            My.Computer.FileSystem.CopyDirectory(IO.Path.Combine(Environ("HOME"), ".mono", "registry"), IO.Path.Combine(home, ".mono", "registry"), True)
        Finally
            key.DeleteValue("BASEST")
            key.Close()
        End Try
        Dim script = IO.Path.Combine(home, "base.scr")
        IO.File.WriteAllText(script, "TABSNOW" & vbLf & "OPEN """ & IO.Path.Combine(plans, "b.dwg") & """" & vbLf & "TABSNOW" & vbLf & "CLOSE" & vbLf & "TABSNOW" & vbLf & "QUIT" & vbLf)

        Dim bin = IO.Path.GetDirectoryName(GetType(BaseModeTests).Assembly.Location)
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" /ld ""{1}"" /ld ""{2}"" /b ""{3}"" ""{4}""", IO.Path.Combine(bin, "acad.exe"),
                                                                GetType(DuoTab).Assembly.Location, GetType(BaseModeTests).Assembly.Location, script, IO.Path.Combine(plans, "a.dwg"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("HOME") = home
        Dim said As String
        Using acad = Process.Start(start)
            Dim reading = acad.StandardOutput.ReadToEndAsync
            If Not acad.WaitForExit(60000) Then acad.Kill()
            said = reading.Result
        End Using
        Dim tabs = Function(t As String) "命令: TABSNOW" & vbLf & "TABS PureNice True True False True 122 " & t & vbLf
        Assert.EndsWith(tabs("a.dwg+") & "命令: OPEN" & vbLf & tabs("a.dwg,b.dwg+") & "命令: CLOSE" & vbLf & tabs("a.dwg+") & "命令: QUIT" & vbLf, said)
    End Sub
End Class
