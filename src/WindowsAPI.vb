'--- user32 の関数（ControlForm が使うもの）
Module WindowsAPI

    ''' <summary>
    ''' Sent with SendMessage, message &amp;H10 asks the target window to close.
    ''' </summary>
    Public Const WM_CLOSE As Integer = &H10

    ''' <summary>
    ''' The special insert-after values for SetWindowPos: -1 puts a window above all non-topmost
    ''' windows and keeps it there, and -2 moves it back behind them.
    ''' </summary>
    Public Enum Enum_HWND
        HWND_TOPMOST = -1
        HWND_NOTOPMOST = -2
    End Enum

    ''' <summary>
    ''' Bits for the wFlags of SetWindowPos; OR-ed together (3) they keep the window's size and
    ''' position, so that only its Z order changes.
    ''' </summary>
    Public Enum Enum_SetWindowPos
        SWP_NOSIZE = &H1
        SWP_NOMOVE = &H2
    End Enum

    ''' <summary>
    ''' With GW_CHILD (5), GetWindow returns the first child window; GetNextWindow with GW_HWNDNEXT
    ''' (2) then steps through its siblings until it returns 0.
    ''' </summary>
    Public Enum Const_GetWindowFlag
        GW_CHILD = 5
    End Enum

    Public Enum Const_GetNextWindowFlag
        GW_HWNDNEXT = 2
    End Enum

    ' Input-only strings: as LPStr, Nothing goes in as NULL (any class, any title).
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpClassName As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpWindowName As String) As Integer
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    ''' <summary>
    ''' GetClassName and GetWindowText write into lpString, so the caller passes a string already
    ''' nMaxCount or cch characters long; the return value is the count of characters written.
    ''' </summary>
    Public Declare Function GetClassName Lib "user32" Alias "GetClassNameA" (ByVal hWnd As Integer, ByVal lpClassName As String, ByVal nMaxCount As Integer) As Integer
    Public Declare Function GetWindow Lib "user32" (ByVal hWnd As Integer, ByVal wCmd As Integer) As Integer
    ' user32 exports no GetNextWindow: it is GetWindow.
    Public Declare Function GetNextWindow Lib "user32" Alias "GetWindow" (ByVal hWnd As Integer, ByVal wFlag As Integer) As Integer
    Public Declare Function GetForegroundWindow Lib "user32" () As Integer
    Public Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hWnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    Public Declare Function SetWindowPos Lib "user32" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer

End Module
