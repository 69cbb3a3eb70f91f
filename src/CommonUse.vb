' Module-level plug-in settings shared by every class; for example, ClipLabel reads DbMode on
' double-click.
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.Windows
Imports Autodesk.AutoCAD.Windows.ToolPalette

Imports Microsoft.VisualBasic

Module CommonUse
    ''' <summary>
    ''' 是否为预览状态
    ''' </summary>
    Public PreVi As Boolean
    ''' <summary>
    ''' ClipBoard显示的设置
    ''' </summary>
    Public ClipShows As Boolean = True

    ''' <summary>
    ''' 1为只执行插入单项，2为为全部二次插入
    ''' </summary>
    Public OneEyeMode As Integer = 1

    ''' <summary>
    ''' 1为数据，2为图片
    ''' </summary>
    Public DbMode As Integer = 1
    Public ClipBoardPanel As PaletteSet
    ''' <summary>
    ''' 剪贴板高度
    ''' </summary>
    Public ClipBoardHeight As Int32
    ''' <summary>
    ''' Clipboard format name built from the running AutoCAD major version; major 24 gives
    ''' "AutoCAD.r24".
    ''' </summary>
    Public AcadClipFormat As String = "AutoCAD.r" & Autodesk.AutoCAD.ApplicationServices.Application.Version.Major
    Public AllClip As Int32 = 0
    Public SelSty As Int32 = 0
End Module
