' Keeps a list of up to 24 recent clipboard entries and a set of named AutoCAD selection sets for
' each drawing. Load reads the saved settings from the current user's registry under the product
' root key, sets the button images and registers for clipboard notifications. On OS major version
' 6 and above it uses a format listener; on older versions it joins the viewer chain. Load also
' subscribes to document activation and destruction. WndProc turns each notification into an entry
' through AddClip, with the newest entry at index 0. The toggle buttons flip a shared CommonUse
' setting, write it to the same registry key and refresh their own image.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Windows
Imports System.IO
Imports Microsoft.Win32
Public Class ClipBoardContent
    ''' <summary>
    ''' Only the major version is kept. Values of 6 and above select the format-listener API, lower
    ''' values the viewer chain. Load, WndProc and Disposed all branch on this same value, so
    ''' unregistering always matches the way the window was registered.
    ''' </summary>
    Private OSVersion As Integer = Environment.OSVersion.Version.Major
    ''' <summary>
    ''' Holds the handle returned by SetClipboardViewer and is used only on the chain path.
    ''' Forwarded chain messages are sent to it, and a chain-change message can replace it with the
    ''' window after a removed viewer.
    ''' </summary>
    Private nextClipboardViewer As IntPtr
    ''' <summary>
    ''' Each ClipLabel stores its kind. WndProc compares the kind of the newest entry with incoming
    ''' data to skip consecutive duplicate images and texts.
    ''' </summary>
    Public Enum ClipStyle
        AutoCADData
        Image
        Text
        OtherOle
    End Enum
    ''' <summary>
    ''' Reverses the registration from Load with the same version test. Any exception is swallowed,
    ''' so a failed unregistration does not interrupt disposal.
    ''' </summary>
    Private Sub ClipBoardContent_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Try
            If OSVersion >= 6 Then
                ClipApi.RemoveClipboardFormatListener(Me.Handle)
            Else
                ClipApi.ChangeClipboardChain(Me.Handle, nextClipboardViewer)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' A value of 1 selects the OneEye image set and any other value selects OffEye. The background
    ''' image and the ImgNomal/ImgDown pair are all set together so the button keeps showing the
    ''' images of its current state.
    ''' </summary>
    Private Sub ChangeOnEyeMode(ByVal EyeMode As Integer)
        If EyeMode = 1 Then
            OnEye.BackgroundImage = My.Resources.Resources.OneEye
            OnEye.ImgNomal = My.Resources.Resources.OneEye
            OnEye.ImgDown = My.Resources.Resources.OneEyeDown
        Else
            OnEye.BackgroundImage = My.Resources.Resources.OffEye
            OnEye.ImgNomal = My.Resources.Resources.OffEye
            OnEye.ImgDown = My.Resources.Resources.OffEyeDown
        End If
    End Sub
    ''' <summary>
    ''' A value of 1 shows the AllClip images and any other value shows OnlyCAD. This follows the
    ''' same pattern as ChangeOnEyeMode.
    ''' </summary>
    Private Sub ChangeClipMode(ByVal ClipMode As Integer)
        If ClipMode = 1 Then
            MoreClip.BackgroundImage = My.Resources.Resources.AllClip
            MoreClip.ImgNomal = My.Resources.Resources.AllClip
            MoreClip.ImgDown = My.Resources.Resources.AllClipDown
        Else
            MoreClip.BackgroundImage = My.Resources.Resources.OnlyCAD
            MoreClip.ImgNomal = My.Resources.Resources.OnlyCAD
            MoreClip.ImgDown = My.Resources.Resources.OnlyCADDown
        End If
    End Sub
    ''' <summary>
    ''' A value of 1 shows the AddSel images and any other value shows OneSel.
    ''' </summary>
    Private Sub ChangeSelSty(ByVal SelSty As Integer)
        If SelSty = 1 Then
            SetSelSty.BackgroundImage = My.Resources.Resources.AddSel
            SetSelSty.ImgNomal = My.Resources.Resources.AddSel
            SetSelSty.ImgDown = My.Resources.Resources.AddSelDown
        Else
            SetSelSty.BackgroundImage = My.Resources.Resources.OneSel
            SetSelSty.ImgNomal = My.Resources.Resources.OneSel
            SetSelSty.ImgDown = My.Resources.Resources.OneSelDown
        End If
    End Sub


    ''' <summary>
    ''' A value of 1 shows the Paste images and any other value shows Copy.
    ''' </summary>
    Private Sub ChangeMode(ByVal DBMode As Integer)
        If DBMode = 1 Then
            ClipMode.BackgroundImage = My.Resources.Resources.Paste
            ClipMode.ImgNomal = My.Resources.Resources.Paste
            ClipMode.ImgDown = My.Resources.Resources.PasteDown
        Else
            ClipMode.BackgroundImage = My.Resources.Resources.Copy
            ClipMode.ImgNomal = My.Resources.Resources.Copy
            ClipMode.ImgDown = My.Resources.Resources.CopyDown
        End If
    End Sub
    Private Sub ClipBoardContent_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This is only a default, used when the registry has no ClipBoardHeight value. For
        ' example, a panel 478 pixels tall gives a default of 400.
        CommonUse.ClipBoardHeight = TableLayoutPanel1.Height - 78
        ' CreateSubKey opens the key or creates it. This is what lets the click handlers later
        ' call OpenSubKey on a key that already exists.
        Dim regkey As RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD DuoTab.dll\ClipBoard")
        ' The defaults apply when a value is absent: DBMODE 1, AllClip 0, SelSty 0.
        CommonUse.DbMode = regkey.GetValue("DBMODE", 1)
        CommonUse.AllClip = regkey.GetValue("AllClip", 0)
        CommonUse.SelSty = regkey.GetValue("SelSty", 0)
        CommonUse.ClipBoardHeight = regkey.GetValue("ClipBoardHeight", CommonUse.ClipBoardHeight)
        regkey.Close()
        ' The button images are refreshed from the loaded values so the buttons match the settings
        ' before the user first sees them.
        ChangeMode(CommonUse.DbMode)
        ChangeClipMode(CommonUse.AllClip)

        ChangeSelSty(CommonUse.SelSty)

        ' The chosen mechanism decides which message WndProc handles and which call Disposed
        ' makes, so all three places must use the same test.
        If OSVersion >= 6 Then
            ClipApi.AddClipboardFormatListener(Me.Handle)
        Else
            nextClipboardViewer = ClipApi.SetClipboardViewer(Me.Handle)
        End If
        ' DocActive shows only the saved selections of the activated drawing, and DocClose
        ' disposes those of a destroyed drawing.
        AddHandler Application.DocumentManager.DocumentActivated, New DocumentCollectionEventHandler(AddressOf DocActive)
        AddHandler Application.DocumentManager.DocumentDestroyed, New DocumentDestroyedEventHandler(AddressOf DocClose)
    End Sub
    ''' <summary>
    ''' &amp;H31D is WM_CLIPBOARDUPDATE, sent to windows registered with AddClipboardFormatListener.
    ''' &amp;H308 further down is WM_DRAWCLIPBOARD, sent through the older clipboard viewer chain.
    ''' Each branch reacts only to the message of the mechanism that Load registered. In the chain,
    ''' WM_DRAWCLIPBOARD is passed on to the next viewer, and WM_CHANGECBCHAIN (&amp;H30D) either
    ''' names the viewer after a removed next one or is passed on.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Forwarding in the chain runs before the Unistalled check. Other viewers therefore keep
        ' receiving notifications even while this control records nothing.
        If OSVersion < 6 AndAlso m.Msg = ClipApi.WM_DRAWCLIPBOARD Then ClipApi.SendMessage(nextClipboardViewer, m.Msg, m.WParam, m.LParam)
        If OSVersion < 6 AndAlso m.Msg = &H30D Then
            If m.WParam = nextClipboardViewer Then nextClipboardViewer = m.LParam Else ClipApi.SendMessage(nextClipboardViewer, m.Msg, m.WParam, m.LParam)
        End If
        ' When Unistalled is True, the message goes straight to the base class and no entries are
        ' added.
        If Unistalled Then
            MyBase.WndProc(m)
            Exit Sub
        End If
        If OSVersion >= 6 Then
            If m.Msg = ClipApi.WM_CLIPBOARDUPDATE Then
                ' With OneEyeMode at 1, changes are ignored while the panel is hidden; with 0 they
                ' are always captured.
                If ClipBoardPanel.Visible = False AndAlso OneEyeMode = 1 Then Exit Sub
                Dim iData As IDataObject = Clipboard.GetDataObject
                ' A clipboard that offers no formats adds nothing.
                If iData.GetFormats.Length = 0 Then Exit Sub
                ' A False flag makes this handler skip exactly one update and set the flag back to
                ' True. Whatever code sets it to False therefore suppresses only the next capture.
                If ClipApi.GetClipBoard = False Then
                    ClipApi.GetClipBoard = True
                    Exit Sub
                End If
                ' Content in format AcadClipFormat becomes an AutoCAD entry only if the clipboard also yields
                ' an image to use as its thumbnail. A missing image or a failing GetImage drops
                ' the change entirely.
                If Clipboard.ContainsData(AcadClipFormat) Then
                    Dim SnapShot As Bitmap = Nothing
                    Try

                        SnapShot = Clipboard.GetImage
                        If SnapShot Is Nothing Then Exit Sub
                    Catch ex As Exception
                        Exit Sub
                    End Try
                    AddClip(iData, "AutoCAD图元", SnapShot, ClipStyle.AutoCADData)
                Else
                    ' Images and text are captured only while AllClip is 1. Otherwise only AcadClipFormat
                    ' content is recorded.
                    If AllClip = 1 Then
                        Dim SnapShot As Bitmap = Nothing
                        ' The image is tried first. When the clipboard holds both an image and
                        ' text, only the image is recorded.
                        SnapShot = Clipboard.GetImage
                        Dim Formats() As String = iData.GetFormats()
                        If SnapShot IsNot Nothing Then
                            ' Duplicates are checked only against the newest entry at index 0. An
                            ' equal image is skipped, and any other kind of entry lets the image
                            ' be added. For example, copying image A, then A again, then some
                            ' text, then A gives three entries: A, the text, A.
                            If FlowLayoutPanel1.Controls.Count <> 0 Then
                                Dim oldclip As ClipLabel = FlowLayoutPanel1.Controls.Item(0)
                                If oldclip.ClipS = ClipStyle.Image AndAlso MatchImage(SnapShot, oldclip.Image0) = False Then
                                    AddClip(Nothing, "图像", SnapShot, ClipStyle.Image)
                                ElseIf oldclip.ClipS <> ClipStyle.Image Then
                                    AddClip(Nothing, "图像", SnapShot, ClipStyle.Image)
                                End If
                            Else
                                AddClip(Nothing, "图像", SnapShot, ClipStyle.Image)
                            End If
                        Else
                            ' Text made only of whitespace is ignored. Text equal to the newest
                            ' text entry is skipped, and after any other kind of entry the text is
                            ' added. Text entries get a Nothing snapshot.
                            Dim sText As String = Clipboard.GetText
                            If sText.Trim <> String.Empty Then


                                If FlowLayoutPanel1.Controls.Count <> 0 Then
                                    Dim oldclip As ClipLabel = FlowLayoutPanel1.Controls.Item(0)
                                    If oldclip.ClipS = ClipStyle.Text Then
                                        If sText <> oldclip.Text Then
                                            AddClip(Nothing, sText, SnapShot, ClipStyle.Text)
                                        End If
                                    Else
                                        If oldclip.ClipS <> ClipStyle.Text Then AddClip(Nothing, sText, SnapShot, ClipStyle.Text)
                                    End If
                                Else
                                    AddClip(Nothing, sText, SnapShot, ClipStyle.Text)
                                End If

                            End If
                        End If
                    End If
                End If
            End If
        Else
            ' This branch handles WM_DRAWCLIPBOARD the same way the branch above handles
            ' WM_CLIPBOARDUPDATE, so any change to the capture rules has to be made in both.
            If m.Msg = ClipApi.WM_DRAWCLIPBOARD Then
                If ClipBoardPanel.Visible = False AndAlso OneEyeMode = 1 Then Exit Sub
                Dim iData As IDataObject = Clipboard.GetDataObject
                If iData.GetFormats.Length = 0 Then Exit Sub
                If ClipApi.GetClipBoard = False Then
                    ClipApi.GetClipBoard = True
                    Exit Sub
                End If
                If Clipboard.ContainsData(AcadClipFormat) Then
                    Dim SnapShot As Bitmap = Nothing
                    Try

                        SnapShot = Clipboard.GetImage
                        If SnapShot Is Nothing Then Exit Sub
                    Catch ex As Exception
                        Exit Sub
                    End Try
                    AddClip(iData, "AutoCAD图元", SnapShot, ClipStyle.AutoCADData)
                Else
                    If AllClip = 1 Then
                        Dim SnapShot As Bitmap = Nothing
                        SnapShot = Clipboard.GetImage
                        Dim Formats() As String = iData.GetFormats()
                        If SnapShot IsNot Nothing Then
                            If FlowLayoutPanel1.Controls.Count <> 0 Then
                                Dim oldclip As ClipLabel = FlowLayoutPanel1.Controls.Item(0)
                                If oldclip.ClipS = ClipStyle.Image AndAlso MatchImage(SnapShot, oldclip.Image0) = False Then
                                    AddClip(Nothing, "图像", SnapShot, ClipStyle.Image)
                                ElseIf oldclip.ClipS <> ClipStyle.Image Then
                                    AddClip(Nothing, "图像", SnapShot, ClipStyle.Image)
                                End If
                            Else
                                AddClip(Nothing, "图像", SnapShot, ClipStyle.Image)
                            End If
                        Else
                            Dim sText As String = Clipboard.GetText
                            If sText.Trim <> String.Empty Then


                                If FlowLayoutPanel1.Controls.Count <> 0 Then
                                    Dim oldclip As ClipLabel = FlowLayoutPanel1.Controls.Item(0)
                                    If oldclip.ClipS = ClipStyle.Text Then
                                        If sText <> oldclip.Text Then
                                            AddClip(Nothing, sText, SnapShot, ClipStyle.Text)
                                        End If
                                    Else
                                        If oldclip.ClipS <> ClipStyle.Text Then AddClip(Nothing, sText, SnapShot, ClipStyle.Text)
                                    End If
                                Else
                                    AddClip(Nothing, sText, SnapShot, ClipStyle.Text)
                                End If

                            End If
                        End If
                    End If
                End If
            End If

        End If
        ' Only paths that do not leave early reach the base handler. A message that ends in an
        ' Exit Sub above is not passed to MyBase.WndProc.
        MyBase.WndProc(m)
    End Sub
    ''' <summary>
    ''' Builds the entry from the snapshot and its kind. The width is capped at 190, or the panel
    ''' width if the panel is narrower, and the height is 100. ClipData is Nothing for image and
    ''' text entries.
    ''' </summary>
    Private Sub AddClip(ByVal ClipData As DataObject, ByVal Text As String, ByVal SnapShot As Bitmap, ByVal clips As ClipStyle)
        Dim NewClip As New ClipLabel(SnapShot, clips)
        NewClip.FlatStyle = FlatStyle.Flat
        NewClip.FlatAppearance.BorderColor = FlowLayoutPanel1.BackColor
        NewClip.BackColor = FlowLayoutPanel1.BackColor
        NewClip.AutoEllipsis = True
        If FlowLayoutPanel1.Width >= 190 Then
            NewClip.Size = New Size(190, 100)
        Else
            NewClip.Size = New Size(FlowLayoutPanel1.Width, 100)
        End If

        NewClip.ClipData = ClipData

        NewClip.Text = Text
        ' New entries go to index 0, so index 23 holds the oldest one. Disposing it removes it
        ' from the panel before the add, which keeps the count at 24 at most.
        If FlowLayoutPanel1.Controls.Count = 24 Then
            FlowLayoutPanel1.Controls(23).Dispose()
        End If
        FlowLayoutPanel1.Controls.Add(NewClip)
        ' Moves the new entry to the front. WndProc's duplicate check reads index 0, so it depends
        ' on this order.
        FlowLayoutPanel1.Controls.SetChildIndex(NewClip, 0)

    End Sub
    Private Sub FlowLayoutPanel1_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles FlowLayoutPanel1.ControlAdded
        ' The title shows the current count out of the 24-entry cap.
        TitleLabel1.MyText = "双击要粘贴的项 - " & FlowLayoutPanel1.Controls.Count & "/24"
    End Sub
    Private Sub FlowLayoutPanel1_ControlRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles FlowLayoutPanel1.ControlRemoved
        If FlowLayoutPanel1.Controls.Count > 0 Then
            TitleLabel1.MyText = "双击要粘贴的项 - " & FlowLayoutPanel1.Controls.Count & "/24"
        Else
            ' When the list is empty, the title drops the count suffix.
            TitleLabel1.MyText = "双击要粘贴的项"
        End If
    End Sub
    Private Sub ClearAllClip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearAllClip.Click
        ' The controls are copied first because Clear empties the collection. Each label is then
        ' disposed, since Clear alone only detaches them.
        Dim Lcon As List(Of Control) = FlowLayoutPanel1.Controls.Cast(Of Control)().ToList()
        FlowLayoutPanel1.Controls.Clear()
        Lcon.ForEach(Sub(c) c.Dispose())
    End Sub


    ''' <summary>
    ''' Applies the same width rule as AddClip (190, or the panel width when narrower) to all
    ''' existing entries. The loop casts every child to ClipLabel.
    ''' </summary>
    Private Sub FlowLayoutPanel1_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FlowLayoutPanel1.SizeChanged
        If FlowLayoutPanel1.Width >= 190 Then

            For Each clip As ClipLabel In FlowLayoutPanel1.Controls
                clip.Width = 190
            Next
        Else
            For Each clip As ClipLabel In FlowLayoutPanel1.Controls
                clip.Width = FlowLayoutPanel1.Width
            Next
        End If
    End Sub

    ''' <summary>
    ''' Applies the same width rule to the saved selection labels.
    ''' </summary>
    Private Sub FlowLayoutPanel2_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FlowLayoutPanel2.SizeChanged
        If FlowLayoutPanel2.Width >= 190 Then

            For Each clip As SlecetionLabel In FlowLayoutPanel2.Controls
                clip.Width = 190
            Next
        Else
            For Each clip As SlecetionLabel In FlowLayoutPanel2.Controls
                clip.Width = FlowLayoutPanel2.Width
            Next
        End If
    End Sub

    Private Sub ClearAllClip_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClearAllClip.MouseEnter
        ' The tooltip is shown 5 pixels below the hovered button. The other MouseEnter handlers
        ' place theirs the same way.
        Tips.Show("清除剪贴板", sender, 0, sender.height + 5)
    End Sub

    ''' <summary>
    ''' WndProc reads AllClip on every update, so the new value takes effect on the next clipboard
    ''' change. It is also written to the registry for the next load.
    ''' </summary>
    Private Sub MoreClip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MoreClip.Click
        Dim regkey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD DuoTab.dll\ClipBoard", True)
        If CommonUse.AllClip = 1 Then
            regkey.SetValue("AllClip", 0)
            CommonUse.AllClip = 0
        Else
            regkey.SetValue("AllClip", 1)
            CommonUse.AllClip = 1
        End If
        regkey.Close()
        ChangeClipMode(CommonUse.AllClip)
    End Sub

    ''' <summary>
    ''' Toggles DbMode between 0 and 1, saves it under DBMODE and refreshes the button image.
    ''' </summary>
    Private Sub ClipMode_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClipMode.Click
        Dim regkey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD DuoTab.dll\ClipBoard", True)
        If CommonUse.DbMode = 1 Then
            regkey.SetValue("DBMODE", 0)
            CommonUse.DbMode = 0
        Else
            regkey.SetValue("DBMODE", 1)
            CommonUse.DbMode = 1
        End If
        regkey.Close()
        ChangeMode(CommonUse.DbMode)
    End Sub

    ''' <summary>
    ''' Toggles SelSty between 0 and 1, saves it and refreshes the button image.
    ''' </summary>
    Private Sub SetSelSty_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SetSelSty.Click
        Dim regkey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD DuoTab.dll\ClipBoard", True)
        If CommonUse.SelSty = 1 Then
            regkey.SetValue("SelSty", 0)
            CommonUse.SelSty = 0
        Else
            regkey.SetValue("SelSty", 1)
            CommonUse.SelSty = 1
        End If
        regkey.Close()
        ChangeSelSty(CommonUse.SelSty)
    End Sub

    ''' <summary>
    ''' Unlike the other toggles, OneEyeMode is changed only in memory and is never written to the
    ''' registry.
    ''' </summary>
    Private Sub OnEye_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OnEye.Click
        If OneEyeMode = 1 Then
            OneEyeMode = 0
        Else
            OneEyeMode = 1
        End If
        ChangeOnEyeMode(OneEyeMode)
    End Sub

    Private Sub ClipMode_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClipMode.MouseEnter
        Tips.Show("切换双击动作" & Chr(10) & "复制到系统剪贴板 或 发送粘贴命令", sender, 0, sender.height + 5)
    End Sub

    Private Sub SetSelSty_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles SetSelSty.MouseEnter
        Tips.Show("切换选择集模式" & Chr(10) & "重载选择集 或 叠加选择集", sender, 0, sender.height + 5)
    End Sub

    Private Sub OnEye_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles OnEye.MouseEnter
        Tips.Show("切换捕捉模式(临时)" & Chr(10) & "仅面板可见时捕捉 或 总是捕捉", sender, 0, sender.height + 5)
    End Sub

    Private Sub MoreClip_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MoreClip.MouseEnter
        Tips.Show("更多的捕捉数据" & Chr(10) & "仅捕捉AutoCAD数据 或 捕捉更多的数据", sender, 0, sender.height + 5)
    End Sub

    Private Sub SaveSelection_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveSelection.MouseEnter
        Tips.Show("保存当前选择集" & Chr(10) & "保存当前选择集", sender, 0, sender.height + 5)
    End Sub

    Private Sub ClearSel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearSel.Click
        Try
            ' Labels are copied to a list first because disposing a label removes it from the
            ' collection being enumerated. Any exception is swallowed.
            Dim Lcon As New List(Of SlecetionLabel)
            For Each vcon As Object In FlowLayoutPanel2.Controls
                Lcon.Add(vcon)
            Next

            For Each Vlb As SlecetionLabel In Lcon
                ' Only visible labels are disposed. DocActive makes visible only the labels of the
                ' active drawing, so sets saved for other drawings are kept.
                If Vlb.Visible = True Then
                    Vlb.Dispose()
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    Private Sub ClearSel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClearSel.MouseEnter
        Tips.Show("清除选择集" & Chr(10) & "清除当前文件保存的选择集", sender, 0, sender.height + 5)
    End Sub
    ''' <summary>
    ''' One handler serves the MouseLeave of all seven buttons and removes any shown tooltip.
    ''' </summary>
    Private Sub ClearAllClip_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClearAllClip.MouseLeave, OnEye.MouseLeave, MoreClip.MouseLeave, ClipMode.MouseLeave, SaveSelection.MouseLeave, SetSelSty.MouseLeave, ClearSel.MouseLeave
        Try
            Tips.RemoveAll()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Saves both bitmaps as BMP into memory streams and compares the buffers byte by byte. Buffers
    ''' of different lengths return False at once, and the first differing byte ends the loop with
    ''' False.
    ''' </summary>
    Private Function MatchImage(ByVal Image1 As Bitmap, ByVal Image2 As Bitmap) As Boolean
        Dim Matched As Boolean = True
        Dim MS As New MemoryStream()
        Dim MS2 As New MemoryStream()
        Image1.Save(MS, System.Drawing.Imaging.ImageFormat.Bmp)
        Image2.Save(MS2, System.Drawing.Imaging.ImageFormat.Bmp)
        Dim Data1() As Byte = MS.GetBuffer
        Dim Data2() As Byte = MS2.GetBuffer
        If Data1.Length <> Data2.Length Then Return False
        For i = 0 To Data1.Length - 1
            If Data1(i) <> Data2(i) Then Matched = False : Exit For
        Next
        Return Matched
    End Function


    ''' <summary>
    ''' ReSiz is True only between MouseDown and MouseUp on the layout panel. OldY and OldHeigth
    ''' record where the drag started, DesP and DeltaP hold the animation's target and step, and
    ''' WholeSelect counts saved selections for default names.
    ''' </summary>
    Private ReSiz As Boolean
    Private OldY As Integer
    Private OldHeigth As Integer
    Private DesP As Integer
    Private DeltaP As Integer
    Private WholeSelect As Integer
    Private Sub TableLayoutPanel1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TableLayoutPanel1.MouseDown
        ReSiz = True
        OldHeigth = TableLayoutPanel1.RowStyles(2).Height
        ' MouseMove applies the same PointToScreen conversion, so the difference between the two Y
        ' values still equals the pointer's vertical movement.
        OldY = Me.PointToScreen(MousePosition).Y
    End Sub

    Private Sub TableLayoutPanel1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TableLayoutPanel1.MouseMove
        If ReSiz Then
            ' The new height is OldHeigth plus the drag distance, clamped to the range from 0 to
            ' Height minus 78. For example, a start of 200 dragged down 50 gives 250. Hitting the
            ' maximum sets Tag to Lock, so later resizes keep the row full.
            If OldHeigth + Me.PointToScreen(MousePosition).Y - OldY < 0 Then
                TableLayoutPanel1.RowStyles(2).Height = 0
                TableLayoutPanel1.Tag = "UnLock"
            ElseIf OldHeigth + Me.PointToScreen(MousePosition).Y - OldY > TableLayoutPanel1.Height - 78 Then
                TableLayoutPanel1.RowStyles(2).Height = TableLayoutPanel1.Height - 78
                TableLayoutPanel1.Tag = "Lock"
            Else
                TableLayoutPanel1.RowStyles(2).Height = OldHeigth + Me.PointToScreen(MousePosition).Y - OldY
                TableLayoutPanel1.Tag = "UnLock"
            End If

        End If
    End Sub

    Private Sub TableLayoutPanel1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TableLayoutPanel1.MouseUp
        ReSiz = False
        ' Only an UnLock release saves the height to ClipBoardHeight and the registry. A drag that
        ' ends at the maximum leaves the stored height unchanged.
        If TableLayoutPanel1.Tag = "UnLock" Then
            ClipBoardHeight = TableLayoutPanel1.RowStyles(2).Height
            Dim regkey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD DuoTab.dll\ClipBoard", True)
            regkey.SetValue("ClipBoardHeight", ClipBoardHeight)
            regkey.Close()
        End If

    End Sub

    Private Sub TableLayoutPanel1_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TableLayoutPanel1.SizeChanged
        ' A locked row always fills the maximum. Otherwise the stored height is used, clamped to
        ' the maximum and to no less than 0. For example, with a stored 300, shrinking the panel
        ' to 300 gives a row of 222, and growing it back to 478 restores 300.
        If TableLayoutPanel1.Tag = "Lock" Then
            TableLayoutPanel1.RowStyles(2).Height = TableLayoutPanel1.Height - 78
        Else
            If CommonUse.ClipBoardHeight > TableLayoutPanel1.Height - 78 Then
                If TableLayoutPanel1.Height - 78 >= 0 Then
                    TableLayoutPanel1.RowStyles(2).Height = TableLayoutPanel1.Height - 78
                Else
                    TableLayoutPanel1.RowStyles(2).Height = Math.Max(TableLayoutPanel1.Height - 78, 0)
                End If

            Else
                TableLayoutPanel1.RowStyles(2).Height = CommonUse.ClipBoardHeight
            End If
        End If

    End Sub

    Private Sub TitleLabel2_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TitleLabel2.DoubleClick
        ' Double-clicking toggles between the full height and the stored height, with animation.
        ' If the row is full and the stored height is not smaller, the stored height becomes
        ' Height minus 100 (at least 0) so that collapsing still moves the row.
        If TableLayoutPanel1.RowStyles(2).Height = TableLayoutPanel1.Height - 78 Then
            If CommonUse.ClipBoardHeight >= TableLayoutPanel1.Height - 78 Then
                If TableLayoutPanel1.Height - 100 < 0 Then
                    CommonUse.ClipBoardHeight = 0
                Else
                    CommonUse.ClipBoardHeight = TableLayoutPanel1.Height - 100
                End If
            End If
            DesP = CommonUse.ClipBoardHeight
            ' The distance is split into about four steps. For example, a row of 400 with a target
            ' of 300 gives a DeltaP of -25, and the ticks reach 375, 350, 325 and then 300.
            DeltaP = (DesP - TableLayoutPanel1.RowStyles(2).Height) / 4
            TableLayoutPanel1.Tag = "UnLock"
            AniT.Start()
        Else
            DesP = TableLayoutPanel1.Height - 78
            DeltaP = (DesP - TableLayoutPanel1.RowStyles(2).Height) / 4
            TableLayoutPanel1.Tag = "Lock"
            AniT.Start()
        End If
        ' DesP is saved in both cases, so after expanding, the saved height equals the full
        ' height.
        Dim regkey As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD DuoTab.dll\ClipBoard", True)
        regkey.SetValue("ClipBoardHeight", DesP)
        regkey.Close()
    End Sub


    Private Sub AniT_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles AniT.Tick
        TableLayoutPanel1.RowStyles(2).Height += DeltaP
        ' The row snaps to the target once it is within 3 pixels, which ends the animation even
        ' when DeltaP does not divide the distance evenly.
        If Math.Abs(TableLayoutPanel1.RowStyles(2).Height - DesP) <= 3 Then
            TableLayoutPanel1.RowStyles(2).Height = DesP
            AniT.Stop()
        End If
    End Sub

    Private Sub SaveSelection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveSelection.Click
        ' Uses the drawing's implied (preselected) selection. A status other than OK does nothing.
        Dim psr As PromptSelectionResult = Application.DocumentManager.MdiActiveDocument.Editor.SelectImplied
        If psr.Status = PromptStatus.OK Then
            Dim SelctionLabel As New SlecetionLabel

            SelctionLabel.FlatStyle = FlatStyle.Flat
            SelctionLabel.FlatAppearance.BorderColor = FlowLayoutPanel2.BackColor
            ' The document name in Tag is what DocActive compares to decide which labels to show.
            SelctionLabel.Tag = Application.DocumentManager.MdiActiveDocument.Name
            ' The names of the visible sets are passed to the naming dialog along with a default
            ' name built from the WholeSelect counter.
            Dim Lcon As New List(Of String)
            For Each vcon As SlecetionLabel In FlowLayoutPanel2.Controls
                If vcon.Visible = True Then
                    Lcon.Add(vcon.Text)
                End If
            Next
            Dim nameget As New GetName("选择集 " & WholeSelect, Lcon)
            If nameget.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                SelctionLabel.Text = nameget.SName
                nameget.Dispose()
                If FlowLayoutPanel2.Width >= 190 Then
                    SelctionLabel.Size = New Size(190, 30)
                Else
                    SelctionLabel.Size = New Size(FlowLayoutPanel2.Width, 30)
                End If
                SelctionLabel.ClipData = psr.Value.GetObjectIds
                FlowLayoutPanel2.Controls.Add(SelctionLabel)
                FlowLayoutPanel2.Controls.SetChildIndex(SelctionLabel, 0)


                ' The count is read from the title text after the dash. A title with no count
                ' becomes 1, and a title ending in 2 becomes 3.
                Dim GroupName() As String = TitleLabel2.MyText.Split(New String() {"-"}, StringSplitOptions.RemoveEmptyEntries)
                If GroupName.Length = 1 Then
                    TitleLabel2.MyText = "保存的选择集 - 1"
                Else
                    Dim Acount As Integer = CType(GroupName(1), Integer) + 1
                    TitleLabel2.MyText = "保存的选择集 - " & Acount
                End If
                ' The counter grows only when a set is saved and never decreases, so default names
                ' keep counting across drawings.
                WholeSelect += 1
            Else
                nameget.Dispose()
            End If
        End If

    End Sub

    Private Sub DocActive(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
        ' Shows only the labels tagged with the activated document's name and rebuilds the title
        ' count from them. When no label matches, the count suffix is dropped.
        Dim DocName As String = e.Document.Name
        Dim SelCount As Integer
        For Each SlecetionLabel As SlecetionLabel In FlowLayoutPanel2.Controls
            If SlecetionLabel.Tag = DocName Then
                SlecetionLabel.Visible = True
                SelCount += 1
            Else
                SlecetionLabel.Visible = False
            End If
        Next
        If SelCount = 0 Then
            TitleLabel2.MyText = "保存的选择集"
        Else
            TitleLabel2.MyText = "保存的选择集 - " & SelCount
        End If
    End Sub

    Private Sub DocClose(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentDestroyedEventArgs)
        Dim DocName As String = e.FileName
        ' The labels are copied with ToList because disposing one removes it from the collection
        ' being enumerated.
        For Each SlecetionLabel As SlecetionLabel In FlowLayoutPanel2.Controls.Cast(Of SlecetionLabel)().ToList()
            If SlecetionLabel.Tag = DocName Then
                SlecetionLabel.Dispose()
            End If
        Next
    End Sub
    Private Sub FlowLayoutPanel2_ControlRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles FlowLayoutPanel2.ControlRemoved
        Try
            ' Every removal lowers the count in the title by one, and reaching 0 drops the suffix.
            ' When the title has no count, indexing GroupName(1) throws, the exception is
            ' swallowed and the title is left unchanged.
            Dim GroupName() As String = TitleLabel2.MyText.Split(New String() {"-"}, StringSplitOptions.RemoveEmptyEntries)

            Dim Acount As Integer = CType(GroupName(1), Integer) - 1
            If Acount = 0 Then
                TitleLabel2.MyText = "保存的选择集"
                Exit Sub
            End If
            TitleLabel2.MyText = "保存的选择集 - " & Acount
        Catch ex As Exception

        End Try
    End Sub
End Class
