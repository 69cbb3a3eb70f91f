' Sets up a multi-document tab bar for AutoCAD when the plug-in loads, registers it for future
' loading in the per-user registry, and wires the document manager's events to a shared tab panel
' held in Com. Initialize checks the version, writes the registry entry, then calls
' DocTabPanelSub. DocTabPanelSub builds the status-bar pane, the palette and the tab panel, and
' hooks create, activate, destroy and quit events. Each hooked event forwards its document or file
' name to Com.TP. A separate CLIPBOARD command shows a clipboard palette whose visibility is saved
' and restored around the last document closing and a new one opening.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Windows

Public Class DuoTab
    Implements IExtensionApplication

    ''' <summary>
    ''' AutoCAD版本信息
    ''' </summary>
    ''' <remarks></remarks>
    Private AcadVer As Single = CSng(Application.Version.Major & "." & Application.Version.Minor)

    Public Sub Initialize() Implements IExtensionApplication.Initialize
        If AcadVer < 17.2 Then
            MsgBox("抱歉，该程序仅支持AutoCAD2009及以上版本。", MsgBoxStyle.Information, "较低的AutoCAD版本")
            Exit Sub
        End If
        Try
            '将dll运行的注册表信息写入
            Dim DEV As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications", True)
            Dim plu As Microsoft.Win32.RegistryKey = DEV.CreateSubKey("AutoCAD DuoTab.dll") '利用dev自动判断是否创建相应应用节点
            ' An absent value comes back as Nothing, which VB compares as equal to an empty
            ' string, so the default theme is written only on first run and a user's theme is
            ' kept.
            If plu.GetValue("Theme") = "" Then
                plu.SetValue("Theme", "0,0,0,50")
            End If
            plu.SetValue("DESCRIPTION", "DuoTab多标签", Microsoft.Win32.RegistryValueKind.String)
            plu.SetValue("LOADCTRLS", 14, Microsoft.Win32.RegistryValueKind.DWord)
            plu.SetValue("LOADER", My.Application.Info.DirectoryPath & "\AutoCAD DuoTab.dll", Microsoft.Win32.RegistryValueKind.String)
            plu.SetValue("MANAGED", 1, Microsoft.Win32.RegistryValueKind.DWord)
            plu.Close()
            DEV.Close()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
        If AcadVer >= 17.2 Then
            Call DocTabPanelSub()
        End If
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
    End Sub

    '添加toolbar的面板，做工具栏
    ''' <summary>
    ''' 生成多文档面板
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DocTabPanelSub()
        ' Setup only proceeds when one document is open at load time; with two or more the user is
        ' asked to restart and nothing is hooked.
        If Application.DocumentManager.Count > 1 Then
            MsgBox("重启AutoCAD以完成安装！", MsgBoxStyle.Information, "提示")
            Exit Sub
        End If

        '读配置文件
        Dim DEV As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications", True)
        ' CheckLoad returns False when the current profile is listed under ProFiles, and in that
        ' case the tab bar is not set up for this profile.
        If CheckLoad(Application.GetSystemVariable("CPROFILE")) = False Then
            DEV.Close()
            Exit Sub
        End If

        DEV.Close()
        '设置状态栏
        Com.ChangeShow.Text = "DuoTab"
        Com.ChangeShow.ToolTipText = "DuoTab加载配置管理"
        Com.ChangeShow.Style = Autodesk.AutoCAD.Windows.PaneStyles.Command
        ' The status-bar pane opens a settings or about dialog on mouse down, so the pane exists
        ' even before the palette is built.
        AddHandler Com.ChangeShow.MouseDown, AddressOf ChangeShow_MouseDown
        Application.StatusBar.Panes.Add(Com.ChangeShow)
        '创建新文件
        AddHandler Application.DocumentManager.DocumentCreateStarted, AddressOf BeforeDocCreat '文件创建之前的预检查
        AddHandler Application.DocumentManager.DocumentCreated, AddressOf DocCreat
        '切换文件
        AddHandler Application.DocumentManager.DocumentActivated, AddressOf DocActive
        '关闭文件
        AddHandler Application.DocumentManager.DocumentDestroyed, AddressOf DocClose
        '退出Auto，值得注意的是，vs的调试中经常出现Autocad不正常退出，而绕过这个事件
        AddHandler Application.QuitWillStart, AddressOf AppQuit

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim ds() As Document = Nothing

        ' The array is sized to the current count, so with one open document it has a single slot,
        ' ds(0), filled by CopyTo.
        ReDim ds(Application.DocumentManager.Count - 1)
        Dim dc As DocumentCollection = Application.DocumentManager
        dc.CopyTo(ds, 0)
        '多文档实体
        Com.TP = New DocumentsTabPanel
        Com.PM = New ProgressMeter
        Com.PM.SetLimit(100)
        '检查可疑文件
        Com.ASFiles = AutoSweeperClass.GetASFile()
        Com.ASHStyle = AutoSweeperClass.GetASStyle()
        ' The folder of the active drawing is swept at load time; index 1 of the result lists
        ' files that could not be handled and index 0 lists files that were, and each non-empty
        ' list is reported in its own message box.
        Dim Sweeped() As String = AutoSweeperClass.FindFileAndTryDel(System.IO.Directory.GetParent(Application.DocumentManager.MdiActiveDocument.Name).FullName, Com.ASFiles)
        If Sweeped(1) <> "" Then
            MsgBox(Sweeped(1) + "这些文件无法自动处理，请手动处理这些文件后点" & Chr(34) & "确定" & Chr(34) & "继续打开文件," & vbLf + "若无法处理，建议你从任务管理其强制关闭cad进程，避免中毒", MsgBoxStyle.Information, "AutoSweeper警告")
        End If
        If Sweeped(0) <> "" Then
            MsgBox(Sweeped(0) + "这些文件被自动处理", MsgBoxStyle.Information, "AutoSweeper确认")
        End If
        ' Registry key names are case-insensitive, so this opens the same plug-in node despite the
        ' different casing.
        DEV = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll", True)
        Com.IsBase = False
        '设置为基酱油~~
        If Com.DTP Is Nothing Then
            Com.DTP = New PaletteSet("已打开的文件")
            Com.DTP.Style = PaletteSetStyles.Snappable
            Com.DTP.DockEnabled = DockSides.Right
            Com.DTP.Add("文件", Com.TP)
            Com.DTP.Dock = DockSides.Right
            ' The palette spans the full working-area width and is 24 pixels high, so it forms a
            ' strip.
            Com.DTP.Size = New Drawing.Size(My.Computer.Screen.WorkingArea.Width, 24)
            '初始化多文档实体，记得要将已经打开的文件初始化。
            If Com.TP.OneHide Then
                Com.DTP.Visible = False
            Else
                Com.DTP.Visible = True
            End If
            Com.TP.IniDocs(ds, doc)
        Else
            ' Reached only if the palette already exists, in which case another call just toggles
            ' its visibility.
            Com.DTP.Visible = Not Com.DTP.Visible
        End If
        '不在理会TheOne的存在了，全部设为基佬算逑
        If DEV.GetValue("BASEST", 0) = 1 Then
            Com.IsBase = True
            Com.TP.OneHide = False
            Com.PureN = New PureNice()
            Com.TP.TableLayoutPanel1.Padding = New Padding(0, 0, 0, 2)
            Com.DTP.Dock = DockSides.None
            Com.DTP.Size = New Size(My.Computer.Screen.WorkingArea.Width, 24)
            ' Removing the palette's only tab frees TP so it can be parented to PureN.
            Com.DTP.Remove(0)
            Com.DTP.Dock = DockSides.Right
            PureSpace.Common.AddPureN()
            Com.PureN.Controls.Add(Com.TP)
            Com.TP.Dock = DockStyle.Fill
            Com.DTP.Visible = False
        End If
        DEV.Close()
    End Sub

    ''' <summary>
    ''' 闭推的热键mdi在pureN中会使控件失去热键响应
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub AppQuit(ByVal sender As Object, ByVal e As EventArgs)
        ' The hotkey hook is released before anything else on quit.
        If Com.UseHotKey Then
            Com.UnHook()
        End If
        ' When uninstalled, HoldInis decides between clearing only LOADER, which keeps the other
        ' settings, and deleting the whole plug-in node.
        If Com.Unistalled Then
            '卸载dll后删除注册表数据
            If Com.HoldInis Then '需要保留配置文件
                Dim plu As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD DuoTab.dll", True)
                plu.SetValue("LOADER", "", Microsoft.Win32.RegistryValueKind.String)
                plu.Close()
            Else
                Dim plu As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications", True)
                plu.DeleteSubKeyTree("AutoCAD DuoTab.dll")
                plu.Close()
            End If
        Else '删除所有非现配置文件的备份数据
            Dim REG As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll")
            If REG IsNot Nothing Then '一般null的措施
                Dim plu As Microsoft.Win32.RegistryKey = REG.OpenSubKey("CrashDeal", True)
                If plu IsNot Nothing Then
                    ' Every value under CrashDeal is removed on a normal quit; the subkey itself
                    ' is kept, and a missing node or subkey is skipped.
                    Try
                        Dim vns() As String = plu.GetValueNames
                        For i As Int16 = 0 To vns.Length - 1
                            plu.DeleteValue(vns(i)) '删除全部键值
                        Next
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    End Try
                    plu.Close()
                End If
                REG.Close()
            End If
        End If
    End Sub
    ''' <summary>
    ''' 即将创建的文件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub BeforeDocCreat(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
        '排查改名后的文件
        If e.Document.Name = "" Then Exit Sub '新建文件时，e.document.name为空
        ' Unlike the startup sweep, this one is given the path of the document about to open.
        Dim Sweeped() As String = AutoSweeperClass.FindFileAndTryDel(e.Document.Name, Com.ASFiles)
        If Sweeped(1) <> "" Then
            MsgBox(Sweeped(1) + "这些文件无法自动处理，请手动处理这些文件后点" & Chr(34) & "确定" & Chr(34) & "继续打开文件," & vbLf + "若无法处理，建议你从任务管理其强制关闭cad进程，避免中毒", MsgBoxStyle.Information, "AutoSweeper警告")
        End If
        If Sweeped(0) <> "" Then
            MsgBox(Sweeped(0) + "这些文件被自动处理", MsgBoxStyle.Information, "AutoSweeper确认")
        End If
    End Sub
    ''' <summary>
    ''' 创建文件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DocCreat(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
        Com.TP.AddDocs(e.Document)

    End Sub
    ''' <summary>
    ''' 切换文件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DocActive(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
        Com.TP.ChangeDocs(e.Document)
    End Sub
    ''' <summary>
    ''' 关闭文件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DocClose(ByVal sender As Object, ByVal e As DocumentDestroyedEventArgs)

        ' ClosedFile holds at most 15 recent names, with the newest at the end. A name already
        ' present is moved to the end. Otherwise, when the list is full, the oldest name at index
        ' 0 is dropped first. For example, with 15 entries, closing a new file removes the first
        ' entry and appends the new one, leaving 15.
        If Com.TP.ClosedFile.IndexOf(e.FileName) >= 0 Then
            Com.TP.ClosedFile.Remove(e.FileName)
        Else
            If Com.TP.ClosedFile.Count = 15 Then
                Com.TP.ClosedFile.RemoveAt(0)
            End If
        End If
        '不知道为什么，vs在关闭cad的时候依然会出现BUg...现在只能bypass掉了。
        Com.TP.ClosedFile.Add(e.FileName)
        ' The tab for the closed file is removed after the history is updated.
        Com.TP.DelDocs(e.FileName)

    End Sub
    ''' <summary>
    ''' 状态栏点击后打开窗口
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ChangeShow_MouseDown(ByVal sender As Object, ByVal e As StatusBarMouseDownEventArgs)
        '较新的判断
        If Com.TP.HideMenu Then
            Dim datu As New AboutTab
            datu.ShowDialog()
        Else
            Dim cf As New ProFileSet
            cf.ShowDialog()
        End If
    End Sub
    ''' <summary>
    ''' 检查cprofile是否立即加载
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckLoad(ByVal s As String) As Boolean
        ' Assumes the plug-in node exists, which Initialize ensures by creating it.
        Dim APP As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD DuoTab.dll", True)
        ' The value data, not the value names, hold profile names, so the names array is
        ' overwritten in place with each value's data before the search.
        Dim RE As Microsoft.Win32.RegistryKey = APP.CreateSubKey("ProFiles")
        APP.Close()
        Dim vns() As String = RE.GetValueNames
        For i As Int32 = 0 To vns.Length - 1
            vns(i) = CStr(RE.GetValue(vns(i)))
        Next
        RE.Close()
        ' For example, if one ProFiles value holds the current CPROFILE, IndexOf finds it and
        ' loading is skipped.
        If Array.IndexOf(vns, s) >= 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    '剪贴支持
    <CommandMethod("CLIPBOARD")>
    Public Sub ClipBoard()
        ' The palette and its two document handlers are created only on the first call; later
        ' calls just show it again.
        If CommonUse.ClipBoardPanel Is Nothing Then
            CommonUse.ClipBoardPanel = New Autodesk.AutoCAD.Windows.PaletteSet("End-All剪贴板", "", New Guid("{0F118DBB-9460-44EB-A39C-9CE0B36BF5B0}"))
            'Add a PaletteSet object
            CommonUse.ClipBoardPanel.Add("End-All", New ClipBoardContent)
            CommonUse.ClipBoardPanel.MinimumSize = New System.Drawing.Size(200, 20)
            AddHandler Application.DocumentManager.DocumentCreated, AddressOf docColDocCreated
            AddHandler Application.DocumentManager.DocumentDestroyed, AddressOf docColDocDestroyed
            CommonUse.ClipBoardPanel.Visible = True
        Else
            CommonUse.ClipBoardPanel.Visible = True
        End If
    End Sub
    Public Sub docColDocCreated(ByVal senderObj As Object, ByVal docColDocCreatedEvtArgs As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
        ' When the count is one on creation, the visibility saved in PreVi is restored, and PreVi
        ' is then refreshed from the result.
        If Application.DocumentManager.Count = 1 Then
            CommonUse.ClipBoardPanel.Visible = CommonUse.PreVi
            CommonUse.PreVi = CommonUse.ClipBoardPanel.Visible
        End If
    End Sub
    Public Sub docColDocDestroyed(ByVal senderObj As Object, ByVal docColDocDestroyedEvtArgs As Autodesk.AutoCAD.ApplicationServices.DocumentDestroyedEventArgs)
        ' When the count is one on destruction, the current visibility is saved in PreVi before
        ' hiding, so docColDocCreated can restore it later.
        If Application.DocumentManager.Count = 1 Then
            CommonUse.PreVi = CommonUse.ClipBoardPanel.Visible
            CommonUse.ClipBoardPanel.Visible = False
        End If
    End Sub
End Class
