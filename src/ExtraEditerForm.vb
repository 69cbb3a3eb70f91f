Imports Microsoft.Win32

''' <summary>
''' 额外命令编辑器。每条命令是ExtraB下的一个值：名称|类型|参数|图标|提示（类型0发送按键，1运行程序，2打开文件）。
''' 增改删即时写入注册表，关闭时按所存内容重建额外命令栏。
''' </summary>
Public Class ExtraEditerForm
    Inherits Form

    ''' <summary>
    ''' CmdList raises SelectedIndexChanged, which loads the chosen entry into the text boxes below.
    ''' Those boxes hold the five fields of the entry being edited.
    ''' </summary>
    Private WithEvents CmdList As New CeListView
    Private CName As New CeTextbox
    Private CKind As New CeComboBox
    Private CArgs As New CeTextbox
    Private CIcon As New CeTextbox
    Private CTips As New CeTextbox
    Private WithEvents ArgsBrowse As New CeButton
    Private WithEvents IconBrowse As New CeButton
    Private WithEvents AddB As New CeButton
    Private WithEvents ChangeB As New CeButton
    Private WithEvents DelB As New CeButton
    Private WithEvents CloseB As New CeButton

    Public Sub New()
        Me.Font = New Font("微软雅黑", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CType(134, Byte))
        Me.Text = "额外命令编辑器"
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.White
        Me.ClientSize = New Size(560, 370)

        CmdList.View = View.Details
        CmdList.OwnerDraw = True
        CmdList.FullRowSelect = True
        CmdList.MultiSelect = False
        CmdList.HideSelection = False
        CmdList.Location = New Point(12, 12)
        CmdList.Size = New Size(536, 180)
        CmdList.Columns.Add("名称", 100)
        CmdList.Columns.Add("类型", 70)
        CmdList.Columns.Add("参数", 220)
        CmdList.Columns.Add("提示", 142)
        Me.Controls.Add(CmdList)

        AddLabel("名称", 202)
        CName.SetBounds(60, 200, 150, 23)
        ' The optional X puts this label at 222 on the same row as the name label, just left of
        ' the kind combo box.
        AddLabel("类型", 202, 222)
        CKind.DropDownStyle = ComboBoxStyle.DropDownList
        CKind.Items.AddRange(New Object() {"发送按键", "运行程序", "打开文件"})
        CKind.SetBounds(262, 200, 110, 23)
        ' Index 0 is the default, so a new entry is saved as kind "0" unless another kind is
        ' picked. The combo's index is the kind code written by EntryText.
        CKind.SelectedIndex = 0
        Dim KeyTip As New Label
        KeyTip.Text = "按键可用[Ctrl][Alt][Shift][Enter]"
        KeyTip.ForeColor = Color.Gray
        KeyTip.AutoSize = True
        KeyTip.Location = New Point(12, 339)
        Me.Controls.Add(KeyTip)

        AddLabel("参数", 234)
        CArgs.SetBounds(60, 232, 446, 23)
        ArgsBrowse.SetBounds(512, 232, 36, 23)
        ArgsBrowse.Text = "..."
        AddLabel("图标", 266)
        CIcon.SetBounds(60, 264, 446, 23)
        IconBrowse.SetBounds(512, 264, 36, 23)
        IconBrowse.Text = "..."
        AddLabel("提示", 298)
        CTips.SetBounds(60, 296, 488, 23)

        AddB.Text = "添加" : AddB.SetBounds(230, 334, 75, 25)
        ChangeB.Text = "修改" : ChangeB.SetBounds(311, 334, 75, 25)
        DelB.Text = "删除" : DelB.SetBounds(392, 334, 75, 25)
        CloseB.Text = "关闭" : CloseB.SetBounds(473, 334, 75, 25)
        Me.Controls.AddRange(New Control() {CName, CKind, CArgs, ArgsBrowse, CIcon, IconBrowse, CTips, AddB, ChangeB, DelB, CloseB})

        ' The list is filled from the registry as soon as the form is built, before it is shown.
        LoadList()
    End Sub

    Private Sub AddLabel(ByVal T As String, ByVal Y As Integer, Optional ByVal X As Integer = 12)
        Dim L As New Label
        L.Text = T
        L.AutoSize = True
        L.Location = New Point(X, Y)
        Me.Controls.Add(L)
    End Sub

    ''' <summary>
    ''' LoadExtraButton读取的同一个键。
    ''' </summary>
    Private Function ExtraKey() As RegistryKey
        ' CreateSubKey opens the key if it exists and creates it otherwise, so every caller gets a
        ' writable key.
        Return My.Computer.Registry.CurrentUser.CreateSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll\ExtraB")
    End Function

    Private Function KindText(ByVal K As String) As String
        Select Case K
            Case "0" : Return "发送按键"
            Case "1" : Return "运行程序"
            Case "2" : Return "打开文件"
            ' Kind codes other than 0, 1 and 2 are shown as they are stored.
            Case Else : Return K
        End Select
    End Function

    ''' <summary>
    ''' 按GetValueNames的顺序列出，与额外命令栏的按钮顺序相同。项的Tag是值名。
    ''' </summary>
    Private Sub LoadList()
        CmdList.Items.Clear()
        Dim Reg As RegistryKey = ExtraKey()
        For Each N As String In Reg.GetValueNames
            ' A field that itself contains "|" yields more than five parts. LoadExtraButton skips
            ' such values, although they still appear here.
            Dim F() As String = CStr(Reg.GetValue(N)).Split("|")
            ' 字段不足五个的旧值也列出，以便修改或删除。
            If F.Length < 5 Then ReDim Preserve F(4)
            ' ReDim Preserve pads short values with Nothing, which shows as blank cells. The icon
            ' field F(3) is not shown in the list.
            Dim It As New ListViewItem(New String() {F(0), KindText(F(1)), F(2), F(4)})
            It.Tag = N
            CmdList.Items.Add(It)
        Next
        Reg.Close()
    End Sub

    Private Sub CmdList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmdList.SelectedIndexChanged
        If CmdList.SelectedItems.Count = 0 Then Exit Sub
        Dim Reg As RegistryKey = ExtraKey()
        ' The default "" covers a value that has vanished since LoadList ran. It splits into a
        ' single empty field, which is then padded.
        Dim F() As String = CStr(Reg.GetValue(CmdList.SelectedItems(0).Tag, "")).Split("|")
        Reg.Close()
        If F.Length < 5 Then ReDim Preserve F(4)
        CName.Text = F(0)
        Select Case F(1)
            ' An unknown kind clears the combo box. Saving it again writes "-1", which
            ' ExtraButton_Click matches with no Case, so that button does nothing.
            Case "0", "1", "2" : CKind.SelectedIndex = CInt(F(1))
            Case Else : CKind.SelectedIndex = -1
        End Select
        CArgs.Text = F(2)
        CIcon.Text = F(3)
        CTips.Text = F(4)
    End Sub

    ''' <summary>
    ''' 由输入框拼出一条值。
    ''' </summary>
    Private Function EntryText() As String
        ' The field order matches the constructor arguments in LoadExtraButton: name, kind, args,
        ' icon path, tooltip.
        Return String.Join("|", New String() {CName.Text, CStr(CKind.SelectedIndex), CArgs.Text, CIcon.Text, CTips.Text})
    End Function

    Private Sub SelectValue(ByVal N As String)
        For Each It As ListViewItem In CmdList.Items
            ' Tag holds the registry value name set in LoadList. Selecting the item fires
            ' SelectedIndexChanged, which reloads the boxes from the registry.
            If It.Tag = N Then It.Selected = True : It.EnsureVisible()
        Next
    End Sub

    Private Sub AddB_Click(sender As Object, e As EventArgs) Handles AddB.Click
        Dim V As String = EntryText()
        Dim Reg As RegistryKey = ExtraKey()
        Dim Names As New List(Of String)(Reg.GetValueNames)
        ' 新值名为"Extra"加三位序号，取第一个未用的，如"Extra003"。
        Dim Seq As Integer = 0
        ' Registry value names ignore case, so the check does too. With Extra000 and Extra002
        ' stored, Seq stops at 1 and the gap Extra001 is reused.
        Do While Names.Exists(Function(S) String.Compare(S, "Extra" & Format(Seq, "000"), True) = 0)
            Seq += 1
        Loop
        Dim N As String = "Extra" & Format(Seq, "000")
        Reg.SetValue(N, V)
        Reg.Close()
        ' LoadList clears the list and its selection, so SelectValue reselects the saved entry by
        ' its value name.
        LoadList()
        SelectValue(N)
    End Sub

    Private Sub ChangeB_Click(sender As Object, e As EventArgs) Handles ChangeB.Click
        If CmdList.SelectedItems.Count = 0 Then Exit Sub
        Dim V As String = EntryText()
        Dim N As String = CmdList.SelectedItems(0).Tag
        Dim Reg As RegistryKey = ExtraKey()
        ' The same value name is overwritten, so the entry keeps its place among the value names,
        ' and so its place on the command bar.
        Reg.SetValue(N, V)
        Reg.Close()
        LoadList()
        SelectValue(N)
    End Sub

    Private Sub DelB_Click(sender As Object, e As EventArgs) Handles DelB.Click
        If CmdList.SelectedItems.Count = 0 Then Exit Sub
        Dim Reg As RegistryKey = ExtraKey()
        ' With throwOnMissing set to False, deleting a value that is already gone raises no error.
        Reg.DeleteValue(CmdList.SelectedItems(0).Tag, False)
        Reg.Close()
        LoadList()
    End Sub

    Private Sub ArgsBrowse_Click(sender As Object, e As EventArgs) Handles ArgsBrowse.Click
        Dim OFD As New OpenFileDialog
        OFD.Title = "选择程序或文件"
        OFD.Filter = "所有文件|*.*"
        ' Only the path is copied. The kind must still be chosen by hand.
        If OFD.ShowDialog = DialogResult.OK Then CArgs.Text = OFD.FileName
    End Sub

    Private Sub IconBrowse_Click(sender As Object, e As EventArgs) Handles IconBrowse.Click
        Dim OFD As New OpenFileDialog
        OFD.Title = "选择按钮图标"
        OFD.Filter = "图片|*.png;*.bmp;*.jpg;*.gif;*.ico|所有文件|*.*"
        If OFD.ShowDialog = DialogResult.OK Then CIcon.Text = OFD.FileName
    End Sub

    ''' <summary>
    ''' Any way of closing the form, including the title bar, reaches FormClosed and rebuilds the
    ''' bar.
    ''' </summary>
    Private Sub CloseB_Click(sender As Object, e As EventArgs) Handles CloseB.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' 由面板的LoadExtraButton按所存内容重建额外命令栏。
    ''' </summary>
    Private Sub ExtraEditerForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' LoadExtraButton only adds items, so without this Clear every existing button would
        ' appear twice.
        Com.TP.ExtraCMD.Items.Clear()
        Com.TP.LoadExtraButton()
    End Sub
End Class
