Imports System.Runtime.InteropServices

Friend Class ClipApi
    Public Shared GetClipBoard As Boolean = True

#Region "Consts"
    Public Const WM_DRAWCLIPBOARD As Integer = &H308
    Public Const WM_CLIPBOARDUPDATE As Integer = &H31D
#End Region

#Region "Api declarations"
    ''' <summary>
    ''' A listener window receives WM_CLIPBOARDUPDATE.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function AddClipboardFormatListener(ByVal hwnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function RemoveClipboardFormatListener(ByVal hwnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' SetClipboardViewer joins the older viewer chain, which sends WM_DRAWCLIPBOARD.
    ''' ChangeClipboardChain leaves it.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function SetClipboardViewer(ByVal hWndNewViewer As Integer) As System.IntPtr
    End Function

    <DllImport("user32.dll")>
    Public Shared Function ChangeClipboardChain(ByVal hWndRemove As System.IntPtr, ByVal hWndNewNext As System.IntPtr) As Boolean

    End Function

    ''' <summary>
    ''' A viewer in the chain passes WM_DRAWCLIPBOARD and WM_CHANGECBCHAIN on to the next viewer.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function
#End Region
End Class
