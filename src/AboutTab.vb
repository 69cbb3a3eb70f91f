Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' 设置与关于。页 0 显示，1 操作，2 主题，3 关于。每项改动即写入注册表并用于正在运行的标签栏。
''' </summary>
Public Class AboutTab
    Inherits System.Windows.Forms.Form

    Friend WithEvents AboutTabControl As CeTabControl
    Friend WithEvents CloseMe As CeButton
    Friend WithEvents ThemeApply As CeButton
    Friend WithEvents ThemeReset As CeButton
    Friend WithEvents ColorApply As CeButton
    ''' <summary>
    ''' ThemeName, ThemeColor and BackClr are read only by the click handlers of the theme page, and
    ''' their starting text comes from the registry or from Com.
    ''' </summary>
    Friend ThemeName As CeTextbox
    Friend ThemeColor As CeTextbox
    Friend BackClr As CeTextbox

    ''' <summary>
    ''' The constructor builds every control in code. Each check box starts from the live value in
    ''' Com, Com.TP or MouseMenuMod, so it shows what the running tab bar is using. The two
    ''' exceptions are read from the registry.
    ''' </summary>
    Public Sub New()
        Me.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Text = "DuoTab设置"
        Me.ClientSize = New Size(420, 340)
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen

        ' This must exist before the first NewPage call, because NewPage adds each page to it.
        AboutTabControl = New CeTabControl
        AboutTabControl.Location = New Point(6, 6)
        AboutTabControl.Size = New Size(408, 296)

        '显示
        Dim P0 As FlowLayoutPanel = NewPage("显示")
        AddFlag(P0, "SHOWTHUM", "悬停时显示缩略图", Com.TP.IsShowThum)
        AddFlag(P0, "SHOWICON", "显示文件图标", Com.TP.IsShowFileIcon)
        AddFlag(P0, "SHOWVER", "显示文件版本图标", Com.TP.ShowVer)
        AddFlag(P0, "WHITE", "标签文字用白色", Com.TP.IsWhite)
        AddFlag(P0, "ShortLab", "缩短标签以适应宽度", Com.TP.ShortLab)
        AddFlag(P0, "HideExtension", "隐藏扩展名", Com.TP.HideExtension)
        AddFlag(P0, "ONEHIDE", "只有一个文件时隐藏标签栏", Com.TP.OneHide)
        AddFlag(P0, "HideMenu", "隐藏菜单和扩展按钮栏", Com.TP.HideMenu)
        AddFlag(P0, "ShowMenuAni", "菜单动画", Com.TP.ShowMenuAni)

        '操作
        Dim ReG As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll")
        Dim P1 As FlowLayoutPanel = NewPage("操作")
        AddFlag(P1, "USEHOTKEY", "启用快捷键", Com.UseHotKey)
        AddFlag(P1, "MidClose", "中键单击关闭文件", Com.TP.MidClose)
        AddFlag(P1, "SaveBak", "保存时备份文件", Com.TP.SaveBak)
        AddFlag(P1, "UseMM", "启用鼠标菜单", MouseMenuMod.UseMM)
        ' These two are read from the registry where they are used.
        AddFlag(P1, "SaveOrNotInNewProcess", "在新进程打开前直接保存", ReG.GetValue("SaveOrNotInNewProcess") = "1")
        ' BASEST falls back to 0 when the value is absent, so the box then starts unchecked.
        AddFlag(P1, "BASEST", "基座模式（重启AutoCAD后生效）", ReG.GetValue("BASEST", 0) = 1)

        '主题
        Dim P2 As FlowLayoutPanel = NewPage("主题")
        Dim L1 As New Label
        L1.Text = "图标主题（DEFAULT为默认）"
        L1.AutoSize = True
        P2.Controls.Add(L1)
        ThemeName = New CeTextbox
        ThemeName.Width = 180
        ' When THEMEICO is absent the box shows DEFAULT, the same word that ThemeApply_Click
        ' treats as a request to reset.
        ThemeName.Text = CStr(ReG.GetValue("THEMEICO", "DEFAULT"))
        P2.Controls.Add(ThemeName)
        ThemeApply = NewButton("应用")
        P2.Controls.Add(ThemeApply)
        ThemeReset = NewButton("默认")
        P2.Controls.Add(ThemeReset)
        ' Each flow break ends a row, so the icon theme, the theme colour and the background
        ' colour each sit on their own row.
        P2.SetFlowBreak(ThemeReset, True)
        Dim L2 As New Label
        L2.Text = "主题色（R,G,B,W）"
        L2.AutoSize = True
        P2.Controls.Add(L2)
        ThemeColor = New CeTextbox
        ThemeColor.Width = 180
        ' This shows the four values from Com that are in use now, not the stored THEME text.
        ThemeColor.Text = Com.C_R & "," & Com.C_G & "," & Com.C_B & "," & Com.C_W
        P2.Controls.Add(ThemeColor)
        P2.SetFlowBreak(ThemeColor, True)
        Dim L3 As New Label
        L3.Text = "背景色（R,G,B）"
        L3.AutoSize = True
        P2.Controls.Add(L3)
        BackClr = New CeTextbox
        BackClr.Width = 180
        ' When BACKCLR is absent the box is empty, and ColorApply_Click refuses to save until it
        ' holds three numbers.
        BackClr.Text = CStr(ReG.GetValue("BACKCLR", ""))
        P2.Controls.Add(BackClr)
        ColorApply = NewButton("保存")
        P2.Controls.Add(ColorApply)
        ReG.Close()

        '关于
        Dim P3 As New TabPage("关于")
        Dim Ver As New Label
        Ver.Location = New Point(8, 8)
        Ver.Size = New Size(380, 40)
        Ver.Text = "DuoTab 版本 " & My.Application.Info.Version.ToString & vbCrLf & "编译时间 " & My.Resources.BuildTime
        P3.Controls.Add(Ver)
        Dim Log As New CeTextbox
        Log.Multiline = True
        Log.ReadOnly = True
        Log.ScrollBars = ScrollBars.Vertical
        Log.Location = New Point(8, 52)
        Log.Size = New Size(380, 206)
        Log.Text = My.Resources.DouTabChangelog
        P3.Controls.Add(Log)
        AboutTabControl.TabPages.Add(P3)

        ' The tab control ends at y 302 (6 + 296), so the button sits below it at y 308. It is
        ' right-aligned: 334 + 75 = 409, inside the 420-wide client area.
        CloseMe = NewButton("关闭")
        CloseMe.Location = New Point(334, 308)
        Me.Controls.Add(AboutTabControl)
        Me.Controls.Add(CloseMe)
        ' Pressing Esc closes the form through the same button.
        Me.CancelButton = CloseMe
    End Sub

    ''' <summary>
    ''' Each call adds a new page after the earlier ones and returns its fill-docked flow panel.
    ''' Callers place their controls in that panel, and the flow panel positions them.
    ''' </summary>
    Private Function NewPage(ByVal Title As String) As FlowLayoutPanel
        Dim Pg As New TabPage(Title)
        Dim Fl As New FlowLayoutPanel
        Fl.Dock = DockStyle.Fill
        Fl.FlowDirection = FlowDirection.LeftToRight
        Fl.Padding = New Padding(6)
        Pg.Controls.Add(Fl)
        AboutTabControl.TabPages.Add(Pg)
        Return Fl
    End Function

    ''' <summary>
    ''' Only the size and text are set. The caller either adds the button to a flow panel or gives
    ''' it a location.
    ''' </summary>
    Private Function NewButton(ByVal Txt As String) As CeButton
        Dim B As New CeButton
        B.Size = New Size(75, 23)
        B.Text = Txt
        Return B
    End Function

    ''' <summary>
    ''' One check box per setting; Tag is the registry value name.
    ''' </summary>
    Private Sub AddFlag(ByVal Pa As FlowLayoutPanel, ByVal Na As String, ByVal Txt As String, ByVal V As Boolean)
        Dim C As New CeCheckBox
        C.Text = Txt
        C.Tag = Na
        ' At a width of 380 a box nearly spans the page, so each flag takes a row of its own.
        C.Size = New Size(380, 22)
        ' Checked is set before the handler is attached, so seeding the box neither writes to the
        ' registry nor changes the running bar.
        C.Checked = V
        AddHandler C.CheckedChanged, AddressOf Flag_CheckedChanged
        Pa.Controls.Add(C)
    End Sub

    ''' <summary>
    ''' The writable key is opened and closed on every change. The stored kind follows V: an Integer
    ''' becomes a DWORD and a String becomes a string value.
    ''' </summary>
    Private Sub SaveSet(ByVal Na As String, ByVal V As Object)
        Dim ReG As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll", True)
        ReG.SetValue(Na, V)
        ReG.Close()
    End Sub

    ''' <summary>
    ''' One handler serves every flag box. It first stores the new state under the box's Tag and
    ''' then applies it to the running objects. SaveOrNotInNewProcess and BASEST have no Case, so
    ''' they are only stored.
    ''' </summary>
    Private Sub Flag_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim B As Boolean = sender.Checked
        ' Stored as 1 or 0, as Ining does.
        SaveSet(sender.Tag, IIf(B, 1, 0))
        With Com.TP
            Select Case CStr(sender.Tag)
                Case "SHOWTHUM"
                    .IsShowThum = B
                Case "SHOWICON"
                    .IsShowFileIcon = B
                    ' Every tab button is switched to the new display style before ReLabel
                    ' recomputes the widths.
                    For Each tbn As ToolstripButtonWithCloseButton In .DocsPanels.Items
                        If B Then tbn.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText Else tbn.DisplayStyle = ToolStripItemDisplayStyle.Text
                    Next
                    ReLabel()
                Case "SHOWVER"
                    .ShowVer = B
                    .DocsPanels.Refresh()
                Case "WHITE"
                    .IsWhite = B
                    For Each tbn As ToolstripButtonWithCloseButton In .DocsPanels.Items
                        If B Then tbn.ForeColor = Color.White Else tbn.ForeColor = Color.Black
                    Next
                    .DocsPanels.Refresh()
                Case "ShortLab"
                    .ShortLab = B
                    ReLabel()
                Case "HideExtension"
                    .HideExtension = B
                    ReLabel()
                Case "ONEHIDE"
                    .OneHide = B
                    ' Same rule as DocsPanels_ItemRemoved.
                    If Not (Com.IsBase OrElse Com.Unistalled) Then Com.DTP.Visible = Not (B AndAlso .DocsPanels.Items.Count <= 1)
                Case "HideMenu"
                    ' As the Ctrl+` hotkey does.
                    .HideMenu = B
                    .MenuBa.Visible = Not B
                    .ExtraCMD.Visible = Not B
                Case "ShowMenuAni"
                    .ShowMenuAni = B
                Case "USEHOTKEY"
                    Com.UseHotKey = B
                    ' The hook is installed or removed at once, keeping it in step with
                    ' Com.UseHotKey.
                    If B Then Com.SetHook() Else Com.UnHook()
                Case "MidClose"
                    .MidClose = B
                Case "SaveBak"
                    .SaveBak = B
                Case "UseMM"
                    ' As the Alt+` hotkey does.
                    MouseMenuMod.UseMM = B
                    Try
                        ' When the menu is turned off, the inner Try lets a missing current menu
                        ' pass, so CurrentMM is still cleared. The outer Try also covers
                        ' SelectChange.
                        If Not B Then
                            Try
                                MouseMenuMod.CurrentMM.Hide()
                            Catch ex As Exception
                            End Try
                            MouseMenuMod.CurrentMM = Nothing
                        Else
                            MouseMenuMod.SelectChange(Nothing, Nothing, True)
                        End If
                    Catch ex As Exception
                    End Try
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Recomputes the tab labels as Tbn_HTextChange does.
    ''' </summary>
    Private Sub ReLabel()
        With Com.TP
            Try
                ' The available width is the panel width less its right padding, divided evenly.
                ' For example, 800 wide with padding 40 and 4 tabs gives 190. With no tabs the
                ' division throws, the loop is skipped, and Refresh still runs.
                .Averagewidth = (.DocsPanels.Width - .DocsPanels.Padding.Right) \ .DocsPanels.Items.Count
                For Each tbn As ToolstripButtonWithCloseButton In .DocsPanels.Items
                    ' Each button is resized only after Averagewidth holds the new share.
                    tbn.ValuedWidth()
                Next
            Catch ex As Exception
            End Try
            .DocsPanels.Refresh()
        End With
    End Sub

    Private Sub ThemeApply_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ThemeApply.Click
        Dim Na As String = ThemeName.Text.Trim
        ' After trimming, an empty name or DEFAULT in any letter case means reset.
        If Na = "" OrElse UCase(Na) = "DEFAULT" Then
            ThemeReset_Click(sender, e)
            Exit Sub
        End If
        ' A theme that fails to load falls back to the reset state, as IniThemeICO does.
        If ThemeClass.SetTheme(Na) Then
            ' The name is stored only after the theme has loaded, so a bad name never persists.
            SaveSet("THEMEICO", Na)
        Else
            ThemeClass.ResetTheme()
            SaveSet("THEMEICO", "DEFAULT")
            ThemeName.Text = "DEFAULT"
            MsgBox("无法加载主题" & Chr(34) & Na & Chr(34) & "，已恢复默认主题。", MsgBoxStyle.Information, "主题")
        End If
        ' As DocumentsTabPanel_Load sets them after IniThemeICO; the renderer draws the rest from Com.
        Com.TP.WorkGroup.Image = Com.WG(0)
        ' The renderer is set again after the workgroup image, then the whole bar is redrawn with
        ' the new images.
        Com.TP.SetRenderer()
        Com.TP.Refresh()
    End Sub

    ''' <summary>
    ''' This is also the path ThemeApply_Click takes for an empty or DEFAULT name. It runs the same
    ''' steps as the failed-load fallback, but without the message.
    ''' </summary>
    Private Sub ThemeReset_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ThemeReset.Click
        ThemeClass.ResetTheme()
        SaveSet("THEMEICO", "DEFAULT")
        ThemeName.Text = "DEFAULT"
        Com.TP.WorkGroup.Image = Com.WG(0)
        Com.TP.SetRenderer()
        Com.TP.Refresh()
    End Sub

    Private Sub ColorApply_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ColorApply.Click
        ' Only the first four theme parts and the first three background parts are read, so
        ' "1,0.5,0.5,1" gives four Singles. Too few parts, text that is not a number, or a colour
        ' part outside 0 to 255 throws inside the Try.
        Dim S() As String = ThemeColor.Text.Split(",")
        Dim B() As String = BackClr.Text.Split(",")
        Dim TH(3) As Single, Clr As Color
        ' Converted as DocumentsTabPanel_Load converts THEME and BACKCLR, so what is kept loads again.
        Try
            For i As Integer = 0 To 3
                TH(i) = CSng(S(i))
            Next
            Clr = Color.FromArgb(CInt(B(0)), CInt(B(1)), CInt(B(2)))
        Catch ex As Exception
            MsgBox("主题色为四个、背景色为三个（0~255）以英文逗号分隔的数字。", MsgBoxStyle.Information, "颜色")
            Exit Sub
        End Try
        ' Com changes only after both texts have parsed, so a bad entry leaves the colours and the
        ' registry untouched.
        Com.C_R = TH(0) : Com.C_G = TH(1) : Com.C_B = TH(2) : Com.C_W = TH(3)
        ' Same formats as Ining.
        SaveSet("THEME", Com.C_R & "," & Com.C_G & "," & Com.C_B & "," & Com.C_W)
        ' The stored text comes from the parsed Color, so " 30,40,50" is saved as "30,40,50".
        SaveSet("BACKCLR", Clr.R & "," & Clr.G & "," & Clr.B)
        ' Applied as DocumentsTabPanel_Load applies BACKCLR.
        With Com.TP
            .TableLayoutPanel1.BackColor = Clr
            .DocsPanels.BackColor = Clr
            .MenuBa.BackColor = Clr
            .ExtraCMD.BackColor = Clr
        End With
        ' Com.BBclr is set to the same colour as the four panels.
        Com.BBclr = Clr
    End Sub

    Private Sub CloseMe_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CloseMe.Click
        Me.Close()
    End Sub

End Class
