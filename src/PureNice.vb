''' <summary>
''' 基模式下承载标签条的无边框窗体，由PureSpace.Common.AddPureN嵌入AutoCAD主窗口。
''' </summary>
Public Class PureNice
    Inherits Form

    Private Declare Function FindWindowEx Lib "user32.dll" Alias "FindWindowExA" (ByVal hwndParent As IntPtr, ByVal hwndChildAfter As IntPtr, ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr

    Public Sub New()
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        ' AddPureN按此高度在绘图区上方留出标签条
        Me.Size = New Size(My.Computer.Screen.WorkingArea.Width, 24)
        ' AddPureN之前须有绘图区（MDIClient）的句柄
        PureSpace.Common.AcadHwnd = Autodesk.AutoCAD.ApplicationServices.Application.MainWindow.Handle
        PureSpace.Common.acClientHwnd = FindWindowEx(PureSpace.Common.AcadHwnd, IntPtr.Zero, "MDIClient", Nothing)
    End Sub

End Class
