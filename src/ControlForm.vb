''' <summary>
''' Sizes and places forms on screen and finds native windows through the WindowsAPI wrappers.
''' Screen limits come from the primary screen, or from MaxMultiMonitorX and MaxMultiMonitorY when
''' MultiMonitors holds more than one entry; other code has to fill these module fields. The lookup
''' functions walk GetWindow child and sibling chains. FindWindowHandleByPath descends one class
''' name per path level, using Get_ChildWindowHandleList and MyGetClassName at each step, and
''' FindWindowList filters the chain that starts at the top window by Like patterns on class name
''' and caption.
''' </summary>
Module ControlForm
    Public Const MAX_HISTORY As Integer = 100

    '----ウインドウハンドルをキャッシュ
    Private ListhWnd() As Integer


    Public FontNameCache() As String


    '----ウインドウの移動可能な範囲の情報を取得
    Public PrimaryMonitor As Long
    Public MultiMonitors As New Collection
    Public MaxMultiMonitorX As Long
    Public MaxMultiMonitorY As Long


    ''' <summary>
    ''' Percent arguments refer to the primary screen, -1 meaning not given: on a 1920-wide screen
    ''' x0=10 and x1=60 give Left 192 and Width 960.
    ''' </summary>
    Public Sub Window_ResizeRatio(ByVal Obj As Form, _
            Optional ByVal x0% = -1, Optional ByVal x1% = -1, _
            Optional ByVal y0% = -1, Optional ByVal y1% = -1, _
            Optional ByVal FlgDsp As Boolean = True)
        With Obj
            ' The form is restored first so the bounds set below are those of the normal window.
            If .WindowState = FormWindowState.Minimized Or _
                    .WindowState = FormWindowState.Maximized Then
                .WindowState = FormWindowState.Normal
            End If

            ' With FlgDsp False the form is only hidden and its bounds stay unchanged.
            If FlgDsp = True Then
                .Show()
            Else
                ' 非表示
                .Hide()
                Return
            End If

            If Not x0 = -1 And Not x1 = -1 And _
                    Not y0 = -1 And Not y1 = -1 Then
                .SetBounds( _
                    Screen.PrimaryScreen.Bounds.Width * x0 / 100, _
                    Screen.PrimaryScreen.Bounds.Height * y0 / 100, _
                    Screen.PrimaryScreen.Bounds.Width * x1 / 100 - _
                      Screen.PrimaryScreen.Bounds.Width * x0 / 100, _
                    Screen.PrimaryScreen.Bounds.Height * y1 / 100 - _
                      Screen.PrimaryScreen.Bounds.Height * y0 / 100)
            Else
                ' When only some arguments are given, Width and Height are measured from the
                ' current Left and Top, which x0 and y0 may have just set.
                If Not x0 = -1 Then .Left = Screen.PrimaryScreen.Bounds.Width * x0 / 100
                If Not y0 = -1 Then .Top = Screen.PrimaryScreen.Bounds.Height * y0 / 100
                If Not x1 = -1 Then .Width = _
                    Screen.PrimaryScreen.Bounds.Width * x1 / 100 - .Left
                If Not y1 = -1 Then .Height = _
                    Screen.PrimaryScreen.Bounds.Height * y1 / 100 - .Top
            End If
        End With
    End Sub

    '----ウインドウの位置移動可能な範囲調整
    Public Sub Window_MoveInScreen(ByVal Obj As Form, _
            Optional ByVal Tx As Integer = Integer.MinValue, _
            Optional ByVal Ty As Integer = Integer.MinValue, _
            Optional ByVal Tw As Integer = Integer.MinValue, _
            Optional ByVal Th As Integer = Integer.MinValue)
        Dim SW As Integer
        Dim SH As Integer

        ' Minimized and maximized windows are left as they are.
        If Not Obj.WindowState = Windows.Forms.FormWindowState.Normal Then
            Return
        End If

        With Obj

            Dim MR As Rectangle '移動範囲を表す四角形領域
            ' Integer.MinValue marks an argument as not given. Any other value, even a negative one,
            ' is used as passed.
            If Not Tx = Integer.MinValue Then MR.X = Tx Else MR.X = Obj.Left
            If Not Ty = Integer.MinValue Then MR.Y = Ty Else MR.Y = Obj.Top
            If Not Tw = Integer.MinValue Then MR.Width = Tw Else MR.Width = Obj.Width
            If Not Th = Integer.MinValue Then MR.Height = Th Else MR.Height = Obj.Height

            SW = IIf(MultiMonitors.Count <= 1, _
                Screen.PrimaryScreen.Bounds.Width, MaxMultiMonitorX)
            SH = IIf(MultiMonitors.Count <= 1, _
                Screen.PrimaryScreen.Bounds.Height, MaxMultiMonitorY)

            'ウィンドウのサイズが変わっている
            If SW < MR.Width Then MR.Width = SW
            ' Size is clamped before position, so after the right and bottom shift X and Y are
            ' negative only when given so; e.g. SW 1920, X 1800 and Width 400 move X to 1520.
            If SH < MR.Height Then MR.Height = SH

            '移動範囲を越えている場合
            '右にはみ出ている場合
            If SW <= MR.X + MR.Width Then MR.X = SW - MR.Width
            '下にはみ出ている場合
            If SH <= MR.Y + MR.Height Then MR.Y = SH - MR.Height

            '左上にはみ出ている場合
            If MR.X < 0 Then MR.X = 0
            If MR.Y < 0 Then MR.Y = 0

            '移動する
            .SetBounds(MR.X, MR.Y, MR.Width, MR.Height)
        End With
    End Sub

    '----ウインドウのシェード化
    Public Sub Window_Shade(ByVal ObjF As Form, ByVal ObjT As ToolBar, _
            Optional ByVal ObjS As StatusBar = Nothing, Optional ByRef BackShade As Integer = 0)
        ' Toggles the shade: when the client area differs from toolbar plus status bar height, the
        ' outer height is saved in BackShade and the form shrinks to exactly that height;
        ' otherwise it returns to BackShade, so the caller must keep BackShade between calls.
        Dim TH As Integer

        TH = ObjT.Height
        If Not ObjS Is Nothing Then
            TH = TH + ObjS.Height
        End If

        With ObjF
            If .WindowState = FormWindowState.Maximized Then
                Return
            End If
            If .ClientSize.Height <> TH Then
                BackShade = .Height
                ' Example: Height 600, client height 560 and TH 50 give 600 + (50 - 560) = 90.
                .Height = .Height + (TH - .ClientSize.Height)
            Else
                .Height = BackShade
            End If
        End With
    End Sub

    '----ウインドウの最前面固定化
    Public Sub Window_TopMost(ByVal Obj As Form, ByVal Flag As Boolean)
        With Obj
            If Flag = True Then
                ' SWP_NOSIZE and SWP_NOMOVE make SetWindowPos ignore the zero position and size,
                ' so only the Z order changes.
                WindowsAPI.SetWindowPos(.Handle, WindowsAPI.Enum_HWND.HWND_TOPMOST, _
                    0, 0, 0, 0, WindowsAPI.Enum_SetWindowPos.SWP_NOSIZE Or _
                        WindowsAPI.Enum_SetWindowPos.SWP_NOMOVE)
            Else
                WindowsAPI.SetWindowPos(.Handle, WindowsAPI.Enum_HWND.HWND_NOTOPMOST, _
                    0, 0, 0, 0, WindowsAPI.Enum_SetWindowPos.SWP_NOSIZE Or _
                        WindowsAPI.Enum_SetWindowPos.SWP_NOMOVE)
            End If
        End With
    End Sub

    '----指定ウインドウタイトルのウインドウを閉じる
    Public Function Window_Close(ByVal WinCap As String) As Boolean
        Dim hWnd As Integer

        Window_Close = False
        ' Only the window FindWindow returns for this exact caption is closed; True means WM_CLOSE
        ' was sent, not that the window went away.
        hWnd = WindowsAPI.FindWindow(Nothing, WinCap)
        If Not hWnd = 0 Then
            WindowsAPI.SendMessage(hWnd, WindowsAPI.WM_CLOSE, 0, 0)
            Window_Close = True
        End If
    End Function

    '----指定ウインドウのクラス名を取得
    '　　正確な判定が難しいため、取得したクラス名は参考扱い
    Public Function Get_WindowClass(ByVal Cap As String) As String
        Dim w As Integer
        Dim Cls As String = ""

        w = WindowsAPI.FindWindow(Nothing, Cap)

        If Not w = 0 Then
            ' The class name is cut at the first NUL of the 200-character buffer only when
            ' GetClassName returns a positive count.
            Cls = Space(200)
            w = WindowsAPI.GetClassName(w, Cls, Len(Cls))
            If 0 < w Then
                w = InStr(Cls, vbNullChar)
                If w = 0 Then
                    Cls = ""
                Else
                    Cls = Left(Cls, w - 1)
                End If
            End If
        End If

        Return Cls
    End Function

    '----指定クラス名のウインドウの子ウインドウのハンドルを取得
    Public Function Get_ChildWindowHandle(ByVal Cls As String) As Long
        Dim h As Integer
        Dim w As Integer

        ' Returns 0 when no window has this class or it has no child; only the first child in Z
        ' order is returned.
        Get_ChildWindowHandle = Nothing
        w = WindowsAPI.FindWindow(Cls, Nothing) 'Integer
        If Not w = 0 Then
            '子ウインドウの取得
            h = WindowsAPI.GetWindow(w, WindowsAPI.Const_GetWindowFlag.GW_CHILD) 'Integer
            If Not h = 0 Then
                Get_ChildWindowHandle = h
            End If
        End If
    End Function

    '----指定ウインドウの子ウインドウを取得
    Public Function Get_ChildWindowHandleList( _
            ByVal hWnd As Integer) As Integer()
        Dim ChldhWnd As Integer
        Dim ChldhWnds() As Integer = {}

        ' The handle is added before the loop test, so a window without children yields an array
        ' holding only 0.
        ChldhWnd = WindowsAPI.GetWindow(hWnd, WindowsAPI.Const_GetWindowFlag.GW_CHILD)
        Do
            CommonArr.AddInt(ChldhWnds, ChldhWnd)
            ChldhWnd = WindowsAPI.GetNextWindow(ChldhWnd, _
                WindowsAPI.Const_GetNextWindowFlag.GW_HWNDNEXT)
        Loop Until ChldhWnd = 0

        Return ChldhWnds
    End Function

    '----キャッシュに加える
    Public Function EnumChildProc(ByVal hWnd As Integer) As Long
        ' Appends hWnd to the ListhWnd cache and always returns 1.
        CommonArr.AddInt(ListhWnd, hWnd)
        Return 1
    End Function

    '----指定の条件に一覧する
    Public Function FindWindowList( _
            Optional ByVal ClassName As String = "", _
            Optional ByVal WindowText As String = "") As Integer()

        '* ｸﾗｽ名に*を含む文字列を記述すると，ワイルドカート扱いになる
        '* ｳｨﾝﾄﾞｳのタイトルは，内容が頻繁に変わるので，あらかじめ，ある程度
        ' 内容を推測することは困難
        Dim r As Boolean
        Dim Lst() As Integer = Nothing
        Dim i As Integer

        ' The walk starts at the top of the stacking order (GW_HWNDFIRST, 0), so windows above the
        ' foreground window, such as those kept on top, are listed too.
        i = WindowsAPI.GetWindow(WindowsAPI.GetForegroundWindow(), 0)
        ' A window is kept only if it passes every non-empty pattern; with both patterns empty
        ' every window in the chain is listed, and Lst stays Nothing when none passes.
        Do While i > 0

            '取得条件
            r = True
            '名称
            If Not ClassName = "" And Not MyGetClassName(i) Like ClassName Then
                r = False
            End If
            'ウィンドウテキスト
            If Not WindowText = "" And Not MyGetWindowText(i) Like WindowText Then
                r = False
            End If

            If r = True Then
                CommonArr.AddInt(Lst, i)
            End If

            '次のウインドウ
            i = WindowsAPI.GetWindow(i, WindowsAPI.Const_GetNextWindowFlag.GW_HWNDNEXT)
        Loop

        Return Lst
    End Function

    '----hWndからクラス名を取得
    Public Function MyGetClassName(ByVal hWnd As Integer) As String
        'クラス名を収める変数
        Dim lpClassName As New String(Chr(0), 512)
        'クラス名を取得
        Dim retVal As Long = WindowsAPI.GetClassName(hWnd, lpClassName, Len(lpClassName))
        'クラス名の部分だけ取り出す
        Dim ClassName As String = _
            Left(lpClassName, InStr(lpClassName, vbNullChar) - 1)

        ' The buffer starts as 512 NUL characters, so the name is whatever precedes the first NUL
        ' and a failed call gives "".
        Return ClassName
    End Function

    ''' <summary>
    ''' Path segments look like "Class(n)", separated by "\": n is the 0-based occurrence among
    ''' same-class children, 0 when missing or not numeric; e.g. "Edit(1)" picks the second Edit
    ''' child.
    ''' </summary>
    Public Function FindWindowHandleByPath(ByVal hWnd As Integer, ByVal Path As String) As Integer
        Dim i, j, k As Integer
        Dim Pp() As Integer
        Dim Pn() As String
        Dim w As String
        Dim C() As Integer

        Pn = Split(Path, "\")
        ReDim Pp(UBound(Pn))
        For j = 0 To UBound(Pn)
            w = CommonStr.Get_StrEnclose(Pn(j), "(", ")", 0, 1)
            If IsNumeric(w) Then
                Pp(j) = w
            Else
                Pp(j) = 0
            End If
            Pn(j) = CommonStr.StrExcludeEnclose(Pn(j), "(", ")", -1, 1)
        Next j

        For j = 0 To UBound(Pn)
            ' If no child matches at some level, hWnd stays where it is and the next segment
            ' searches its children.
            C = Get_ChildWindowHandleList(hWnd)
            k = 0
            For i = 0 To UBound(C)
                If MyGetClassName(C(i)) = Pn(j) Then
                    ' k counts the children of this class seen so far; the one at position Pp(j)
                    ' becomes the parent for the next segment.
                    If k = Pp(j) Then
                        hWnd = C(i)
                        Exit For
                    Else
                        k = k + 1
                    End If
                End If
            Next i
        Next j

        Return hWnd
    End Function

    Public Function MyGetWindowText(ByVal hWnd As Integer) As String
        'キャプションを収める変数
        Dim lpString As New String(Chr(0), 512)
        'キャプションを取得
        Dim retVal As Long = WindowsAPI.GetWindowText(hWnd, lpString, Len(lpString))
        'キャプションの部分だけ取り出す
        Dim Caption As String = _
            Left(lpString, InStr(lpString, vbNullChar) - 1)

        ' As in MyGetClassName, the caption is the text before the first NUL of the 512-character
        ' buffer.
        Return Caption
    End Function
End Module
