' Sequential-layout structures matching the Win32 RECT, WINDOWPOS and NCCALCSIZE_PARAMS layouts,
' so window-message data can be marshaled between managed code and native memory.
Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Module Structs




    <StructLayout(LayoutKind.Sequential)> _
Public Structure RECT
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
End Structure

<StructLayout(LayoutKind.Sequential)> _
Public Structure WINDOWPOS
    Public hwnd As System.IntPtr
    Public hwndInsertAfter As IntPtr
    Public x As Integer
    Public y As Integer
    Public cx As Integer
    Public cy As Integer
    Public flags As UInteger
End Structure

<StructLayout(LayoutKind.Sequential)> _
Public Structure NCCALCSIZE_PARAMS
    ''' <summary>
    ''' Marshaled inline as exactly three RECTs, so the array must have three elements when copied
    ''' to native memory.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)> _
    Public rgrc() As RECT
    ' The native field is a pointer to a WINDOWPOS structure.
    Public lppos As IntPtr
End Structure

End Module
