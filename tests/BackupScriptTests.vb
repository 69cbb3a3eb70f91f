Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports AutoCAD_DuoTab

''' <summary>The backup manager and the instant-script palette.</summary>
<Collection("AutoCAD")>
Public Class BackupScriptTests

    ''' <summary>Opens the manager as the main menu does; its ShowDialog runs from a queued call, so Ui(...) drives it meanwhile.</summary>
    Private Function OpenManager() As BakManagerForm
        ' A BeginInvoke on the host window returns at once, so the modal ShowDialog that the click
        ' starts runs in a later turn of the message loop and does not block the test thread.
        Ui(Sub() Host.Window.BeginInvoke(New Action(Sub() Com.TP.BakManager.PerformClick())))
        Dim f As BakManagerForm = Nothing
        ' The manager counts as open only once it is Visible, not just listed in OpenForms, so no
        ' control is driven before ShowDialog has shown it; the assert fails the test if WaitFor
        ' gives up.
        Assert.True(WaitFor(Function()
                                f = System.Windows.Forms.Application.OpenForms.OfType(Of BakManagerForm).FirstOrDefault
                                Return f IsNot Nothing AndAlso f.Visible
                            End Function))
        Return f
    End Function

    Private Function Items(list As ListBox) As List(Of String)
        ' The item texts are copied on the UI thread, so the asserts compare plain strings and
        ' never touch the live ListBox from the test thread.
        Return Ui(Function() list.Items.Cast(Of Object).Select(Function(i) i.ToString).ToList)
    End Function

    Private Function Drawn() As List(Of String)
        Return Items(Host.Window.Drawing)
    End Function

    <Fact>
    Public Sub BackupManager_ListsTheBackupsOfTheSavedDrawings_RestoresOneAndDeletesIt()
        Dim p = Dwg("bm.dwg")
        Only(Dwg("a.dwg"), p)
        ' SaveBak is on only for the first save, so the single backup holds the line-only drawing;
        ' the second save changes bm.dwg without a new backup, which Assert.Single checks.
        Ui(Sub() Com.TP.SaveBak = True)
        Command("line 0,0 5,5 ")
        Command("qsave ")
        Ui(Sub() Com.TP.SaveBak = False)
        ' The file text right after the backed-up save is what bm.dwg must hold again after the
        ' restore.
        Dim backedUp = IO.File.ReadAllText(p)
        Command("circle 1,1 1 ")
        Command("qsave ")
        ' "new" makes another document active, so the restore has to reopen bm.dwg and make it
        ' active, which the Name assert checks.
        Command("new ")

        Dim f = OpenManager()
        Assert.Equal({"a.dwg", "bm.dwg"}, Items(f.DwgList))
        Assert.Equal(0, Ui(Function() f.DwgList.SelectedIndex))
        ' The first drawing is preselected when the manager opens; choosing index 1 fills the
        ' backup list for bm.dwg.
        Ui(Sub() f.DwgList.SelectedIndex = 1)
        Dim baks = Items(f.BakList)
        Assert.Single(baks)
        Assert.StartsWith("bm ", baks(0))

        ' Earlier messages are discarded here, so the next TakeMessages returns only what the
        ' restore printed.
        TakeMessages()
        Ui(Sub()
               f.BakList.SelectedIndex = 0
               f.RestoreBak.PerformClick()
           End Sub)
        ' Settle lets the restore close and reopen bm.dwg before the file, the active document and
        ' the tab are checked.
        Settle()
        Assert.Contains("还原将关闭 bm.dwg", TakeMessages())
        Assert.Equal(backedUp, IO.File.ReadAllText(p))
        Assert.Equal(p, Ui(Function() Application.DocumentManager.MdiActiveDocument.Name))
        Assert.NotNull(TabOf(p))
        Assert.Contains("Line 0,0 5,5", Drawn())
        Assert.DoesNotContain("Circle 1,1 1", Drawn())

        ' Deleting the only backup must empty the list and also remove the file from the
        ' "plans\bm.dwg 备份" folder next to the drawing.
        Ui(Sub()
               f.BakList.SelectedIndex = 0
               f.DelBak.PerformClick()
           End Sub)
        Assert.Empty(Items(f.BakList))
        Assert.Empty(IO.Directory.GetFiles(IO.Path.GetDirectoryName(Dir), "plans\bm.dwg 备份\*"))
        Ui(Sub() f.Close())
        Only(Dwg("a.dwg"))
    End Sub

    <Fact>
    Public Sub Backup_IsNamedAfterTheDrawingAndItsSaveTime_CopiedWholeAndOpenedFromTheManager()
        ' Over 512 KiB, so the copy goes in whole chunks and a tail; the name has a dot before its extension.
        Dim p = Dwg("big.v2.dwg", entities:="DBText " & New String("x"c, 600000))
        Only(Dwg("a.dwg"), p)
        Ui(Sub() Com.TP.SaveBak = True)
        Command("qsave ")
        Ui(Sub() Com.TP.SaveBak = False)
        ' Single fails if this save made no backup or more than one.
        Dim bak = IO.Directory.GetFiles(IO.Path.GetDirectoryName(Dir), "plans\big.v2.dwg 备份\*").Single
        ' The folder is the full file name plus " 备份"; the file is the name without its last
        ' extension only (big.v2), a space, then a time part with no slash, colon or backslash,
        ' and .dwg.
        Assert.Matches("^plans\\big\.v2\.dwg 备份\\big\.v2 [^/:\\]+\.dwg$", IO.Path.GetFileName(bak))
        ' Equal bytes show the whole file was copied, including the tail after the last full
        ' chunk; the write time within 1 ms shows the backup keeps the drawing's save time.
        Assert.Equal(IO.File.ReadAllBytes(p), IO.File.ReadAllBytes(bak))
        Assert.Equal(IO.File.GetLastWriteTime(p), IO.File.GetLastWriteTime(bak), TimeSpan.FromMilliseconds(1))

        Dim f = OpenManager()
        Assert.Equal("big.v2.dwg", Ui(Function() f.DwgList.SelectedItem))
        ' Opening a backup hides the manager and opens the backup file itself, by its own path, as
        ' the active document.
        Ui(Sub()
               f.BakList.SelectedIndex = 0
               f.OpenBak.PerformClick()
           End Sub)
        Assert.False(Ui(Function() f.Visible))
        Assert.Equal(bak, Ui(Function() Application.DocumentManager.MdiActiveDocument.Name))
        Only(Dwg("a.dwg"))
    End Sub

    <Fact>
    Public Sub InstantScript_SavesListsRunsAndDeletesAScript()
        Only(Dwg("a.dwg"), Dwg("js.dwg"))
        ' The folder sits next to the test application; made records whether this test created it,
        ' so the folder is removed at the end only in that case.
        Dim folder = My.Application.Info.DirectoryPath & "\AutoCAD DuoTab AutoScr"
        Dim made = Not IO.Directory.Exists(folder)
        Ui(Sub() Com.TP.JSScr.PerformClick())
        Dim palette = Ui(Function() Host.Palettes.Single(Function(s) s.Name = "及时脚本"))
        Dim js = Ui(Function() palette.Form.Controls.OfType(Of JSControls).Single)
        ' New clears the editor; the name and three lines are filled in, and Run saves the script
        ' as t1 and sends it to the drawing.
        Ui(Sub()
               js.NewScr.PerformClick()
               js.ScrName.Text = "t1"
               js.ScrBox.Text = "; two shapes" & vbLf & "line 0,0 20,20" & vbLf & "circle 10,10 4"
               js.RunScr.PerformClick()
           End Sub)
        Settle()
        Assert.Contains("t1", Items(js.ScrList))
        Assert.Equal({"Line 0,0 1,1", "Line 0,0 20,20", "Circle 10,10 4"}, Drawn())

        ' A new editor lists the saved script from the folder and loads it when chosen.
        Dim again = Ui(Function()
                           ' A freshly created editor reads the folder, so finding t1 and loading
                           ' its name and lines when chosen shows the script was written to disk.
                           Dim c As New JSControls
                           c.CreateControl()
                           c.ScrList.SelectedItem = "t1"
                           Return c
                       End Function)
        Assert.Equal("t1", Ui(Function() again.ScrName.Text))
        Assert.Equal({"; two shapes", "line 0,0 20,20", "circle 10,10 4"}, Ui(Function() again.ScrBox.Lines))

        ' A third fresh editor that no longer lists t1 shows that Delete removed the file as well
        ' as the list entry.
        Ui(Sub()
               js.ScrList.SelectedItem = "t1"
               js.DelScr.PerformClick()
           End Sub)
        Assert.DoesNotContain("t1", Items(js.ScrList))
        Assert.DoesNotContain("t1", Ui(Function()
                                           Dim c As New JSControls
                                           c.CreateControl()
                                           Return c.ScrList.Items.Cast(Of String).ToList
                                       End Function))
        Ui(Sub() palette.Visible = False)
        If made Then IO.Directory.Delete(folder)
        Only(Dwg("a.dwg"))
    End Sub

    ''' <summary>Colour of each character of each line: G comment, R script command, B number, S string, K plain.</summary>
    Private Function Colours(box As ColorTextBox) As String()
        ' Any colour missing from this map comes out as "?", so an unexpected colour shows up
        ' plainly in the compared strings.
        Dim code As New Dictionary(Of Integer, Char) From {
            {Color.FromArgb(0, 128, 0).ToArgb, "G"c}, {Color.Red.ToArgb, "R"c}, {Color.FromArgb(43, 145, 175).ToArgb, "B"c}, {Color.FromArgb(163, 21, 21).ToArgb, "S"c}, {Color.Black.ToArgb, "K"c}}
        Dim lines As New List(Of String)
        For l = 0 To box.Lines.Length - 1
            Dim s = ""
            ' Indices run from the line's first character over Lines(l).Length characters, so the
            ' line break is never sampled; each character is selected alone and its SelectionColor
            ' read.
            For i = box.GetFirstCharIndexFromLine(l) To box.GetFirstCharIndexFromLine(l) + box.Lines(l).Length - 1
                box.Select(i, 1)
                s &= If(code.ContainsKey(box.SelectionColor.ToArgb), code(box.SelectionColor.ToArgb), "?"c)
            Next
            lines.Add(s)
        Next
        Return lines.ToArray
    End Function

    <Fact>
    Public Sub ColoredLine_ColoursCommentsCommandsNumbersAndStrings_AlsoWhenPasted()
        Session.Start()
        Dim got = Ui(Function()
                         Dim box As New ColorTextBox
                         box.CreateControl()
                         box.Text = String.Join(vbLf, {"; line 1,2", " ;x 3", "Delay 10,2.5 x1 script", "vslide "" 5 "" ""b"})
                         box.RefreshColor()
                         Return Colours(box)
                     End Function)
        Assert.Equal({"GGGGGGGGGG", "KKKKB", "RRRRRKBBKBBBKKKKRRRRRR", "RRRRRRKSSSSSKKK"}, got)

        ' Its menu: cut and copy need a selection; what is pasted is coloured line by line.
        got = Ui(Function()
                     ' Text is set before CreateControl; the first pass has no selection, so Cut
                     ' and Copy are both off and cutting does nothing; after SelectAll both are on
                     ' and the cut takes the whole text.
                     Dim box As New ColorTextBox With {.Text = "textscr 5" & vbLf & ";c"}
                     box.CreateControl()
                     Dim enabled As New List(Of String)
                     For Each all In {False, True}
                         If all Then box.SelectAll()
                         box.CMS.Show(box, Point.Empty)
                         enabled.Add(box.CutCode.Enabled & " " & box.CopyCode.Enabled)
                         box.CutCode.PerformClick()
                         box.CMS.Close()
                     Next
                     box.Text = "x" & vbLf
                     box.Select(box.TextLength, 0)
                     box.PasteCode.PerformClick()
                     Return enabled.Concat(Colours(box)).ToArray
                 End Function)
        Assert.Equal({"False False", "True True", "K", "RRRRRRRKB", "GG"}, got)
    End Sub
End Class
