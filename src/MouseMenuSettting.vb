Imports Microsoft.Win32
Imports AutoCAD_DuoTab.MouseMenu

''' <summary>
''' 悬浮菜单设置。确定时写入MouseMenu键：Loction、RowCount、CommonCommand、Opacity、Offset、Ani，
''' 以及每种对象一个子键（值"0"、"1"…为"命令|图标|提示"），再把这些设置用到运行中的悬浮菜单。
''' </summary>
Public Class MouseMenuSettting
    Inherits Form

    ''' <summary>
    ''' Display settings map one to one onto the running values that OkB_Click writes back: PosBox
    ''' index is MMPos, OffBox is MM_Dis in pixels, RowBox is MM_Max buttons per row, CPosBox index
    ''' is MM_CPos, OpBar is MM_Op in percent (echoed in OpLab), and AniBox is MM_Ani.
    ''' </summary>
    Private PosBox As New CeComboBox
    Private OffBox As New CeNumericUpDown
    Private RowBox As New CeNumericUpDown
    Private CPosBox As New CeComboBox
    Private WithEvents OpBar As New CeTrackBar
    Private OpLab As New Label
    Private AniBox As New CeCheckBox

    ''' <summary>
    ''' KindBox picks the Menus entry being edited, and CmdList mirrors that entry's Items in the
    ''' same order. AddB and ChangeB build a command from CName, CTips and CIcon through EntryCmd.
    ''' </summary>
    Private WithEvents KindBox As New CeComboBox
    Private NewKind As New CeTextbox
    Private WithEvents AddKindB As New CeButton
    Private WithEvents DelKindB As New CeButton
    Private WithEvents CmdList As New CeListView
    Private CName As New CeTextbox
    Private CTips As New CeTextbox
    Private CIcon As New CeTextbox
    Private WithEvents IconBrowse As New CeButton
    Private WithEvents AddB As New CeButton
    Private WithEvents ChangeB As New CeButton
    Private WithEvents DelB As New CeButton
    Private WithEvents UpB As New CeButton
    Private WithEvents DownB As New CeButton
    Private WithEvents OkB As New CeButton
    Private WithEvents CancelB As New CeButton

    ''' <summary>
    ''' 各对象类型的命令，按类型名。
    ''' </summary>
    Private Menus As New Dictionary(Of String, MouseMenuClass)

    Public Sub New()
        Me.Font = New Font("微软雅黑", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CType(134, Byte))
        Me.Text = "悬浮菜单设置"
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.White
        Me.ClientSize = New Size(520, 520)

        Dim G1 As New CeGroupBox
        G1.Text = "显示"
        G1.SetBounds(8, 6, 504, 110)
        AddLabel(G1, "位置", 10, 24)
        PosBox.DropDownStyle = ComboBoxStyle.DropDownList
        PosBox.Items.AddRange(New Object() {"鼠标左上", "鼠标右上", "鼠标右下", "鼠标左下"})
        PosBox.SetBounds(70, 21, 100, 23)
        AddLabel(G1, "偏移(像素)", 190, 24)
        ' OffBox accepts 0 to 255 pixels and RowBox 1 to 50 buttons per row.
        OffBox.Minimum = 0 : OffBox.Maximum = 255
        OffBox.SetBounds(270, 21, 60, 23)
        AddLabel(G1, "每行个数", 350, 24)
        RowBox.Minimum = 1 : RowBox.Maximum = 50
        RowBox.SetBounds(420, 21, 60, 23)
        AddLabel(G1, "通用命令", 10, 54)
        CPosBox.DropDownStyle = ComboBoxStyle.DropDownList
        CPosBox.Items.AddRange(New Object() {"不显示", "显示在前", "显示在后"})
        CPosBox.SetBounds(70, 51, 100, 23)
        AddLabel(G1, "不透明度", 190, 54)
        ' OpBar starts at 20, so the menu can never be saved below 20% opacity.
        OpBar.Minimum = 20 : OpBar.Maximum = 100
        OpBar.TickStyle = TickStyle.None
        OpBar.AutoSize = False
        OpBar.SetBounds(262, 50, 170, 26)
        OpLab.AutoSize = True
        OpLab.Location = New Point(438, 54)
        AniBox.Text = "淡入动画"
        AniBox.SetBounds(10, 82, 120, 20)
        G1.Controls.AddRange(New Control() {PosBox, OffBox, RowBox, CPosBox, OpBar, OpLab, AniBox})

        Dim G2 As New CeGroupBox
        G2.Text = "命令"
        G2.SetBounds(8, 122, 504, 354)
        AddLabel(G2, "对象类型", 10, 24)
        KindBox.DropDownStyle = ComboBoxStyle.DropDownList
        KindBox.SetBounds(70, 21, 130, 23)
        DelKindB.Text = "删除类型" : DelKindB.SetBounds(206, 21, 70, 23)
        NewKind.SetBounds(290, 21, 120, 23)
        AddKindB.Text = "添加类型" : AddKindB.SetBounds(416, 21, 76, 23)
        Dim Hint As New Label
        Hint.Text = "类型名如Line、Circle、DBText；Other为其他对象，SoMany为多种对象混选，通用对象为各菜单共用的命令。"
        Hint.ForeColor = Color.Gray
        Hint.SetBounds(10, 48, 484, 34)

        ' The three columns follow the order LoadList fills each row: command name, tip, icon
        ' path. With MultiSelect off and FullRowSelect on, SelectedIndices(0) is the one selected
        ' command.
        CmdList.View = View.Details
        CmdList.OwnerDraw = True
        CmdList.FullRowSelect = True
        CmdList.MultiSelect = False
        CmdList.HideSelection = False
        CmdList.SetBounds(10, 84, 484, 150)
        CmdList.Columns.Add("命令", 120)
        CmdList.Columns.Add("提示", 160)
        CmdList.Columns.Add("图标", 200)

        AddLabel(G2, "命令", 10, 245)
        CName.SetBounds(50, 242, 150, 23)
        AddLabel(G2, "提示", 210, 245)
        CTips.SetBounds(250, 242, 244, 23)
        AddLabel(G2, "图标", 10, 275)
        CIcon.SetBounds(50, 272, 402, 23)
        IconBrowse.Text = "..." : IconBrowse.SetBounds(458, 272, 36, 23)
        AddB.Text = "添加" : AddB.SetBounds(50, 312, 70, 25)
        ChangeB.Text = "修改" : ChangeB.SetBounds(126, 312, 70, 25)
        DelB.Text = "删除" : DelB.SetBounds(202, 312, 70, 25)
        UpB.Text = "上移" : UpB.SetBounds(348, 312, 70, 25)
        DownB.Text = "下移" : DownB.SetBounds(424, 312, 70, 25)
        G2.Controls.AddRange(New Control() {KindBox, DelKindB, NewKind, AddKindB, Hint, CmdList, CName, CTips, CIcon, IconBrowse, AddB, ChangeB, DelB, UpB, DownB})

        OkB.Text = "确定" : OkB.SetBounds(356, 486, 75, 25)
        CancelB.Text = "取消" : CancelB.SetBounds(437, 486, 75, 25)
        Me.Controls.AddRange(New Control() {G1, G2, OkB, CancelB})

        ' 显示项取当前所用的值（LoadMMSet读入的），命令取自注册表。
        PosBox.SelectedIndex = IIf(MMPos <= 3, MMPos, 2)
        OffBox.Value = MM_Dis
        ' A NumericUpDown or TrackBar throws when Value is set outside its range, so the stored
        ' values are clamped first. For example, an MM_Max of 80 shows as 50 and an MM_Op of 10 as
        ' 20.
        RowBox.Value = Math.Max(1, Math.Min(50, CInt(MM_Max)))
        CPosBox.SelectedIndex = IIf(MM_CPos <= 2, MM_CPos, 1)
        OpBar.Value = Math.Max(20, Math.Min(100, CInt(MM_Op)))
        OpLab.Text = OpBar.Value & "%"
        AniBox.Checked = MM_Ani

        ' The three built-in kinds are created empty first, so they exist even when the registry
        ' has no subkey for them. A subkey read below replaces its empty entry.
        For Each N As String In New String() {MouseMenuWindow.CommonKey, "Other", "SoMany"}
            Menus.Add(N, New MouseMenuClass(N))
        Next
        Dim MMR As RegistryKey = MouseMenuWindow.MMKey()
        If MMR IsNot Nothing Then
            ' Mono给出的子键名是小写的，与内置类型同名时沿用内置的写法。
            For Each N As String In MMR.GetSubKeyNames
                ' The assignment below adds a new kind or replaces an existing one. For example, a
                ' subkey "other" maps to the built-in "Other" and is read under that spelling,
                ' which OpenSubKey still finds because registry names ignore case.
                Dim K As String = If(FindKind(N), N)
                Menus(K) = MouseMenuWindow.ReadMenu(MMR, K)
            Next
            MMR.Close()
        End If
        For Each N As String In Menus.Keys
            KindBox.Items.Add(N)
        Next
        ' Setting index 0 fires KindBox_SelectedIndexChanged, which fills CmdList for that kind.
        KindBox.SelectedIndex = 0
    End Sub

    Private Sub AddLabel(ByVal P As Control, ByVal T As String, ByVal X As Integer, ByVal Y As Integer)
        Dim L As New Label
        L.Text = T
        L.AutoSize = True
        L.Location = New Point(X, Y)
        P.Controls.Add(L)
    End Sub

    ''' <summary>
    ''' 注册表的键名不分大小写，按此找已有的类型名；没有时返回Nothing。
    ''' </summary>
    Private Function FindKind(ByVal N As String) As String
        For Each K As String In Menus.Keys
            If String.Compare(K, N, True) = 0 Then Return K
        Next
        Return Nothing
    End Function

    Private ReadOnly Property CurMenu() As MouseMenuClass
        Get
            ' KindBox items and Menus keys are added and removed together in the constructor,
            ' AddKindB_Click and DelKindB_Click, so the selected item is a key of Menus.
            Return Menus(KindBox.SelectedItem)
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds CmdList from CurMenu.Items and then selects row Sel. A negative or too large Sel,
    ''' such as -1 after the only command is deleted, leaves nothing selected.
    ''' </summary>
    Private Sub LoadList(Optional ByVal Sel As Integer = -1)
        CmdList.Items.Clear()
        For Each C As CMDClass In CurMenu.Items
            CmdList.Items.Add(New ListViewItem(New String() {C.CMDName, C.InfoMessage, C.IconPath}))
        Next
        If Sel >= 0 AndAlso Sel < CmdList.Items.Count Then CmdList.Items(Sel).Selected = True : CmdList.Items(Sel).EnsureVisible()
    End Sub

    Private Sub KindBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles KindBox.SelectedIndexChanged
        If KindBox.SelectedIndex < 0 Then Exit Sub
        LoadList()
        Dim N As String = KindBox.SelectedItem
        ' Only kinds the user added can be removed; the delete button stays disabled for the three
        ' built-in ones.
        DelKindB.Enabled = N <> MouseMenuWindow.CommonKey AndAlso N <> "Other" AndAlso N <> "SoMany"
    End Sub

    Private Sub AddKindB_Click(sender As Object, e As EventArgs) Handles AddKindB.Click
        Dim N As String = NewKind.Text.Trim
        If N = "" Then Exit Sub
        ' A name matching an existing kind in any letter case is not added again; the existing
        ' kind is selected instead. For example, typing "circle" selects "Circle".
        Dim Old As String = FindKind(N)
        If Old Is Nothing Then
            Menus.Add(N, New MouseMenuClass(N))
            KindBox.Items.Add(N)
            Old = N
        End If
        KindBox.SelectedItem = Old
        NewKind.Text = ""
    End Sub

    Private Sub DelKindB_Click(sender As Object, e As EventArgs) Handles DelKindB.Click
        Dim N As String = KindBox.SelectedItem
        If MsgBox("删除类型""" & N & """及其命令？", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "悬浮菜单设置") <> MsgBoxResult.Yes Then Exit Sub
        ' Removing the kind from Menus is enough. OkB_Click deletes every subkey before writing
        ' Menus back, so the kind's subkey disappears only on save, and CancelB keeps it.
        Menus.Remove(N)
        KindBox.Items.Remove(N)
        ' Setting the index reloads CmdList and the delete button's state for the newly selected
        ' kind.
        KindBox.SelectedIndex = 0
    End Sub

    Private Sub CmdList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmdList.SelectedIndexChanged
        ' The selection is briefly empty when a row is deselected. The text boxes then keep their
        ' last values, which AddB can reuse.
        If CmdList.SelectedIndices.Count = 0 Then Exit Sub
        Dim C As CMDClass = CurMenu.Items(CmdList.SelectedIndices(0))
        CName.Text = C.CMDName
        CTips.Text = C.InfoMessage
        CIcon.Text = C.IconPath
    End Sub

    ''' <summary>
    ''' 由输入框得到一条命令；命令为空或字段里有"|"时返回Nothing。
    ''' </summary>
    Private Function EntryCmd() As CMDClass
        If CName.Text.Trim = "" Then
            MsgBox("请输入命令。", MsgBoxStyle.Information, "悬浮菜单设置")
            Return Nothing
        End If
        ' ReadMenu splits the stored "command|icon|tip" value on "|". A "|" inside any field would
        ' shift the fields on the next read, so it is refused here.
        If (CName.Text & CTips.Text & CIcon.Text).Contains("|") Then
            MsgBox("命令、提示和图标中不能含有字符""|""。", MsgBoxStyle.Information, "悬浮菜单设置")
            Return Nothing
        End If
        ' Only the command name is trimmed; the icon path and tip are kept as typed. The argument
        ' order is name, icon, tip, the same order OkB_Click stores them in.
        Return New CMDClass(CName.Text.Trim, CIcon.Text, CTips.Text)
    End Function

    Private Sub AddB_Click(sender As Object, e As EventArgs) Handles AddB.Click
        Dim C As CMDClass = EntryCmd()
        If C Is Nothing Then Exit Sub
        CurMenu.Items.Add(C)
        ' The new command goes to the end of the list and is selected.
        LoadList(CurMenu.Items.Count - 1)
    End Sub

    Private Sub ChangeB_Click(sender As Object, e As EventArgs) Handles ChangeB.Click
        If CmdList.SelectedIndices.Count = 0 Then Exit Sub
        Dim C As CMDClass = EntryCmd()
        If C Is Nothing Then Exit Sub
        Dim i As Integer = CmdList.SelectedIndices(0)
        ' CopyFrom edits the existing object in place, so the command keeps its position in the
        ' list.
        CurMenu.Items(i).CopyFrom(C)
        LoadList(i)
    End Sub

    Private Sub DelB_Click(sender As Object, e As EventArgs) Handles DelB.Click
        If CmdList.SelectedIndices.Count = 0 Then Exit Sub
        Dim i As Integer = CmdList.SelectedIndices(0)
        CurMenu.Items.RemoveAt(i)
        ' Selects the row that took the deleted one's place, or the new last row. For example,
        ' deleting index 2 of 3 selects index 1, and deleting the only command selects nothing.
        LoadList(Math.Min(i, CurMenu.Items.Count - 1))
    End Sub

    Private Sub UpB_Click(sender As Object, e As EventArgs) Handles UpB.Click
        If CmdList.SelectedIndices.Count = 0 Then Exit Sub
        Dim i As Integer = CmdList.SelectedIndices(0)
        If i = 0 Then Exit Sub
        Dim C As CMDClass = CurMenu.Items(i)
        ' Removing and then inserting at i - 1 swaps the command with its upper neighbour, so
        ' index 2 becomes 1. The first row is left where it is.
        CurMenu.Items.RemoveAt(i)
        CurMenu.Items.Insert(i - 1, C)
        LoadList(i - 1)
    End Sub

    Private Sub DownB_Click(sender As Object, e As EventArgs) Handles DownB.Click
        If CmdList.SelectedIndices.Count = 0 Then Exit Sub
        Dim i As Integer = CmdList.SelectedIndices(0)
        If i >= CurMenu.Items.Count - 1 Then Exit Sub
        Dim C As CMDClass = CurMenu.Items(i)
        ' Mirrors UpB_Click: index i moves to i + 1, and the last row cannot move down.
        CurMenu.Items.RemoveAt(i)
        CurMenu.Items.Insert(i + 1, C)
        LoadList(i + 1)
    End Sub

    Private Sub IconBrowse_Click(sender As Object, e As EventArgs) Handles IconBrowse.Click
        Dim OFD As New OpenFileDialog
        OFD.Title = "选择按钮图标"
        OFD.Filter = "图片|*.png;*.bmp;*.jpg;*.gif;*.ico|所有文件|*.*"
        ' Only the path is stored here. MouseMenuWindow loads the image when it builds its buttons
        ' and falls back to the command name if loading fails.
        If OFD.ShowDialog = DialogResult.OK Then CIcon.Text = OFD.FileName
    End Sub

    Private Sub OpBar_ValueChanged(sender As Object, e As EventArgs) Handles OpBar.ValueChanged
        OpLab.Text = OpBar.Value & "%"
    End Sub

    ''' <summary>
    ''' 写入MouseMenu键后，照LoadMMSet的做法把值放进MouseMenuMod，并丢掉已建的菜单窗口，
    ''' 使之按新设置重建；当前有选择时在上次的位置重新显示。
    ''' </summary>
    Private Sub OkB_Click(sender As Object, e As EventArgs) Handles OkB.Click
        Try
            ' CreateSubKey opens the MouseMenu key for writing and creates it if it is missing. It
            ' is the same key that MouseMenuWindow.MMKey reads.
            Dim MMR As RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD Duotab.dll\MouseMenu")
            MMR.SetValue("Loction", PosBox.SelectedIndex)
            MMR.SetValue("RowCount", CInt(RowBox.Value))
            MMR.SetValue("CommonCommand", CPosBox.SelectedIndex)
            MMR.SetValue("Opacity", OpBar.Value)
            MMR.SetValue("Offset", CInt(OffBox.Value))
            MMR.SetValue("Ani", IIf(AniBox.Checked, 1, 0))
            ' Every kind subkey is deleted and rewritten from Menus. Kinds removed with DelKindB
            ' therefore disappear, and value names restart at "0" with no gaps.
            For Each N As String In MMR.GetSubKeyNames
                MMR.DeleteSubKeyTree(N)
            Next
            For Each MC As MouseMenuClass In Menus.Values
                Dim K As RegistryKey = MMR.CreateSubKey(MC.EntityName)
                For i As Integer = 0 To MC.Items.Count - 1
                    Dim C As CMDClass = MC.Items(i)
                    ' Values are named by list index, which ReadMenu sorts numerically to restore
                    ' this order.
                    K.SetValue(CStr(i), C.CMDName & "|" & C.IconPath & "|" & C.InfoMessage)
                Next
                K.Close()
            Next
            MMR.Close()
        Catch ex As Exception
            MsgBox("保存失败：" & ex.Message, MsgBoxStyle.Exclamation, "悬浮菜单设置")
            ' On failure the form stays open and none of the running settings below change.
            Exit Sub
        End Try

        MMPos = PosBox.SelectedIndex
        MM_Max = RowBox.Value
        MM_CPos = CPosBox.SelectedIndex
        MM_Op = OpBar.Value
        MM_Dis = OffBox.Value
        MM_Ani = AniBox.Checked
        MM_Keys.Clear()
        For Each N As String In Menus.Keys
            ' Kind names ending in "对象" are left out of MM_Keys, which excludes the shared
            ' CommonKey.
            If N.EndsWith("对象") = False Then MM_Keys.Add(N)
        Next
        ' Each window builds its buttons once, in its constructor. Existing windows are therefore
        ' disposed and the cache cleared, so the next SelectChange builds them with the new
        ' commands and layout.
        For Each W As MouseMenuWindow In MMWindow.Values
            W.Dispose()
        Next
        MMWindow.Clear()
        CurrentMM = Nothing
        ' 还没显示过菜单时LastPoint为空，改用鼠标位置。
        SelectChange(Nothing, Nothing, LastPoint.IsEmpty)
        Me.Close()
    End Sub

    Private Sub CancelB_Click(sender As Object, e As EventArgs) Handles CancelB.Click
        Me.Close()
    End Sub

    Private Sub MouseMenuSettting_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Clears MMS whenever the form closes, whether through OkB, CancelB or the title bar.
        MMS = Nothing
    End Sub
End Class
