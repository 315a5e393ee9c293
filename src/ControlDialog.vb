''' <summary>
''' Drives a WinForms WebBrowser control and parses raw HTML and XML text. WebBrowser_Wait pumps
''' messages until the control holds a loaded document and returns its body HTML.
''' WebBrowser_GetLinks can then scan that HTML for anchors, calling HtmlTagGet repeatedly;
''' HtmlTagGet moves a ByRef offset forward through the text on each call. The collected links are
''' rewritten and filtered according to EnumWebLinkAbstract flags, matched against a Like pattern
''' and optionally sorted. Entity conversion, indexed XML element extraction and WebClient
''' downloads, which can also save to a file, need no shared state or call order.
''' </summary>
Module ControlDialog
    '----WebBrowserの初期化
    Public Sub WebBrowser_InitDefault(ByVal Obj As WebBrowser, ByVal FlgSilent As Boolean)
        With Obj
            'ドロップできないようにする
            .AllowWebBrowserDrop = False
            '静かなモード（JavaScriptのエラーを隠す）にするかどうか
            .ScriptErrorsSuppressed = FlgSilent
        End With
    End Sub

    '----WebBrowser待ち
    Public Function WebBrowser_Wait(ByVal cWeb As WebBrowser) As String
        Dim Doc As HtmlDocument

        '処理が完了するまで待機
        While cWeb.IsBusy
            ' DoEvents lets the control process its messages on this thread; without it IsBusy and
            ' ReadyState would never change while this loop runs.
            My.Application.DoEvents()
        End While
        While Not cWeb.ReadyState = WebBrowserReadyState.Complete
            My.Application.DoEvents()
            System.Threading.Thread.Sleep(1)
        End While
        ' Spins until Document is non-null, with no time limit, so the caller stays here until the
        ' control produces a document.
        While 1
            Doc = cWeb.Document
            If Not Doc Is Nothing Then Exit While
            My.Application.DoEvents()
        End While

        Return Doc.Body.InnerHtml
    End Function

    ''' <summary>
    ''' Values are single bits meant to be added or Or-ed, e.g. FULLPATH Or ONLY_UNIQUE = &amp;H21;
    ''' each is tested below with (FlgLnk And flag) = flag.
    ''' </summary>
    Enum EnumWebLinkAbstract 'フラグ用（和のみ）
        FULLPATH = &H1              'フルパスを取る指定
        SORT_NAME = &H2             'ソートされている指定
        SORT_FILETYPE = &H4         '拡張子を基準にソートしてから、それ以外でソート指定（SORT_NAMEの時の拡張子指定）
        SORT_DOWN = &H8             '降順指定（デフォルトは昇順）
        WITHOUT_BOOKMARK = &H10     'ブックマークを除外
        ONLY_UNIQUE = &H20          '重複したものを取り除く
    End Enum
    '----指定条件でリンクを取得
    Public Function WebBrowser_GetLinks(ByVal Html As String, _
            Optional ByVal WildCard As String = "*.*", Optional ByVal Base As String = "", _
            Optional ByVal FlgLnk As EnumWebLinkAbstract = Nothing) As String()
        ' Collects the href values (or the raw attribute text of anchors without href) into Up,
        ' then rewrites and filters each into B, and finally sorts B into Sln; returns Nothing
        ' when no anchor or no match is found.
        Dim i As Integer
        Dim j As Integer
        Dim FA() As Integer
        Dim B() As String
        Dim s As String
        Dim Ss As String
        Dim Typ() As String
        Dim s1 As String
        Dim Br As Integer
        Dim TA() As Integer
        Dim Sln() As String
        Dim Tly As String
        Dim Up() As String

        Tly = ""
        ' FA(0) and FA(1) hold the next positions of the lowercase and uppercase anchor openings,
        ' 0 when absent.
        ReDim FA(1)
        i = 1
        ' Only "<a " and "<A " start a link. Each HtmlTagGet call moves i past the opening tag
        ' through its ByRef offset, and Tly receives the tag's attribute text; an anchor with no
        ' content gives its link too.
        Do While i < Len(Html)
            Dim Rly As Boolean = True
            FA(0) = InStr(i, Html, "<a ")
            FA(1) = InStr(i, Html, "<A ")
            If FA(0) = 0 And FA(1) = 0 Then
                Rly = False
            Else
                ' Takes the earlier nonzero hit; e.g. FA(0)=40 and FA(1)=12 continue at 12 with
                ' tag "A".
                If FA(1) = 0 Or (Not FA(0) = 0 And FA(0) < FA(1)) Then
                    i = FA(0)
                    s = HtmlTagGet(Html, i, "a", Tly)
                Else
                    i = FA(1)
                    s = HtmlTagGet(Html, i, "A", Tly)
                End If
                Br = Common.InString(1, Tly, "href="",HREF=""", 0, -1)
                If Not Br = 0 Then
                    ' Mid(Tly, Br, 6) takes the six characters found at Br, either spelling of
                    ' href plus its quote, so MidToken reads the value up to the closing quote.
                    s1 = CommonStr.MidToken(1, Tly, Mid(Tly, Br, 6), """")
                    If Not s1 = "" Then
                        CommonArr.AddStr(Up, s1)
                    End If
                Else
                    If Not Tly = "" Then
                        CommonArr.AddStr(Up, Tly)
                    End If
                End If
            End If
            If Not Rly Then
                Exit Do
            End If
        Loop

        ' Sln is still Nothing here.
        If IsNothing(Up) Then Return Sln

        For i = 0 To UBound(Up)
            'http指定を補完
            s1 = Replace(Up(i), "&amp;", "&")
            '----- Asx のショートカットをwww省略表記している場合
            If Left(s1, 3) = "www" Then
                s1 = "http://" & s1
            End If

            ' Only links without "//" are joined to Base; Base is expected to end with "/".
            If (FlgLnk And EnumWebLinkAbstract.FULLPATH) = EnumWebLinkAbstract.FULLPATH Then
                'フルパス指定の場合
                If InStr(1, s1, "//") = 0 Then
                    If InStr(1, s1, "../") = 0 Then
                        '上に上がらない場合
                        s1 = Base & s1
                    Else
                        Ss = Base
                        Do While Left(s1, 3) = "../"
                            ' Each leading "../" removes one level from Base, up to its
                            ' last "/", so the slashes of a URL stay as they are.
                            Ss = Left(Ss, InStrRev(Ss, "/") - 1)
                            s1 = Right(s1, Len(s1) - 3)
                        Loop
                        ' Example: Base "/a/b/c/" and link "../d.htm": the loop trims Ss to
                        ' "/a/b/c" and the link to "d.htm", then this line cuts Ss to "/a/b" and
                        ' gives "/a/b/d.htm".
                        s1 = Left(Ss, InStrRev(Ss, "/") - 1) _
                            & "/" & IIf(Not Left(s1, 1) = "/", s1, Right(s1, Len(s1) - 1))
                    End If
                End If
            End If
            ' Runs before the uniqueness test, so "x.htm#1" and "x.htm#2" both become "x.htm" and
            ' count as duplicates.
            If (FlgLnk And EnumWebLinkAbstract.WITHOUT_BOOKMARK) = EnumWebLinkAbstract.WITHOUT_BOOKMARK Then
                Br = InStr(1, s1, "#")
                If Not Br = 0 Then s1 = Left(s1, Br - 1)
            End If
            ' Duplicates are looked for in B, which holds only links that already passed WildCard
            ' and flag rewriting.
            If (FlgLnk And EnumWebLinkAbstract.ONLY_UNIQUE) = EnumWebLinkAbstract.ONLY_UNIQUE And _
                    Not IsNothing(B) Then
                For j = 0 To UBound(B)
                    If s1 = B(j) Then
                        GoTo NextFor
                    End If
                Next j
            End If

            ' The default "*.*" keeps only links containing a dot.
            If s1 Like WildCard Then
                CommonArr.AddStr(B, s1)
            End If
NextFor:
        Next i

        If IsNothing(B) Then Return Sln
        Sln = B

        If (FlgLnk And EnumWebLinkAbstract.SORT_NAME) = EnumWebLinkAbstract.SORT_NAME Then
            Sln = CommonSort.Sort_String(B, _
                IIf((FlgLnk And EnumWebLinkAbstract.SORT_DOWN) = EnumWebLinkAbstract.SORT_DOWN, _
                    CommonSort.EnumSortDirection.DOWN, CommonSort.EnumSortDirection.UP))
        End If

        ' Works from B rather than Sln, so when SORT_NAME is also set this ordering replaces the
        ' name sort.
        If (FlgLnk And EnumWebLinkAbstract.SORT_FILETYPE) = EnumWebLinkAbstract.SORT_FILETYPE Then
            ReDim Typ(UBound(B))
            For i = 0 To UBound(B)
                ' The key is extension, NUL, then the whole link, e.g. ".zip" & NUL & "a.zip", so
                ' links group by extension and then by full text.
                Typ(i) = System.IO.Path.GetExtension(B(i)) & vbNullChar & B(i)
            Next i
            ' TA(i) is the index in B of the i-th link in extension order, then link order. Sln may
            ' be B itself, so it gets an array of its own first.
            TA = CommonSort.Get_SortString(Typ, _
                IIf((FlgLnk And EnumWebLinkAbstract.SORT_DOWN) = EnumWebLinkAbstract.SORT_DOWN, _
                    CommonSort.EnumSortDirection.DOWN, CommonSort.EnumSortDirection.UP))
            ReDim Sln(UBound(B))
            For i = 0 To UBound(B)
                Sln(i) = B(TA(i))
            Next i
        End If

        Return Sln
    End Function

    '----WebBrowserのイメージ／ニックネームを取得
    Public Function WebBrowser_GetItem(ByVal Obj As WebBrowser, _
            Optional ByVal SerTag As String = "", Optional ByVal SerDef As String = "", _
            Optional ByVal SerTyp As String = "") As Long
        ' The error handler is installed only when Common.IsPrm() is true, and it then returns -1.
        If Common.IsPrm() Then On Error GoTo ExceptionProc

        ' Returns the index in Document.All of the first element whose TagName matches SerTag by
        ' Like, or -1 when none does; with SerTag empty it returns 0 for any non-empty document.
        Dim i As Integer
        Dim cDoc As HtmlDocument
        Dim Stat As Integer

        With Obj
            cDoc = Obj.Document
            Stat = -1
            For i = 0 To cDoc.All.Count - 1
                If Not SerTag = "" Then
                    If Not cDoc.All(i).TagName Like SerTag Then
                        Continue For
                    End If
                End If
                Stat = i : Exit For
            Next i
            Return Stat
        End With

ExceptionProc:
        Return -1
    End Function

    '----Htmlの特殊文字を変換
    Public Function Convert_HTMLSpecialChar(ByVal Txt As String) As String
        ' "&amp;" is replaced last so that "&amp;lt;" becomes the text "&lt;" instead of "<".
        Txt = Replace(Txt, "&quot;", """")
        Txt = Replace(Txt, "&lt;", "<")
        Txt = Replace(Txt, "&gt;", ">")
        Txt = Replace(Txt, "&nbsp;", " ")
        Txt = Replace(Txt, "&#39;", "'")
        Txt = Replace(Txt, "&copy;", "(C)")
        Txt = Replace(Txt, "&amp;", "&")

        Return Txt
    End Function

    '----Htmlの特殊文字を変換
    Public Function Convert_HTMLSpecialCharFromNormal(ByVal Txt As String) As String
        ' "&" is escaped first so the entities produced by the later replacements are not escaped
        ' again.
        Txt = Replace(Txt, "&", "&amp;")
        Txt = Replace(Txt, """", "&quot;")
        Txt = Replace(Txt, "<", "&lt;")
        Txt = Replace(Txt, ">", "&gt;")
        ' Every space becomes "&nbsp;", so runs of spaces survive in HTML.
        Txt = Replace(Txt, " ", "&nbsp;")
        Txt = Replace(Txt, "'", "&#39;")
        Txt = Replace(Txt, "(C)", "&copy;")

        Return Txt
    End Function

    '----指定のタグを検索
    Public Function HtmlTagGet(ByVal Txt As String, ByRef Ofst As Integer, _
            ByVal Tag As String, Optional ByRef Pull As String = "") As String
        ' Finds the first opening tag at or after Ofst whose first word equals Tag, stores its
        ' attribute text in Pull, leaves Ofst just past it and returns the text up to its matching
        ' closer; returns "" when no such tag or closer exists.
        Dim SP, FP As Integer
        Dim l, i As Integer
        Dim w As String
        Dim s As String

        'タグの終わりまで
        w = ""
        Do
            SP = InStr(Ofst, Txt, "<")
            If SP = 0 Then Return ""
            w = CommonStr.Get_StrEnclose(Txt, "<", ">", 0, SP)
            s = Replace(w, vbLf, " ")

            ' Closing tags are skipped while searching for the opening tag.
            If Not Left(s, 1) = "/" Then
                If Common.GeToken(s, " ", 0) = Tag Then
                    Tag = Common.GeToken(s, " ", 0)
                    Pull = Trim(Right(s, Len(s) - Len(Tag)))
                    Dim tb As String = "/" & Tag
                    ' With s being the text inside the brackets, e.g. "<a href=x>" at SP=5 gives s
                    ' of 8 characters and FP=15, the first character after ">".
                    FP = SP + Len(s) + 2
                    Ofst = FP
                    ' l is the nesting depth, 1 for the tag just found.
                    l = 1
                    Exit Do
                End If
            End If
            Ofst = SP + 1
        Loop

        'タグ範囲指定
        Do
            i = InStr(Ofst, Txt, "<")
            If i = 0 Then
                Return ""
            Else
                s = Mid(Txt, i + 1, 2)
                ' br, img-like and comment tags are not counted because they have no closer; any
                ' other "<" raises the depth and any "</" lowers it, whatever its tag name.
                If Not s = "br" And Not s = "BR" And _
                        Not s = "im" And Not s = "IM" And Not s = "!-" Then
                    If Left(s, 1) = "/" Then
                        l = l - 1
                    Else
                        l = l + 1
                    End If
                    If l = 0 Then
                        ' Depth 0 means this "<" starts the matching closer, so the content runs
                        ' from FP up to it.
                        Return Mid(Txt, FP, i - FP)
                    End If
                End If
            End If
            Ofst = i + 1
        Loop
    End Function

    '----Xmlのタグ抽出
    Public Function Web_XmlTagGet(ByVal Xml As String, _
            ByVal Tag As String, Optional ByRef Ofs As Integer = 1, _
            Optional ByVal Idx As Integer = 0, _
            Optional ByRef Pull As String = "") As String
        ' Returns the content of the Idx-th (0-based) Tag element at or after Ofs; Ofs is moved
        ' past the closing tag of every element visited, so repeated calls with Idx 0 step through
        ' the elements in order.
        Dim CTg As Integer
        Dim SP, Fp As Integer

        CTg = 0
        Do
            ' The nearer of "<Tag " and "<Tag>" is the next element.
            SP = InStr(Ofs, Xml, "<" & Tag & " ")
            Fp = InStr(Ofs, Xml, "<" & Tag & ">")
            If SP = 0 Or (Fp <> 0 And Fp < SP) Then SP = Fp
            If SP = 0 Then Return ""
            Fp = InStr(SP, Xml, ">")
            ' Example: "<item id=1>v</item>" at 1 gives ">" at 11 and SP=7, so Pull is "id=1" and
            ' SP becomes 12, the "v"; for "<item>v</item>" the ">" is at 6, Pull is "" and SP=7.
            SP = SP + Len(Tag) + 2
            If Fp <= SP Then
                Pull = ""
            Else
                Pull = Mid(Xml, SP, Fp - SP)
                SP = SP + Len(Pull) + 1
            End If
            Fp = InStr(SP, Xml, "</" & Tag & ">")
            If Fp = 0 Then Return ""
            ' Len(Tag)+3 covers "</", the name and ">".
            Ofs = Fp + Len(Tag) + 3
            If Idx = CTg Then
                Return Mid(Xml, SP, Fp - SP)
            End If
            CTg = CTg + 1
        Loop
    End Function

    '----WEBからのダウンロード
    Public Function Web_DownLoad(ByVal Url As String, Optional ByVal FileName As String = "") As Byte()
        ' Using disposes the WebClient even when DownloadData throws; the file is written only
        ' after a successful download and only when FileName is non-empty.
        Using WC As New System.Net.WebClient()
            Web_DownLoad = WC.DownloadData(Url)
        End Using
        If Not FileName = "" Then System.IO.File.WriteAllBytes(FileName, Web_DownLoad)
    End Function

    '----WEBからのテキストダウンロード
    Public Function Web_DownLoadText(ByVal Url As String, Optional ByVal FileName As String = "") As String
        Using WC As New System.Net.WebClient()
            ' Same flow as Web_DownLoad, with the text decoded by WebClient and written back
            ' through File.WriteAllText.
            Web_DownLoadText = WC.DownloadString(Url)
        End Using
        If Not FileName = "" Then System.IO.File.WriteAllText(FileName, Web_DownLoadText)
    End Function

End Module
