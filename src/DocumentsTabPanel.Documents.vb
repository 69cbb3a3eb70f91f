' Keeps a strip of tab buttons, one per open drawing, in step with the host's documents. IniDocs
' builds the buttons at load, AddDocs appends one per newly opened drawing, ChangeDocs re-marks
' the active one on a switch and DelDocs disposes the active button. Each button's Tag holds a
' DocumentAndThum carrying the document, an optional preview bitmap and the file version; GetThum
' refreshes that bitmap for the active drawing. ActiveTbn is the shared pointer to the active
' drawing's button, and it must be kept current because modification, save and close handlers act
' on it rather than on the event's sender. Opened drawings are recorded as values under a
' CrashDeal registry key, and DelDocs removes them.
Imports System.Windows.Forms
Imports System.Drawing

Imports System.Runtime.InteropServices.Marshal

Imports System.Runtime.InteropServices
Imports System.ComponentModel

Imports Microsoft.Win32

Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Internal
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices

Imports AutoCAD_DuoTab.MouseMenuMod
Imports Application = Autodesk.AutoCAD.ApplicationServices.Application

Partial Public Class DocumentsTabPanel  '边缘面板
    Inherits UserControl


    ''' <summary>
    ''' 初始化文档对象链接，在Load事件中
    ''' </summary>
    ''' <param name="s">文档</param>
    ''' <param name="b">被激活文档</param>
    Friend Sub IniDocs(ByVal s() As Document, ByVal b As Document)
        ' Each document gets its own button with the same handler set as AddDocs wires. Only the
        ' button whose document is b becomes ActiveTbn.
        Dim tbn As ToolstripButtonWithCloseButton
        For Each Doc As Document In s
            tbn = New ToolstripButtonWithCloseButton
            AddHandler tbn.MouseUp, AddressOf Tbn_MouseUp
            AddHandler tbn.MouseDown, AddressOf Tbn_MouseDown

            AddHandler tbn.MouseEnter, AddressOf Tbn_MouseEnter
            AddHandler tbn.MouseLeave, AddressOf Tbn_MouseLeave
            AddHandler tbn.HtextChanged, AddressOf Tbn_HTextChange
            AddHandler tbn.MouseHover, AddressOf Tbn_MouseHover

            AddHandler tbn.DragOver, AddressOf Tbn_DragOver
            AddHandler tbn.DragEnter, AddressOf Tbn_DragEnter
            AddHandler tbn.DragLeave, AddressOf Tbn_DragLeave
            AddHandler tbn.DragDrop, AddressOf Tbn_DragDrop

            ' Text colour and icon display follow the panel's current theme and icon settings, so
            ' buttons created later match existing ones.
            If IsWhite Then tbn.ForeColor = Color.White Else tbn.ForeColor = Color.Black
            If IsShowFileIcon Then tbn.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText Else tbn.DisplayStyle = ToolStripItemDisplayStyle.Text
            tbn.HText = My.Computer.FileSystem.GetName(Doc.Name)
            ' This margin is replaced two lines below by Padding(0), so only the zero margin takes
            ' effect.
            tbn.Margin = New Padding(2, 1, 0, 1)                        '更改边距
            ' The thumbnail argument is left out here; GetThum fills it later for the active
            ' drawing only.
            tbn.Tag = New DocumentAndThum(Doc, , GetDwgVersion(Doc))
            tbn.Margin = New Padding(0)
            tbn.Padding = BTpadding
            DocsPanels.Items.Add(tbn)                                   '添加至列表
            ' ActiveDoc and Checked are set only after Items.Add, as the original comment
            ' requires.
            If Doc Is b Then
                tbn.ActiveDoc = True                                    '激活选择必须在添加列表以后
                tbn.Checked = True
                ActiveTbn = tbn
            End If
            tbn.AutoToolTip = False

            ' Document events are subscribed once per document, so modification, command-end and
            ' selection changes reach this panel for every open drawing.
            AddHandler Doc.Database.ObjectModified, AddressOf Database_ObjectModified      '添加文档关联事件
            AddHandler Doc.CommandEnded, AddressOf Document_CommandEnded                 '添加文档关联事件

            AddHandler Doc.ImpliedSelectionChanged, AddressOf Document_ImpliedSelectionChanged

        Next

    End Sub

    Friend Sub AddDocs(ByVal s As Document)
        ' The previous active button is unmarked first, because the new document becomes the
        ' active one.
        ActiveTbn.ActiveDoc = False
        ActiveTbn.Checked = False

        Dim tbn As New ToolstripButtonWithCloseButton
        tbn.AutoToolTip = False
        AddHandler tbn.MouseEnter, AddressOf Tbn_MouseEnter
        AddHandler tbn.MouseUp, AddressOf Tbn_MouseUp
        AddHandler tbn.MouseDown, AddressOf Tbn_MouseDown
        AddHandler tbn.MouseLeave, AddressOf Tbn_MouseLeave
        AddHandler tbn.HtextChanged, AddressOf Tbn_HTextChange
        AddHandler tbn.MouseHover, AddressOf Tbn_MouseHover

        AddHandler tbn.DragOver, AddressOf Tbn_DragOver
        AddHandler tbn.DragEnter, AddressOf Tbn_DragEnter
        AddHandler tbn.DragLeave, AddressOf Tbn_DragLeave
        AddHandler tbn.DragDrop, AddressOf Tbn_DragDrop

        If IsWhite Then tbn.ForeColor = Color.White Else tbn.ForeColor = Color.Black
        If IsShowFileIcon Then tbn.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText Else tbn.DisplayStyle = ToolStripItemDisplayStyle.Text
        tbn.HText = My.Computer.FileSystem.GetName(s.Name)          '修改文字为文件名
        tbn.Margin = New Padding(2, 1, 0, 1)  '更改边距
        tbn.Tag = New DocumentAndThum(s, , GetDwgVersion(s))
        tbn.Margin = New Padding(0)
        tbn.Padding = BTpadding
        DocsPanels.Items.Add(tbn)                                   '添加至列表
        ' ActiveTbn is not reassigned in this method, so it keeps pointing at the previous button
        ' until ChangeDocs runs.
        tbn.ActiveDoc = True                                                '激活选择必须在添加列表以后
        tbn.Checked = True
        AddHandler s.Database.ObjectModified, AddressOf Database_ObjectModified        '添加文档关联事件

        AddHandler s.CommandEnded, AddressOf Document_CommandEnded                   '添加文档关联事件
        AddHandler s.ImpliedSelectionChanged, AddressOf Document_ImpliedSelectionChanged
        ' The value name is the document's full name and the data is "Opened"; DelDocs deletes the
        ' same name when the drawing closes.
        crashs = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey _
                                                              + "\Applications\AutoCAD Duotab.dll\CrashDeal", True)
        crashs.SetValue(s.Name, "Opened")
        crashs.Close()

        ' A preview failure must not abort adding the tab, so any exception from GetThum is
        ' ignored.
        Try
            GetThum()
        Catch ex As System.Exception

        End Try



    End Sub


    Private Sub Database_ObjectModified(sender As Object, e As ObjectEventArgs)
        ' Strips any existing "*" before appending one, so repeated modifications leave exactly
        ' one marker, e.g. "A.dwg*" stays "A.dwg*". The marker lands on ActiveTbn, not on the
        ' sender's own button.
        ActiveTbn.Text = ActiveTbn.Text.Replace("*", "") + "*"
    End Sub

    ''' <summary>
    ''' 选择集变化，交给悬浮菜单（UseMM关闭时SelectChange不做任何事）
    ''' </summary>
    Private Sub Document_ImpliedSelectionChanged(sender As Object, e As EventArgs)
        SelectChange(sender, e)
    End Sub

    ''' <summary>
    ''' 图纸文件的版本号（DwgVersion的值，如AC1015为23），供版本图标使用；未保存的新图没有文件，返回0。
    ''' </summary>
    Private Function GetDwgVersion(ByVal doc As Document) As Int16
        ' A drawing that has never been saved has a bare name with no drive colon, e.g.
        ' "Drawing1.dwg", so it reports version 0.
        If Not doc.Name.Contains(":") Then Return 0
        Return CShort(doc.Database.OriginalFileVersion)
    End Function

    ''' <summary>
    ''' 命令事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Document_CommandEnded(sender As Object, e As CommandEventArgs)
        ' Upper-casing and Contains match every command whose global name includes SAVE, such as
        ' QSAVE and SAVEAS, so a save-as updates the label and version too.
        Dim cmdName As String = UCase(e.GlobalCommandName)
        If cmdName.Contains("SAVE") Then
            Dim doc = Application.DocumentManager.MdiActiveDocument '获取当前文档
            ActiveTbn.HText = My.Computer.FileSystem.GetName(doc.Name) '修改文字为文件名
            ' Rebuilds the Tag with the same document and thumbnail but a freshly read version,
            ' since a save-as can change the file format.
            ActiveTbn.Tag = New DocumentAndThum(ActiveTbn.Tag.Doc, ActiveTbn.Tag.thum, GetDwgVersion(ActiveTbn.Tag.doc))
            ' A backup is only made when the drawing now has a real path and the SaveBak setting
            ' is on.
            If doc.Name.Contains(":") Then
                If SaveBak Then
                    SaveABak(doc.Name)
                End If
            End If
        ElseIf cmdName.Contains("NEW") Then
            Try
                GetThum()
            Catch ex As System.Exception

            End Try
        End If

    End Sub

    Private Sub StartCommand(sender As Object, e As CommandEventArgs)
        Try
            ' Any failure while disposing WGS is swallowed so command start is never interrupted.
            WGS.Dispose()
        Catch ex As System.Exception

        End Try
    End Sub

    Friend Sub DelDocs(ByVal s1 As String)
        ' Assumes the closing drawing is the one behind ActiveTbn; s1 is only used for the
        ' registry entry.
        ActiveTbn.Dispose()
        crashs = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey _
                                                              + "\Applications\AutoCAD Duotab.dll\CrashDeal", True)
        Try
            ' DeleteValue throws when the name was never recorded, or when crashs is Nothing because
            ' an uninstall removed the add-in's key at quit; both cases are ignored.
            crashs.DeleteValue(s1)
            crashs.Close()
        Catch ex As System.Exception

        End Try

    End Sub

    ''' <summary>
    ''' 切换至对应文档,会在Sc事件中调用
    ''' </summary>
    ''' <param name="s">当前文档</param>
    ''' <remarks></remarks>
    Friend Sub ChangeDocs(ByVal s As Document) '当前文档
        Try
            ' The first pass assumes every button's Tag still points at a live document. Any
            ' exception drops into the recovery loop below.
            CurDoc = s
            ActiveTbn.ActiveDoc = False
            ActiveTbn.Choosed = False
            ActiveTbn.Checked = False
            ' Clears Choosed and Checked on every button and re-marks only the one whose document
            ' is s. Every unsaved drawing also gets its "*" marker restored.
            For i = 0 To DocsPanels.Items.Count - 1
                Dim tbn As ToolstripButtonWithCloseButton = DocsPanels.Items(i)
                tbn.Choosed = False
                tbn.Checked = False                             '取消其他文档按钮的选择
                If tbn.Tag.doc Is s Then
                    tbn.ActiveDoc = True
                    tbn.Checked = True
                    ActiveTbn = tbn
                End If '检测Tag是否指向正确文档，主要为了检测switchuser
                Dim d As Document = tbn.Tag.doc
                ' Reads the saved flag through the late-bound COM document.
                If Not d.AcadDocument.saved Then
                    tbn.Text = tbn.Text.Replace("*", "") + "*"
                End If
            Next
            crashs = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey _
                                                                 + "\Applications\AutoCAD Duotab.dll\CrashDeal", True)
            crashs.SetValue(s.Name, "Opened")
            crashs.Close()

        Catch
            ' Recovery: finds the first button whose document has no database, or whose database
            ' query throws. That button is rebound to the current active document, made active and
            ' renamed, and the search then stops.
            For i = 0 To DocsPanels.Items.Count - 1
                Dim tbn As ToolstripButtonWithCloseButton = DocsPanels.Items(i)

                Try
                    Dim d As Document = tbn.Tag.doc
                    Try
                        If d.TryGetDatabase Is Nothing Then

                            tbn.Tag = New DocumentAndThum(Application.DocumentManager.MdiActiveDocument, , GetDwgVersion(Application.DocumentManager.MdiActiveDocument))
                            tbn.Choosed = False
                            tbn.ActiveDoc = True
                            tbn.Checked = True
                            tbn.HText = My.Computer.FileSystem.GetName(tbn.Tag.doc.name)    '修改文字为文件名
                            ActiveTbn = tbn
                            If IsShowFileIcon Then tbn.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText Else tbn.DisplayStyle = ToolStripItemDisplayStyle.Text
                            crashs = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey _
                                                              + "\Applications\AutoCAD Duotab.dll\CrashDeal", True)

                            crashs.SetValue(s.Name, "Opened")
                            crashs.Close()
                            Exit For
                        End If
                    Catch ex As System.Exception
                        tbn.Tag = New DocumentAndThum(Application.DocumentManager.MdiActiveDocument, , GetDwgVersion(Application.DocumentManager.MdiActiveDocument))
                        tbn.Choosed = False
                        tbn.ActiveDoc = True
                        tbn.Checked = True
                        tbn.HText = My.Computer.FileSystem.GetName(tbn.Tag.doc.name)    '修改文字为文件名
                        ActiveTbn = tbn
                        If IsShowFileIcon Then tbn.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText Else tbn.DisplayStyle = ToolStripItemDisplayStyle.Text
                        crashs = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey _
                                                                  + "\Applications\AutoCAD Duotab.dll\CrashDeal", True)
                        crashs.SetValue(s.Name, "Opened")
                        crashs.Close()
                        Exit For
                    End Try

                Catch

                End Try

            Next
        End Try
        Try
            GetThum() '下面用单独函数实现缩略图获取
        Catch ex As System.Exception

        End Try
        ' The selection panel is refreshed after every switch, whether or not recovery ran.
        SelectChange(Nothing, Nothing, False)   '更新面板
    End Sub

    ''' <summary>
    ''' 获取图框并更新标签中的DocumentAndThum对象
    ''' </summary>
    Private Sub GetThum()
        ' Captures a 132×132 preview of the active drawing only when thumbnails are enabled. It
        ' stores the preview in that drawing's button and keeps the stored version.
        If IsShowThum Then
            Dim thu As Bitmap
            Dim doc = Application.DocumentManager.MdiActiveDocument '获取当前文档
            thu = doc.CapturePreviewImage(132, 132)
            For Each toolstripItem As ToolStripButton In DocsPanels.Items
                ' Exit For stops at the first matching button, since each document has one button.
                If Object.Equals(toolstripItem.Tag.doc, Application.DocumentManager.MdiActiveDocument) Then
                    toolstripItem.Tag = New DocumentAndThum(toolstripItem.Tag.doc, thu, toolstripItem.Tag.ver)
                    Exit For
                End If
            Next
        End If

    End Sub

    Private Sub Tbn_HTextChange(ByVal sender As Object, ByVal e As System.EventArgs)

        '更换图标
        Try
            ' The icon key is the lower-cased extension of the displayed file name. Any other
            ' extension, or a failing lookup, falls to "nullfile" or is ignored.
            Select Case LCase(My.Computer.FileSystem.GetFileInfo(sender.hText).Extension)
                Case ".dwg"
                    sender.image = FileIcon.Images(".dwg")
                Case ".dwt"
                    sender.image = FileIcon.Images(".dwt")
                Case ".dws"
                    sender.image = FileIcon.Images(".dws")
                Case ".dxf"
                    sender.image = FileIcon.Images(".dxf")
                Case Else
                    sender.image = FileIcon.Images("nullfile")
            End Select


        Catch ex As System.Exception

        End Try

        Try
            ' Integer division shares the usable strip width equally, e.g. (1000 − 40) \ 6 = 160
            ' per button. With no items the division throws and the catch skips resizing.
            Averagewidth = (DocsPanels.Width - DocsPanels.Padding.Right) \ DocsPanels.Items.Count
            For i As Integer = 0 To Com.TP.DocsPanels.Items.Count - 1

                CType(Com.TP.DocsPanels.Items.Item(i), ToolstripButtonWithCloseButton).ValuedWidth()
            Next
        Catch ex As System.Exception

        End Try

    End Sub

    Private Sub Tbn_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Ctrl toggles multi-selection only when Ctrl is the sole modifier, because the comparison
        ' is exact. Checked is never toggled on the active button, so it stays highlighted.
        TbnisMouseDown = True
        Select Case e.Button
            Case MouseButtons.Left
                If Control.ModifierKeys = Keys.Control Then
                    CType(sender, ToolstripButtonWithCloseButton).Choosed = Not CType(sender, ToolstripButtonWithCloseButton).Choosed
                    If Not CType(sender, ToolstripButtonWithCloseButton).ActiveDoc Then
                        CType(sender, ToolstripButtonWithCloseButton).Checked = Not CType(sender, ToolstripButtonWithCloseButton).Checked
                    End If
                Else
                    '此处为解决激活非活动窗口时部分图元不刷新的代码，如有异议，可将GetThum这行删除后，测试激活非活动窗口
                    GetThum()
                    Dim Btn As ToolstripButtonWithCloseButton = sender
                    ' A press on the close glyph cancels any pending drag and does nothing else
                    ' here.
                    If Btn.InCloseRegion Then DragTbn = Nothing : Exit Sub
                    TbnDownPoint = Control.MousePosition

                    ' Overflow items cannot start a drag. Visible ones offer the drawing's path as
                    ' a FileDrop copy, and DoDragDrop blocks until the drag ends.
                    If Btn.Placement <> ToolStripItemPlacement.Overflow Then
                        DropFile = New DataObject(DataFormats.FileDrop)
                        DropFile.SetData(DataFormats.FileDrop, New String() {sender.tag.doc.name})

                        DragTbn = sender
                        DoDragDrop(DropFile, DragDropEffects.Copy)

                    End If

                    Try
                        ' A pointer that moved less than 2 between press and now counts as a plain
                        ' click, not a drag.
                        If Point2Point(TbnDownPoint, Control.MousePosition) < 2 Then
                            Dim activeDoc = Application.DocumentManager.MdiActiveDocument
                            ' Clicking another drawing's tab switches the host to it, and
                            ' ChangeDocs then re-marks the strip. Clicking the already active tab
                            ' clears every multi-selection but leaves the active button checked.
                            If Not Object.Equals(activeDoc, sender.tag.doc) Then
                                Application.DocumentManager.MdiActiveDocument = sender.tag.doc

                            Else
                                For Each tbn As ToolstripButtonWithCloseButton In DocsPanels.Items
                                    tbn.Choosed = False
                                    If Not tbn.ActiveDoc Then tbn.Checked = False
                                Next

                            End If

                        End If
                    Catch ex As System.Exception

                    End Try
                End If


        End Select

    End Sub

End Class
