' Declares user32 entry points and message constants so WinForms code can drive native scrollbars,
' suspend redraw and send list-view and tree-view messages. GetScrollInfo and SetScrollInfo
' exchange a SCROLLINFO structure. Its cbSize must be set to the structure size, and its fMask
' chooses which fields are read or written; SIF_ALL selects all of them.
Imports System.Runtime.InteropServices

Public Module mdlWinApi
    'windowsApi
    Public Declare Unicode Function GetScrollPos Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal nBar As Integer) As Integer

    Public Declare Unicode Function SetScrollPos Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal nBar As Integer, ByVal nPos As Integer, ByVal bRedraw As Boolean) As Integer

    ''' <summary>
    ''' lParam is marshalled as a wide string, so this declaration fits messages that take text.
    ''' </summary>
    Public Declare Auto Function SendMessage Lib "user32.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal lParam As String) As Integer
    Public Declare Function GetScrollInfo Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal n As Integer, ByRef lpScrollInfo As SCROLLINFO) As Integer
    Public Declare Function SetScrollInfo Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal n As Integer, ByRef lpcScrollInfo As SCROLLINFO, ByVal [bool] As Boolean) As Integer

    Public Structure SCROLLINFO

        Public cbSize As Integer

        Public fMask As Integer

        Public nMin As Integer

        Public nMax As Integer

        Public nPage As Integer

        Public nPos As Integer

        Public nTrackPos As Integer

    End Structure
    Public Const WM_SETREDRAW As Integer = &HB
    Public Const SB_HORZ = 0
    Public Const SB_VERT = 1
    Public Const LVM_FIRST As Integer = &H1000
    ''' <summary>
    ''' The list-view scroll message sits at offset 20 from the list-view message base.
    ''' </summary>
    Public Const LVM_SCROLL As Integer = LVM_FIRST + 20
    Public Const WM_PASTE As Integer = &H302
    Public Const SIF_RANGE As Integer = &H1
    Public Const SIF_PAGE As Integer = &H2
    Public Const SIF_POS As Integer = &H4
    Public Const SIF_TRACKPOS As Integer = &H10
    Public Const SIF_ALL As Integer = (SIF_RANGE Or SIF_PAGE Or SIF_POS Or SIF_TRACKPOS)

    Public Const TVM_SETEXTENDEDSTYLE As Integer = 4396 '(&H1100 + 44)
    Public Const TVM_GETEXTENDEDSTYLE As Integer = 4397 '(&H1100 + 45)
    Public Const TVS_EX_DOUBLEBUFFER As Integer = 4 ' Use double buffering, avoids flickering during paints
End Module
