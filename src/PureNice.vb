''' <summary>
''' 基模式下承载标签条的无边框窗体，由PureSpace.Common.AddPureN嵌入AutoCAD主窗口。
''' </summary>
Public Class PureNice
    Inherits Form

    ''' <summary>
    ''' Needs an open active drawing: MdiActiveDocument is read with no Nothing check, so
    ''' constructing the form with no drawing open throws before acClientHwnd is set.
    ''' </summary>
    Public Sub New()
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        ' AddPureN按此高度在绘图区上方留出标签条
        Me.Size = New Size(My.Computer.Screen.WorkingArea.Width, 24)
        ' AddPureN之前须有绘图区的句柄：当前图纸窗口的父窗口
        PureSpace.Common.acClientHwnd = PureSpace.Common.GetParent(Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Window.Handle)
    End Sub

End Class
