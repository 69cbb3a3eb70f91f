' Part of a tab panel user control: declares its drop-down main menu button and reads and writes
' the active tab button through ActiveTbn1.
Partial Public Class DocumentsTabPanel
    Inherits System.Windows.Forms.UserControl

    Protected Friend WithEvents MainMenu As System.Windows.Forms.ToolStripDropDownButton

    ''' <summary>
    ''' 记录当前活动的TAB
    ''' </summary>
    Public Property ActiveTbn() As ToolstripButtonWithCloseButton
        Get
            Return ActiveTbn1
        End Get
        Set(ByVal value As ToolstripButtonWithCloseButton)
            ' The value is stored as given, with no check, so Nothing is accepted.
            ActiveTbn1 = value
        End Set
    End Property

End Class
