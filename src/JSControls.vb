Imports Autodesk.AutoCAD.ApplicationServices

''' <summary>
''' 及时脚本: the editor of the AutoCAD scripts (.scr) kept in the "AutoCAD DuoTab AutoScr" folder
''' that JSScr_Click creates. A script is listed, written, saved, deleted and run in the active
''' drawing.
''' </summary>
Public Class JSControls
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents NewScr As CeButton
    Friend WithEvents SaveScr As CeButton
    Friend WithEvents DelScr As CeButton
    Friend WithEvents RunScr As CeButton
    Friend WithEvents ScrList As CeListBox
    Friend WithEvents ScrName As CeTextbox
    Friend WithEvents ScrBox As ColorTextBox

    ''' <summary>
    ''' The folder JSScr_Click creates, joined the same way.
    ''' </summary>
    Private ScrFolder As String = My.Application.Info.DirectoryPath & "\AutoCAD DuoTab AutoScr"

    Sub New()
        Me.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Size = New Size(240, 420)

        Dim Bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 30}
        NewScr = New CeButton With {.Text = "新建", .Size = New Size(50, 24)}
        SaveScr = New CeButton With {.Text = "保存", .Size = New Size(50, 24)}
        DelScr = New CeButton With {.Text = "删除", .Size = New Size(50, 24)}
        RunScr = New CeButton With {.Text = "运行", .Size = New Size(50, 24)}
        Bar.Controls.AddRange(New Control() {NewScr, SaveScr, DelScr, RunScr})

        Dim NameBar As New Panel With {.Dock = DockStyle.Top, .Height = 26}
        ScrName = New CeTextbox With {.Dock = DockStyle.Fill}
        Dim NameLab As New Label With {.Text = "名称", .AutoSize = True, .Dock = DockStyle.Left, .Padding = New Padding(0, 4, 0, 0)}
        NameBar.Controls.Add(ScrName)
        NameBar.Controls.Add(NameLab)

        ScrList = New CeListBox With {.Dock = DockStyle.Top, .Height = 124, .DrawMode = DrawMode.OwnerDrawFixed, .IntegralHeight = False}
        ScrBox = New ColorTextBox With {.Dock = DockStyle.Fill}
        ScrBox.Render = New CeMenuStripRenderer(Com.HasRecPen)

        ' The last added is docked first, so the bar is on top and the editor fills the rest.
        Me.Controls.Add(ScrBox)
        Me.Controls.Add(ScrList)
        Me.Controls.Add(NameBar)
        Me.Controls.Add(Bar)
    End Sub

    Private Function ScrPath(ByVal Name As String) As String
        Return ScrFolder & "\" & Name & ".scr"
    End Function

    Private Sub ListScr()
        ScrList.Items.Clear()
        ' The folder's own name goes into the search pattern, so the files are found under the
        ' same "\" join that ScrPath writes them with.
        For Each F As String In IO.Directory.GetFiles(FileIO.FileSystem.GetParentPath(ScrFolder), FileIO.FileSystem.GetName(ScrFolder) & "\*.scr")
            ScrList.Items.Add(IO.Path.GetFileNameWithoutExtension(F.Substring(ScrFolder.Length + 1)))
        Next
    End Sub

    Private Sub JSControls_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ListScr()
    End Sub

    Private Sub ScrList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ScrList.SelectedIndexChanged
        If ScrList.SelectedIndex < 0 Then Return
        ScrName.Text = ScrList.SelectedItem
        ScrBox.Text = My.Computer.FileSystem.ReadAllText(ScrPath(ScrName.Text), System.Text.Encoding.Default)
        ScrBox.RefreshColor()
    End Sub

    Private Sub NewScr_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NewScr.Click
        ScrList.SelectedIndex = -1
        ScrName.Text = ""
        ScrBox.Text = ""
        ScrName.Focus()
    End Sub

    ''' <summary>
    ''' Writes the editor's lines to the script named in ScrName. False when no name is given.
    ''' </summary>
    Private Function SaveIt() As Boolean
        If ScrName.Text.Trim = "" Then
            MsgBox("请输入脚本名称。", MsgBoxStyle.Information, "及时脚本")
            Return False
        End If
        My.Computer.FileSystem.WriteAllText(ScrPath(ScrName.Text), String.Join(vbCrLf, ScrBox.Lines), False, System.Text.Encoding.Default)
        If Not ScrList.Items.Contains(ScrName.Text) Then ScrList.Items.Add(ScrName.Text)
        ScrList.SelectedItem = ScrName.Text
        Return True
    End Function

    Private Sub SaveScr_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveScr.Click
        SaveIt()
    End Sub

    Private Sub DelScr_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DelScr.Click
        If ScrList.SelectedIndex < 0 Then Return
        If MsgBox("确定删除脚本 " & ScrList.SelectedItem & " 吗？", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "及时脚本") <> MsgBoxResult.Yes Then Return
        FileIO.FileSystem.DeleteFile(ScrPath(ScrList.SelectedItem))
        ScrList.Items.RemoveAt(ScrList.SelectedIndex)
        ScrName.Text = ""
        ScrBox.Text = ""
    End Sub

    Private Sub RunScr_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RunScr.Click
        ' What is run is the file, so the editor is saved first.
        If Not SaveIt() Then Return
        ' The quotes keep the spaces of the path in one file name; the last space is the Enter.
        Application.DocumentManager.MdiActiveDocument.SendStringToExecute("_script " & Chr(34) & ScrPath(ScrName.Text) & Chr(34) & " ", True, False, False)
    End Sub
End Class
