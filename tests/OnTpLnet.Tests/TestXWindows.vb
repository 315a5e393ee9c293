''' <summary>
''' Plain X windows with a class and a title, made through Xlib, for the tests of the window jobs:
''' Mono sets no class on its own forms.
''' </summary>
Module TestXWindows

    Private Structure XClassHint
        Dim res_name As String
        Dim res_class As String
    End Structure

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal Name As IntPtr) As IntPtr
    Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (ByVal D As IntPtr) As IntPtr
    Private Declare Function XCreateSimpleWindow Lib "libX11.so.6" (ByVal D As IntPtr, ByVal Parent As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Border As Integer, ByVal BorderColor As IntPtr, ByVal Background As IntPtr) As IntPtr
    Private Declare Function XSetClassHint Lib "libX11.so.6" (ByVal D As IntPtr, ByVal W As IntPtr, ByRef Hint As XClassHint) As Integer
    Private Declare Sub Xutf8SetWMProperties Lib "libX11.so.6" (ByVal D As IntPtr, ByVal W As IntPtr, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal Name As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal IconName As String, ByVal Argv As IntPtr, ByVal Argc As Integer, ByVal SizeHints As IntPtr, ByVal WMHints As IntPtr, ByVal ClassHints As IntPtr)
    Private Declare Function XMapWindow Lib "libX11.so.6" (ByVal D As IntPtr, ByVal W As IntPtr) As Integer
    Private Declare Function XSetInputFocus Lib "libX11.so.6" (ByVal D As IntPtr, ByVal W As IntPtr, ByVal RevertTo As Integer, ByVal Time As IntPtr) As Integer
    Private Declare Function XSync Lib "libX11.so.6" (ByVal D As IntPtr, ByVal Discard As Integer) As Integer

    Private Dpy As IntPtr

    ''' <summary>A mapped window under Parent (0: the root) with the class Cls and the title Title, set as
    ''' other X programs set it: a title that is not Latin-1 is stored as COMPOUND_TEXT.</summary>
    Public Function MakeWindow(ByVal Parent As Integer, ByVal Cls As String, Optional ByVal Title As String = Nothing) As Integer
        If Dpy = IntPtr.Zero Then Dpy = XOpenDisplay(IntPtr.Zero)
        Dim W As IntPtr = XCreateSimpleWindow(Dpy, If(Parent = 0, XDefaultRootWindow(Dpy), New IntPtr(Parent)), 0, 0, 50, 50, 0, IntPtr.Zero, IntPtr.Zero)
        XSetClassHint(Dpy, W, New XClassHint With {.res_name = Cls, .res_class = Cls})
        If Title IsNot Nothing Then Xutf8SetWMProperties(Dpy, W, Title, Title, IntPtr.Zero, 0, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
        XMapWindow(Dpy, W)
        XSync(Dpy, 0)
        Return W.ToInt32()
    End Function

    ''' <summary>Gives W the input focus; 1 (PointerRoot) gives it back to no window in particular.</summary>
    Public Sub Focus(ByVal W As Integer)
        XSetInputFocus(Dpy, New IntPtr(W), 1, IntPtr.Zero)
        XSync(Dpy, 0)
    End Sub

End Module
