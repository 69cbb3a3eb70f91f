' Handles mouse releases on document tabs, keeps the tab strip's visibility and tab widths in step
' with the number of tabs, and runs the main and context menu commands that save, close or exit
' drawings. A tab reaches its drawing through Tag.doc, and every save or close path tests for a
' ":" in the drawing name to choose between direct Document calls and AutoCAD commands sent by
' SendStringToExecute. Multi-tab actions work on tabs whose Choosed flag is set. The context menu
' handlers act on MenuTbn, which is set only by a right click. The menu fades share one AniTimer
' and AniStep.
Imports System.Runtime.InteropServices
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports System.Windows
Imports System.Windows.Forms
Imports System.Linq

Partial Public Class DocumentsTabPanel
    Inherits System.Windows.Forms.UserControl

#Region "Custom Events"

    Private Sub Tbn_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)

        TbnisMouseDown = False
        ' MenuTbn is cleared on every button release and set again only by a right click. Menu
        ' handlers that test MenuTbn therefore act only right after a right click on a tab.
        MenuTbn = Nothing

        ' Right button opens the context menu. Left button closes tabs only when the press lands
        ' in the tab's close region. Middle button closes tabs only when MidClose is on and the
        ' tab is not locked.
        If e.Button = MouseButtons.Right Then
            MenuTbn = sender

            ' A right click on a tab outside the current multi-selection drops that selection and
            ' leaves only the active document's tab checked, so SaveMe_Click then takes its
            ' single-tab branch for MenuTbn.
            If MenuTbn.Choosed = False Then
                For i = 0 To DocsPanels.Items.Count - 1
                    Dim px As ToolstripButtonWithCloseButton = DocsPanels.Items(i)

                    px.Choosed = False
                    px.Checked = False

                    If px.ActiveDoc Then
                        px.Checked = True
                    End If

                Next
            End If

            ' PreCheck keeps the tab's checked state from before the menu forces it on while the
            ' menu is shown.
            PreCheck = MenuTbn.Checked
            MenuTbn.Checked = True

            ' With the fade on, the menu opens 10 pixels above the pointer instead of at the
            ' pointer.
            If ShowMenuAni Then
                Rmenu.Show(MousePosition.X, MousePosition.Y - 10)
            Else
                Rmenu.Show(MousePosition)
            End If

        ElseIf e.Button = MouseButtons.Left Then

            If CType(sender, ToolstripButtonWithCloseButton).InCloseRegion Then

                ' An unchosen tab closes only its own drawing. A chosen tab closes every chosen
                ' tab.
                If sender.choosed = False Then

                    Dim dwg As Document = sender.Tag.doc


                    ' A name holding ":" is a drawing with a full path, so it can be closed
                    ' directly. Other names go through AutoCAD's CLOSE command, and the trailing
                    ' space ends that command line.
                    If dwg.Name.Contains(":") Then

                        If Not dwg.AcadDocument.saved Then
                            ' The prompt asks whether to save changes to the file. Yes makes an
                            ' optional backup and then saves to the same name. No discards. Cancel
                            ' has no case here, so the drawing stays open.
                            Select Case MsgBox("是否保存对 " + FileIO.FileSystem.GetName(dwg.Name) + " 的更改？", vbYesNoCancel Or vbQuestion Or vbDefaultButton1, "AutoCAD")
                                Case MsgBoxResult.Yes
                                    If SaveBak Then
                                        SaveABak(dwg.Name)
                                    End If
                                    dwg.CloseAndSave(dwg.Name)
                                Case MsgBoxResult.No
                                    dwg.CloseAndDiscard()
                            End Select
                        Else
                            dwg.CloseAndDiscard()
                        End If
                    Else
                        dwg.SendStringToExecute("Close ", True, False, False)
                    End If

                Else

                    ' Chosen tabs are first copied into an array, so the close loop does not rely
                    ' on DocsPanels.Items staying the same while drawings close. ReDim Preserve
                    ' grows it by one per hit: with two chosen tabs its length goes 0 to 1 (stored
                    ' at index 0) and then 1 to 2 (stored at index 1).
                    Dim Choosed() As ToolstripButtonWithCloseButton = {}

                    For Each tbm As ToolstripButtonWithCloseButton In DocsPanels.Items
                        If tbm.Choosed Then
                            ReDim Preserve Choosed(Choosed.Length)
                            Choosed(Choosed.Length - 1) = tbm
                        End If
                    Next

                    For Each tbn In Choosed

                        Dim dwg As Document = tbn.Tag.doc

                        If dwg.Name.Contains(":") Then

                            If Not dwg.AcadDocument.saved Then
                                Select Case MsgBox("是否保存对 " + FileIO.FileSystem.GetName(dwg.Name) + " 的更改？", vbYesNoCancel Or vbQuestion Or vbDefaultButton1, "AutoCAD")
                                    Case MsgBoxResult.Yes
                                        If SaveBak Then
                                            SaveABak(dwg.Name)
                                        End If
                                        dwg.CloseAndSave(dwg.Name)
                                    Case MsgBoxResult.No
                                        dwg.CloseAndDiscard()
                                    ' Cancel keeps this drawing open and takes its tab out of the
                                    ' selection. Only the active document's tab stays checked,
                                    ' while the remaining chosen tabs still get their own prompt.
                                    Case Else
                                        tbn.Choosed = False
                                        tbn.Checked = False
                                        If tbn.ActiveDoc Then
                                            tbn.Checked = True
                                        End If
                                End Select
                            Else
                                dwg.CloseAndDiscard()
                            End If
                        Else
                            dwg.SendStringToExecute("Close ", True, False, False)
                        End If

                    Next
                End If

            End If

        ElseIf e.Button = MouseButtons.Middle Then


            ' Same close logic as the left-button branch. CloseLock blocks only the middle-button
            ' close.
            If MidClose AndAlso Not sender.CloseLock Then
                If sender.choosed = False Then

                    Dim dwg As Document = sender.Tag.doc


                    If dwg.Name.Contains(":") Then

                        If Not dwg.AcadDocument.saved Then
                            Select Case MsgBox("是否保存对 " + FileIO.FileSystem.GetName(dwg.Name) + " 的更改？", vbYesNoCancel Or vbQuestion Or vbDefaultButton1, "AutoCAD")
                                Case MsgBoxResult.Yes
                                    If SaveBak Then
                                        SaveABak(dwg.Name)
                                    End If
                                    dwg.CloseAndSave(dwg.Name)
                                Case MsgBoxResult.No
                                    dwg.CloseAndDiscard()
                            End Select
                        Else
                            dwg.CloseAndDiscard()
                        End If
                    Else
                        dwg.SendStringToExecute("Close ", True, False, False)
                    End If

                Else

                    Dim Choosed() As ToolstripButtonWithCloseButton = {}

                    For Each tbm As ToolstripButtonWithCloseButton In DocsPanels.Items
                        If tbm.Choosed Then
                            ReDim Preserve Choosed(Choosed.Length)
                            Choosed(Choosed.Length - 1) = tbm
                        End If
                    Next

                    For Each tbn In Choosed

                        Dim dwg As Document = tbn.Tag.doc

                        If dwg.Name.Contains(":") Then

                            If Not dwg.AcadDocument.saved Then
                                Select Case MsgBox("是否保存对 " + FileIO.FileSystem.GetName(dwg.Name) + " 的更改？", vbYesNoCancel Or vbQuestion Or vbDefaultButton1, "AutoCAD")
                                    Case MsgBoxResult.Yes
                                        If SaveBak Then
                                            SaveABak(dwg.Name)
                                        End If
                                        dwg.CloseAndSave(dwg.Name)
                                    Case MsgBoxResult.No
                                        dwg.CloseAndDiscard()
                                    Case Else
                                        tbn.Choosed = False
                                        tbn.Checked = False
                                        If tbn.ActiveDoc Then
                                            tbn.Checked = True
                                        End If
                                End Select
                            Else
                                dwg.CloseAndDiscard()
                            End If
                        Else
                            dwg.SendStringToExecute("Close ", True, False, False)
                        End If

                    Next
                End If
            End If

        End If

        ' Tooltips are cleared after any button release. Failures from either tooltip object are
        ' ignored.
        Try
            ToolTip1.RemoveAll()
        Catch ex As Exception

        End Try

        Try
            ImgToolTips1.RemoveAll()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Handles both additions and removals. With OneHide set, the whole DTP panel is hidden while
    ''' at most one tab exists. Unistalled or IsBase leave visibility untouched.
    ''' </summary>
    Private Sub DocsPanels_ItemRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemEventArgs) Handles DocsPanels.ItemRemoved, DocsPanels.ItemAdded

        If Not Unistalled Then
            If OneHide Then
                If DocsPanels.Items.Count <= 1 Then
                    If Not IsBase Then DTP.Visible = False
                Else
                    If Not IsBase Then DTP.Visible = True
                End If

            Else
                If Not IsBase Then DTP.Visible = True
            End If
        End If

        Try
            ' The strip width minus its right padding is split evenly by integer division, for
            ' example (1000 - 40) \ 4 = 240. With no tabs left, the division by zero throws, the
            ' Try swallows it, and Averagewidth and the tab widths keep their old values.
            Averagewidth = (DocsPanels.Width - DocsPanels.Padding.Right) \ DocsPanels.Items.Count

            For i = 0 To TP.DocsPanels.Items.Count - 1
                Dim mtbn As ToolstripButtonWithCloseButton = TP.DocsPanels.Items(i)
                mtbn.ValuedWidth()
            Next
        Catch ex As Exception

        End Try

    End Sub

    Private Sub DocsPanels_LayoutCompleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles DocsPanels.Resize

        Try
            ' Runs on every resize of the strip, with the same even split and the same swallowed
            ' failure on an empty strip.
            Averagewidth = (DocsPanels.Width - DocsPanels.Padding.Right) \ DocsPanels.Items.Count

            For i = 0 To TP.DocsPanels.Items.Count - 1
                Dim mtbn As ToolstripButtonWithCloseButton = TP.DocsPanels.Items(i)
                mtbn.ValuedWidth()
            Next
        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Menus"


    Private Sub SaveAllThenExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveAllThenExit.Click


        Dim dwg As Document = Nothing
        ' The tab items are copied to an array first, because closing drawings can change
        ' DocsPanels.Items during the loop. Each tab has its own Try, so one failing drawing does
        ' not stop the rest.
        Dim tbns(DocsPanels.Items.Count - 1) As Object
        DocsPanels.Items.CopyTo(tbns, 0)
        For Each tbno In tbns
            Try
                Dim tbnd As ToolStripButton = tbno
                dwg = tbnd.Tag.doc
                ' Drawings with a path are backed up if SaveBak is set and then saved under their
                ' own name without a prompt. Unpathed drawings get the CLOSE command instead.
                If dwg.Name.Contains(":") Then
                    If SaveBak Then
                        SaveABak(dwg.Name)
                    End If
                    dwg.CloseAndSave(dwg.Name)
                Else
                    dwg.SendStringToExecute("close ", True, False, False)
                End If
            Catch ex As Exception

            End Try
        Next tbno

        ' Quit runs after every tab has been handled, even if some of them failed.
        Quit()

    End Sub

    Private Sub NoSaveThenExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NoSaveThenExit.Click

        Dim dwg As Document = Nothing
        Dim tbns(DocsPanels.Items.Count - 1) As Object
        DocsPanels.Items.CopyTo(tbns, 0)
        For Each tbno In tbns
            Try
                Dim tbnd As ToolStripButton = tbno
                dwg = tbnd.Tag.doc
                ' Every drawing is closed and all unsaved changes are dropped, with no prompt.
                dwg.CloseAndDiscard()
            Catch ex As Exception

            End Try
        Next tbno

        Quit()

    End Sub

    ''' <summary>
    ''' Same save-and-close pass as SaveAllThenExit_Click, but AutoCAD stays open.
    ''' </summary>
    Private Sub SaveAndCloseAll_Click(sender As Object, e As EventArgs) Handles SaveAndCloseAll.Click

        Dim dwg As Document = Nothing
        Dim tbns(DocsPanels.Items.Count - 1) As Object
        DocsPanels.Items.CopyTo(tbns, 0)

        For Each tbno In tbns
            Try
                Dim tbnd As ToolStripButton = tbno
                dwg = tbnd.Tag.doc

                If dwg.Name.Contains(":") Then

                    If SaveBak Then
                        SaveABak(dwg.Name)
                    End If

                    dwg.CloseAndSave(dwg.Name)

                Else
                    dwg.SendStringToExecute("close ", True, False, False)
                End If

            Catch ex As Exception

            End Try
        Next tbno

    End Sub

    ''' <summary>
    ''' Closes every open drawing without saving and without any prompt.
    ''' </summary>
    Private Sub CloseNotSave_Click(sender As Object, e As EventArgs) Handles CloseNotSave.Click

        Dim dwg As Document = Nothing
        Dim tbns(DocsPanels.Items.Count - 1) As Object
        DocsPanels.Items.CopyTo(tbns, 0)

        For Each tbno In tbns
            Try
                Dim tbnd As ToolStripButton = tbno
                dwg = tbnd.Tag.doc

                dwg.CloseAndDiscard()

            Catch ex As Exception

            End Try
        Next tbno

    End Sub

    Private Sub SaveAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveAll.Click

        Dim dwg As Document = Nothing
        Dim tbns(DocsPanels.Items.Count - 1) As Object
        DocsPanels.Items.CopyTo(tbns, 0)

        For Each tbno In tbns

            Try
                Dim tbnd As ToolstripButtonWithCloseButton = tbno
                dwg = tbnd.Tag.doc
                If dwg.Name.Contains(":") Then

                    If SaveBak Then
                        SaveABak(dwg.Name)
                    End If

                    Try
                        ' The document is locked around the direct save, because the menu click
                        ' comes from outside any AutoCAD command. The lock is released at End
                        ' Using, even on failure.
                        Using dwg.LockDocument()
                            dwg.AcadDocument.Save()
                        End Using
                    Catch ex As Exception
                        ' A failed direct save is handed to QSAVE, as in SaveMe_Click; the tab
                        ' keeps its "*" until that save is done.
                        dwg.SendStringToExecute("qsave ", True, False, False)
                        Continue For
                    End Try

                Else
                    ' An unpathed drawing gets the SAVE command, which asks for a file name.
                    dwg.SendStringToExecute("save ", True, False, False)
                End If
                ' The tab text is refreshed after the save, so the "*" goes with it.
                tbnd.HText = tbnd.Text.Replace("*", "")
            Catch ex As Exception

            End Try
        Next tbno

    End Sub
    Private Sub AboutTab_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutTab.Click

        Dim f As New AboutTab
        ' The About dialog opens on its fourth page, since SelectedIndex is zero-based.
        f.AboutTabControl.SelectedIndex = 3
        f.ShowDialog()

    End Sub
    Private Sub ToolStripDropDownButton_DropDownOpening(sender As Object, e As System.EventArgs) Handles MainMenu.DropDownOpening

        ' Drawing-wide commands are enabled only while at least one tab exists.
        If DocsPanels.Items.Count = 0 Then

            SaveAll.Enabled = False
            SaveAllThenExit.Enabled = False
            NoSaveThenExit.Enabled = False
            CloseNotSave.Enabled = False
            BakManager.Enabled = False
            SaveAndCloseAll.Enabled = False
            ClipB.Enabled = False

        Else
            SaveAll.Enabled = True
            SaveAllThenExit.Enabled = True
            NoSaveThenExit.Enabled = True
            CloseNotSave.Enabled = True
            BakManager.Enabled = True
            SaveAndCloseAll.Enabled = True
            ClipB.Enabled = True
        End If

        ' NewVersion(0) is shown in the menu text and NewVersion(1) is kept in the item's Tag. The
        ' item and its separator are shown only when FindNewVersion is set.
        If FindNewVersion Then
            DownloadNew.Text = "下载新版本（" + NewVersion(0) + "）"
            DownloadNew.Tag = NewVersion(1)
            DownloadNew.Visible = True
            sepDown.Visible = True
        Else
            DownloadNew.Visible = False
            sepDown.Visible = False
        End If

        If ShowMenuAni Then
            Try
                ' The previous fade timer is disposed. On the first opening AniTimer is Nothing, and that
                ' exception is ignored.
                AniTimer.Dispose()
            Catch ex As Exception

            End Try

            ' The menu starts at 0.1 opacity and gains 0.1 every 20 ms. After 10 steps AniStep reaches
            ' 10 and the timer stops on the next tick.
            MainMenu.DropDown.Opacity = 0.1
            AniTimer = New Timer
            AniTimer.Interval = 20
            ' ExtraEditFade_Tick and SysDwgFade_Tick use the same AniTimer and AniStep, so only one fade can run at a time.
            AddHandler AniTimer.Tick, AddressOf MainMenuFade_Tick
            AniStep = 0

            AniTimer.Start()
        End If

    End Sub


    ''' <summary>
    ''' Disposing AniTimer on close stops a fade that is still running.
    ''' </summary>
    Private Sub MainMenu_DropDownClosed(sender As Object, e As EventArgs) Handles MainMenu.DropDownClosed

        If ShowMenuAni Then
            Try
                ' Closing before ten ticks ends the fade early. The next opening resets the
                ' opacity to 0.1.
                AniTimer.Dispose()
            Catch ex As Exception

            End Try
        End If

    End Sub

    Private Sub ExtraEditFade_Tick(sender As Object, e As EventArgs)

        ' AniStep counts the steps taken. At 10 the fade is finished.
        If AniStep >= 10 Then
            AniTimer.Stop()
        Else
            AniStep += 1
            ExtraEdit.Opacity += 0.1
        End If
    End Sub
    ''' <summary>
    ''' Same ten-step fade as ExtraEditFade_Tick, applied to SysDwg.
    ''' </summary>
    Private Sub SysDwgFade_Tick(sender As Object, e As EventArgs)

        If AniStep >= 10 Then
            AniTimer.Stop()
        Else
            AniStep += 1
            SysDwg.Opacity += 0.1
        End If
    End Sub
    ''' <summary>
    ''' Stops on the tick after the tenth step, so with the 20 ms interval the fade lasts about 220
    ''' ms.
    ''' </summary>
    Private Sub MainMenuFade_Tick(sender As Object, e As EventArgs)

        If AniStep >= 10 Then
            AniTimer.Stop()
        Else
            AniStep += 1
            MainMenu.DropDown.Opacity += 0.1
        End If

    End Sub

    Private Sub ShowInDirs_Click(sender As Object, e As System.EventArgs) Handles ShowInDirs.Click
        ' MenuTbn is Nothing unless the last button release was a right click on a tab. Explorer's
        ' /select switch opens the drawing's folder with the file highlighted, and the quotes keep
        ' paths with spaces whole.
        If MenuTbn IsNot Nothing Then
            Shell("Explorer /select,""" & MenuTbn.Tag.doc.name & """", AppWinStyle.NormalFocus)
        End If

    End Sub

    Private Sub SaveMe_Click(sender As Object, e As EventArgs) Handles SaveMe.Click
        If MenuTbn IsNot Nothing Then

            ' Works on MenuTbn alone unless that tab is part of a multi-selection. The right-click
            ' handler makes sure a tab outside the selection is not chosen.
            If Not MenuTbn.Choosed Then

                If MenuTbn.Tag.doc.name.ToString.Contains(":") Then
                    Try
                        Dim dwg As Document = MenuTbn.Tag.doc
                        If SaveBak Then
                            SaveABak(dwg.Name)
                        End If

                        Using dwg.LockDocument()
                            dwg.AcadDocument.Save()
                        End Using

                        ' After a direct save, the tab text is reset to the bare file name, which
                        ' also drops any "*".
                        MenuTbn.HText = FileIO.FileSystem.GetName(dwg.Name)
                    Catch ex As Exception
                        ' If the backup or direct save throws, the QSAVE command is used instead,
                        ' and the tab text is left as it was.
                        MenuTbn.Tag.doc.SendStringToExecute("qsave ", True, False, False)
                    End Try
                Else
                    MenuTbn.Tag.doc.SendStringToExecute("save ", True, False, False)
                End If
            Else

                Dim Choosed() As ToolstripButtonWithCloseButton = {}

                For Each tbm As ToolstripButtonWithCloseButton In DocsPanels.Items
                    If tbm.Choosed Then
                        ReDim Preserve Choosed(Choosed.Length)
                        Choosed(Choosed.Length - 1) = tbm
                    End If
                Next


                ' Each chosen tab is saved the same way as a single tab. The loop then clears its
                ' choice, so afterwards only the active document's tab stays checked.
                For Each tbn In Choosed
                    If tbn.Tag.doc.name.ToString.Contains(":") Then
                        Try
                            Dim dwg As Document = tbn.Tag.doc
                            If SaveBak Then
                                SaveABak(dwg.Name)
                            End If

                            Using dwg.LockDocument()
                                dwg.AcadDocument.Save()
                            End Using

                            tbn.HText = FileIO.FileSystem.GetName(dwg.Name)
                        Catch ex As Exception
                            tbn.Tag.doc.SendStringToExecute("qsave ", True, False, False)
                        End Try
                    Else
                        tbn.Tag.doc.SendStringToExecute("save ", True, False, False)
                    End If
                    tbn.Choosed = False
                    tbn.Checked = False
                    If tbn.ActiveDoc Then tbn.Checked = True
                Next
            End If
        End If
    End Sub
#End Region


End Class
