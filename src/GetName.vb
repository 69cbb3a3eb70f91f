' Modal dialog that asks for a name, pre-filled with Name, and rejects names already in CheckName
' as well as blank input. OK and Enter run the same validation; on success DialogResult is OK and
' SName holds the text.
Imports Microsoft.VisualBasic

Public Class GetName
    Private CheckName As List(Of String)
    Private SName1 As String
    Public Sub New(ByVal Name As String, ByVal CheckName As List(Of String))
        InitializeComponent()
        SelName.Text = Name
        Me.CheckName = CheckName
        Me.DialogResult = Windows.Forms.DialogResult.None
    End Sub
    Public Property SName() As String
        Get
            Return SName1
        End Get
        Set(ByVal value As String)
            SName1 = value
        End Set
    End Property
    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        ' Uses an exact, case-sensitive match against the existing names.
        If CheckName.Contains(SelName.Text) Then
            MsgBox("名称已经存在！请选择其他名称。", MsgBoxStyle.Information, "已经存在的名称")
            Exit Sub
        End If
        ' Only spaces are stripped, so a name made only of spaces is rejected.
        If SelName.Text.Replace(" ", "") = "" Then
            MsgBox("不支持的名称形式！请选择其他名称。", MsgBoxStyle.Information, "不支持的名称")
            Exit Sub
        End If
        Me.Close()
        DialogResult = Windows.Forms.DialogResult.OK
        SName = SelName.Text
    End Sub

    Private Sub GetName_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Enter Then
            OK_Click(Me.OK, New EventArgs)

        ElseIf e.KeyCode = Keys.Escape Then
            ' Escape closes without setting SName, so callers should read SName only after an OK
            ' result.
            Me.Close()
        End If
    End Sub

End Class
