' Handles the document tab strip's context menu, tab reordering by drag and drop, and the
' control's start-up from the add-in's registry key. The right-clicked tab (MenuTbn) decides
' whether a menu action targets that one document or every chosen tab, and Rmenu_Opening hides
' items for a multi-selection that Rmenu_Closing shows again. A drag is only honoured when DragTbn
' is set; a drop builds a fresh button carrying the dragged tab's Tag, inserts it at the target
' position and disposes the old one. AniTimer and AniStep are shared by the menu fade and the
' workgroup blink. Load reads back the flags that Ining writes, and on first run disables the
' strips until Ining has run.
Option Explicit On
Imports Autodesk.AutoCAD.ApplicationServices

Partial Public Class DocumentsTabPanel
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' If the right-clicked tab is not part of a multi-selection, only its document is closed;
    ''' otherwise every chosen tab is. A name containing ":" is taken as a file on disk and is
    ''' closed with save under its own name, after an optional backup. Other documents get a queued
    ''' "close " command instead of a direct save.
    ''' </summary>
    Private Sub CloseMeExit_Click(sender As Object, e As EventArgs) Handles CloseMeExit.Click

        If MenuTbn IsNot Nothing Then
            If Not MenuTbn.Choosed Then
                Dim dwg As Document = MenuTbn.Tag.doc
                If dwg.Name.Contains(":") Then
                    Try
                        If SaveBak Then SaveABak(dwg.Name)
                        dwg.CloseAndSave(dwg.Name)
                    Catch ex As Exception
                        ' If the backup or the save throws, the document is still closed, through
                        ' the host's command line.
                        dwg.SendStringToExecute("close ", True, False, False)
                    End Try
                Else
                    dwg.SendStringToExecute("close ", True, False, False)
                End If
            Else
                ' The chosen tabs are copied out first, so the close loop does not enumerate
                ' DocsPanels.Items while documents are being closed.
                Dim AllChoose(-1) As ToolstripButtonWithCloseButton
                For Each T As ToolstripButtonWithCloseButton In DocsPanels.Items
                    If T.Choosed Then
                        ' The array grows by one for each hit. From AllChoose(-1), with length 0,
                        ' ReDim to (0 To 0) gives length 1, and the tab goes into index 0.
                        ReDim Preserve AllChoose(0 To AllChoose.Length)
                        AllChoose(AllChoose.Length - 1) = T
                    End If
                Next
                For i = 0 To AllChoose.Length - 1
                    Dim T As ToolstripButtonWithCloseButton = AllChoose(i)
                    If T.Tag.doc.name.ToString.Contains(":") Then
                        Try
                            Dim dwg As Document = T.Tag.doc
                            If SaveBak Then SaveABak(dwg.Name)
                            dwg.CloseAndSave(dwg.Name)
                        Catch ex As Exception
                            T.Tag.doc.SendStringToExecute("close ", True, False, False)
                        End Try
                    Else
                        T.Tag.doc.SendStringToExecute("close ", True, False, False)
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Uses the same single-tab or multi-selection rule as CloseMeExit_Click, but closes without
    ''' saving and without a backup.
    ''' </summary>
    Private Sub DisCardMeExit_Click(sender As Object, e As EventArgs) Handles DisCardMeExit.Click
        If MenuTbn IsNot Nothing Then
            If Not MenuTbn.Choosed Then
                Dim dwg As Document = MenuTbn.Tag.doc
                dwg.CloseAndDiscard()
            Else
                Dim AllChoose(-1) As ToolstripButtonWithCloseButton
                For Each T As ToolstripButtonWithCloseButton In DocsPanels.Items
                    If T.Choosed Then
                        ReDim Preserve AllChoose(0 To AllChoose.Length)
                        AllChoose(AllChoose.Length - 1) = T
                    End If
                Next
                For i = 0 To AllChoose.Length - 1
                    Dim T As ToolstripButtonWithCloseButton = AllChoose(i)
                    Dim dwg As Document = T.Tag.doc
                    dwg.CloseAndDiscard()
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' MenuTbn must already be set here. For a single tab, the path-based items are enabled only
    ''' when the document name contains ":", CloseOthers needs at least two tabs, and the lock and
    ''' icon items label the opposite of the tab's current state. For a multi-selection, the
    ''' per-document items are hidden, and Rmenu_Closing restores them.
    ''' </summary>
    Private Sub Rmenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Rmenu.Opening
        If Not MenuTbn.Choosed Then
            If CStr(MenuTbn.Tag.doc.name).Contains(":") Then
                ShowInDirs.Enabled = True
                OpenInNewProcess.Enabled = True
                CopyToSys.Enabled = True
                MakeABak.Enabled = True
                PasteToSTicks.Enabled = True
                SendMeTo.Enabled = True
            Else
                ShowInDirs.Enabled = False
                OpenInNewProcess.Enabled = False
                CopyToSys.Enabled = False
                MakeABak.Enabled = False
                PasteToSTicks.Enabled = False
                SendMeTo.Enabled = False
            End If
            If MenuTbn.CloseLock Then
                LockMe.Text = My.Resources.Unlock
            Else
                LockMe.Text = My.Resources.Lock
            End If
            If DocsPanels.Items.Count = 1 Then
                CloseOthers.Enabled = False
            Else
                CloseOthers.Enabled = True
            End If
            If IsShowFileIcon Then
                OnlyICON.Enabled = True
                ' When the tab currently shows only its image, the item offers icon-and-text, and
                ' otherwise it offers icon-only.
                If MenuTbn.DisplayStyle = ToolStripItemDisplayStyle.Image Then
                    OnlyICON.Text = My.Resources.IconAndText
                Else
                    OnlyICON.Text = My.Resources.OnlyIcon
                End If
            Else
                OnlyICON.Enabled = False
            End If
        Else
            ShowInDirs.Visible = False
            SaveMeAs.Visible = False
            CopyToSys.Visible = False
            OnlyICON.Visible = False
            OpenInNewProcess.Visible = False
            MakeABak.Visible = False
            PasteToSTicks.Enabled = True
            TS3.Visible = False
            TS2.Visible = False
            TS5.Visible = False
            CloseOthers.Visible = False
            ' Opening the menu over a multi-selection clears any pending drag tab, so a later drop
            ' over the strip is refused.
            DragTbn = Nothing
            MoreDwgs.Visible = False
            SendMeTo.Visible = False
            LockMe.Visible = False
        End If
        ' The fade starts the menu at 0.1 opacity. Every 10 ms tick adds 0.1 and moves the menu
        ' down 1 px, for 10 ticks, so it ends 10 px lower than where it opened.
        If ShowMenuAni Then
            Try
                ' The previous animation timer is disposed before a new one is made. On the first
                ' opening AniTimer is Nothing, and the exception is ignored.
                AniTimer.Dispose()
            Catch ex As Exception

            End Try
            Rmenu.Opacity = 0.1
            AniTimer = New Timer
            AniTimer.Interval = 10
            AddHandler AniTimer.Tick, AddressOf RmenuFade_Tick
            AniStep = 0
            AniTimer.Start()
        End If
    End Sub
    Private Sub RmenuFade_Tick(sender As Object, e As EventArgs)
        ' The eleventh tick, with AniStep already at 10, only stops the timer; disposal happens on
        ' the next opening or on closing.
        If AniStep >= 10 Then
            AniTimer.Stop()
        Else
            AniStep += 1
            Rmenu.Top += 1
            Rmenu.Opacity += 0.1
        End If
    End Sub
    ''' <summary>
    ''' Shares AniTimer and AniStep with the menu fade, so only one of the two animations can be
    ''' driven at a time.
    ''' </summary>
    Private Sub WorkGroupBlink_Tick(sender As Object, e As EventArgs)
        ' Starting from AniStep = 0, the frames run 1, 2, 3, 2, 1, then frame 0 is shown and the timer
        ' stops.
        If AniStep = 6 Then
            WorkGroup.Image = Com.WG(0)
            AniTimer.Stop()
        Else
            AniStep += 1
            Select Case AniStep
                Case 0
                    WorkGroup.Image = Com.WG(0)
                Case 1, 5
                    WorkGroup.Image = Com.WG(1)
                Case 2, 4
                    WorkGroup.Image = Com.WG(2)
                Case 3
                    WorkGroup.Image = Com.WG(3)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Undoes everything Rmenu_Opening and the related-drawings list changed. It restores the tab's
    ''' checked state from PreCheck, shows the hidden items again, trims appended items, and shrinks
    ''' the region back to the size saved at load.
    ''' </summary>
    Private Sub Rmenu_Closing(sender As Object, e As ToolStripDropDownClosingEventArgs) Handles Rmenu.Closing
        MenuTbn.Checked = PreCheck
        HasLoaddwgs = False
        MoreDwgs.Text = "相关文件"
        ShowInDirs.Visible = True
        SaveMeAs.Visible = True
        OnlyICON.Visible = True
        CopyToSys.Visible = True
        OpenInNewProcess.Visible = True
        MakeABak.Visible = True
        TS3.Visible = True
        TS2.Visible = True
        TS5.Visible = True
        CloseOthers.Visible = True
        MoreDwgs.Visible = True
        SendMeTo.Visible = True
        LockMe.Visible = True
        ' When ShowMenuAni is off no timer was made, and the resulting exception is swallowed.
        Try
            AniTimer.Dispose()
        Catch ex As Exception

        End Try
        Try
            ' dwgsNum is the index of the last related-drawing item appended at the end of the
            ' menu. With dwgsNum = 2 the last three items are removed, and with -1 the loop does
            ' not run.
            For i = 0 To dwgsNum
                Rmenu.Items.RemoveAt(Rmenu.Items.Count - 1)
            Next
        Catch ex As Exception

        Finally
            ' Finally resets the counter even if a removal throws, so the next closing does not
            ' remove fixed items.
            dwgsNum = -1
        End Try
        ' IniRmenuSize is captured in Load, before any items have been appended.
        Rmenu.Region = New Region(New Rectangle(0, 0, IniRmenuSize(0), IniRmenuSize(1)))
    End Sub

    ''' <summary>
    ''' Drags that did not start from a tab leave DragTbn Nothing and get no drop effect, so files
    ''' dragged in from outside are refused. Refresh erases any marker left by a DragOver handler.
    ''' </summary>
    Private Sub Tbn_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles DocsPanels.DragEnter
        DocsPanels.Refresh()
        If DragTbn Is Nothing Then
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Draws a 4×20 reorder marker 2 px left of the hovered tab to show that the drop inserts
    ''' before it. It draws straight to the screen, outside normal painting, so the next Refresh
    ''' removes it.
    ''' </summary>
    Private Sub Tbn_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs)
        If DragTbn Is Nothing Then Exit Sub
        e.Effect = DragDropEffects.Copy
        Dim G As Graphics = DocsPanels.CreateGraphics()
        Dim B As ToolstripButtonWithCloseButton = CType(sender, ToolstripButtonWithCloseButton)
        Dim P As Point = B.Bounds.Location
        P.Offset(-2, 1)

        G.DrawImage(My.Resources.ReOrder, P.X, P.Y, 4, 20)
        G.Dispose()
    End Sub

    Private Sub Tbn_DragLeave(sender As Object, e As System.EventArgs) Handles DocsPanels.DragLeave
        DocsPanels.Refresh()
    End Sub

    ''' <summary>
    ''' i is the dragged tab's index and j is the target's. Dropping a tab on itself (j = i) or on
    ''' its right neighbour (j = i + 1) would leave the order unchanged, so nothing happens.
    ''' </summary>
    Private Sub Tbn_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs)
        Try
            Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
            Dim i As Integer = DocsPanels.Items.IndexOf(DragTbn)
            Dim j As Integer = DocsPanels.Items.IndexOf(CType(sender, ToolStripItem))
            ' The drop counts as a reorder only when the data is exactly one file equal to the
            ' dragged document's name. Any exception falls to the empty Catch, and the drag state
            ' is still cleared below.
            If files.Length = 1 And files(0) = DragTbn.Tag.doc.name Then
                If j <> i AndAlso j <> i + 1 Then
                    ' Worked example with tabs A,B,C: dragging A (i=0) onto C (j=2) inserts a copy
                    ' at 2, giving A,B,A',C, and disposing A leaves B,A',C. Dragging C (i=2) onto
                    ' A (j=0) gives C',A,B,C and then C',A,B.
                    Dim T As New ToolstripButtonWithCloseButton
                    T.AutoToolTip = False
                    ' The copy is wired to the same handlers as the original, so it can be dragged
                    ' and dropped on again.
                    AddHandler T.MouseEnter, AddressOf Tbn_MouseEnter
                    AddHandler T.MouseUp, AddressOf Tbn_MouseUp
                    AddHandler T.MouseDown, AddressOf Tbn_MouseDown
                    AddHandler T.MouseLeave, AddressOf Tbn_MouseLeave
                    AddHandler T.HtextChanged, AddressOf Tbn_HTextChange
                    AddHandler T.MouseHover, AddressOf Tbn_MouseHover
                    AddHandler T.DragOver, AddressOf Tbn_DragOver
                    AddHandler T.DragEnter, AddressOf Tbn_DragEnter
                    AddHandler T.DragLeave, AddressOf Tbn_DragLeave
                    AddHandler T.DragDrop, AddressOf Tbn_DragDrop

                    T.ForeColor = DragTbn.ForeColor
                    T.Text = DragTbn.Text
                    T.HText = DragTbn.HText
                    T.Margin = New Padding(2, 1, 0, 1)
                    ' Tag carries the document (Tag.doc), so the new button stays bound to the
                    ' same drawing.
                    T.Tag = DragTbn.Tag
                    T.Margin = New Padding(0)
                    T.Padding = Com.BTpadding
                    T.DisplayStyle = DragTbn.DisplayStyle
                    T.ActiveDoc = DragTbn.ActiveDoc
                    T.Checked = DragTbn.Checked
                    T.CloseLock = DragTbn.CloseLock
                    DragTbn.Visible = False
                    DocsPanels.Items.Insert(j, T)
                    ' The old button is about to be disposed, so the active-tab reference moves to
                    ' the copy.
                    If T.ActiveDoc Then ActiveTbn = T
                    DragTbn.Dispose()
                End If
            End If
        Catch ex As Exception

        End Try
        ' Cleared on every outcome, so later drags from outside stay refused.
        DragTbn = Nothing
        DocsPanels.Refresh()
    End Sub

    ''' <summary>
    ''' A drop on empty strip space moves the dragged tab to the end. When it is already last (i =
    ''' TC), nothing changes.
    ''' </summary>
    Private Sub DocsPanels_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles DocsPanels.DragDrop
        ' A drop on a tab is the tab's (Mono hands it to the strip).
        Dim OnTab As ToolStripItem = DocsPanels.GetItemAt(DocsPanels.PointToClient(New Point(e.X, e.Y)))
        If OnTab IsNot Nothing Then Tbn_DragDrop(OnTab, e) : Exit Sub
        Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
        Dim TC As Integer = DocsPanels.Items.Count - 1
        Dim i As Integer = DocsPanels.Items.IndexOf(DragTbn)
        If i <> TC Then
            If files.Length = 1 And files(0) = DragTbn.Tag.doc.name Then
                Dim T As New ToolstripButtonWithCloseButton
                T.AutoToolTip = False
                AddHandler T.MouseEnter, AddressOf Tbn_MouseEnter
                AddHandler T.MouseUp, AddressOf Tbn_MouseUp
                AddHandler T.MouseDown, AddressOf Tbn_MouseDown
                AddHandler T.MouseLeave, AddressOf Tbn_MouseLeave
                AddHandler T.HtextChanged, AddressOf Tbn_HTextChange
                AddHandler T.MouseHover, AddressOf Tbn_MouseHover
                AddHandler T.DragOver, AddressOf Tbn_DragOver
                AddHandler T.DragEnter, AddressOf Tbn_DragEnter
                AddHandler T.DragLeave, AddressOf Tbn_DragLeave
                AddHandler T.DragDrop, AddressOf Tbn_DragDrop

                T.ForeColor = DragTbn.ForeColor
                T.Text = DragTbn.Text
                T.HText = DragTbn.HText
                T.Margin = New Padding(2, 1, 0, 1)
                T.Tag = DragTbn.Tag
                T.Margin = New Padding(0)
                T.Padding = Com.BTpadding
                T.DisplayStyle = DragTbn.DisplayStyle
                T.ActiveDoc = DragTbn.ActiveDoc
                T.Checked = DragTbn.Checked
                T.CloseLock = DragTbn.CloseLock
                DragTbn.Visible = False
                ' The copy is appended after the still-present original, and disposing the
                ' original leaves the copy last.
                DocsPanels.Items.Add(T)
                If T.ActiveDoc Then ActiveTbn = T
                DragTbn.Dispose()
            End If
        End If
        DragTbn = Nothing
        DocsPanels.Refresh()
    End Sub

    ''' <summary>
    ''' DocsPanels.DragEnter is handled both here and by Tbn_DragEnter, with the same effect.
    ''' </summary>
    Private Sub DocsPanels_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles DocsPanels.DragEnter
        DocsPanels.Refresh()
        If DragTbn Is Nothing Then
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Over the strip itself, the marker is drawn at the right edge of the last tab (offset Width -
    ''' 1) to show an append.
    ''' </summary>
    Private Sub DocsPanels_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles DocsPanels.DragOver
        If DragTbn Is Nothing Then Exit Sub
        e.Effect = DragDropEffects.Copy
        Dim G As Graphics = DocsPanels.CreateGraphics()
        Dim B As ToolstripButtonWithCloseButton = CType(sender.Items(sender.Items.Count - 1), ToolstripButtonWithCloseButton)
        Dim P As Point = B.Bounds.Location
        P.Offset(B.Width - 1, 1)
        G.DrawImage(My.Resources.ReOrder, P.X, P.Y, 4, 20)
        G.Dispose()

    End Sub


    ''' <summary>
    ''' Runs synchronously from Load and stores the result in Com.FindNewVersion.
    ''' </summary>
    Private Sub CheckUp()
        Com.FindNewVersion = Com.CheckUpdate()
    End Sub

    ''' <summary>
    ''' "DEFAULT" in any letter case keeps the current look. Any other name is applied through
    ''' ThemeClass, and if that fails the theme is reset.
    ''' </summary>
    Private Sub IniThemeICO(ByVal Na As String, ByRef haspen As Boolean)

        If UCase(Na) = "DEFAULT" Then
            Exit Sub
        End If
        If Not ThemeClass.SetTheme(Na) Then
            ThemeClass.ResetTheme()
        End If

    End Sub
    ''' <summary>
    ''' 读回Ining写入的设置；首次运行（尚无SHOWTHUM）时禁用工具条并显示IniApp，由它调用Ining。
    ''' </summary>
    Private Sub DocumentsTabPanel_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Opens the add-in's key under the running product's registry root, with write access.
        Dim ReG As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\" & "AutoCAD Duotab.dll", True)
        ' THEME（即Initialize写的Theme）首次运行时也已存在
        Dim TH() As String = CStr(ReG.GetValue("THEME", "0,0,0,50")).Split(",")
        ' THEME holds four comma-separated numbers, defaulting to "0,0,0,50" when absent.
        Com.C_R = CSng(TH(0)) : Com.C_G = CSng(TH(1)) : Com.C_B = CSng(TH(2)) : Com.C_W = CSng(TH(3))
        ' On first run the display flags below are not read, so the fields keep their initial
        ' values until IniApp and Ining store them.
        If ReG.GetValue("SHOWTHUM") Is Nothing Then
            '首次运行
            DocsPanels.Enabled = False
            MenuBa.Enabled = False
            ExtraCMD.Enabled = False
            NeedInit = True
        Else
            IsShowThum = RegFlag(ReG, "SHOWTHUM", IsShowThum)
            IsShowFileIcon = RegFlag(ReG, "SHOWICON", IsShowFileIcon)
            ShowVer = RegFlag(ReG, "SHOWVER", ShowVer)
            Com.UseHotKey = RegFlag(ReG, "USEHOTKEY", Com.UseHotKey)
            IsWhite = RegFlag(ReG, "WHITE", IsWhite)
            ShortLab = RegFlag(ReG, "ShortLab", ShortLab)
            OneHide = RegFlag(ReG, "ONEHIDE", OneHide)
            MidClose = RegFlag(ReG, "MidClose", MidClose)
            HideExtension = RegFlag(ReG, "HideExtension", HideExtension)
            HideMenu = RegFlag(ReG, "HideMenu", HideMenu)
        End If
        ' These three flags are read on first run as well, each falling back to its field's
        ' current value.
        SaveBak = RegFlag(ReG, "SaveBak", SaveBak)
        ShowMenuAni = RegFlag(ReG, "ShowMenuAni", ShowMenuAni)
        MouseMenuMod.UseMM = RegFlag(ReG, "UseMM", MouseMenuMod.UseMM)
        Dim ThemeIco As String = CStr(ReG.GetValue("THEMEICO", "DEFAULT"))
        ' BACKCLR为"R,G,B"
        Dim BC As String = CStr(ReG.GetValue("BACKCLR", ""))
        ' When Ining has never stored a colour, the designer colours stay.
        If BC <> "" Then
            Dim CL() As String = BC.Split(",")
            Dim Clr As Color = Color.FromArgb(CInt(CL(0)), CInt(CL(1)), CInt(CL(2)))
            TableLayoutPanel1.BackColor = Clr
            DocsPanels.BackColor = Clr
            MenuBa.BackColor = Clr
            ExtraCMD.BackColor = Clr
            Com.BBclr = Clr
        End If
        ' 收藏夹（FavGroup、PasteToTicks）只打开WorkGroupStick，由此创建
        ReG.CreateSubKey("WorkGroupStick").Close()
        ReG.Close()

        ' 右侧留出14px的关闭按钮
        Com.BTpadding = New Padding(0, 0, 15, 0)
        IniThemeICO(ThemeIco, Com.HasRecPen)
        SetRenderer()
        Crashdeal.DropDown = CrashFiles

        ' 文件图标取自系统关联，取不到时用空文件图标
        For Each Ext As String In New String() {".dwg", ".dwt", ".dws", ".dxf"}
            Try
                Com.GetFileIcon(Ext)
            Catch ex As Exception
                FileIcon.Images.Add(Ext, My.Resources.NullFile)
            End Try
        Next
        FileIcon.Images.Add("nullfile", My.Resources.NullFile)

        ' Saved before any related-drawing items are appended, for Rmenu_Closing to restore the
        ' menu region.
        IniRmenuSize = New Integer() {Rmenu.Width, Rmenu.Height}
        LoadCrashfiles()
        LoadExtraButton()
        If HideMenu Then
            MenuBa.Visible = False
            ExtraCMD.Visible = False
        End If
        LoadMMSet()
        CheckUp()
        WorkGroup.Image = Com.WG(0)
        ' The hook is set only when the stored or default setting asks for it.
        If Com.UseHotKey Then Com.SetHook()
        ' IniApp is shown last, after the strips are set up but still disabled; per the summary
        ' above, it ends by calling Ining.
        If NeedInit Then
            Dim IA As New IniApp
            IA.Show()
        End If
    End Sub

    ''' <summary>
    ''' 菜单有无左栏随主题的记忆笔（HasRecPen）；载入时及更换主题后调用。
    ''' </summary>
    Friend Sub SetRenderer()
        ' One renderer instance is shared by every strip and drop-down, so a theme change only
        ' needs this call again.
        Dim Rd As New CeMenuStripRenderer(Com.HasRecPen)
        DocsPanels.Renderer = Rd
        MenuBa.Renderer = Rd
        ExtraCMD.Renderer = Rd
        MainMenu.DropDown.Renderer = Rd
        Rmenu.Renderer = Rd
        CrashFiles.Renderer = Rd
        ExtraEdit.Renderer = Rd
        SysDwg.Renderer = Rd
        RemoteDisk.Renderer = Rd
    End Sub

    ''' <summary>
    ''' 开关值存为1或0，缺省时取Def。
    ''' </summary>
    Private Function RegFlag(ByVal ReG As Microsoft.Win32.RegistryKey, ByVal Na As String, ByVal Def As Boolean) As Boolean
        ' The stored value is compared as a string, so a DWord 1 and a string "1" both read as
        ' True, and any other value as False. With Def True and the value missing, the default 1
        ' becomes "1", which gives True.
        Return CStr(ReG.GetValue(Na, IIf(Def, 1, 0))) = "1"
    End Function

    ''' <summary>
    ''' Writes every display flag and the theme, and resets THEMEICO to "DEFAULT". It then takes the
    ''' background colour from the screen and re-enables the strips that Load disabled on first run.
    ''' </summary>
    Friend Sub Ining()
        Dim ReG As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\" & "AutoCAD Duotab.dll", True)
        ReG.SetValue("SHOWTHUM", IIf(IsShowThum, 1, 0))
        ReG.SetValue("SHOWICON", IIf(IsShowFileIcon, 1, 0))
        ReG.SetValue("SHOWVER", IIf(ShowVer, 1, 0))
        ReG.SetValue("USEHOTKEY", IIf(Com.UseHotKey, 1, 0))
        ReG.SetValue("THEME", Com.C_R & "," & Com.C_G & "," & Com.C_B & "," & Com.C_W)
        ReG.SetValue("WHITE", IIf(IsWhite, 1, 0))
        ReG.SetValue("THEMEICO", "DEFAULT")
        ReG.SetValue("ShortLab", IIf(ShortLab, 1, 0))
        ReG.SetValue("ONEHIDE", IIf(OneHide, 1, 0))
        ReG.SetValue("MidClose", IIf(MidClose, 1, 0))
        ReG.SetValue("HideExtension", IIf(HideExtension, 1, 0))
        ReG.SetValue("HideMenu", IIf(HideMenu, 1, 0))
        ' The control's top-left in screen coordinates. The sampled pixel lies 3 px below its
        ' bottom edge at that same x, and that pixel's colour becomes BACKCLR as "R,G,B".
        Dim P As Point = Me.PointToScreen(Point.Empty)
        Dim bp As New Bitmap(1, 1)
        Dim G As Graphics = Graphics.FromImage(bp)
        Dim B As New System.Drawing.Size(1, 1)
        G.CopyFromScreen(P.X, P.Y + Me.Height + 3, 0, 0, B, CopyPixelOperation.SourceCopy)
        Dim Clr As Color = bp.GetPixel(0, 0)
        TableLayoutPanel1.BackColor = Clr
        DocsPanels.BackColor = Clr
        MenuBa.BackColor = Clr
        ExtraCMD.BackColor = Clr
        Com.BBclr = Clr
        G.Dispose()
        bp.Dispose()
        ReG.SetValue("BACKCLR", Clr.R & "," & Clr.G & "," & Clr.B)

        ReG.Close()
        DocsPanels.Enabled = True
        MenuBa.Enabled = True

        NeedInit = False
        ExtraCMD.Enabled = True
        DocsPanels.Refresh()
    End Sub
    ''' <summary>
    ''' Value names under the CrashDeal subkey, which CreateSubKey opens or creates, are file paths.
    ''' Only names containing ":" whose file exists become menu items, each with its path in Tag.
    ''' </summary>
    Private Sub LoadCrashfiles()
        crashs = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\" & "AutoCAD Duotab.dll", True).CreateSubKey("CrashDeal")
        Dim LL As Int16 = CShort(crashs.GetValueNames.Length)
        ' Without any names there is nothing to offer, so the menu entry is disabled.
        If LL = 0 Then
            Crashdeal.Enabled = False
        ElseIf LL = 1 AndAlso Not crashs.GetValueNames()(0).Contains(":") Then
            ' A single name that is a path is listed by the loop below, as several are.
            Dim V() As String = crashs.GetValueNames()
            If Not V(0).Contains(":") Then
                Crashdeal.Enabled = False
            End If
        Else
            Dim V() As String = crashs.GetValueNames()
            For i = 0 To V.Length - 1
                If V(i).Contains(":") AndAlso IO.File.Exists(V(i)) Then
                    Dim crashItem As ToolStripItem = CrashFiles.Items.Add(FileIO.FileSystem.GetName(V(i)), Nothing)
                    crashItem.ForeColor = Color.Black
                    crashItem.Tag = V(i)
                    AddHandler crashItem.Click, AddressOf crashfilesopen
                End If
            Next
            Crashdeal.Enabled = True
        End If
        crashs.Close()

        ' CrashFiles has two fixed leading items, which is why the item loops start at index 2. A
        ' count of 2 means no file was listed.
        If CrashFiles.Items.Count = 2 Then
            Crashdeal.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Opens every listed file from index 2 on and ignores individual failures. The items are left
    ''' in place, but the entry is disabled.
    ''' </summary>
    Private Sub OpenAllCrashfiles_Click(sender As Object, e As EventArgs) Handles OpenAllCrashfiles.Click
        For i = 2 To CrashFiles.Items.Count - 1
            Try
                Application.DocumentManager.Open(CType(CrashFiles.Items.Item(i).Tag, String), False)
            Catch ex As Exception

            Finally
            End Try
        Next
        Crashdeal.Enabled = False
    End Sub
    ''' <summary>
    ''' The clicked item is disposed whether or not the open succeeds, so it leaves the list. Once
    ''' only the two fixed items remain, the entry is disabled.
    ''' </summary>
    Private Sub crashfilesopen(sender As Object, e As EventArgs)
        Try
            Application.DocumentManager.Open(CType(sender.tag, String), False)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            sender.dispose()
        End Try
        If CrashFiles.Items.Count = 2 Then
            Crashdeal.Enabled = False
        End If
    End Sub

End Class
