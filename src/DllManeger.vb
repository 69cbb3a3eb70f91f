Imports Microsoft.Win32

''' <summary>
''' 额外插件管理：Applications下MANAGED为1的.NET程序（本插件除外），每个子键有LOADER、LOADCTRLS、MANAGED、DESCRIPTION。
''' LOADCTRLS含2时AutoCAD启动即加载；禁用即去掉2，启用即加上2。更改在AutoCAD下次启动时生效。
''' </summary>
Public Class DllManeger
    Inherits Form

    ''' <summary>
    ''' Lists AutoCAD application registrations from the current user's registry and lets the user
    ''' add, enable or disable, and delete them. The constructor lays out the list and four buttons,
    ''' then fills the list once. Each of the add, switch and delete handlers opens the Applications
    ''' key through AppsKey, changes one subkey, closes both keys and rebuilds the whole list with
    ''' LoadList. Add and switch then reselect the touched entry by its subkey name, while delete
    ''' leaves no row selected. The switch button's caption follows the selected row's state and
    ''' returns to 禁用 on every reload.
    ''' </summary>
    Private WithEvents DllList As New CeListView
    Private WithEvents AddB As New CeButton
    Private WithEvents DelB As New CeButton
    Private WithEvents SwitchB As New CeButton
    Private WithEvents CloseB As New CeButton

    Public Sub New()
        Me.Font = New Font("微软雅黑", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CType(134, Byte))
        Me.Text = "额外插件管理"
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = Color.White
        Me.ClientSize = New Size(560, 300)

        DllList.View = View.Details
        DllList.OwnerDraw = True
        DllList.FullRowSelect = True
        DllList.MultiSelect = False
        DllList.HideSelection = False
        DllList.Location = New Point(12, 12)
        DllList.Size = New Size(536, 236)
        DllList.Columns.Add("名称", 120)
        DllList.Columns.Add("状态", 60)
        DllList.Columns.Add("说明", 120)
        DllList.Columns.Add("路径", 232)
        Me.Controls.Add(DllList)

        Dim Tip As New Label
        Tip.Text = "更改在AutoCAD下次启动时生效"
        Tip.ForeColor = Color.Gray
        Tip.AutoSize = True
        Tip.Location = New Point(12, 264)
        Me.Controls.Add(Tip)

        AddB.Text = "添加" : AddB.SetBounds(230, 260, 75, 25)
        SwitchB.Text = "禁用" : SwitchB.SetBounds(311, 260, 75, 25)
        DelB.Text = "删除" : DelB.SetBounds(392, 260, 75, 25)
        CloseB.Text = "关闭" : CloseB.SetBounds(473, 260, 75, 25)
        Me.Controls.AddRange(New Control() {AddB, SwitchB, DelB, CloseB})

        LoadList()
    End Sub

    ''' <summary>
    ''' The key is opened writable because the add, switch and delete handlers all write through it,
    ''' and its path comes from the running product's root key.
    ''' </summary>
    Private Function AppsKey() As RegistryKey
        Return My.Computer.Registry.CurrentUser.OpenSubKey(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.Current.RegistryProductRootKey & "\Applications", True)
    End Function

    ''' <summary>
    ''' 项的Tag是子键名，状态按LOADCTRLS的第2位。
    ''' </summary>
    Private Sub LoadList()
        DllList.Items.Clear()
        Dim Apps As RegistryKey = AppsKey()
        For Each N As String In Apps.GetSubKeyNames
            ' The add-in's own registration is skipped, compared without regard to case, so it can
            ' never be disabled or deleted from this list.
            If String.Compare(N, "AutoCAD DuoTab.dll", True) = 0 Then Continue For
            Dim K As RegistryKey = Apps.OpenSubKey(N)
            ' A missing MANAGED value reads as 0, so such entries are hidden along with unmanaged
            ' ones.
            If CInt(K.GetValue("MANAGED", 0)) = 1 Then
                ' For example, LOADCTRLS 15 And 2 gives 2 and shows 启用, while 13 And 2 gives 0 and
                ' shows 禁用.
                Dim St As String = IIf(CInt(K.GetValue("LOADCTRLS", 0)) And 2, "启用", "禁用")
                Dim It As New ListViewItem(New String() {N, St, CStr(K.GetValue("DESCRIPTION", "")), CStr(K.GetValue("LOADER", ""))})
                It.Tag = N
                DllList.Items.Add(It)
            End If
            K.Close()
        Next
        Apps.Close()
        ' Rebuilding the list clears the selection, so the caption goes back to its default until
        ' a row is picked.
        SwitchB.Text = "禁用"
    End Sub

    Private Sub SelectApp(ByVal N As String)
        For Each It As ListViewItem In DllList.Items
            ' Tags are compared without regard to case, as registry key names are.
            If String.Compare(It.Tag, N, True) = 0 Then It.Selected = True : It.EnsureVisible()
        Next
    End Sub

    Private Sub DllList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DllList.SelectedIndexChanged
        If DllList.SelectedItems.Count = 0 Then Exit Sub
        ' The caption offers the opposite of the row's status: an enabled row offers 禁用, and any
        ' other status offers 启用.
        SwitchB.Text = IIf(DllList.SelectedItems(0).SubItems(1).Text = "启用", "禁用", "启用")
    End Sub

    ''' <summary>
    ''' 子键以dll文件名命名；已有同名子键时改写其值。
    ''' </summary>
    Private Sub AddB_Click(sender As Object, e As EventArgs) Handles AddB.Click
        Dim OFD As New OpenFileDialog
        OFD.Title = "选择要加载的插件"
        OFD.Filter = "插件(*.dll)|*.dll"
        If OFD.ShowDialog <> DialogResult.OK Then Exit Sub
        Dim N As String = System.IO.Path.GetFileName(OFD.FileName)
        Dim Apps As RegistryKey = AppsKey()
        Dim K As RegistryKey = Apps.CreateSubKey(N)
        K.SetValue("DESCRIPTION", System.IO.Path.GetFileNameWithoutExtension(OFD.FileName), RegistryValueKind.String)
        ' The value is written as exactly 2, so any other load bits from an earlier entry with the
        ' same name are dropped.
        K.SetValue("LOADCTRLS", 2, RegistryValueKind.DWord)
        K.SetValue("LOADER", OFD.FileName, RegistryValueKind.String)
        ' MANAGED is set to 1 so that LoadList shows the new entry.
        K.SetValue("MANAGED", 1, RegistryValueKind.DWord)
        K.Close()
        Apps.Close()
        LoadList()
        ' Reselecting after the reload raises SelectedIndexChanged, which sets the switch caption
        ' for the new row.
        SelectApp(N)
    End Sub

    Private Sub SwitchB_Click(sender As Object, e As EventArgs) Handles SwitchB.Click
        If DllList.SelectedItems.Count = 0 Then Exit Sub
        Dim N As String = DllList.SelectedItems(0).Tag
        Dim Apps As RegistryKey = AppsKey()
        Dim K As RegistryKey = Apps.OpenSubKey(N, True)
        ' A missing LOADCTRLS reads as 0, which the toggle below turns into 2.
        Dim LC As Integer = CInt(K.GetValue("LOADCTRLS", 0))
        ' 只改第2位，其余加载方式保持不变，如14禁用后为12，再启用为14。
        If LC And 2 Then LC = LC And Not 2 Else LC = LC Or 2
        K.SetValue("LOADCTRLS", LC, RegistryValueKind.DWord)
        K.Close()
        Apps.Close()
        LoadList()
        SelectApp(N)
    End Sub

    Private Sub DelB_Click(sender As Object, e As EventArgs) Handles DelB.Click
        If DllList.SelectedItems.Count = 0 Then Exit Sub
        Dim Apps As RegistryKey = AppsKey()
        ' The subkey and everything under it are removed at once, with no confirmation.
        Apps.DeleteSubKeyTree(DllList.SelectedItems(0).Tag)
        Apps.Close()
        LoadList()
    End Sub

    Private Sub CloseB_Click(sender As Object, e As EventArgs) Handles CloseB.Click
        Me.Close()
    End Sub
End Class
