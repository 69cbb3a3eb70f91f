' Docks the Com.PureN form as a 24-pixel strip along the top of the window held in acClientHwnd by
' subclassing that window and the AutoCAD main window. AddPureN saves each window's current
' procedure, installs acCallWndProc and ctCallWndProc in its place, then shows PureN as a child of
' the main window. The client window's procedure shrinks its client area from the top and fits
' PureN over the freed band on each resize. The main window's procedure moves PureN when the main
' window moves. Both pass every message on to the saved procedure and stop adjusting once
' Com.Unistalled is true.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms

Namespace PureSpace
Friend Class Common
    Public Declare Function CallWindowProc Lib "user32.dll" (ByVal lpPrevWndFunc As IntPtr, ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Public Declare Function ClientToScreen Lib "user32.dll" (ByVal hwnd As IntPtr, ByRef lpPoint As Point) As Boolean
    Public Declare Function GetClientRect Lib "user32.dll" (ByVal hwnd As IntPtr, ByRef lpRect As Structs.RECT) As Boolean
    Public Declare Function GetParent Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr
    Public Declare Function GetWindowLong Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal nIndex As Integer) As IntPtr
    ' The pointer-sized forms, which user32 exports only in a 64-bit process.
    Public Declare Function GetWindowLongPtr Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal nIndex As Integer) As IntPtr
    Public Declare Function GetWindowRect Lib "user32.dll" (ByVal hwnd As IntPtr, ByRef lpRect As Structs.RECT) As Boolean
    Public Declare Function SendMessage Lib "user32.dll " (ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Public Declare Function SetParent Lib "user32.dll" (ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As IntPtr
    Public Declare Function SetWindowLong Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As CallProc) As Integer
    Public Declare Function SetWindowLongPtr Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As CallProc) As IntPtr
    Public Declare Function SetWindowPos Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Boolean
    Public Delegate Function CallProc(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    ''' <summary>
    ''' The delegates live in shared fields so the garbage collector cannot reclaim them while
    ''' Windows still calls through the pointers given to SetWindowLongPtr or SetWindowLong.
    ''' </summary>
    Private Shared acCallWProc As CallProc
    Private Shared ctCallWProc As CallProc
    ''' <summary>
    ''' Procedures that were installed before subclassing; every message is forwarded to them, so
    ''' they are read before the new procedure is set.
    ''' </summary>
    Private Shared acOldWPro As IntPtr = IntPtr.Zero
    Private Shared ctOldWPro As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' On WM_MOVE (&amp;H3) PureN is placed at acClientHwnd's screen top-left minus the screen
    ''' position of the main window's client origin, because PureN is a child of the main window and
    ''' its coordinates are relative to that client area. Example: origin (8, 30) and client window
    ''' at (8, 120) give (0, 90).
    ''' </summary>
    Private Shared Function acCallWndProc(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        If msg = &H3 AndAlso Not Com.Unistalled Then
            Dim cRECT As New Structs.RECT()
            GetClientRect(hWnd, cRECT)
            Dim p As New Point(cRECT.Left, cRECT.Top)
            ClientToScreen(hWnd, p)

            Dim windowRect As New Structs.RECT()
            GetWindowRect(acClientHwnd, windowRect)
            ' &H41 is SWP_NOSIZE with SWP_SHOWWINDOW, so the zero size is ignored and only the
            ' position changes.
            SetWindowPos(Com.PureN.Handle, 0, windowRect.Left - p.X, windowRect.Top - p.Y, 0, 0, &H41)
        End If
        Return CallWindowProc(acOldWPro, hWnd, msg, wParam, lParam)
    End Function

    Private Shared Function ctCallWndProc(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        
        Dim windowRect As New Structs.RECT()

        If Not Com.Unistalled Then
            Select Case msg
                ' WM_SIZE: PureN takes the client window's full width at height 24 and goes to its
                ' top-left, converted as in acCallWndProc.
                Case &H5
                    Dim cRECT As New Structs.RECT()
                    GetClientRect(Autodesk.AutoCAD.ApplicationServices.Application.MainWindow.Handle, cRECT)
                    Dim p As New Point(cRECT.Left, cRECT.Top)
                    ClientToScreen(Autodesk.AutoCAD.ApplicationServices.Application.MainWindow.Handle, p)

                    GetWindowRect(hWnd, windowRect)

                    Com.PureN.Width = windowRect.Right - windowRect.Left
                    Com.PureN.Height = 24
                    SetWindowPos(Com.PureN.Handle, 0, windowRect.Left - p.X, windowRect.Top - p.Y, 0, 0, &H41)
                ' A nonzero wParam means lParam points at an NCCALCSIZE_PARAMS whose first
                ' rectangle is the proposed client area. Lowering its top by PureN.Height - 2
                ' leaves a band for PureN; at height 24 the client area starts 22 pixels lower.
                Case &H83
                    If wParam <> IntPtr.Zero Then
                        Dim ncParams As Structs.NCCALCSIZE_PARAMS = CType(Marshal.PtrToStructure(lParam, GetType(Structs.NCCALCSIZE_PARAMS)), Structs.NCCALCSIZE_PARAMS)
                        ncParams.rgrc(0).Top += Com.PureN.Height - 2
                        ' The edit only takes effect once it is written back into lParam.
                        Marshal.StructureToPtr(ncParams, lParam, True)
                    End If

            End Select
        End If
        Return CallWindowProc(ctOldWPro, hWnd, msg, wParam, lParam)

    End Function

    Public Shared Sub AddPureN()

        acOldWPro = If(IntPtr.Size = 8, GetWindowLongPtr(Autodesk.AutoCAD.ApplicationServices.Application.MainWindow.Handle, -4), GetWindowLong(Autodesk.AutoCAD.ApplicationServices.Application.MainWindow.Handle, -4))    'gwlp_wndproc =-4

        acCallWProc = New CallProc(AddressOf acCallWndProc)
        If IntPtr.Size = 8 Then SetWindowLongPtr(Autodesk.AutoCAD.ApplicationServices.Application.MainWindow.Handle, -4, acCallWProc) Else SetWindowLong(Autodesk.AutoCAD.ApplicationServices.Application.MainWindow.Handle, -4, acCallWProc)

        ctOldWPro = If(IntPtr.Size = 8, GetWindowLongPtr(acClientHwnd, -4), GetWindowLong(acClientHwnd, -4))
        ctCallWProc = New CallProc(AddressOf ctCallWndProc)
        If IntPtr.Size = 8 Then SetWindowLongPtr(acClientHwnd, -4, ctCallWProc) Else SetWindowLong(acClientHwnd, -4, ctCallWProc)

        ' &H23 is SWP_NOSIZE, SWP_NOMOVE and SWP_FRAMECHANGED, which forces WM_NCCALCSIZE so the
        ' top band is reserved at once instead of on the next resize.
        SetWindowPos(acClientHwnd, 0, 0, 0, 0, 0, &H23)

        ' Reparenting to the main window makes PureN's SetWindowPos coordinates relative to that
        ' window's client area.
        Autodesk.AutoCAD.ApplicationServices.Application.ShowModelessDialog(Com.PureN)
        Com.PureN.Owner = Control.FromHandle(Autodesk.AutoCAD.ApplicationServices.Application.MainWindow.Handle)
        SetParent(Com.PureN.Handle, Autodesk.AutoCAD.ApplicationServices.Application.MainWindow.Handle)

    End Sub
    ''' <summary>
    ''' Handle of the window PureN docks onto; it must be set before AddPureN runs.
    ''' </summary>
    Public Shared acClientHwnd As IntPtr
    Public Shared AcadHwnd As IntPtr
End Class


End Namespace
