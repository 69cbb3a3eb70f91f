' Declares a Windows Forms user control that hosts AutoCAD document tabs: tool strips, context
' menus, image lists, tooltips and a timer held as WithEvents fields, plus the state the control
' keeps between events. The state covers open AutoCAD documents, the tab buttons that are active
' or under the menu, display flags, drag tracking and animation values. The constructor must run
' InitializeComponent before any field declared here is used. Dispose releases the component
' container and then defers to the UserControl base.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.BitConverter
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.Windows
Imports Autodesk.AutoCAD.GraphicsInterface
Imports System.Runtime.Serialization.Formatters
Imports System.IO.Compression

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class DocumentsTabPanel
    Inherits UserControl

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods with Handles clauses bind to this control, and assigning a new
    ''' instance to the field moves those bindings to it.
    ''' </summary>
    Friend WithEvents DocsPanels As System.Windows.Forms.ToolStrip
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents MenuBa As System.Windows.Forms.ToolStrip
    Friend WithEvents SaveAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveAllThenExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NoSaveThenExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutTab As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Rmenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ShowInDirs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveMe As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CloseMeExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DisCardMeExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CloseNotSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CloseOthers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TS2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Crashdeal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Settings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FileIcon As System.Windows.Forms.ImageList
    Friend WithEvents MakeABak As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TS3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents hideMe As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ShowAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WorkGroup As System.Windows.Forms.ToolStripButton
    Friend WithEvents PasteToSTicks As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OnlyICON As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenInNewProcess As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveMeAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DllMan As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExtraEdit As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents CmdEditer As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ExtraCMD As System.Windows.Forms.ToolStrip
    Friend WithEvents MoreDwgs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CrashFiles As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents OpenAllCrashfiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BakManager As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToSys As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SysDwg As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents SaveAndCloseAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImgToolTips1 As System.Windows.Forms.ToolTip
    Friend WithEvents ExTraButtons As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SendMeTo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TS5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents RemoteDisk As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents Nothins As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents JSScr As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LockMe As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CheckTime As System.Windows.Forms.Timer
    Friend WithEvents ClipB As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents DownloadNew As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents sepDown As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MouseMenu As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Holds a registry key object, so it stays Nothing until a key is opened and assigned.
    ''' </summary>
    Dim crashs As Microsoft.Win32.RegistryKey
    ''' <summary>
    ''' An array of AutoCAD Document objects with no size until assigned, so it is Nothing before
    ''' then.
    ''' </summary>
    Dim Docs() As Document
    Dim CurDoc As Document
    ''' <summary>
    ''' Friend makes these tab-button references readable and writable by other types in the same
    ''' assembly.
    ''' </summary>
    Friend MenuTbn As ToolstripButtonWithCloseButton
    Friend ActiveTbn1 As ToolstripButtonWithCloseButton
    Dim WhosParent As ToolStripButton

    Dim PreCheck As Boolean
    ''' <summary>
    ''' Display and behaviour switches with defaults; as Friend fields they can be set from
    ''' elsewhere in the assembly before the control reads them.
    ''' </summary>
    Friend IsShowThum As Boolean = True 'True 缩略图片
    Friend IsShowFileIcon As Boolean = True 'Image
    Friend IsWhite As Boolean = False ' 颜色
    Friend NeedInit As Boolean
    Friend ShowMenuAni As Boolean = False
    Friend ShortLab As Boolean = True
    Friend SaveBak As Boolean = False
    Friend OneHide As Boolean = False
    Friend ShowVer As Boolean = True
    Friend MidClose As Boolean = False

    Friend HideExtension As Boolean = False
    Friend HideMenu As Boolean = False

    ''' <summary>
    ''' An integer array with no bounds given, so it is Nothing until assigned.
    ''' </summary>
    Dim IniRmenuSize() As Integer
    Friend Averagewidth As Integer
    ''' <summary>
    ''' Mouse-down points and the dragged button are kept across separate mouse events, so a later
    ''' event can compare positions or find the button a press started on.
    ''' </summary>
    Dim DropFile As DataObject
    Dim TbnDownPoint As Point
    Friend ClosedFile As New List(Of String)
    Dim DragTbn As ToolstripButtonWithCloseButton
    ''' <summary>
    ''' Starts False so no drag is assumed before the first mouse-down.
    ''' </summary>
    Dim TbnisMouseDown As Boolean = False
    ''' <summary>
    ''' Declared without New, so it stays Nothing until an instance is assigned.
    ''' </summary>
    Dim AniTimer As Timer
    ''' <summary>
    ''' Starts at zero, a Double, so fractional steps can build up.
    ''' </summary>
    Dim AniStep As Double = 0
    ''' <summary>
    ''' Starts as Nothing, so any use must check for Nothing or first assign a bitmap.
    ''' </summary>
    Dim HBitmap As Drawing.Bitmap = Nothing
    ''' <summary>
    ''' Starts at -1, which is below any valid count or index.
    ''' </summary>
    Dim dwgsNum As Integer = -1
    Dim HasLoaddwgs As Boolean
    Dim DeltX As Integer
    Dim DeltY As Integer
    ''' <summary>
    ''' Both start False, meaning the pointer is neither over nor pressed in that region.
    ''' </summary>
    Dim InAddRegion1 As Boolean = False
    Dim DownAddRegion As Boolean = False

    Dim StripDownPoint As Point

    ''' <summary>
    ''' InitializeComponent must come first because it creates the controls that the WithEvents
    ''' fields refer to.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'UserControl 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes MyBase.Dispose run even if disposing the component container throws.
        Try
            ' Managed components are released only on an explicit Dispose (disposing True) and
            ' only if the container was created; during finalization they are skipped.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
