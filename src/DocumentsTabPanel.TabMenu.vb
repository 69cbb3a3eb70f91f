' Handles the context menu of the document tab strip: closing other drawings, hiding and showing
' tabs, pinning drawings to a favourites list in the registry, reopening a drawing in a separate
' AutoCAD process, save-as, user-defined extra buttons, and a list of drawings in the same folder.
' MenuTbn is the tab the menu was opened on, and its late-bound Tag carries the drawing as doc and
' a thumbnail as thum. When MenuTbn is Choosed, hide and pin act on every Choosed tab in
' DocsPanels; otherwise they act on MenuTbn alone. All menu animations share the AniTimer field,
' and each starter disposes the running timer, resets AniStep and starts a new one, so only one
' animation runs at a time.
Imports System.IO
Imports System.IO.Compression
Imports System.Collections.Generic
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Microsoft.Win32
Imports System.Data.OleDb

Imports Autodesk.AutoCAD.ApplicationServices
Imports acex = Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports acgi = Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports System.Runtime.InteropServices

Imports FileIO = Microsoft.VisualBasic.FileIO

Partial Public Class DocumentsTabPanel
    Inherits System.Windows.Forms.UserControl

    Private Sub CloseOthers_Click(sender As Object, e As EventArgs) Handles CloseOthers.Click
        Dim C = Application.DocumentManager.MdiActiveDocument
        ' The clicked tab's drawing is made active first, so the one drawing that stays open is
        ' the one the menu was opened on.
        If Not Object.Equals(MenuTbn.Tag.doc, C) Then
            Application.DocumentManager.MdiActiveDocument = MenuTbn.Tag.doc
            C = MenuTbn.Tag.doc
        End If
        Dim AD As Document = Nothing
        For rr% = 0 To DocsPanels.Items.Count - 1
            AD = DocsPanels.Items(rr%).Tag.doc
            ' Drawings are matched by Name, not by reference, so every tab whose full path differs
            ' from the kept drawing has its window closed.
            If AD.Name <> C.Name Then AD.Window.Close()
        Next rr%
    End Sub

    Private Sub Tbn_MouseHover(sender As System.Object, e As System.EventArgs)
        ' The cursor is taken in this control's coordinates and shifted by DocsPanels.Left,
        ' because both tips are shown relative to DocsPanels.
        Dim K As Point = PointToClient(MousePosition)
        ToolTip1.Show(sender.tag.doc.name, DocsPanels, K.X - DocsPanels.Left, K.Y + 25)
        ' The thumbnail tip is shown only for tabs that are not the active drawing, 48 px below
        ' the cursor so it clears the name tip placed 25 px below.
        If IsShowThum AndAlso Not DirectCast(sender, ToolstripButtonWithCloseButton).ActiveDoc Then
            HBitmap = sender.Tag.thum
            ImgToolTips1.Show(" ", DocsPanels, K.X - DocsPanels.Left, K.Y + 48)
        End If
    End Sub
    Private Sub Tbn_MouseEnter(sender As System.Object, e As System.EventArgs)
        ' Turning off the button's own tooltip leaves only the two tips that MouseHover shows.
        sender.AutoToolTip = False
    End Sub

    Private Sub Tbn_MouseLeave(sender As System.Object, e As System.EventArgs)
        ' Resume Next lets every remaining clear and hide call run even if an earlier one throws.
        On Error Resume Next
        ToolTip1.RemoveAll()
        ImgToolTips1.RemoveAll()
        ' Mono's RemoveAll leaves a tip opened with Show on screen.
        ToolTip1.Hide(DocsPanels)
        ImgToolTips1.Hide(DocsPanels)
    End Sub

    Private Sub Settings_Click(sender As Object, e As EventArgs) Handles Settings.Click
        Dim FF As New AboutTab
        FF.ShowDialog()
    End Sub

    Private Sub hideMe_Click(sender As Object, e As EventArgs) Handles hideMe.Click
        ' An unselected menu tab is hidden alone; once it is Choosed, every Choosed tab is hidden
        ' instead.
        If Not MenuTbn.Choosed Then
            MenuTbn.Visible = False
        Else
            Dim WillHide() As ToolstripButtonWithCloseButton = New ToolstripButtonWithCloseButton() {}
            For Each Tbn As ToolstripButtonWithCloseButton In DocsPanels.Items
                If Tbn.Choosed Then
                    ' ReDim to the old Length adds exactly one slot at the end, so an empty array
                    ' grows to length 1 on the first match.
                    ReDim Preserve WillHide(WillHide.Length)
                    WillHide(WillHide.Length - 1) = Tbn
                End If
            Next
            For rr% = 0 To WillHide.Length - 1
                Dim tBnT As ToolstripButtonWithCloseButton = WillHide(rr%)
                tBnT.Visible = False
                ' Hidden tabs lose their selection, but the tab of the active drawing keeps its
                ' Checked highlight.
                tBnT.Choosed = False
                tBnT.Checked = False
                If tBnT.ActiveDoc Then tBnT.Checked = True
            Next rr%
        End If
    End Sub

    Private Sub ShowAll_Click(sender As Object, e As EventArgs) Handles ShowAll.Click
        For Each tBnT As ToolstripButtonWithCloseButton In DocsPanels.Items
            tBnT.Visible = True
        Next
    End Sub

    Private Sub WorkGroup_Click(sender As Object, e As EventArgs) Handles WorkGroup.Click
        WorkGroup.Checked = True
        ' Any earlier favourites window is disposed first; the empty Catch covers the case where
        ' none exists yet or it is already disposed.
        Try : Com.WGS.Dispose() : Catch ex As Exception : End Try
        Com.WGS = New FavGroup()
        ' The window is anchored 25 px in from the right edge and 13 px up from the bottom of the
        ' WorkGroup item, then converted to screen coordinates.
        Dim Pos As New Point(WorkGroup.Bounds.Location.X + WorkGroup.Bounds.Width - 25, WorkGroup.Bounds.Location.Y + WorkGroup.Bounds.Height - 13)
        Com.WGS.Location = Me.PointToScreen(Pos)
        Com.WGS.Show()
    End Sub

    Private Sub PasteToTicks_Click(sender As Object, e As EventArgs) Handles PasteToSTicks.Click
        If MenuTbn.Choosed = False Then
            Dim docnameA$ = MenuTbn.Tag.doc.name
            Dim DocsReg As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll\WorkGroupStick", True)
            ' Pinned drawings are stored as values under WorkGroupStick, each value holding a full
            ' path.
            Dim ValueNames$() = DocsReg.GetValueNames
            Dim WgsN% = ValueNames.Length
            For rr As Short = 0 To WgsN% - 1
                ' A path that is already pinned closes the key and jumps straight to the animation
                ' and message, so nothing is written twice.
                If docnameA = DocsReg.GetValue(ValueNames(rr)) Then DocsReg.Close() : GoTo ShowPinned
            Next rr
            ' The new value is named from the current value count, padded to three digits, so with
            ' four existing values it becomes Stick004.
            DocsReg.SetValue("Stick" & Format((WgsN%), "000"), docnameA)
            DocsReg.Close()
        Else
            Dim WillWork() As ToolstripButtonWithCloseButton = New ToolstripButtonWithCloseButton() {}
            For Each tbn As ToolstripButtonWithCloseButton In DocsPanels.Items
                If tbn.Choosed Then
                    ReDim Preserve WillWork(WillWork.Length)
                    WillWork(WillWork.Length - 1) = tbn
                End If
            Next
            For rr% = 0 To WillWork.Length - 1
                Dim ddt As ToolstripButtonWithCloseButton = WillWork(rr%)
                ' Only names containing a colon, that is drive paths of saved files, are pinned;
                ' unsaved drawings are skipped but still lose their selection.
                If CStr(ddt.Tag.doc.name).Contains(":") Then
                    Dim docnameA$ = ddt.Tag.doc.name
                    ' The key is reopened for each chosen tab, so WgsN includes values written in
                    ' earlier passes: with three existing values, two new files get Stick003 and
                    ' Stick004.
                    Dim DocsReg As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll\WorkGroupStick", True)
                    Dim ValueNames$() = DocsReg.GetValueNames
                    Dim WgsN% = ValueNames.Length
                    For yy As Short = 0 To WgsN% - 1
                        If docnameA = DocsReg.GetValue(ValueNames(yy)) Then DocsReg.Close() : GoTo NextChosen
                    Next yy
                    DocsReg.SetValue("Stick" & Format((WgsN%), "000"), docnameA)
                    DocsReg.Close()
                End If
NextChosen:
                ' Both duplicates and new pins pass through here, so every chosen tab is
                ' deselected, and only the active drawing's tab keeps Checked.
                ddt.Choosed = False
                ddt.Checked = False
                If ddt.ActiveDoc Then ddt.Checked = True
            Next rr%
        End If
ShowPinned:
        If ShowMenuAni Then
            ' AniTimer is shared by all menu animations, so the running timer is disposed before a new
            ' one starts.
            Try : AniTimer.Dispose() : Catch ex As Exception : End Try
            AniTimer = New System.Windows.Forms.Timer
            AniTimer.Interval = 40
            AddHandler AniTimer.Tick, AddressOf WorkGroupBlink_Tick
            AniStep = 0.0
            AniTimer.Start()
        End If
        ' The command-line message is written on every path, including when the drawing was
        ' already pinned.
        Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbLf + "选定文件已添加到收藏夹" & vbLf)
    End Sub

    Private Sub OnlyICON_Click(sender As Object, e As EventArgs) Handles OnlyICON.Click
        If MenuTbn.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText Then MenuTbn.DisplayStyle = ToolStripItemDisplayStyle.Image Else MenuTbn.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
    End Sub
    Private Sub OpenInNewProcess_Click(sender As Object, e As EventArgs) Handles OpenInNewProcess.Click
        Dim DOC As Document = MenuTbn.Tag.doc
        Dim NA$ = DOC.Name
        Dim AppReg As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll", True)
        ' A stored setting of "1" skips the prompt and always saves, with a backup first when
        ' SaveBak is set.
        If AppReg.GetValue("SaveOrNotInNewProcess") = "1" Then
            If SaveBak Then SaveABak(NA$)
            DOC.CloseAndSave(NA$)
            GoTo CrePro
        End If
        ' The style sum is 2 + 1 = 3, the value of YesNoCancel, plus Question, so the box offers
        ' Yes, No and Cancel.
        Select Case MsgBox("在新进程打开前是否进行保存？", MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.OkCancel + MsgBoxStyle.Question, Microsoft.VisualBasic.FileIO.FileSystem.GetName(DOC.Name))
            Case MsgBoxResult.Yes
                If SaveBak Then SaveABak(NA$)
                DOC.CloseAndSave(NA$)
            Case MsgBoxResult.No
                DOC.CloseAndDiscard()
            ' Cancel leaves the drawing open and starts no new process.
            Case MsgBoxResult.Cancel
                AppReg.Close()
                Exit Sub
        End Select
CrePro:
        AppReg.Close()
        ' The install folder is read from AcadLocation under the product root key in LocalMachine,
        ' not CurrentUser.
        AppReg = My.Computer.Registry.LocalMachine.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey)
        Dim pp$ = AppReg.GetValue("AcadLocation") & "\acad.exe"
        AppReg.Close()
        ' The drawing is closed before this point, and its path is quoted so that names containing
        ' spaces stay a single argument.
        Shell(pp$ & " """ & NA$ & """", AppWinStyle.NormalFocus)
    End Sub
    Private Sub SaveMeAs_Click(sender As Object, e As EventArgs) Handles SaveMeAs.Click
        Try
            Dim DOC As Document = MenuTbn.Tag.doc
            Dim SF As New SaveFileDialog
            Dim Ver As DwgVersion() = DOC.Database.GetSupportedSaveVersions
            SF.AddExtension = True
            ' Extension, file name and folder all come from the drawing's current full path.
            SF.DefaultExt = FileIO.FileSystem.GetFileInfo(DOC.Name).Extension
            SF.InitialDirectory = FileIO.FileSystem.GetParentPath(DOC.Name)
            SF.FileName = FileIO.FileSystem.GetName(DOC.Name)
            SF.Filter = SF.DefaultExt & "文件|*." & SF.DefaultExt
            SF.Title = "文件另存为"
            If SF.ShowDialog = DialogResult.OK Then
                ' A backup is made only for saved drawings (a path with a colon) and only when
                ' SaveBak is set.
                If DOC.Name.Contains(":") AndAlso SaveBak Then
                    SaveABak(DOC.Name)
                End If
                DOC.AcadDocument.SaveAs(SF.FileName)
            End If
            ' The tab text is refreshed from DOC.Name after the dialog, whether or not a save
            ' happened; any error is shown in a message box.
            MenuTbn.HText = FileIO.FileSystem.GetName(DOC.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Function ConvertDwgVersion(ByVal Ver%) As String
        ' Each known code maps to a label ending in a space; every other code gets the
        ' unknown-version label.
        Select Case Ver%
            Case 21
                Return "AutoCAD R14/L98/L97 "
            Case 23
                Return "AutoCAD 2000/LT2000 "
            Case 25
                Return "AutoCAD 2004/LT2004 "
            Case 27
                Return "AutoCAD 2007/LT2007 "
            Case 29
                Return "AutoCAD 2010 "
            Case 31
                Return "AutoCAD 2013 "
            Case Else
                Return "AutoCAD 未知版本的 "

        End Select
    End Function



    Private Sub DllMan_Click(sender As Object, e As EventArgs) Handles DllMan.Click
        Dim DMAN As New DllManeger()
        DMAN.ShowDialog()
    End Sub


    Friend Sub LoadExtraButton()
        Dim ExtraFields() As String
        Dim ExtraReg As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll\ExtraB", True)
        ' On first use the ExtraB subkey is created, the extra-command strip is hidden, and the
        ' method returns before any button is built.
        If ExtraReg Is Nothing Then
            My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll", True).CreateSubKey("ExtraB")
            ExtraCMD.Visible = False
            Exit Sub
        Else
            Dim ValueNames$() = ExtraReg.GetValueNames
            For rr% = 0 To ValueNames.Length - 1
                ' Each registry value holds one button as text split on "|".
                ExtraFields = CStr(ExtraReg.GetValue(ValueNames(rr%))).Split("|")
                ' Only values with exactly five fields are used; field 1 must convert to Short,
                ' field 3 is an image path and field 4 the tooltip.
                If ExtraFields.Length = 5 Then
                    Try
                        Dim ExtB As New Com.ExtraButtonInfo(ExtraFields(0), CShort(ExtraFields(1)), ExtraFields(2), ExtraFields(3), ExtraFields(4))
                        Dim TT As New ToolStripButton
                        TT.DisplayStyle = ToolStripItemDisplayStyle.Image
                        TT.Image = My.Resources.Default_Button
                        TT.ImageScaling = ToolStripItemImageScaling.SizeToFit
                        TT.Margin = New Padding(0)
                        TT.ToolTipText = ExtraFields(4)
                        ' When the image path cannot be loaded, the default button image set above
                        ' stays.
                        Try : TT.Image = System.Drawing.Image.FromFile(ExtraFields(3)) : Catch ex As Exception : End Try
                        ' The parsed entry is kept in Tag, where the Shared click handler reads it
                        ' back.
                        TT.Tag = ExtB
                        AddHandler TT.Click, AddressOf ExtraButton_Click
                        ExtraCMD.Items.Add(TT)
                    Catch ex As Exception

                    End Try

                End If
            Next rr%
        End If
        ExtraReg.Close()
        ' The item count is used as a Boolean, so the strip shows only when at least one button
        ' was added.
        If ExtraCMD.Items.Count Then
            ExtraCMD.Visible = True
        Else
            ExtraCMD.Visible = False
        End If
    End Sub

    Public Shared Sub ExtraButton_Click(sender As Object, e As EventArgs)
        Try
            Dim ExtB As Com.ExtraButtonInfo = sender.tag
            ' Kind 0 sends keystrokes, kind 1 starts a process with a Shell fallback, kind 2
            ' starts a process directly, and any other kind does nothing.
            Select Case ExtB.Kind
                Case 0
                    ' Literal +, ^ and % are braced before the [Ctrl], [Alt] and [Shift] tokens
                    ' become ^, % and +, so the inserted modifiers are not escaped again:
                    ' "[Ctrl]s" becomes "^s" and "a+b" becomes "a{+}b".
                    Dim SndK$ = ExtB.Args.Replace("+", "{+}").Replace("^", "{^}").Replace("%", "{%}").Replace("[Ctrl]", "^").Replace("[Alt]", "%").Replace("[Shift]", "+").Replace("[Enter]", "~")
                    SendKeys.Send(SndK$)
                Case 1
                    Try
                        Process.Start(ExtB.Args)
                    Catch ex As Exception
                        Try
                            ' If Process.Start fails, the same text is tried as a Shell command
                            ' line, and only when that also fails is the broken-command message
                            ' shown.
                            Shell(ExtB.Args, AppWinStyle.NormalFocus)
                        Catch ex2 As Exception
                            MsgBox("该命令已经损坏，请在编辑器中修改或删除。", MsgBoxStyle.Exclamation)
                        End Try
                    End Try
                Case 2
                    ' Kind 2 has no fallback; a failure here reaches the outer Catch and shows the
                    ' same message.
                    Process.Start(ExtB.Args)
            End Select
        Catch ex As Exception
            MsgBox("该命令已经损坏，请在编辑器中修改或删除。", MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Private Sub ExtraEdit_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ExtraEdit.Opening
        If ShowMenuAni Then
            Try : AniTimer.Dispose() : Catch ex As Exception : End Try
            ' The menu opens at 10% opacity, and ExtraEditFade_Tick fades it in every 20 ms.
            ExtraEdit.Opacity = 0.1
            AniTimer = New System.Windows.Forms.Timer
            AniTimer.Interval = 20
            AddHandler AniTimer.Tick, AddressOf ExtraEditFade_Tick
            AniStep = 0.0
            AniTimer.Start()
        End If
    End Sub

    Private Sub CmdEditer_Click(sender As Object, e As EventArgs) Handles CmdEditer.Click
        Dim Cm As New ExtraEditerForm()
        Cm.ShowDialog()
    End Sub

    Private Sub MoreDwgs_MouseEnter(sender As Object, e As EventArgs) Handles MoreDwgs.MouseEnter
        If HasLoaddwgs Then Exit Sub
        ' The flag is set before the path check, so this list is built at most once, and a drawing
        ' with no drive path still counts as loaded.
        HasLoaddwgs = True
        Dim ActDOC As Document = MenuTbn.Tag.doc
        Dim DPAth$ = FileIO.FileSystem.GetParentPath(ActDOC.Name)
        ' Drawings whose folder has no drive letter get no list, and the grow animation is not
        ' started.
        If Not DPAth$.Contains(":") Then Exit Sub
        MoreDwgs.Text = "相关文件（" + FileIO.FileSystem.GetName(DPAth$) + "）"
        ' Only the drawing's own folder is searched, not its subfolders.
        Dim DwgFiles$() = Directory.GetFiles(DPAth$, "*.dwg", SearchOption.TopDirectoryOnly)
        Dim ToolSIt As ToolStripMenuItem() = New ToolStripMenuItem(DwgFiles.Length - 1) {}
        For rr = 0 To DwgFiles.Length - 1
            ToolSIt(rr) = New ToolStripMenuItem(FileIO.FileSystem.GetName(DwgFiles(rr)), Nothing, New EventHandler(AddressOf Dwgs_Click))
            ToolSIt(rr).ForeColor = Color.Black
            ToolSIt(rr).Tag = DwgFiles(rr)
            For Each Tt In DocsPanels.Items
                ' Files already open in a tab are listed but disabled; the test is exact string
                ' equality between the full path and the document name.
                If Tt.tag.doc.name = DwgFiles(rr) Then
                    ToolSIt(rr).Enabled = False
                    GoTo NextDwg
                End If
            Next
NextDwg:
        Next rr
        Rmenu.Items.AddRange(ToolSIt)
        Dim DxfFiles$() = Directory.GetFiles(DPAth$, "*.dxf", SearchOption.TopDirectoryOnly)
        Dim CCNt% = DxfFiles.Length
        If CCNt% Then
            ' The separator and the DXF group are added only when the folder holds at least one
            ' .dxf file.
            Rmenu.Items.Add(New ToolStripSeparator())
            Dim ToolSIt2 As ToolStripMenuItem() = New ToolStripMenuItem(CCNt% - 1) {}
            For yy = 0 To CCNt% - 1
                ToolSIt2(yy) = New ToolStripMenuItem(FileIO.FileSystem.GetName(DxfFiles(yy)), Nothing, New EventHandler(AddressOf Dwgs_Click))
                ToolSIt2(yy).ForeColor = Color.Black
                ToolSIt2(yy).Tag = DxfFiles(yy)
                For Each Tt In DocsPanels.Items
                    If Tt.tag.doc.name = DxfFiles(yy) Then
                        ToolSIt2(yy).Enabled = False
                        GoTo NextDxf
                    End If
                Next
NextDxf:
            Next yy
            Rmenu.Items.AddRange(ToolSIt2)
            ' With both groups the count is the sum, so 3 DWG and 2 DXF files give 5; with no DXF
            ' files it is one less than the DWG count, so 3 DWG files give 2.
            dwgsNum = DwgFiles.Length + DxfFiles.Length
        Else
            dwgsNum = DwgFiles.Length + DxfFiles.Length - 1
        End If
        ' The menu's growth is split into tenths for RmenuGrow_Tick. Integer division is used, so growing
        ' from 120 to 325 px wide gives DeltX = 20.
        DeltX = (Rmenu.Width - IniRmenuSize(0)) \ 10
        ' Width and height are measured after the items are added, so the ten steps cover the full
        ' growth from the initial size.
        DeltY = (Rmenu.Height - IniRmenuSize(1)) \ 10
        Try : AniTimer.Dispose() : Catch ex As Exception : End Try
        AniTimer = New System.Windows.Forms.Timer
        ' The grow animation ticks every 10 ms, faster than the 20 ms fade and the 40 ms blink.
        AniTimer.Interval = 10
        AddHandler AniTimer.Tick, AddressOf RmenuGrow_Tick
        AniStep = 0.0
        AniTimer.Start()

    End Sub

End Class
