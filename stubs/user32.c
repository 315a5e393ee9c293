/* Stand-in for the Windows DLL user32, for Mono on Linux under X11: only the functions that
   src/WindowsAPI.vb declares, answered from the real X windows. A handle is an X window id. */
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <X11/Xatom.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>

static Display *Dpy;
static int (*OtherHandler)(Display *, XErrorEvent *);

/* A window that is gone is no error here; the errors of other connections go on to their handler. */
static int ignore_error(Display *D, XErrorEvent *E)
{
    return D == Dpy ? 0 : OtherHandler(D, E);
}

static Display *display(void)
{
    if (Dpy == NULL && (Dpy = XOpenDisplay(NULL)) != NULL)
        OtherHandler = XSetErrorHandler(ignore_error);
    return Dpy;
}

/* The children of W, bottom first, as X gives them; its parent in *Parent. */
static Window *children(Window W, Window *Parent, unsigned int *N)
{
    Window Root, *List = NULL;
    *N = 0;
    if (!XQueryTree(display(), W, &Root, Parent, &List, N)) { *N = 0; *Parent = 0; }
    return List;
}

/* The child of the root that holds W. */
static Window top_level(Window W)
{
    Window Parent, *List;
    unsigned int N;
    for (;;) {
        List = children(W, &Parent, &N);
        if (List) XFree(List);
        if (Parent == 0 || Parent == DefaultRootWindow(Dpy)) return W;
        W = Parent;
    }
}

static int copy_out(char *Text, char *Buffer, int Size)
{
    int Len = 0;
    if (Text && Size > 0) {
        Len = (int)strlen(Text);
        if (Len > Size - 1) Len = Size - 1;
        memcpy(Buffer, Text, Len);
        Buffer[Len] = '\0';
    }
    return Len;
}

/* A STRING title passes unchanged (Mono writes its forms' UTF-8 titles so); a title of another
   type, such as COMPOUND_TEXT or UTF8_STRING from other programs, is converted to UTF-8. */
int GetWindowTextA(int hWnd, char *lpString, int nMaxCount)
{
    XTextProperty Name = { NULL };
    char **List = NULL, *Text = NULL;
    int Count = 0, Len;
    if (!display() || !XGetWMName(Dpy, hWnd, &Name)) return copy_out(NULL, lpString, nMaxCount);
    if (Name.encoding == XA_STRING)
        Text = (char *)Name.value;
    else if (Xutf8TextPropertyToTextList(Dpy, &Name, &List, &Count) >= Success && Count > 0)
        Text = List[0];
    Len = copy_out(Text, lpString, nMaxCount);
    if (List) XFreeStringList(List);
    XFree(Name.value);
    return Len;
}

int GetClassNameA(int hWnd, char *lpClassName, int nMaxCount)
{
    XClassHint Hint = { NULL, NULL };
    int Len;
    if (!display() || !XGetClassHint(Dpy, hWnd, &Hint)) return copy_out(NULL, lpClassName, nMaxCount);
    Len = copy_out(Hint.res_class, lpClassName, nMaxCount);
    XFree(Hint.res_name);
    XFree(Hint.res_class);
    return Len;
}

/* A top-level window whose title and class match those given, as Windows compares them: without
   regard to case; NULL matches any. */
int FindWindowA(const char *lpClassName, const char *lpWindowName)
{
    char Text[1024];
    Window Parent, *List, Found = 0;
    unsigned int N;
    if (!display()) return 0;
    List = children(DefaultRootWindow(Dpy), &Parent, &N);
    while (N-- > 0 && Found == 0) {
        if (lpWindowName && (GetWindowTextA(List[N], Text, sizeof Text), strcasecmp(Text, lpWindowName) != 0)) continue;
        if (lpClassName && (GetClassNameA(List[N], Text, sizeof Text), strcasecmp(Text, lpClassName) != 0)) continue;
        Found = List[N];
    }
    if (List) XFree(List);
    return (int)Found;
}

/* GW_CHILD (5): the child highest in stacking order; GW_HWNDFIRST (0): the highest sibling;
   GW_HWNDNEXT (2): the sibling below. */
int GetWindow(int hWnd, int uCmd)
{
    Window Parent, *List, Result = 0;
    unsigned int N, I;
    if (!display()) return 0;
    if (uCmd == 5) {
        List = children(hWnd, &Parent, &N);
        if (N > 0) Result = List[N - 1];
    } else if (uCmd == 0 || uCmd == 2) {
        List = children(hWnd, &Parent, &N);
        if (List) XFree(List);
        List = children(Parent, &Parent, &N);
        if (uCmd == 0 && N > 0) Result = List[N - 1];
        for (I = 1; uCmd == 2 && I < N; I++)
            if (List[I] == (Window)hWnd) Result = List[I - 1];
    } else {
        return 0;
    }
    if (List) XFree(List);
    return (int)Result;
}

/* The focused top-level window; with no focus, the highest mapped top-level window. */
int GetForegroundWindow(void)
{
    Window Focus, Parent, *List, Result = 0;
    XWindowAttributes A;
    unsigned int N;
    int Revert;
    if (!display()) return 0;
    XGetInputFocus(Dpy, &Focus, &Revert);
    if (Focus != None && Focus != PointerRoot) return (int)top_level(Focus);
    List = children(DefaultRootWindow(Dpy), &Parent, &N);
    while (N-- > 0 && Result == 0)
        if (XGetWindowAttributes(Dpy, List[N], &A) && A.map_state == IsViewable) Result = List[N];
    if (List) XFree(List);
    return (int)Result;
}

/* WM_CLOSE (0x10) closes the window as a window manager does: WM_DELETE_WINDOW to its
   top-level window. */
int SendMessageA(int hWnd, int Msg, int wParam, int lParam)
{
    XEvent E;
    if (!display() || Msg != 0x10) return 0;
    memset(&E, 0, sizeof E);
    E.xclient.type = ClientMessage;
    E.xclient.window = top_level(hWnd);
    E.xclient.message_type = XInternAtom(Dpy, "WM_PROTOCOLS", False);
    E.xclient.format = 32;
    E.xclient.data.l[0] = XInternAtom(Dpy, "WM_DELETE_WINDOW", False);
    E.xclient.data.l[1] = CurrentTime;
    XSendEvent(Dpy, E.xclient.window, False, NoEventMask, &E);
    XFlush(Dpy);
    return 0;
}

/* HWND_TOPMOST (-1) raises the top-level window and marks it _NET_WM_STATE_ABOVE;
   HWND_NOTOPMOST (-2) takes the mark off. Position and size apply unless SWP_NOMOVE (2) or
   SWP_NOSIZE (1). */
int SetWindowPos(long hWnd, int hWndInsertAfter, int X, int Y, int cx, int cy, int uFlags)
{
    Window W;
    Atom State, StateAbove;
    if (!display()) return 0;
    W = top_level(hWnd);
    State = XInternAtom(Dpy, "_NET_WM_STATE", False);
    StateAbove = XInternAtom(Dpy, "_NET_WM_STATE_ABOVE", False);
    if (hWndInsertAfter == -1) {
        XRaiseWindow(Dpy, W);
        XChangeProperty(Dpy, W, State, XA_ATOM, 32, PropModeReplace, (unsigned char *)&StateAbove, 1);
    } else if (hWndInsertAfter == -2) {
        XDeleteProperty(Dpy, W, State);
    }
    if (!(uFlags & 2)) XMoveWindow(Dpy, W, X, Y);
    if (!(uFlags & 1)) XResizeWindow(Dpy, W, cx, cy);
    XSync(Dpy, False);
    return 1;
}
