Imports Autodesk.AutoCAD.DatabaseServices
Imports Application = Autodesk.AutoCAD.ApplicationServices.Application

''' <summary>
''' 加载配置管理：选出不加载DuoTab的AutoCAD配置（存于ProFiles子键），以及卸载。
''' </summary>
Public Class ProFileSet
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' ProList holds one check box per profile, each tagged with the bare profile name.
    ''' </summary>
    Friend ProList As FlowLayoutPanel
    Friend HoldIni As CeCheckBox
    Friend WithEvents UnInstall As CeButton
    Friend WithEvents CloseMe As CeButton

    Public Sub New()
        Me.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Text = "DuoTab加载配置管理"
        Me.ClientSize = New Size(320, 330)
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen

        Dim G1 As New CeGroupBox
        G1.Text = "在勾选的配置中不加载DuoTab"
        G1.Location = New Point(8, 6)
        G1.Size = New Size(304, 200)
        ProList = New FlowLayoutPanel
        ProList.FlowDirection = FlowDirection.TopDown
        ProList.WrapContents = False
        ProList.AutoScroll = True
        ProList.Location = New Point(6, 22)
        ProList.Size = New Size(292, 172)
        G1.Controls.Add(ProList)

        ' AutoCAD keeps each profile as a subkey of <root>\Profiles.
        Dim Cur As String = CStr(Application.GetSystemVariable("CPROFILE"))
        Dim Names As New List(Of String)
        Dim PR As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Profiles")
        If PR IsNot Nothing Then
            Names.AddRange(PR.GetSubKeyNames)
            PR.Close()
        End If
        ' Key names are case-insensitive; the current one is kept as CPROFILE spells it, which CheckLoad compares.
        Dim k As Integer = Names.FindIndex(Function(N) String.Equals(N, Cur, StringComparison.OrdinalIgnoreCase))
        ' A current profile missing from the registry is appended, so it can still be checked.
        If k >= 0 Then Names(k) = Cur Else Names.Add(Cur)
        Dim NoLoad As List(Of String) = ReadNoLoad()
        For Each N As String In Names
            Dim C As New CeCheckBox
            ' Tag keeps the name that gets stored, while Text may carry the （当前） suffix.
            C.Tag = N
            C.Text = N
            If N = Cur Then C.Text = N & "（当前）"
            C.Size = New Size(270, 22)
            ' Contains matches exact spelling, so a stored name checks its box only when it is
            ' spelled the same way.
            C.Checked = NoLoad.Contains(N)
            ' The handler is attached after Checked is set, so filling the list doesn't rewrite
            ' the registry.
            AddHandler C.CheckedChanged, AddressOf Pro_CheckedChanged
            ProList.Controls.Add(C)
        Next

        Dim G2 As New CeGroupBox
        G2.Text = "卸载"
        G2.Location = New Point(8, 212)
        G2.Size = New Size(304, 80)
        HoldIni = New CeCheckBox
        HoldIni.Text = "保留配置"
        HoldIni.Location = New Point(10, 24)
        HoldIni.Size = New Size(150, 22)
        HoldIni.Checked = Com.HoldInis
        G2.Controls.Add(HoldIni)
        UnInstall = New CeButton
        UnInstall.Location = New Point(10, 48)
        UnInstall.Size = New Size(284, 24)
        UnInstall.Text = "卸载DuoTab（退出AutoCAD时完成）"
        G2.Controls.Add(UnInstall)
        ' Once uninstall has been requested, both controls are disabled every time this form
        ' opens.
        If Com.Unistalled Then
            UnInstall.Enabled = False
            HoldIni.Enabled = False
        End If

        CloseMe = New CeButton
        CloseMe.Size = New Size(75, 23)
        CloseMe.Location = New Point(237, 300)
        CloseMe.Text = "关闭"

        Me.Controls.Add(G1)
        Me.Controls.Add(G2)
        Me.Controls.Add(CloseMe)
        ' Pressing Esc closes the form through CloseMe.
        Me.CancelButton = CloseMe
    End Sub

    ''' <summary>
    ''' The profile names are the values of ProFiles, as DuoTab.CheckLoad reads them.
    ''' </summary>
    Private Function ReadNoLoad() As List(Of String)
        Dim L As New List(Of String)
        ' Opens the add-in key for writing and opens or creates ProFiles beneath it, so an empty
        ' list comes back when nothing is stored yet.
        Dim RE As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD DuoTab.dll", True).CreateSubKey("ProFiles")
        For Each vn As String In RE.GetValueNames
            L.Add(CStr(RE.GetValue(vn)))
        Next
        RE.Close()
        Return L
    End Function

    ''' <summary>
    ''' Rewrites ProFiles from the check boxes, as ProFile000, ProFile001, ...
    ''' </summary>
    Private Sub Pro_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim RE As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(HostApplicationServices.Current.RegistryProductRootKey & "\Applications\AutoCAD DuoTab.dll", True).CreateSubKey("ProFiles")
        ' Each toggle rewrites the whole key: all values are deleted, then the checked boxes are
        ' numbered in list order with no gaps. For example, checking the first and third boxes
        ' gives ProFile000 and ProFile001.
        For Each vn As String In RE.GetValueNames
            RE.DeleteValue(vn)
        Next
        Dim i As Integer = 0
        ' Every control in ProList is a CeCheckBox added by the constructor, so the typed loop
        ' holds.
        For Each C As CeCheckBox In ProList.Controls
            If C.Checked Then
                ' Tag is stored rather than Text, so the （当前） suffix never reaches the registry.
                RE.SetValue("ProFile" & Format(i, "000"), C.Tag)
                i += 1
            End If
        Next
        RE.Close()
    End Sub

    Private Sub UnInstall_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UnInstall.Click
        ' Nothing changes unless the user confirms.
        If MsgBox(IIf(HoldIni.Checked, "卸载DuoTab并保留配置？", "卸载DuoTab并删除全部配置？") & vbLf & "退出AutoCAD时完成卸载。", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "卸载") <> MsgBoxResult.Yes Then
            Exit Sub
        End If
        ' DuoTab.AppQuit empties LOADER (HoldInis) or removes the add-in's key at quit.
        Com.HoldInis = HoldIni.Checked
        Com.Unistalled = True
        ' The strip is taken away now; DocsPanels_ItemRemoved and PureSpace leave it alone once Unistalled is set.
        Com.DTP.Visible = False
        If Com.IsBase Then Com.PureN.Visible = False
        ' Both controls are disabled as the constructor does after an uninstall request, so the
        ' request can't be repeated from this form.
        UnInstall.Enabled = False
        HoldIni.Enabled = False
    End Sub

    Private Sub CloseMe_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CloseMe.Click
        Me.Close()
    End Sub

End Class
