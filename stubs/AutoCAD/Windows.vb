' Stand-in for AutoCAD's Autodesk.AutoCAD.Windows namespace: palettes and the status bar.
Namespace Autodesk.AutoCAD.Windows

    <Flags>
    Public Enum DockSides
        None = 0
        Left = 1
        Right = 2
        Top = 4
        Bottom = 8
    End Enum

    <Flags>
    Public Enum PaletteSetStyles
        ShowPropertiesMenu = 2
        ShowAutoHideButton = 4
        ShowCloseButton = 8
        NameEditable = 16
        ShowTabForSingle = 64
        Snappable = 32768
    End Enum

    ''' <summary>A tool window of the main window that holds the added controls, one tab each.</summary>
    Public Class PaletteSet
        Public ReadOnly Form As New Form
        ''' <summary>
        ''' Style, DockEnabled and KeepFocus are only stored, and nothing in this stub reads them,
        ''' while AutoCAD applies them to the palette.
        ''' </summary>
        Public Property Style As PaletteSetStyles
        Public Property DockEnabled As DockSides
        Public Property KeepFocus As Boolean
        Private DockSide As DockSides

        Public Sub New(name As String)
            Form.Text = name
            ' A floating palette first shows at the right of the drawing area, clear of the docked one.
            If Host.Window IsNot Nothing Then Form.Location = Host.Window.PointToScreen(New Point(Host.Window.ClientSize.Width - 320, 90))
            Form.FormBorderStyle = FormBorderStyle.SizableToolWindow
            Form.ShowInTaskbar = False
            Form.StartPosition = FormStartPosition.Manual
            ' The close box hides the palette, as AutoCAD's does.
            AddHandler Form.FormClosing, Sub(s, e)
                                             If e.CloseReason <> CloseReason.UserClosing Then Exit Sub
                                             e.Cancel = True
                                             Form.Hide()
                                         End Sub
            Host.Palettes.Add(Me)
        End Sub

        ''' <summary>
        ''' The command name and GUID are ignored here, while AutoCAD uses the GUID to keep the
        ''' palette's size and docking between sessions.
        ''' </summary>
        Public Sub New(name As String, cmd As String, id As Guid)
            Me.New(name)
        End Sub

        Public Sub New(name As String, id As Guid)
            Me.New(name)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Form.Text
            End Get
        End Property

        ''' <summary>Adds the control to the palette; its handle is made so its Load runs now, as in AutoCAD.</summary>
        Public Sub Add(name As String, control As Control)
            ' The name is ignored here, while in AutoCAD it labels the control's tab.
            control.Dock = DockStyle.Fill
            Form.Controls.Add(control)
            control.CreateControl()
        End Sub

        Public Sub Remove(index As Integer)
            Form.Controls.RemoveAt(index)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Form.Controls.Count
            End Get
        End Property

        Public Property Visible As Boolean
            Get
                Return Form.Visible
            End Get
            Set(value As Boolean)
                If value AndAlso Not Form.Visible Then
                    Form.Show(Host.Window)
                    Place()
                ElseIf Not value Then
                    Form.Hide()
                End If
            End Set
        End Property

        Public Property Size As Size
            Get
                Return Form.ClientSize
            End Get
            Set(value As Size)
                Form.ClientSize = value
                Place()
            End Set
        End Property

        Public Property MinimumSize As Size
            Get
                Return Form.MinimumSize
            End Get
            Set(value As Size)
                Form.MinimumSize = value
            End Set
        End Property

        ''' <summary>A docked palette lies along that side of the main window's drawing area.</summary>
        Public Property Dock As DockSides
            Get
                Return DockSide
            End Get
            Set(value As DockSides)
                DockSide = value
                Place()
            End Set
        End Property

        Private Sub Place()
            If Host.Window Is Nothing OrElse DockSide = DockSides.None Then Exit Sub
            Dim area As Rectangle = Host.Window.RectangleToScreen(Host.Window.ClientRectangle)
            Select Case DockSide
                Case DockSides.Right
                    Form.Bounds = New Rectangle(area.Right - Math.Min(Form.Width, area.Width), area.Top, Math.Min(Form.Width, area.Width), Form.Height)
                ' Left, Top and Bottom only move the form to the area's top-left corner, unlike
                ' AutoCAD, which docks the palette along the chosen side.
                Case Else
                    Form.Location = area.Location
            End Select
        End Sub
    End Class

    Public Enum PaneStyles
        Normal = 1
        NoBorders = 2
        PopOut = 4
        Command = 8
    End Enum

    Public Enum StatusBarMouseButtons
        Left = 0
        Right = 1
        Middle = 2
    End Enum

    Public Class StatusBarMouseDownEventArgs
        Inherits EventArgs
        Public ReadOnly Property Button As StatusBarMouseButtons
        Public ReadOnly Property X As Integer
        Public ReadOnly Property Y As Integer
        Public Sub New(button As StatusBarMouseButtons, x As Integer, y As Integer)
            Me.Button = button
            Me.X = x
            Me.Y = y
        End Sub
    End Class

    Public Delegate Sub StatusBarMouseDownEventHandler(sender As Object, e As StatusBarMouseDownEventArgs)

    ''' <summary>A pane of the status bar: a label of the host's status strip.</summary>
    Public Class Pane
        Friend ReadOnly Label As New ToolStripStatusLabel
        Public Property Style As PaneStyles
        Public Event MouseDown As StatusBarMouseDownEventHandler

        Public Sub New()
            AddHandler Label.MouseDown, Sub(s, e) RaiseEvent MouseDown(Me, New StatusBarMouseDownEventArgs(
                If(e.Button = MouseButtons.Right, StatusBarMouseButtons.Right, StatusBarMouseButtons.Left), e.X, e.Y))
        End Sub

        Public Property Text As String
            Get
                Return Label.Text
            End Get
            Set(value As String)
                Label.Text = value
            End Set
        End Property

        Public Property ToolTipText As String
            Get
                Return Label.ToolTipText
            End Get
            Set(value As String)
                Label.ToolTipText = value
            End Set
        End Property

        ''' <summary>
        ''' Setting this leaves the label shown in this stub, unlike AutoCAD, where a pane that is
        ''' not visible is hidden from the status bar.
        ''' </summary>
        Public Property Visible As Boolean = True
    End Class

    Public Class PaneCollection
        Inherits System.Collections.ObjectModel.Collection(Of Pane)
        Protected Overrides Sub InsertItem(index As Integer, item As Pane)
            MyBase.InsertItem(index, item)
            Host.Window.Status.Items.Add(item.Label)
        End Sub
    End Class

    Public Class StatusBar
        Public ReadOnly Property Panes As New PaneCollection
    End Class

    ''' <summary>The main window: its handle.</summary>
    Public Class Window
        Private ReadOnly Owner As Control
        Friend Sub New(owner As Control)
            Me.Owner = owner
        End Sub
        Public ReadOnly Property Handle As IntPtr
            Get
                Return Owner.Handle
            End Get
        End Property
        ''' <summary>Closing a drawing's window closes the drawing, as AutoCAD asks for a changed one.</summary>
        Public Sub Close()
            Dim doc = TryCast(Owner.Tag, ApplicationServices.Document)
            If doc IsNot Nothing Then doc.SendStringToExecute("close ", True, False, False)
        End Sub
    End Class

End Namespace
