''' <summary>
''' Exercises ControlForm's window helpers against live forms and raw X windows on the current
''' display. Forms from NewForm are shown at a manual position and given a message pump before any
''' call, so that their bounds are real; X windows from MakeWindow carry a class and a title, which
''' the finder and class tests need. Expected rectangles are built from the primary screen's bounds.
''' The topmost state is read back through the xprop tool. The shared MultiMonitors list and
''' MaxMultiMonitorX/Y are set and cleared within a single test.
''' </summary>
Public Class ControlFormTests

    Private Shared ReadOnly Scr As Rectangle = Screen.PrimaryScreen.Bounds

    Private Shared Function NewForm(ByVal Title As String) As Form
        ' A manual start position keeps the form where the tests put it.
        Dim F As New Form With {.Text = Title, .StartPosition = FormStartPosition.Manual}
        F.Show()
        Application.DoEvents()
        Return F
    End Function

    ' Percentages of the screen, -1 keeps a value, FlgDsp False hides.
    <Fact>
    Public Sub ResizesByScreenRatio()
        Dim F As Form = NewForm("ratio")
        ' Worked example on 1920×1080: left 10%, right 60%, top 20%, bottom 70% gives (192, 216,
        ' 960, 540); width is right minus left.
        ControlForm.Window_ResizeRatio(F, 10, 60, 20, 70)
        Assert.Equal(New Rectangle(Scr.Width * 0.1, Scr.Height * 0.2, Scr.Width * 0.5, Scr.Height * 0.5), F.Bounds)
        ' Only left and right are given: x 0 and width 960, while y and height stay 216 and 540.
        ControlForm.Window_ResizeRatio(F, 0, 50)
        Assert.Equal(New Rectangle(0, Scr.Height * 0.2, Scr.Width * 0.5, Scr.Height * 0.5), F.Bounds)
        ControlForm.Window_ResizeRatio(F, , , , , False)
        Assert.False(F.Visible)
        F.Close()
    End Sub

    ' Off the right and bottom comes back; two monitors widen the area.
    <Fact>
    Public Sub MovesIntoScreen()
        Dim F As Form = NewForm("move")
        ' 300×200 placed 100 from the right and 50 from the bottom, so 200 and 150 pixels hang
        ' off.
        F.SetBounds(Scr.Width - 100, Scr.Height - 50, 300, 200)
        ControlForm.Window_MoveInScreen(F)
        ' Pulled back until the right and bottom edges meet the screen's; the size is unchanged.
        Assert.Equal(New Rectangle(Scr.Width - 300, Scr.Height - 200, 300, 200), F.Bounds)
        ControlForm.MultiMonitors.Add(1) : ControlForm.MultiMonitors.Add(2)
        ControlForm.MaxMultiMonitorX = Scr.Width * 2 : ControlForm.MaxMultiMonitorY = Scr.Height
        ' x sits 100 short of the doubled width and is pulled back to twice the width minus 300; y
        ' −10 clamps to 0.
        ControlForm.Window_MoveInScreen(F, Scr.Width * 2 - 100, -10)
        ' Cleared before the assert, so a failure cannot leave the shared list set.
        ControlForm.MultiMonitors.Clear()
        Assert.Equal(New Rectangle(Scr.Width * 2 - 300, 0, 300, 200), F.Bounds)
        F.Close()
    End Sub

    <Fact>
    Public Sub ShadesDownToBarsAndBack()
        Dim F As Form = NewForm("shade")
        Dim T As New ToolBar, S As New StatusBar
        F.Controls.Add(T) : F.Controls.Add(S)
        F.Height = 400
        Dim Back As Integer
        ' Back is passed by reference: the first call stores the full height of 400 and shrinks
        ' the client area to the two bars.
        ControlForm.Window_Shade(F, T, S, Back)
        Assert.Equal(T.Height + S.Height, F.ClientSize.Height)
        Assert.Equal(400, Back)
        ' Passing the stored value back restores the old height.
        ControlForm.Window_Shade(F, T, S, Back)
        Assert.Equal(400, F.Height)
        F.Close()
    End Sub

    ' Raised above the others and marked, then released.
    <Fact>
    Public Sub KeepsWindowOnTop()
        Dim F As Form = NewForm("topmost")
        ' Mapped after F, this window lies above it, so the foreground check proves that F was
        ' raised.
        MakeWindow(0, "OnTpCover")
        Dim Top As Integer = WindowsAPI.FindWindow(Nothing, "topmost")
        ControlForm.Window_TopMost(F, True)
        Assert.Equal(Top, WindowsAPI.GetForegroundWindow())
        Assert.Contains("_NET_WM_STATE_ABOVE", XProp(Top))
        ControlForm.Window_TopMost(F, False)
        Assert.DoesNotContain("_NET_WM_STATE_ABOVE", XProp(Top))
        F.Close()
    End Sub

    Private Shared Function XProp(ByVal W As Integer) As String
        ' Output redirection requires UseShellExecute off.
        Dim P As Process = Process.Start(New ProcessStartInfo("xprop", "-id " & W & " _NET_WM_STATE") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        XProp = P.StandardOutput.ReadToEnd()
        P.WaitForExit()
    End Function

    <Fact>
    Public Sub ClosesWindowByTitle()
        Dim F As Form = NewForm("close me")
        Dim Closed As Boolean
        AddHandler F.FormClosed, Sub() Closed = True
        Assert.True(ControlForm.Window_Close("close me"))
        ' Closing is processed through messages, so up to 100 rounds of 20 ms keep pumping until
        ' FormClosed fires.
        For ii As Integer = 1 To 100
            Application.DoEvents()
            If Closed Then Exit For
            Threading.Thread.Sleep(20)
        Next
        Assert.True(Closed)
        Assert.False(ControlForm.Window_Close("no window has this title"))
    End Sub

    <Fact>
    Public Sub GetsClassByTitle()
        MakeWindow(0, "OnTpClassed", "classed")
        Assert.Equal("OnTpClassed", ControlForm.Get_WindowClass("classed"))
        ' Titles compare without regard to case, as on Windows.
        Assert.Equal("OnTpClassed", ControlForm.Get_WindowClass("CLASSED"))
        Assert.Equal("", ControlForm.Get_WindowClass("no window has this title"))
    End Sub

    ' The top child first, then down the stacking order; a window without children gives {0}.
    <Fact>
    Public Sub ListsChildWindows()
        Dim Top As Integer = MakeWindow(0, "OnTpParent")
        Dim A As Integer = MakeWindow(Top, "A"), B As Integer = MakeWindow(Top, "B")
        ' B, created last, is the top child and is returned as a Long.
        Assert.Equal(CLng(B), ControlForm.Get_ChildWindowHandle("OnTpParent"))
        Assert.Equal({B, A}, ControlForm.Get_ChildWindowHandleList(Top))
        Assert.Equal({0}, ControlForm.Get_ChildWindowHandleList(A))
        ' Called directly, the callback returns 1, which in a Windows enumeration means
        ' "continue".
        Assert.Equal(1L, ControlForm.EnumChildProc(A))
    End Sub

    <Fact>
    Public Sub ListsWindowsByWildcards()
        Dim X1 As Integer = MakeWindow(0, "OnTpListA", "one x")
        Focus(X1)
        ' X2 lies above the foreground window X1.
        Dim X2 As Integer = MakeWindow(0, "OnTpListB", "two x")
        MakeWindow(0, "OnTpListC", "three")
        ' The third window's title lacks the trailing x, so it is left out.
        Dim Found() As Integer = ControlForm.FindWindowList("OnTpList*", "*x")
        ' Focus goes back to the pointer root before the asserts, so a failure cannot leave it on
        ' a test window.
        Focus(1)
        Assert.Equal({X2, X1}, Found)
        Assert.Equal({X1}, ControlForm.FindWindowList("OnTpListA"))
        Assert.Null(ControlForm.FindWindowList("NoSuchClass"))
    End Sub

    <Fact>
    Public Sub GetsClassAndTitleOfHandle()
        ' A non-Latin-1 title is stored as COMPOUND_TEXT, so it must be decoded back to the same
        ' text.
        Dim W As Integer = MakeWindow(0, "OnTpNamed", "名前付き")
        Assert.Equal("OnTpNamed", ControlForm.MyGetClassName(W))
        Assert.Equal("名前付き", ControlForm.MyGetWindowText(W))
    End Sub

    ' "(n)" picks the n-th child of that class, from 0.
    <Fact>
    Public Sub FindsWindowByClassPath()
        Dim Top As Integer = MakeWindow(0, "OnTpPath")
        Dim A As Integer = MakeWindow(Top, "A")
        Dim B0 As Integer = MakeWindow(A, "B"), B1 As Integer = MakeWindow(A, "B")
        Dim C As Integer = MakeWindow(B0, "C")
        Assert.Equal(B1, ControlForm.FindWindowHandleByPath(Top, "A\B"))
        ' "(n)" counts in stacking order from the top: B(0) is B1, and B(1) is B0, the parent of
        ' C.
        Assert.Equal(C, ControlForm.FindWindowHandleByPath(Top, "A\B(1)\C"))
    End Sub

End Class
