' Code for the document tab strip: the add-drawing button drawn after the last tab, a
' press-and-hold menu of recently closed drawings, and a right-click menu of DWG files on the
' clipboard. It also handles the tab context-menu actions: timestamped backups, copying a drawing
' to removable drives, putting a drawing's path on the clipboard, and opening the script palette.
' Mouse handlers share InAddNewDwgRegion and DownAddRegion, which DocsPanels_Paint reads to draw
' the button's hover and pressed states. CheckTime joins MouseDown to MouseUp: a press starts it,
' and releasing before it ticks cancels the closed-files menu. AniTimer and AniStep are shared by
' both menu animations, so only one runs at a time.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Windows
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.GraphicsInterface
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Windows.Resources


Partial Public Class DocumentsTabPanel
    Inherits System.Windows.Forms.UserControl

#Region "菜单出现动画"
#End Region
#Region "鼠标拖滚轮动画"
    ''' <summary>
    ''' Pairs an open document with an optional thumbnail bitmap and a version number; both optional
    ''' arguments default to Nothing and 0.
    ''' </summary>
    Structure DocumentAndThum
        Public Doc As Document
        Public Thum As Bitmap
        Public Ver As Int16
        Sub New(ByVal Doc1 As Document, Optional ByVal Thum1 As Bitmap = Nothing, Optional ByVal Ver1 As Int16 = 0)
            Doc = Doc1
            Thum = Thum1
            Ver = Ver1
        End Sub
    End Structure

#End Region

    ''' <summary>
    ''' Menu items built in MouseUp and CheckTime_Tick carry a full DWG path in Tag. A drawing that
    ''' is already open is activated instead of opened again; otherwise it is opened with read-only
    ''' False.
    ''' </summary>
    Private Sub Dwgs_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Once reopened, the path no longer counts as closed, so it drops out of the
        ' press-and-hold list.
        If ClosedFile.IndexOf(sender.tag) >= 0 Then ClosedFile.Remove(sender.tag)
        Dim TBF As ToolstripButtonWithCloseButton
        For Each TBF In DocsPanels.Items
            If TBF.Tag.doc.name = sender.tag Then
                Try
                    Application.DocumentManager.MdiActiveDocument = TBF.Tag.doc
                Catch ex As Exception

                End Try
                Return
            End If
        Next
        Application.DocumentManager.Open(sender.tag, False)
    End Sub


    ''' <summary>
    ''' Reveals Rmenu by widening its clip region by DeltX and DeltY per tick. After ten steps the
    ''' region is set to the full menu size, which covers any rounding left in the deltas, and the
    ''' timer stops.
    ''' </summary>
    Private Sub RmenuGrow_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If AniStep >= 10 Then
            Rmenu.Region = New System.Drawing.Region(New Rectangle(0, 0, Rmenu.Width, Rmenu.Height))
            AniTimer.Stop()
        Else
            AniStep = AniStep + 1
            Rmenu.Region = New System.Drawing.Region(New Rectangle(0, 0, IniRmenuSize(0) + DeltX * AniStep, IniRmenuSize(1) + DeltY * AniStep))
        End If
    End Sub

    ''' <summary>
    ''' Copies the drawing byte by byte into a sibling folder named after the file plus " 备份". Files
    ''' of 512 KB or more are copied in 512 KB chunks with a progress meter. The file is opened with
    ''' ReadWrite sharing so it can be read while it is still open.
    ''' </summary>
    Private Sub SaveABak(ByVal FilePath As String)
        Dim FileWriter As IO.FileStream
        Dim FileReader As New IO.FileStream(FilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Dim FileSize As Long = FileReader.Length
        Dim BakFolder As String = FileIO.FileSystem.GetParentPath(FilePath) & "\" & FileIO.FileSystem.GetName(FilePath) & " 备份"
        If Not FileIO.FileSystem.DirectoryExists(BakFolder) Then FileIO.FileSystem.CreateDirectory(BakFolder)
        Dim NewBakDWG As String = FileIO.FileSystem.GetName(FilePath)
        Dim L As Integer = InStrRev(NewBakDWG, ".")
        ' For "plan.dwg", L is 5, so Left gives "plan" and Right(8 - 5 + 1) gives ".dwg". The
        ' current time goes between them, with "/" and ":" replaced by "_" because those
        ' characters are not allowed in file names.
        NewBakDWG = BakFolder & "\" & Strings.Left(NewBakDWG, L - 1) & " " & Now.ToString.Replace("/", "_").Replace(":", "_") & Strings.Right(NewBakDWG, NewBakDWG.Length - L + 1)
        FileWriter = New IO.FileStream(NewBakDWG, IO.FileMode.Create, IO.FileAccess.Write)
        If FileSize >= 524288 Then
            PM.Start("正在备份")
            Dim Buffer As Byte()
            ReDim Buffer(524287)
            ' Example: for 1,300,000 bytes, TSize is 2 full chunks (1,048,576 bytes) and VSize is
            ' the 251,424-byte tail, which is copied after the loop.
            Dim TSize As Long = FileSize \ (Buffer.Length)
            Dim VSize As Integer = FileSize Mod Buffer.Length
            Dim PP1, PP2 As Integer : PP1 = 0 : PP2 = 0
            For X As Long = 0 To TSize - 1
                FileReader.Read(Buffer, 0, Buffer.Length)
                FileWriter.Write(Buffer, 0, Buffer.Length)
                ' The fraction is scaled to a percent and rounded by the integer division. With
                ' TSize 4, the values are 0, 25, 50 and 75. The inner loop advances the meter once
                ' for each percent between the last value and the new one.
                PP2 = X / TSize * 100 \ 1
                For U As Integer = PP1 To PP2
                    PM.MeterProgress()
                Next
                PP1 = PP2
            Next
            ReDim Buffer(VSize - 1) : FileReader.Read(Buffer, 0, Buffer.Length)
            FileWriter.Write(Buffer, 0, Buffer.Length)
            PM.Stop()
            FileReader.Dispose() : FileWriter.Dispose()
        Else
            Dim Buffer As Byte()
            ' A zero-length file gives an empty buffer, so an empty backup is still created.
            ReDim Buffer(FileSize - 1) : FileReader.Read(Buffer, 0, Buffer.Length)
            FileWriter.Write(Buffer, 0, Buffer.Length)
            FileReader.Dispose() : FileWriter.Dispose()
        End If
        ' The backup takes the source's last-write time, so it shows when the drawing was saved,
        ' not when it was copied.
        FileIO.FileSystem.GetFileInfo(NewBakDWG).LastWriteTime = FileIO.FileSystem.GetFileInfo(FilePath).LastWriteTime
        Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbLf & "备份保存在 " & NewBakDWG & vbLf)
    End Sub
    Private Sub MakeABak_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MakeABak.Click
        ' MenuTbn is the tab whose context menu was opened, so the action applies to that tab's
        ' drawing.
        SaveABak(MenuTbn.Tag.doc.name)
    End Sub
    Private Sub BakManager_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BakManager.Click
        Dim Bm As New BakManagerForm
        Bm.ShowDialog()
    End Sub
    Private Sub CopyToSys_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToSys.Click
        ' The path goes in as a one-element string array under the shell's FileNameW format;
        ' passing True keeps the data on the clipboard after the application exits.
        Dim FileNames As Array = Array.CreateInstance(Type.GetType("System.String"), 1)
        FileNames.SetValue(MenuTbn.Tag.doc.name, 0)
        Dim FileData As New DataObject("FileNameW", FileNames)
        Clipboard.SetDataObject(FileData, True)
    End Sub
    ''' <summary>
    ''' With ShowMenuAni set, any previous animation timer is discarded and SysDwg starts almost
    ''' transparent. SysDwgFade_Tick then runs every 20 ms from step 0; without it, the menu opens
    ''' fully opaque.
    ''' </summary>
    Private Sub SysDwg_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles SysDwg.Opening

        If ShowMenuAni Then
            Try : AniTimer.Dispose() : Catch ex As Exception

            End Try
            SysDwg.Opacity = 0.1
            AniTimer = New Windows.Forms.Timer
            AniTimer.Interval = 20
            AddHandler AniTimer.Tick, AddressOf SysDwgFade_Tick
            AniStep = 0
            AniTimer.Start()
        Else
            SysDwg.Opacity = 1
        End If
    End Sub
    Private Sub ImgToolTips1_Draw(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawToolTipEventArgs) Handles ImgToolTips1.Draw
        e.DrawBackground()
        e.DrawBorder()
        ' The tooltip is 140 px square. A wide image is drawn 132 px wide from x = 4, keeping its
        ' own height, centred on y = 70. A 200×100 bitmap lands at (4, 20) as 132×100. Tall images
        ' are handled the same way with the axes swapped.
        If HBitmap.Width >= HBitmap.Height Then
            e.Graphics.DrawImage(HBitmap, 4, 70 - HBitmap.Height \ 2, 132, HBitmap.Height)
        Else
            e.Graphics.DrawImage(HBitmap, 70 - HBitmap.Width \ 2, 4, HBitmap.Width, 132)
        End If
    End Sub
    Private Sub ImgToolTips1_Popup(ByVal sender As Object, ByVal e As System.Windows.Forms.PopupEventArgs) Handles ImgToolTips1.Popup
        e.ToolTipSize = New Point(140, 140)
    End Sub
    Private Sub ExTraButtons_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExTraButtons.Click
        Dim ExtraE As New ExtraEditerForm
        ExtraE.ShowDialog()
    End Sub
    ''' <summary>
    ''' The menu is rebuilt each time it opens, from the drives Windows reports as removable. If
    ''' drive enumeration fails, only the "Nothins" item is shown.
    ''' </summary>
    Private Sub RemoteDisk_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles RemoteDisk.Opening
        Dim Ds() As System.IO.DriveInfo = New System.IO.DriveInfo() {}
        Try
            Ds = System.IO.DriveInfo.GetDrives
        Catch ex As Exception
            Nothins.Visible = True : Return
        End Try
        Dim USBDisks As List(Of System.IO.DriveInfo) = New List(Of System.IO.DriveInfo)
        Dim D As System.IO.DriveInfo
        For Each D In Ds
            Select Case D.DriveType
                Case System.IO.DriveType.Removable
                    USBDisks.Add(D)
            End Select
        Next
        Dim tsm As ToolStripMenuItem = Nothing

        Dim K As Integer
        ' Counts down to index 1 so the first item is kept while the rest are disposed; disposing
        ' an item removes it from the collection, so the loop runs from the end.
        For K = RemoteDisk.Items.Count - 1 To 1 Step -1
            RemoteDisk.Items(K).Dispose()
        Next
        If USBDisks.Count > 0 Then
            Nothins.Visible = False
            With RemoteDisk
                For Each Di As System.IO.DriveInfo In USBDisks
                    tsm = .Items.Add(Di.VolumeLabel & " (" & Di.Name & ")")
                    ' Tag holds the drive root, for example "E:\", which SendToRD joins with the
                    ' file name.
                    tsm.ForeColor = Color.Black : tsm.Tag = Di.RootDirectory.FullName : AddHandler tsm.Click, AddressOf SendToRD
                Next
            End With
        Else
            Nothins.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Copies on a separate thread so the shell copy dialogs do not block the tab strip. The path
    ''' and target are passed together as a string array for Copyto.
    ''' </summary>
    Private Sub SendToRD(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim DocName, Target As String
        Dim SendDoc As New Threading.Thread(AddressOf Copyto)
        DocName = MenuTbn.Tag.doc.name
        Target = sender.tag & FileIO.FileSystem.GetName(DocName)
        SendDoc.Start(New String() {DocName, Target})
    End Sub
    Private Sub Copyto(ByVal s() As String)
        ' AllDialogs shows the system progress and overwrite prompts; UICancelOption.DoNothing
        ' means a cancel by the user returns quietly instead of throwing.
        FileIO.FileSystem.CopyFile(s(0), s(1), FileIO.UIOption.AllDialogs, FileIO.UICancelOption.DoNothing)
    End Sub
    Private Sub JSScr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles JSScr.Click
        ' The palette is created on first use and then only shown again. Its fixed GUID lets
        ' AutoCAD keep the palette's layout between sessions.
        If JSPanel Is Nothing Then
            System.IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\AutoCAD DuoTab AutoScr")
            JSPanel = New Autodesk.AutoCAD.Windows.PaletteSet("及时脚本", New System.Guid("{F90A0B27-E767-4969-9D1D-C757467573D2}"))
            JSPanel.Add("脚本编辑", New JSControls)
            JSPanel.KeepFocus = True
        End If
        JSPanel.Visible = True
    End Sub

#Region "添加图纸按钮"
    Property InAddNewDwgRegion() As String
        Get
            Return InAddRegion1
        End Get
        Set(ByVal value As String)
            ' The strip is repainted only when the hover state changes, not on every mouse move.
            If value <> InAddRegion1 Then InAddRegion1 = value : DocsPanels.Refresh()
        End Set
    End Property
    Private Sub DocsPanels_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles DocsPanels.Paint
        Dim G As Graphics = e.Graphics
        Dim X As Integer = 0, H As Integer = DocsPanels.Height
        Dim L As Integer
        ' The add button sits one pixel past the right edge of the last tab, or at 0 when there
        ' are no tabs.
        If DocsPanels.Items.Count = 0 Then L = 0 Else Dim TEX As ToolstripButtonWithCloseButton = DocsPanels.Items(DocsPanels.Items.Count - 1) : L = TEX.Bounds.Left + TEX.Width + 1
        If InAddNewDwgRegion Then
            If DownAddRegion Then
                ' The 20 px button background is three slices: a left cap, a middle stretched to
                ' fill the gap between the caps, and a right cap. The first set is drawn while
                ' pressed, the second while hovered.
                G.DrawImage(LL, L, X, LL.Width, H)
                G.DrawImage(ML, L + LL.Width, X, 20 - LL.Width - RL.Width, H)
                G.DrawImage(RL, L + 20 - RL.Width, X, RL.Width, H)
            Else
                G.DrawImage(LL2, L, X, LL.Width, H)
                G.DrawImage(ML2, L + LL.Width, X, 20 - LL.Width - RL.Width, H)
                G.DrawImage(RL2, L + 20 - RL.Width, X, RL.Width, H)
            End If
        End If
        If IsWhite Then
            ' The 19 px icon is centred vertically, plus 1; with a strip 25 px high it is drawn at
            ' y = 4.
            G.DrawImage(My.Resources.AddDwgW, L, (H - 19) \ 2 + 1, 19, 19)
        Else
            G.DrawImage(My.Resources.AddDwgB, L, (H - 19) \ 2 + 1, 19, 19)
        End If
    End Sub

    Private Sub DocsPanels_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DocsPanels.MouseMove
        Dim L As Integer, R As Integer
        If DocsPanels.Items.Count = 0 Then L = 0 Else Dim TEX As ToolstripButtonWithCloseButton = DocsPanels.Items(DocsPanels.Items.Count - 1) : L = TEX.Bounds.Left + TEX.Width + 1
        R = L + 20
        ' The hit area is the 20 px band after the last tab, open on the left and closed on the
        ' right.
        If e.X > L AndAlso e.X <= R Then
            InAddNewDwgRegion = True
        Else
            InAddNewDwgRegion = False
        End If
    End Sub

    Private Sub DocsPanels_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles DocsPanels.MouseLeave
        ' Leaving the strip clears hover and pressed state and stops CheckTime, so a
        ' press-and-hold cannot open the menu after the pointer has gone.
        InAddNewDwgRegion = False : DownAddRegion = False : Me.Refresh() : CheckTime.Stop()
    End Sub

    Private Sub DocsPanels_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DocsPanels.MouseDown
        ' A press on a tab is the tab's (Mono raises the strip's events for it too).
        If DocsPanels.GetItemAt(e.Location) IsNot Nothing Then Exit Sub
        If InAddNewDwgRegion Then DownAddRegion = True : DocsPanels.Refresh()
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' The screen position is saved so CheckTime_Tick can tell a press-and-hold from a
            ' drag.
            StripDownPoint = Control.MousePosition
            CheckTime.Start()
        End If
    End Sub

    Private Sub DocsPanels_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DocsPanels.MouseUp
        If DocsPanels.GetItemAt(e.Location) IsNot Nothing Then Exit Sub
        ' Releasing before CheckTime ticks cancels the recently-closed menu, so a plain click
        ' never shows it.
        CheckTime.Stop()
        If e.Button = Windows.Forms.MouseButtons.Right Then
            SysDwg.Items.Clear()
            Dim Jfiles As String(), Jfile As String
            ' An empty file drop list gives an empty array, no items, and no menu; Mono gives
            ' Nothing for a clipboard without one.
            Dim Drops = If(Clipboard.GetFileDropList, New System.Collections.Specialized.StringCollection)
            ReDim Jfiles(Drops.Count - 1)
            Drops.CopyTo(Jfiles, 0)
            For Each Jfile In Jfiles
                ' Only clipboard entries that end in ".dwg" (in any case) and still exist on disk
                ' are listed.
                If LCase(Jfile).EndsWith(".dwg") AndAlso System.IO.File.Exists(Jfile) Then
                    Dim TMI As ToolStripItem = SysDwg.Items.Add(FileIO.FileSystem.GetName(Jfile)) : TMI.ForeColor = Color.Black : TMI.Tag = Jfile : AddHandler TMI.Click, AddressOf Dwgs_Click
                End If
            Next
            If SysDwg.Items.Count > 0 Then
                SysDwg.Items(0).Image = My.Resources.Clipbord
                SysDwg.Show(System.Windows.Forms.Control.MousePosition)
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.Left AndAlso InAddNewDwgRegion Then
            Try
                ' A new drawing is made from the acadiso.dwt template. If creation fails, the
                ' exception is swallowed and the hover state stays as it was.
                Application.DocumentManager.Add("acadiso.dwt") : InAddNewDwgRegion = False
            Catch ex As Exception

            End Try
        End If
        If DownAddRegion Then DownAddRegion = False : DocsPanels.Refresh()
    End Sub
#End Region


    Private Sub CheckTime_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckTime.Tick
        ' The menu opens only if the pointer is exactly where it was pressed; any movement in
        ' between cancels it.
        CheckTime.Stop() : If Equals(StripDownPoint, Control.MousePosition) = False Then Exit Sub
        SysDwg.Items.Clear()

        Dim K As Integer = ClosedFile.Count - 1
        Dim Jfile As String
        ' ClosedFile is walked from the end, so the most recently closed drawings come first.
        ' Paths that no longer exist are skipped.
        While K >= 0
            Jfile = ClosedFile(K)
            If System.IO.File.Exists(Jfile) Then
                Dim TMI As ToolStripItem = SysDwg.Items.Add(FileIO.FileSystem.GetName(Jfile)) : TMI.ForeColor = Color.Black : TMI.Tag = Jfile : AddHandler TMI.Click, AddressOf Dwgs_Click
            End If
            K = K - 1
        End While

        If SysDwg.Items.Count > 0 Then
            SysDwg.Items(0).Image = My.Resources.Reopen : SysDwg.Show(System.Windows.Forms.Control.MousePosition)
        End If
    End Sub


    '选择菜单部分事件
    Private Sub LockMe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LockMe.Click
        ' Toggles the close lock on the tab the context menu was opened for.
        MenuTbn.CloseLock = Not MenuTbn.CloseLock
    End Sub

    Private Sub ClipB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClipB.Click
        ' The trailing space acts as Enter for the command line; the command is queued on the
        ' active document.
        Application.DocumentManager.MdiActiveDocument.SendStringToExecute("clipboard ", True, False, False)
    End Sub
    Private Sub DownloadNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DownloadNew.Click
        System.Diagnostics.Process.Start("Http://" & NewVersion(1))
    End Sub

    Private Sub MouseMenu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MouseMenu.Click
        ' Only one settings window exists; a second click restores and focuses the existing window
        ' instead of opening another.
        If MMS Is Nothing Then MMS = New MouseMenuSettting : MMS.Show(Me) Else MMS.WindowState = FormWindowState.Normal : MMS.Focus()
    End Sub
    Private Sub LoadMMSet()
        Dim MMR As Microsoft.Win32.RegistryKey = Nothing
        Try
            ' If the key is missing, OpenSubKey returns Nothing and the first GetValue throws. The
            ' Catch then leaves every setting unchanged, and any failure further on leaves the
            ' settings read so far in place.
            MMR = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll\MouseMenu", True)
            MMPos = MMR.GetValue("Loction")
            MM_Max = MMR.GetValue("RowCount")
            MM_CPos = MMR.GetValue("CommonCommand")
            MM_Op = MMR.GetValue("Opacity")
            MM_Dis = MMR.GetValue("Offset")
            MM_Ani = IIf(MMR.GetValue("Ani").ToString = "1", True, False)
            Dim Ms As String() = MMR.GetSubKeyNames
            For Each M As String In Ms
                ' Subkeys whose names end in "对象" are skipped; every other subkey name is added to
                ' MM_Keys.
                If M.EndsWith("对象") = False Then MM_Keys.Add(M)
            Next
            MMR.Close()
        Catch Ex As Exception
            If MMR IsNot Nothing Then MMR.Close()
        End Try
    End Sub

End Class
