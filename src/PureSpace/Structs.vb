' Declares the Win32 RECT, WINDOWPOS and NCCALCSIZE_PARAMS layouts in native field order, so that
' Marshal and the user32 declarations can read and write them directly.
Imports System.Runtime.InteropServices

Namespace PureSpace

<StructLayout(LayoutKind.Sequential)> _
Friend Class Structs
    Friend Structure NCCALCSIZE_PARAMS
        ''' <summary>
        ''' Marshals as three inline RECTs, so PtrToStructure can read lParam from WM_NCCALCSIZE.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)> _
        Public rgrc() As RECT
        ' The native field is a pointer to a WINDOWPOS.
        Public lppos As IntPtr

        Public Sub Initialize()
            ' Upper bound 2 gives the three elements that SizeConst expects.
            ReDim rgrc(2)
            lppos = IntPtr.Zero
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure WINDOWPOS
        Public hwnd As IntPtr
        Public hwndInsertAfter As IntPtr
        Public x As Integer
        Public y As Integer
        Public cx As Integer
        Public cy As Integer
        Public flags As IntPtr

        Public Sub Initialize()
            hwnd = IntPtr.Zero
            hwndInsertAfter = IntPtr.Zero
            x = 0
            y = 0
            cx = 0
            cy = 0
            flags = IntPtr.Zero
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure RECT
        ''' <summary>
        ''' Left, Top, Right, Bottom is the native order; a width is Right - Left, e.g. 810 - 10 =
        ''' 800.
        ''' </summary>
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure
End Class

End Namespace
