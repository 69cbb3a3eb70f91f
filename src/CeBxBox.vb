' Provides three WinForms controls for an AutoCAD plug-in panel. SlecetionLabel is an owner-drawn
' button that holds a set of drawing object ids. Hovering over it shows an object-count tooltip
' through the ClipBoardContent three parents up. Releasing the mouse in its top-right 20-pixel
' corner disposes it, and double-clicking pushes its ids into the active document's implied
' selection. TitleLabel paints a tiled header strip, a grey border and vertically centred text.
' ColorTextBox recolours the edited line on every text change, and also the line above after
' Enter, while BeginUpdate/EndUpdate hold back paint messages so the selection changes used for
' colouring do not flicker.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

''' <summary>
''' Owner-drawn button whose look comes from two pieces of state, MS for hover or press and
''' InClearAct for the clear corner, both read by onPaint.
''' </summary>
Public Class SlecetionLabel
	Inherits Button


    Public Enum MouseState
	MouseEnter
MouseNone
        MouseDown
End Enum

    ''' <summary>
    ''' True while the pointer is inside the top-right 20x20 zone tracked by MouseMove; it turns the
    ''' next mouse-up into removal of the label.
    ''' </summary>
    Dim InClearAct As Boolean = False
''' <summary>
''' onPaint draws the border and clear icon only for MouseEnter and MouseDown, so at MouseNone only
''' the bottom separator line shows.
''' </summary>
Dim MS As MouseState = MouseState.MouseNone
    ' Each read of My.Resources makes a new bitmap, so the pen and icons are made once for all labels
    ' (ClipLabel draws with them too).
    Friend Shared ReadOnly LinePen As New Pen(Color.FromArgb(139, 139, 139))
    Friend Shared ReadOnly ClearNone As Bitmap = My.Resources.Resources.ClearNone, ClearOn As Bitmap = My.Resources.Resources.ClearOn, ClearDown As Bitmap = My.Resources.Resources.ClearDown
    ''' <summary>
    ''' Ids of the drawing objects this label stands for; MouseEnter reads its Length and
    ''' DoubleClick hands it to the editor, so it must be set before the pointer first enters.
    ''' </summary>
    Friend Property ClipData As Autodesk.AutoCAD.DatabaseServices.ObjectId()

Sub New()

        SetStyle(ControlStyles.StandardClick, True)
        SetStyle(ControlStyles.StandardDoubleClick, True)
        ' UserPaint lets onPaint draw the separator, border and icon over the normal button
        ' painting.
        SetStyle(ControlStyles.UserPaint, True)

        AutoEllipsis = True
        ' This is a shared Control setting, so it applies to every control in the process, not
        ' only this label.
        Control.CheckForIllegalCrossThreadCalls = False
	AutoSize = False
	Padding = New Padding(1, 0, 1, 0)
        Margin = New Padding(0, 2, 0, 2)
        TextAlign = Drawing.ContentAlignment.MiddleLeft
        ' The clear zone and icon positions are computed from Width on each event, so they follow
        ' any later resize.
        Size = New Size(240, 30)

    End Sub
''' <summary>
''' Pressing repaints only inside the clear zone, where the MouseDown state swaps in the pressed
''' icon.
''' </summary>
Private Sub ClipLabel_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        MS = MouseState.MouseDown
        If InClearAct Then
            Refresh()
        End If
    End Sub
    Private Sub ClipLabel_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        If InClearAct Then
            ' Tooltips are cleared first because the label is disposed right after and can no
            ' longer receive MouseLeave.
            CType((Parent.Parent.Parent), ClipBoardContent).Tips.RemoveAll()
Me.Dispose(True)
End If
        MS = MouseState.MouseEnter
        Refresh()
    End Sub
Private Sub ClipLabel_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
	MS = MouseState.MouseEnter
        BackColor = Color.FromArgb(230, 230, 230)
	
	' The tip is placed 2 pixels right of the label, level with its top; with 5 ids in ClipData it
	' reports a count of 5.
	CType((Parent.Parent.Parent), ClipBoardContent).Tips.Show("共有 "& ClipData.Length &" 个对象", sender, sender.width + 2, 0)
End Sub


    ''' <summary>
    ''' Both states are reset so the next entry starts outside the clear zone, and the parent's
    ''' colour replaces the hover grey.
    ''' </summary>
    Private Sub ClipLabel_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        MS = MouseState.MouseNone
        InClearAct = False
        BackColor = Parent.BackColor
        CType((Parent.Parent.Parent), ClipBoardContent).Tips.RemoveAll()
    End Sub

    Private Sub ClipLabel_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        ' The zone is x from Width-20 to Width and y from 0 to 20, so with the default width of
        ' 240 it spans x 220 to 240. Refresh runs only when the pointer crosses the zone boundary,
        ' not on every move.
        If e.X >= Width - 20 AndAlso e.X <= Width AndAlso e.Y <= 20 AndAlso e.Y >= 0 Then
            If InClearAct = False Then
                InClearAct = True
                Refresh()
            End If
        Else
            If InClearAct Then
                InClearAct = False
                Refresh()
            End If
        End If

    End Sub
    
    ''' <summary>
    ''' Base painting runs first; the 18x18 icon is then drawn at Width-18, which keeps it inside
    ''' the 20-pixel clear zone.
    ''' </summary>
    Protected Overrides Sub onPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        With e.Graphics

	.DrawLine(LinePen, 0, Height - 1, Width - 2, Height - 1)
	
            Select Case MS
                Case MouseState.MouseEnter
                    .DrawRectangle(LinePen, 0, 0, Width - 1, Height - 1)
                    If InClearAct = False Then
                        .DrawImage(ClearNone, Width - 18, 0, 18, 18)
                    Else
                        .DrawImage(ClearOn, Width - 18, 0, 18, 18)
                    End If
                Case MouseState.MouseDown
                    .DrawRectangle(LinePen, 0, 0, Width - 1, Height - 1)
                    If InClearAct = False Then
                        .DrawImage(ClearNone, Width - 18, 0, 18, 18)
                    Else
                        .DrawImage(ClearDown, Width - 18, 0, 18, 18)
                    End If
            End Select
        End With
    End Sub

    ''' <summary>
    ''' When CommonUse.SelSty is 0 the selection is replaced by ClipData. Otherwise ClipData is
    ''' appended to the current implied selection, with no duplicate removal. If nothing is selected
    ''' yet, the code falls back to replacing. If the editor does not report OK after setting
    ''' ClipData, the label disposes itself. Any exception is swallowed, leaving whatever selection
    ''' was set before it.
    ''' </summary>
    Private Sub ClipLabel_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick

        Try
            Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor

            If CommonUse.SelSty = 0 Then
                ed.SetImpliedSelection(ClipData)
                If ed.SelectImplied.Status <> PromptStatus.OK Then
                    Me.Dispose()
                Else
                    ed.UpdateScreen()
                End If
            Else
                If ed.SelectImplied.Status = PromptStatus.OK Then
                    ' Current ids come first and ClipData after them in the combined array.
                    Dim tempArray As Autodesk.AutoCAD.DatabaseServices.ObjectId() = ed.SelectImplied.Value.GetObjectIds()
                    Dim templist As New List(Of Autodesk.AutoCAD.DatabaseServices.ObjectId)
                    templist.AddRange(tempArray)
                    templist.AddRange(ClipData)

                    ed.SetImpliedSelection(templist.ToArray)
                    ed.UpdateScreen()
                Else
                    ed.SetImpliedSelection(ClipData)
                    If ed.SelectImplied.Status <> PromptStatus.OK Then
                        Me.Dispose()
                    Else
                        ed.UpdateScreen()
                    End If

                End If

            End If
        Catch ex As System.Exception

        End Try
    End Sub
End Class
''' <summary>
''' Panel whose header strip and border come from OnPaintBackground and whose text comes from
''' OnPaint.
''' </summary>
Public Class TitleLabel
	Inherits Panel

	Private MyText1 As String
	''' <summary>
	''' The text is kept in MyText1 rather than the Panel's Text, and setting it repaints
	''' immediately.
	''' </summary>
	Property MyText As String
	Get
	Return MyText1
	End Get
	Set(value As String)
		MyText1 = value
		Refresh()
	End Set
	End Property

	Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
	MyBase.OnPaintBackground(pevent)
	Dim G As Graphics = pevent.Graphics
	
	' The bitmap, brush and pen are created and disposed on each background paint. The bitmap
	' tiles with X flipping across a 20-pixel strip inset 1 pixel inside the border.
	Using bk As Bitmap = My.Resources.Resources.bk, TB As New TextureBrush(bk, Drawing2D.WrapMode.TileFlipX), P As New Pen(Color.FromArgb(139, 139, 139))
	G.FillRectangle(TB, 1, 1, Width - 2, 20)
	
	G.DrawRectangle(P,0, 0, Width-1, Height-1)
	End Using
	End Sub
	Protected Overrides Sub OnPaint(E As PaintEventArgs)
	Dim G As Graphics = E.Graphics
	
	MyBase.OnPaint(E)
	
	Dim H As Double = G.MeasureString(MyText1, Font).Height
	
	' Centres the text vertically. With Height 30 and a measured height of 14, y = (30-14)\2 = 8.
	G.DrawString(MyText1, Font, Brushes.Black, 3, (Me.Height - H) \ 2)
	End Sub

	Public Sub New()

		MyBase.New

	End Sub
	
	
	End Class
    ''' <summary>
    ''' RichTextBox that recolours lines as they are edited and offers its own cut/copy/paste
    ''' context menu.
    ''' </summary>
    Public Class ColorTextBox
    Inherits RichTextBox

    '*主要作用是在回车后下一行与上一行颜色一致。
    '*****只支持普通文本。***支持*;不支持/**作为注释的AutoLISP代码
    
#Region "右键菜单"
    ''' <summary>
    ''' Declared WithEvents so the Click and Opening handlers below attach to these items.
    ''' </summary>
    Friend WithEvents CMS As ContextMenuStrip
    Friend WithEvents CopyCode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasteCode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CutCode As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UndoEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RedoEdit As System.Windows.Forms.ToolStripMenuItem

    Public WriteOnly Property Render() As CeMenuStripRenderer
        Set(ByVal value As CeMenuStripRenderer)
            CMS.Renderer = value
        End Set
    End Property
#End Region

#Region "暂停与恢复 控件绘制过程"
    Private Const WM_PAINT As Int32 = &HF

    ''' <summary>
    ''' lockPaint counts nested BeginUpdate calls, and painting resumes only when it returns to 0.
    ''' needPaint records that a paint was held back, so EndUpdate refreshes once.
    ''' </summary>
    Private lockPaint As Int32
    Private needPaint As Boolean

    Private pHelp As New paintHelper

    Public Sub BeginUpdate()
        lockPaint += 1
    End Sub

    Public Sub EndUpdate()
        lockPaint -= 1
        ' Clamped at 0 so a surplus EndUpdate cannot leave the count negative; the next
        ' BeginUpdate then locks again from 0.
        If lockPaint <= 0 Then
            lockPaint = 0
            If needPaint Then
                Me.Refresh()
                needPaint = False
            End If
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            Case WM_PAINT
                If lockPaint <= 0 Then
                    MyBase.WndProc(m)
                Else
                    needPaint = True
                    ' While locked, WM_PAINT gets default window processing through the helper
                    ' instead of the RichTextBox painting, so the text is not redrawn mid-update.
                    pHelp.DefaultWndProc(m)
                End If
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    Private Class paintHelper
        Inherits Control

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub DefaultWndProc(ByRef m As System.Windows.Forms.Message)
            MyBase.DefWndProc(m)
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Set by KeyDown for Enter and read by TextChanged. After Enter the caret is already on the
    ''' new line, so the line above must be recoloured as well.
    ''' </summary>
    Private NeedPreClo As Boolean = False

    Private Structure DoData
        Public Text As String
        Public Line As Long
        Public Sub New(ByVal Text As String, ByVal Line As Long)
            Me.Text = Text
            Me.Line = Line
        End Sub
    End Structure

    Private Sub ColorTextBox_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        '按下键判断是否为回车，为true则keyPress *** TextChanged判断是否执行函数ColoredLine***
        If e.KeyCode = Keys.Enter Then
            NeedPreClo = True
        Else
            NeedPreClo = False
        End If
    End Sub

    Private Sub ColorTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.TextChanged

        Dim caretLine As Int64
        Dim caretIndex As Int64
        Dim tempSe As Int32

        tempSe = Me.SelectionStart

        If Text = Nothing Then
            Exit Sub
        End If
        BeginUpdate()
         caretIndex = sender.SelectionStart

        caretLine = sender.GetLineFromCharIndex(caretIndex)

        If NeedPreClo Then
            ColoredLine(caretLine - 1, tempSe)
        End If
        ColoredLine(caretLine, tempSe)

        EndUpdate()

    End Sub

    Private Sub ChangSpaceColor(ByRef C As Color)
        Select Case C
            Case Color.FromArgb(198, 198, 198)
                C = Color.FromArgb(222, 222, 222)
            Case Color.FromArgb(222, 222, 222)
                C = Color.FromArgb(198, 198, 198)

        End Select

    End Sub

    ''' <summary>
    ''' Returns False for a line index outside the text, otherwise True. Passes run in order: the
    ''' whole line green for a leading ';', else the whole line reset to black, keywords red,
    ''' numeric parts teal, quoted text dark red. Later passes override earlier ones, so numbers
    ''' inside quotes end up in the string colour.
    ''' </summary>
    Public Function ColoredLine(ByVal CurLine As Int64, ByVal S As Integer, Optional ByVal NeedSe As Boolean = True) As Boolean
        '颜色化指定行CurLine
        '由快速分析法改进的文本分析法 显示最小单元:数值、文字、注解
        '检查行数
        If CurLine < 0 Then Return False
        If CurLine > Lines.Length - 1 Then Return False

        With Me

            Dim tempLong As Int32 = .Lines(CurLine).Length
            Dim tempFCI As Int32 = .GetFirstCharIndexFromLine(CurLine)
            Dim tempSelect As Int64
            Dim tempstr As String
            Dim tempALLSTR() As String
            Dim arr() As String
            Dim tempi As Integer
            Dim tempI6 As Integer
            Dim ex As Exception
            Dim T As Integer

            Try
                tempSelect = tempLong + tempFCI
            Catch ex
                tempSelect = tempFCI
                tempLong = 0
            End Try

            ' With NeedSe False the caret is left at the end of this line instead of at S.
            If NeedSe = False Then S = tempSelect

            tempstr = .Text

            Try
                ' Only a ';' in the first column marks a comment line. The nested BeginUpdate just
                ' raises the lock count, so an outer lock stays in force.
                If tempstr.Substring(tempFCI, tempLong).StartsWith(";") Then
                    .BeginUpdate()
                    .Select(tempFCI, tempLong)
                    .SelectionColor = Color.FromArgb(0, 128, 0)
                    .SelectionFont = Me.Font
                    .SelectionBackColor = .BackColor
                    .Select(S, 0)
                    .SelectionColor = Color.Black
                    .EndUpdate()
                    Return True
                End If
            Catch ex
                '错误
            End Try

            Dim cMeans() As String = New String() {"DELAY", "GRAPHSCR", "RESUME", "RSCRIPT", "TEXTSCR", "SCRIPT", "VSLIDE"}
            ' The line is reset to black first so colours from earlier edits of this line do not
            ' linger.
            .Select(tempFCI, tempLong)
            .SelectionColor = Color.Black
            .SelectionFont = Me.Font
            .Select(S, 0)
            .SelectionColor = Color.Black

            ' Uppercasing makes keyword matching case-insensitive. Empty entries are kept so that
            ' each token advances tempFCI by its length plus one for its space. In "DELAY 100",
            ' DELAY is coloured at offset 0 and 100 is checked at offset 6.
            tempstr = UCase(tempstr.Substring(tempFCI, tempLong))
            tempALLSTR = tempstr.Split(New String() {" "}, StringSplitOptions.None)
            '分析语法  开始分析文本
            For tempi = 0 To tempALLSTR.Length - 1
                '有效内置命令
                If Array.IndexOf(cMeans, tempALLSTR(tempi)) >= 0 Then
                    .Select(tempFCI, tempALLSTR(tempi).Length)
                    .SelectionColor = Color.Red
                    .SelectionLength = 0
                    .SelectionColor = Color.Black
                    .SelectionBackColor = Me.BackColor
                    tempFCI = tempFCI + tempALLSTR(tempi).Length + 1
                    Continue For
                End If
                '分析数学值
                arr = tempALLSTR(tempi).Split(New Char() {","c})
                If arr.Length = 0 Then
                    tempFCI = tempFCI + tempALLSTR(tempi).Length + 1
                    Continue For
                Else
                    ' Comma-separated parts such as "1,2" are tested one at a time. Each part
                    ' advances by its length plus one, so "1,2" moves tempFCI 4 places, the same
                    ' as the token length plus its trailing space.
                    For tempI6 = 0 To arr.Length - 1
                        If IsNumeric(arr(tempI6)) Then
                            .Select(tempFCI, arr(tempI6).Length)
                            .SelectionColor = Color.FromArgb(43, 145, 175)
                            .SelectionLength = 0
                            .SelectionColor = Color.Black
                            .SelectionBackColor = Me.BackColor
                        End If
                        tempFCI = tempFCI + arr(tempI6).Length + 1
                    Next
                End If
            Next
            ' After splitting on double quotes, the odd-indexed pieces lie inside quotes. tempFCI
            ' starts just past the first quote, and each selection begins one character earlier
            ' and spans two extra characters, so both quotes are included. For A"bc"D the coloured
            ' range is "bc" with its quotes. A lone unclosed quote leaves only two pieces, so
            ' nothing is coloured.
            Dim tempSTRs() As String = tempstr.Split(New String() {""""}, StringSplitOptions.None)
            tempFCI = .GetFirstCharIndexFromLine(CurLine) + tempSTRs(0).Length + 1
            For T = 1 To tempSTRs.Length - 2 Step 2

                .Select(tempFCI - 1, tempSTRs(T).Length + 2)
                .SelectionColor = Color.FromArgb(163, 21, 21)
                .SelectionLength = 0
                .SelectionColor = Color.Black
                .SelectionBackColor = Me.BackColor
                ' This moves past the closing quote; the next step moves past the following
                ' unquoted piece and the next opening quote.
                tempFCI = tempFCI + tempSTRs(T).Length + 1

                Try
                    tempFCI = tempFCI + tempSTRs(T + 1).Length + 1

                Catch ex
                    '错误*****
                End Try
            Next
            ' The caret is restored with an empty selection, and the typing colour is reset so new
            ' input does not inherit a highlight.
            .Select(S, 0)

            .SelectionColor = Color.Black
            .SelectionBackColor = .BackColor
            
        End With

        Return True
    End Function

    ''' <summary>
    ''' Builds the context menu in code. The Undo and Redo items are added but hidden.
    ''' </summary>
    Sub New()

        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        WordWrap = False
        AllowDrop = False
        ScrollBars = RichTextBoxScrollBars.ForcedBoth '启用滚动条

        CMS = New System.Windows.Forms.ContextMenuStrip
        CopyCode = New System.Windows.Forms.ToolStripMenuItem
        PasteCode = New System.Windows.Forms.ToolStripMenuItem
        CutCode = New System.Windows.Forms.ToolStripMenuItem
        UndoEdit = New System.Windows.Forms.ToolStripMenuItem
        RedoEdit = New System.Windows.Forms.ToolStripMenuItem

        '
        'CMS
        '
        Me.CMS.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CutCode, Me.CopyCode, Me.PasteCode, Me.RedoEdit, Me.UndoEdit})
        Me.CMS.Name = "CMS"
        Me.CMS.Size = New System.Drawing.Size(101, 70)
        '
        'CutCode
        '
        Me.CutCode.Name = "CutCode"
        Me.CutCode.Size = New System.Drawing.Size(152, 22)
        Me.CutCode.Text = "剪切"
        Me.CutCode.ShortcutKeys = (CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys))
        '
        'CopyCode
        '
        Me.CopyCode.Name = "CopyCode"
        Me.CopyCode.Size = New System.Drawing.Size(152, 22)
        Me.CopyCode.Text = "复制"
        Me.CopyCode.ShortcutKeys = (CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys))
        '
        'PasteCode
        '
        Me.PasteCode.Name = "PasteCode"
        Me.PasteCode.Size = New System.Drawing.Size(152, 22)
        Me.PasteCode.Text = "粘贴"
        Me.PasteCode.ShortcutKeys = (CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys))
        '
        'UndoEdit
        '
        Me.UndoEdit.Name = "UndoEdit"
        Me.UndoEdit.Size = New System.Drawing.Size(152, 22)
        Me.UndoEdit.Text = "撤销"
        Me.UndoEdit.ShortcutKeys = (CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Z), System.Windows.Forms.Keys))
        Me.UndoEdit.Visible = False
        '
        'RedoEdit
        '
        Me.RedoEdit.Name = "RedoEdit"
        Me.RedoEdit.Size = New System.Drawing.Size(152, 22)
        Me.RedoEdit.Text = "重做"
        Me.RedoEdit.ShortcutKeys = (CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Y), System.Windows.Forms.Keys))
        Me.RedoEdit.Visible = False

        Me.ContextMenuStrip = CMS
    End Sub

    ''' <summary>
    ''' Recolours every line under a single lock. Each call passes S as 0, so the caret ends at the
    ''' start of the text.
    ''' </summary>
    Friend Sub RefreshColor()
        BeginUpdate()
        For I As Int32 = 0 To Lines.Length - 1
            ColoredLine(I, 0)
        Next
        EndUpdate()
    End Sub


    Private Sub CutCode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CutCode.Click
        Cut()
    End Sub

    Private Sub CopyCode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyCode.Click
        Copy()
    End Sub

    ''' <summary>
    ''' Recolours from the line above the paste start through the line holding the caret after
    ''' pasting, plus the line after it. Indexes outside the text just return False. NeedSe False
    ''' leaves the caret at each line's end, so the final Select puts it back at the end of the
    ''' pasted text.
    ''' </summary>
    Private Sub PasteCode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PasteCode.Click
        BeginUpdate()
        Dim tempL As Int64
        tempL = Me.GetLineFromCharIndex(SelectionStart)
        Paste()
        Dim endL As Int32 = SelectionStart
        ColoredLine(GetLineFromCharIndex(endL) + 1, endL, False)
        For I As Int64 = tempL - 1 To GetLineFromCharIndex(endL)
            ColoredLine(I, endL, False)
        Next I
        EndUpdate()
        Me.Select(endL, 0)
    End Sub


    ''' <summary>
    ''' Cut and Copy are enabled only while text is selected; Paste stays enabled.
    ''' </summary>
    Private Sub CMS_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles CMS.Opening
        If SelectionLength = 0 Then
            CutCode.Enabled = False
            CopyCode.Enabled = False
        Else
            CutCode.Enabled = True
            CopyCode.Enabled = True
        End If
    End Sub

End Class
