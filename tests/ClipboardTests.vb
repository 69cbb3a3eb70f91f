Imports System.Reflection
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports AutoCAD_DuoTab

''' <summary>The clipboard palette (CLIPBOARD, the main menu's 剪贴板) and its saved selection sets.</summary>
<Collection("AutoCAD")>
Public Class ClipboardTests
    Implements IDisposable

    ''' <summary>The palette is hidden again after each test, as the session had it.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit disposes the test class instance after each test, so every test ends with the
        ' palette hidden whatever it did.
        Ui(Sub() CommonUse.ClipBoardPanel.Visible = False)
    End Sub

    ''' <summary>The palette as the main menu's item opens it (it sends "clipboard "), its lists emptied.</summary>
    Private Function Palette() As ClipBoardContent
        ' Settle lets the command sent by the menu item run and show the palette before its
        ' control is looked up.
        Ui(Sub() Com.TP.ClipB.PerformClick())
        Settle()
        Dim p = Ui(Function() CommonUse.ClipBoardPanel.Form.Controls.OfType(Of ClipBoardContent).Single)
        ' The palette and its lists outlive each test, so both are cleared to give every test
        ' empty lists to start from.
        Raise(p.ClearAllClip, "OnClick")
        Raise(p.ClearSel, "OnClick")
        Return p
    End Function

    Private Sub Raise(c As Control, name As String, Optional e As EventArgs = Nothing)
        ' The protected On... method is invoked by reflection, raising the event as a real click
        ' would without any mouse input; e defaults to EventArgs.Empty.
        Ui(Sub() GetType(Control).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {If(e, EventArgs.Empty)}))
    End Sub

    Private Function Items(panel As FlowLayoutPanel) As List(Of String)
        Return Ui(Function() panel.Controls.Cast(Of Control).Select(Function(c) c.Text).ToList)
    End Function

    ''' <summary>Lets the host tell the palette of the clipboard sets made so far.</summary>
    Private Sub Drain()
        ' The sleep comes before Settle, so whatever the host posts during the wait is handled by
        ' it.
        Threading.Thread.Sleep(350)
        Settle()
    End Sub

    Private Function Selected() As Integer
        ' The drawing ListBox's selected items are the current selection, so this count is the
        ' number of selected entities.
        Return Ui(Function() Host.Window.Drawing.SelectedItems.Count)
    End Function

    ''' <summary>Clicks the save button and answers each GetName dialog with the next name; returns the boxes' texts.</summary>
    Private Function SaveSelection(p As ClipBoardContent, ParamArray names As String()) As String
        ' Raise blocks inside the modal GetName dialogs, so a UI-thread timer answers them from
        ' the dialog's own message loop, one queued name per dialog.
        Dim q As New Queue(Of String)(names)
        Dim busy = False
        Dim t = Ui(Function() New Timer With {.Interval = 50})
        AddHandler t.Tick, Sub()
                               Dim f = System.Windows.Forms.Application.OpenForms.OfType(Of GetName).FirstOrDefault
                               ' busy stops a Tick that fires while OK's click is still running
                               ' from filling the same dialog a second time.
                               If busy OrElse f Is Nothing Then Exit Sub
                               ' With no names left the dialog is closed, which ends the save;
                               ' called with no names, the first dialog is closed at once and
                               ' nothing is saved.
                               If q.Count = 0 Then f.Close() : Exit Sub
                               busy = True
                               f.SelName.Text = q.Dequeue
                               f.OK.PerformClick()
                               busy = False
                           End Sub
        ' Old messages are discarded first, so the returned text holds only what this save
        ' printed, such as the rejection messages.
        TakeMessages()
        Ui(Sub() t.Start())
        Raise(p.SaveSelection, "OnClick")
        ' The timer is disposed only after Raise returns, once every dialog of the save is
        ' finished.
        Ui(Sub() t.Dispose())
        Return TakeMessages()
    End Function

    <Fact>
    Public Sub ClipboardPalette_RecordsCopiesPastesThemBackAndReselectsSavedSets()
        Dim file = Dwg("clip.dwg", entities:="Line 0,0 1,1" & vbLf & "Circle 5,5 2")
        Only(Dwg("a.dwg"), file)
        Dim p = Palette()
        Assert.True(Ui(Function() CommonUse.ClipBoardPanel.Visible))
        Assert.Equal("End-All剪贴板", Ui(Function() CommonUse.ClipBoardPanel.Name))
        ' MoreClip is clicked again in Finally to put the setting back; the next test shows that
        ' without it a copied text is not listed.
        Raise(p.MoreClip, "OnClick")
        Try
            ' The selected entities are copied and listed as one drawing item; the text copied
            ' next is listed above it, newest first.
            Command("select copyclip ")
            Assert.True(WaitFor(Function() p.FlowLayoutPanel1.Controls.Count = 1))
            Ui(Sub()
                   Host.Window.Input.Text = "hello"
                   Host.Window.Input.SelectAll()
                   Host.Window.Input.Copy()
               End Sub)
            Assert.True(WaitFor(Function() p.FlowLayoutPanel1.Controls.Count = 2))
            Assert.Equal({"hello", "AutoCAD图元"}, Items(p.FlowLayoutPanel1))
            ' The title shows the count of items over the cap of 24.
            Assert.Equal("双击要粘贴的项 - 2/24", Ui(Function() p.TitleLabel1.MyText))

            ' Double-clicking the drawing item pastes its two entities, so the drawing goes from 2
            ' to 4.
            Raise(p.FlowLayoutPanel1.Controls(1), "OnDoubleClick")
            Settle()
            Assert.Equal(4, Ui(Function() Host.Window.Drawing.Items.Count))

            ' With ClipMode toggled, a double-click puts the item back on the system clipboard and
            ' writes a line to the history instead of pasting; it is toggled back afterwards.
            Raise(p.ClipMode, "OnClick")
            Raise(p.FlowLayoutPanel1.Controls(0), "OnDoubleClick")
            Assert.Equal("hello", Ui(Function() Clipboard.GetText))
            Assert.EndsWith("End-All：选定项已重新填充到系统剪贴板" & vbCrLf, Ui(Function() Host.Window.History.Text))
            Raise(p.ClipMode, "OnClick")
            ' Putting "hello" back on the clipboard must not add a new item, so the count stays 2
            ' after draining.
            Drain()
            Assert.Equal(2, Ui(Function() p.FlowLayoutPanel1.Controls.Count))

            ' The four entities are selected and saved as s1; after the selection is cleared,
            ' double-clicking s1 selects all four again.
            Command("select ")
            SaveSelection(p, "s1")
            Assert.Equal({"s1"}, Items(p.FlowLayoutPanel2))
            Assert.Equal("保存的选择集 - 1", Ui(Function() p.TitleLabel2.MyText))
            Ui(Sub() Application.DocumentManager.MdiActiveDocument.Editor.SetImpliedSelection({}))
            Raise(p.FlowLayoutPanel2.Controls(0), "OnDoubleClick")
            Assert.Equal(4, Selected)
        Finally
            Raise(p.MoreClip, "OnClick")
            Only(Dwg("a.dwg"))
        End Try
    End Sub

    <Fact>
    Public Sub Recording_SkipsARepeatedTextOrPicture_KeepsTheNewest24_AndOnlyWhatTheModesAllow()
        Only(Dwg("a.dwg"))
        Dim p = Palette()
        ' The clipboard is set on the UI thread, then the host is told of the change as the system
        ' notification would tell it.
        Dim copy = Sub(data As Object)
                       Ui(Sub()
                              If TypeOf data Is String Then Clipboard.SetText(data) Else If TypeOf data Is DataObject Then Clipboard.SetDataObject(data, True) Else Clipboard.SetImage(data)
                              Host.ClipboardChanged()
                          End Sub)
                   End Sub
        ' With MoreClip still off, a copied text is not recorded.
        copy("only with more data")
        Drain()
        Assert.Empty(Items(p.FlowLayoutPanel1))
        Raise(p.MoreClip, "OnClick")
        Try
            Dim pic As New Bitmap(40, 30), other As New Bitmap(40, 30)
            other.SetPixel(1, 1, Color.Red)
            ' Each repeat of the newest item is skipped, but a picture differing by one pixel is
            ' new, and the last t1 is added although an older t1 exists: newest first that is t1,
            ' 图像, 图像, t1.
            For Each item In {"t1", "t1", pic, pic, other, other, "t1"}
                copy(item)
            Next
            Assert.Equal({"t1", "图像", "图像", "t1"}, Items(p.FlowLayoutPanel1))

            Drain()
            ' While the palette is hidden a copy is recorded only with OnEye on, so "seen while
            ' hidden" ends up newest.
            Ui(Sub() CommonUse.ClipBoardPanel.Visible = False)
            copy("hidden")
            Drain()
            Raise(p.OnEye, "OnClick")
            copy("seen while hidden")
            Drain()
            Raise(p.OnEye, "OnClick")
            Ui(Sub() CommonUse.ClipBoardPanel.Visible = True)
            Assert.Equal("seen while hidden", Items(p.FlowLayoutPanel1)(0))

            ' With the cap of 24, thirty copies keep n30 down to n7 (30 - 23 = 7), newest first.
            For i = 1 To 30
                copy("n" & i)
            Next
            Drain()
            Dim list = Items(p.FlowLayoutPanel1)
            Assert.Equal(24, list.Count)
            Assert.Equal("n30", list(0))
            Assert.Equal("n7", list(23))
            Assert.Equal("双击要粘贴的项 - 24/24", Ui(Function() p.TitleLabel1.MyText))
            Dim newest = Ui(Function() p.FlowLayoutPanel1.Controls(0))
            ' A left click 5 px from the right edge of the newest item removes it, so n29 becomes
            ' first.
            Raise(newest, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, newest.Width - 5, 5, 0))
            Raise(newest, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, newest.Width - 5, 5, 0))
            Assert.Equal("n29", Items(p.FlowLayoutPanel1)(0))

            ' A drawing item's thumbnail is set and refreshed on the UI thread, never from its worker.
            Dim uiThread = Ui(Function() Threading.Thread.CurrentThread), offUi = 0, onUi = 0
            ' Every item added to the list gets an Invalidated handler that counts the calls by
            ' thread, comparing against the UI thread captured above.
            Dim hook As ControlEventHandler = Sub(s, e) AddHandler e.Control.Invalidated, Sub() If Threading.Thread.CurrentThread Is uiThread Then onUi += 1 Else offUi += 1
            Ui(Sub() AddHandler p.FlowLayoutPanel1.ControlAdded, hook)
            Dim drawing As New DataObject(CommonUse.AcadClipFormat, "Line 0,0 1,1")
            ' A 1600 by 1200 image gives the worker a large thumbnail to make; no invalidation may
            ' come from that worker.
            drawing.SetImage(New Bitmap(1600, 1200))
            copy(drawing)
            Drain()
            Ui(Sub() RemoveHandler p.FlowLayoutPanel1.ControlAdded, hook)
            Assert.Equal({0, True}, {offUi, onUi > 0})
            Assert.Equal("AutoCAD图元", Items(p.FlowLayoutPanel1)(0))
            ' Clearing all items drops the count from the title.
            Raise(p.ClearAllClip, "OnClick")
            Assert.Equal("双击要粘贴的项", Ui(Function() p.TitleLabel1.MyText))
        Finally
            Raise(p.MoreClip, "OnClick")
        End Try
    End Sub

    <Fact>
    Public Sub ModeButtons_AreKeptInTheRegistryAndReadBackByTheNextPalette()
        Only(Dwg("a.dwg"))
        Dim p = Palette()
        ' The key is opened read-only; it is used only to read back what the buttons stored.
        Dim key = AppKey.OpenSubKey("ClipBoard")
        ' Each button is toggled once, turning the stored values from 1, 0, 0 (as the end of the
        ' test reads them) to 0, 1, 1.
        For Each b In {p.ClipMode, p.MoreClip, p.SetSelSty}
            Raise(b, "OnClick")
        Next
        Try
            Assert.Equal({0, 1, 1}, {key.GetValue("DBMODE"), key.GetValue("AllClip"), key.GetValue("SelSty")})
            Dim modes = Ui(Function()
                               ' The shared fields are set to the opposite values, and a new
                               ' palette is created; its creation reads the registry back, so the
                               ' fields return to 0, 1, 1.
                               CommonUse.DbMode = 1 : CommonUse.AllClip = 0 : CommonUse.SelSty = 0
                               Using other As New ClipBoardContent
                                   other.CreateControl()
                               End Using
                               Return {CommonUse.DbMode, CommonUse.AllClip, CommonUse.SelSty}
                           End Function)
            Assert.Equal({0, 1, 1}, modes)
        Finally
            ' Toggling each button again restores the stored values to 1, 0, 0, which the test
            ' then checks.
            For Each b In {p.ClipMode, p.MoreClip, p.SetSelSty}
                Raise(b, "OnClick")
            Next
        End Try
        Assert.Equal({1, 0, 0}, {key.GetValue("DBMODE"), key.GetValue("AllClip"), key.GetValue("SelSty")})
    End Sub

    <Fact>
    Public Sub SavedSets_AreNamedPerDrawing_AddOrReplace_AndGoWithTheirEntitiesOrDrawing()
        Dim file = Dwg("sets.dwg", entities:="Line 0,0 1,1" & vbLf & "Circle 5,5 2")
        Only(Dwg("a.dwg"), file)
        Dim p = Palette()
        ' pick leaves exactly entity i selected in the drawing.
        Dim pick = Sub(i As Integer)
                       Ui(Sub()
                              Host.Window.Drawing.ClearSelected()
                              Host.Window.Drawing.SetSelected(i, True)
                          End Sub)
                   End Sub
        pick(0)
        SaveSelection(p, "s1")
        ' A second "s1" is rejected as taken and "  " as an unsupported name, each time reopening
        ' the dialog, until s2 is accepted.
        Dim said = SaveSelection(p, "s1", "  ", "s2")
        Assert.Contains("名称已经存在！", said)
        Assert.Contains("不支持的名称形式！", said)
        ' Closing the dialog without a name saves nothing, so the list stays s2, s1, newest first.
        SaveSelection(p)
        Assert.Equal({"s2", "s1"}, Items(p.FlowLayoutPanel2))
        Assert.Equal("保存的选择集 - 2", Ui(Function() p.TitleLabel2.MyText))

        ' With a.dwg in front, the sets of sets.dwg are hidden and the title loses its count;
        ' a.dwg can then save its own s1, since names are per drawing.
        Only(file, Dwg("a.dwg"))
        Assert.Equal("保存的选择集", Ui(Function() p.TitleLabel2.MyText))
        Assert.False(Ui(Function() p.FlowLayoutPanel2.Controls.Cast(Of Control).Any(Function(c) c.Visible)))
        Command("select ")
        SaveSelection(p, "s1")
        Assert.Equal("保存的选择集 - 1", Ui(Function() p.TitleLabel2.MyText))

        Only(Dwg("a.dwg"), file)
        Assert.Equal("保存的选择集 - 2", Ui(Function() p.TitleLabel2.MyText))
        Dim s1 = Ui(Function() p.FlowLayoutPanel2.Controls.Cast(Of Control).Single(Function(c) c.Visible AndAlso c.Text = "s1"))
        ' With SetSelSty toggled, double-clicking s1 adds its entity to the selected one, giving
        ' 2; toggled back, it replaces the selection, leaving only index 0.
        pick(1)
        Raise(p.SetSelSty, "OnClick")
        Raise(s1, "OnDoubleClick")
        Raise(p.SetSelSty, "OnClick")
        Assert.Equal(2, Selected)
        pick(1)
        Raise(s1, "OnDoubleClick")
        Assert.Equal({0}, Ui(Function() Host.Window.Drawing.SelectedIndices.Cast(Of Integer).ToArray))

        ' Once s1's entity is erased, double-clicking s1 disposes its item and the count drops to
        ' 1; after sets.dwg is closed, only a.dwg's s1 is listed.
        Command("erase ")
        Raise(s1, "OnDoubleClick")
        Assert.True(Ui(Function() s1.IsDisposed))
        Assert.Equal("保存的选择集 - 1", Ui(Function() p.TitleLabel2.MyText))
        Only(Dwg("a.dwg"))
        Assert.Equal({"s1"}, Items(p.FlowLayoutPanel2))
        Raise(p.ClearSel, "OnClick")
        Assert.Empty(Items(p.FlowLayoutPanel2))
    End Sub

    <Fact>
    Public Sub Palette_HidesWithTheLastDrawingAndComesBackWithTheNext()
        Only(Dwg("a.dwg"))
        Palette()
        ' Closing the only drawing should hide the palette; after a.dwg is reopened the visibility
        ' is read again.
        Dim cycle = Function()
                        Return Ui(Function()
                                      Application.DocumentManager.MdiActiveDocument.CloseAndDiscard()
                                      Dim hidden = Not CommonUse.ClipBoardPanel.Visible
                                      Application.DocumentManager.Open(Dwg("a.dwg"))
                                      Return {hidden, CommonUse.ClipBoardPanel.Visible}
                                  End Function)
                    End Function
        ' The palette returns with the next drawing only if it was visible when the last drawing
        ' closed.
        Assert.Equal({True, True}, cycle())
        Ui(Sub() CommonUse.ClipBoardPanel.Visible = False)
        Assert.Equal({True, False}, cycle())
        Palette()
    End Sub

    <Fact>
    Public Sub Split_DragIsClampedToTheTable_AndOnlyAFreeHeightIsKept()
        Only(Dwg("a.dwg"))
        Dim p = Palette()
        Dim table = p.TableLayoutPanel1
        Dim key = AppKey.OpenSubKey("ClipBoard")
        ' The same event args serve each call; the drag distance is read from Cursor.Position,
        ' which moves by dy between mouse-down and mouse-move.
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)
        Dim drag = Sub(dy As Integer)
                       Raise(table, "OnMouseDown", e)
                       Ui(Sub() Cursor.Position = New Point(600, 500 + dy))
                       Raise(table, "OnMouseMove", e)
                       Raise(table, "OnMouseUp", e)
                       Ui(Sub() Cursor.Position = New Point(600, 500))
                   End Sub
        Ui(Sub() Cursor.Position = New Point(600, 500))
        Dim row = Function() Ui(Function() CInt(table.RowStyles(2).Height))
        ' max is the largest row height allowed, the table height less 78; kept and size are
        ' restored in Finally.
        Dim max = Ui(Function() table.Height - 78), kept = Ui(Function() CommonUse.ClipBoardHeight)
        Dim size = Ui(Function() CommonUse.ClipBoardPanel.Size)
        Try
            ' An upward drag clamps the row to 0, which is stored; a downward one clamps it to
            ' max, which is not stored, so the key keeps 40.
            drag(-2000)
            Assert.Equal(0, row())
            Assert.Equal(0, key.GetValue("ClipBoardHeight"))
            drag(40)
            Assert.Equal(40, row())
            drag(2000)
            Assert.Equal(max, row())
            Assert.Equal(40, key.GetValue("ClipBoardHeight"))

            ' Double-clicking the title switches the row between the kept height and max; here
            ' reaching max by double-click does store it.
            Raise(p.TitleLabel2, "OnDoubleClick")
            Assert.True(WaitFor(Function() CInt(table.RowStyles(2).Height) = 40))
            Raise(p.TitleLabel2, "OnDoubleClick")
            Assert.True(WaitFor(Function() CInt(table.RowStyles(2).Height) = max))
            Assert.Equal(max, key.GetValue("ClipBoardHeight"))

            ' Shrinking the panel to 150 high clamps the row to the new table height less 78;
            ' growing it to 600 brings back the kept 100.
            Ui(Sub() CommonUse.ClipBoardHeight = 100)
            Raise(p.TitleLabel2, "OnDoubleClick")
            Assert.True(WaitFor(Function() CInt(table.RowStyles(2).Height) = 100))
            Ui(Sub() CommonUse.ClipBoardPanel.Size = New Size(size.Width, 150))
            Assert.Equal(Ui(Function() table.Height - 78), row())
            Ui(Sub() CommonUse.ClipBoardPanel.Size = New Size(size.Width, 600))
            Assert.Equal(100, row())
        Finally
            Ui(Sub()
                   CommonUse.ClipBoardHeight = kept
                   CommonUse.ClipBoardPanel.Size = size
               End Sub)
            AppKey(True).OpenSubKey("ClipBoard", True).DeleteValue("ClipBoardHeight", False)
        End Try
    End Sub
End Class
