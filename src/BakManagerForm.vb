Imports Autodesk.AutoCAD.ApplicationServices

''' <summary>
''' 备份管理: the backups that SaveABak made for the open drawings that have a file. A backup can be
''' opened, put back in place of its drawing, or deleted.
''' </summary>
Public Class BakManagerForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents DwgList As CeListBox
    Friend WithEvents BakList As CeListBox
    Friend WithEvents OpenBak As CeButton
    Friend WithEvents RestoreBak As CeButton
    Friend WithEvents DelBak As CeButton
    ''' <summary>
    ''' Full names of the drawings, in the order of DwgList.
    ''' </summary>
    Private DwgNames As New List(Of String)

    Sub New()
        Me.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Text = "备份管理"
        Me.ClientSize = New Size(520, 300)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen

        Dim L1 As New Label With {.Text = "图纸", .AutoSize = True, .Location = New Point(12, 9)}
        Dim L2 As New Label With {.Text = "备份", .AutoSize = True, .Location = New Point(204, 9)}
        DwgList = New CeListBox With {.DrawMode = DrawMode.OwnerDrawFixed, .IntegralHeight = False, .Location = New Point(12, 30), .Size = New Size(180, 226)}
        BakList = New CeListBox With {.DrawMode = DrawMode.OwnerDrawFixed, .IntegralHeight = False, .Location = New Point(204, 30), .Size = New Size(304, 226), .SelectionMode = SelectionMode.MultiExtended}
        OpenBak = New CeButton With {.Text = "打开备份", .Location = New Point(204, 264), .Size = New Size(90, 26)}
        RestoreBak = New CeButton With {.Text = "还原备份", .Location = New Point(311, 264), .Size = New Size(90, 26)}
        DelBak = New CeButton With {.Text = "删除备份", .Location = New Point(418, 264), .Size = New Size(90, 26)}
        Me.Controls.AddRange(New Control() {L1, L2, DwgList, BakList, OpenBak, RestoreBak, DelBak})
    End Sub

    ''' <summary>
    ''' The folder SaveABak makes for a drawing, joined the same way.
    ''' </summary>
    Private Function BakFolder(ByVal FilePath As String) As String
        Return FileIO.FileSystem.GetParentPath(FilePath) & "\" & FileIO.FileSystem.GetName(FilePath) & " 备份"
    End Function

    Private Function SelBak() As String
        Return BakFolder(DwgNames(DwgList.SelectedIndex)) & "\" & BakList.SelectedItem
    End Function

    Private Sub BakManagerForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only names with a drive colon are drawings on disk, as SaveABak's callers require.
        For Each Tbn As ToolstripButtonWithCloseButton In TP.DocsPanels.Items
            Dim N As String = Tbn.Tag.Doc.Name
            If N.Contains(":") Then
                DwgNames.Add(N)
                DwgList.Items.Add(FileIO.FileSystem.GetName(N))
            End If
        Next
        Dim I As Integer = DwgNames.IndexOf(Application.DocumentManager.MdiActiveDocument.Name)
        If I < 0 AndAlso DwgNames.Count > 0 Then I = 0
        DwgList.SelectedIndex = I
    End Sub

    Private Sub ListBaks()
        BakList.Items.Clear()
        If DwgList.SelectedIndex < 0 Then Return
        Dim BF As String = BakFolder(DwgNames(DwgList.SelectedIndex))
        If Not FileIO.FileSystem.DirectoryExists(BF) Then Return
        ' The folder's own name goes into the search pattern, so the files are found under the
        ' same "\" join that SaveABak wrote them with. Newest first.
        Dim Baks As String() = IO.Directory.GetFiles(FileIO.FileSystem.GetParentPath(BF), FileIO.FileSystem.GetName(BF) & "\*")
        For Each F As String In Baks.OrderByDescending(Function(X) IO.File.GetLastWriteTime(X))
            BakList.Items.Add(F.Substring(BF.Length + 1))
        Next
    End Sub

    Private Sub DwgList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DwgList.SelectedIndexChanged
        ListBaks()
    End Sub

    Private Sub OpenBak_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OpenBak.Click
        If BakList.SelectedIndex < 0 Then Return
        Application.DocumentManager.Open(SelBak(), False)
        Me.Close()
    End Sub

    Private Sub RestoreBak_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RestoreBak.Click
        If BakList.SelectedIndex < 0 Then Return
        Dim Dwg As String = DwgNames(DwgList.SelectedIndex)
        Dim Bak As String = SelBak()
        If MsgBox("还原将关闭 " & FileIO.FileSystem.GetName(Dwg) & "（不保存修改），用备份 " & BakList.SelectedItem & " 替换它，然后重新打开。是否继续？", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "还原备份") <> MsgBoxResult.Yes Then Return
        ' AutoCAD holds the open drawing's file, so the drawing is closed before the copy.
        Dim Doc As Document = Nothing
        For Each Tbn As ToolstripButtonWithCloseButton In TP.DocsPanels.Items
            If Tbn.Tag.Doc.Name = Dwg Then Doc = Tbn.Tag.Doc
        Next
        If Doc IsNot Nothing Then Doc.CloseAndDiscard()
        FileIO.FileSystem.CopyFile(Bak, Dwg, True)
        Application.DocumentManager.Open(Dwg, False)
    End Sub

    Private Sub DelBak_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DelBak.Click
        If BakList.SelectedIndices.Count = 0 Then Return
        If MsgBox("确定删除选中的 " & BakList.SelectedIndices.Count & " 个备份吗？", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "删除备份") <> MsgBoxResult.Yes Then Return
        Dim BF As String = BakFolder(DwgNames(DwgList.SelectedIndex))
        For Each B As String In BakList.SelectedItems
            FileIO.FileSystem.DeleteFile(BF & "\" & B)
        Next
        ListBaks()
    End Sub
End Class
