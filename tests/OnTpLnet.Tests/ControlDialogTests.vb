Imports System.IO
Imports System.Net

''' <summary>
''' Several tests here drive a real WebBrowser control and have to wait for its asynchronous loading
''' before reading the page.
''' </summary>
Public Class ControlDialogTests

    <Fact>
    Public Sub SetsUpBrowser()
        ' Drop is switched on first, so the assert below shows that WebBrowser_InitDefault turned
        ' it off, not a default.
        Dim W As New WebBrowser With {.AllowWebBrowserDrop = True}
        ControlDialog.WebBrowser_InitDefault(W, True)
        Assert.False(W.AllowWebBrowserDrop)
        Assert.True(W.ScriptErrorsSuppressed)
    End Sub

    ' The body of a page given as text, then of a file navigated to.
    <Fact>
    Public Sub WaitsForPageAndReturnsBody()
        Dim W As New WebBrowser
        ' The class attribute on body is absent from the expected result, so only the body's inner
        ' HTML is returned.
        W.DocumentText = "<html><body class=""x""><p>Hi</p></body></html>"
        Assert.Equal("<p>Hi</p>", ControlDialog.WebBrowser_Wait(W))
        Dim FileName As String = IO.Path.GetTempFileName()
        File.WriteAllText(FileName, "<html><body>From file</body></html>")
        ' Navigate is given a file URI built from the temp path.
        W.Navigate(New Uri(FileName).AbsoluteUri)
        Assert.Equal("From file", ControlDialog.WebBrowser_Wait(W))
        File.Delete(FileName)
    End Sub

    ' The flags one by one, the default "*.*", and a page with no link.
    <Fact>
    Public Sub GetsLinks()
        ' Six anchors: a repeated "b.txt#top", a relative up-link, a bare host name, and a
        ' name-only anchor with no href.
        Dim Html As String = "<a href=""b.txt#top"">B</a> <a href=""../up/a.html"">A</a> <a href=""c.css"">C</a>" &
                             "<a href=""b.txt#top"">B again</a><a href=""www.example.test"">W</a><a name=""n"">N</a>"
        Assert.Equal({"b.txt#top", "../up/a.html", "c.css", "b.txt#top", "http://www.example.test"}, ControlDialog.WebBrowser_GetLinks(Html))
        ' FULLPATH joins relative links to "/s/d/", so "../up/a.html" climbs one folder to
        ' "/s/up/a.html"; the http link is left alone, and ONLY_UNIQUE drops the second
        ' "b.txt#top".
        Assert.Equal({"/s/d/b.txt#top", "/s/up/a.html", "/s/d/c.css", "http://www.example.test"}, ControlDialog.WebBrowser_GetLinks(Html, , "/s/d/", ControlDialog.EnumWebLinkAbstract.FULLPATH Or ControlDialog.EnumWebLinkAbstract.ONLY_UNIQUE))
        ' The pattern is a wildcard that admits b or c, then a dot, then anything, so the up-link
        ' and the host link fail it; WITHOUT_BOOKMARK cuts "#top".
        Assert.Equal({"b.txt", "c.css", "b.txt"}, ControlDialog.WebBrowser_GetLinks(Html, "[bc].*", , ControlDialog.EnumWebLinkAbstract.WITHOUT_BOOKMARK))
        ' "[.bc]*" also admits names that start with a dot, so "../up/a.html" passes, and in
        ' ascending name order it comes before "b".
        Assert.Equal({"../up/a.html", "b.txt#top", "c.css"}, ControlDialog.WebBrowser_GetLinks(Html, "[.bc]*", , ControlDialog.EnumWebLinkAbstract.SORT_NAME Or ControlDialog.EnumWebLinkAbstract.ONLY_UNIQUE))
        Assert.Equal({"c.css", "b.txt#top", "../up/a.html"}, ControlDialog.WebBrowser_GetLinks(Html, "[.bc]*", , ControlDialog.EnumWebLinkAbstract.SORT_NAME Or ControlDialog.EnumWebLinkAbstract.SORT_DOWN Or ControlDialog.EnumWebLinkAbstract.ONLY_UNIQUE))
        ' Extension order is css, html, txt; the bookmark is cut, so "b.txt" sorts as txt and
        ' ONLY_UNIQUE leaves one copy.
        Assert.Equal({"c.css", "../up/a.html", "b.txt"}, ControlDialog.WebBrowser_GetLinks(Html, "[.bc]*", , ControlDialog.EnumWebLinkAbstract.SORT_FILETYPE Or ControlDialog.EnumWebLinkAbstract.WITHOUT_BOOKMARK Or ControlDialog.EnumWebLinkAbstract.ONLY_UNIQUE))
        Assert.Equal({"b.txt", "../up/a.html", "c.css"}, ControlDialog.WebBrowser_GetLinks(Html, "[.bc]*", , ControlDialog.EnumWebLinkAbstract.SORT_FILETYPE Or ControlDialog.EnumWebLinkAbstract.SORT_DOWN Or ControlDialog.EnumWebLinkAbstract.WITHOUT_BOOKMARK Or ControlDialog.EnumWebLinkAbstract.ONLY_UNIQUE))
        ' Both sorts together group by extension (html before png) and order names ascending
        ' within each group.
        Assert.Equal({"c.html", "d.html", "a.png", "b.png"}, ControlDialog.WebBrowser_GetLinks("<a href=""b.png"">1</a><a href=""c.html"">2</a><a href=""a.png"">3</a><a href=""d.html"">4</a>", , , ControlDialog.EnumWebLinkAbstract.SORT_NAME Or ControlDialog.EnumWebLinkAbstract.SORT_FILETYPE))
        ' An upper-case tag and attribute are found, and the link keeps its case.
        Assert.Equal({"INDEX.HTM"}, ControlDialog.WebBrowser_GetLinks("<A HREF=""INDEX.HTM"">Home</A>"))
        ' An empty anchor does not end the scan; a URL base keeps its slashes.
        Assert.Equal({"a.txt", "b.txt"}, ControlDialog.WebBrowser_GetLinks("<a name=""top""></a><a href=""a.txt""></a><a href=""b.txt"">B</a>"))
        Assert.Equal({"http://h/s/up/a.html"}, ControlDialog.WebBrowser_GetLinks("<a href=""../up/a.html"">A</a>", , "http://h/s/d/", ControlDialog.EnumWebLinkAbstract.FULLPATH))
        ' A page with no href yields Nothing rather than an empty array.
        Assert.Null(ControlDialog.WebBrowser_GetLinks("<p>no link</p>"))
    End Sub

    ' The first element with a matching tag; no tag gives 0, no match -1.
    <Fact>
    Public Sub FindsItemByTag()
        Dim W As New WebBrowser
        W.DocumentText = "<html><body><p>a</p><img src=""i.png""><p>b</p></body></html>"
        ' The call is made only to block until the DocumentText load has finished, so that GetItem
        ' sees parsed elements.
        ControlDialog.WebBrowser_Wait(W)
        ' Positions are counted over the whole document's elements, so the image right after the
        ' first paragraph sits one index later.
        Assert.Equal(3L, ControlDialog.WebBrowser_GetItem(W, "IMG"))
        Assert.Equal(2L, ControlDialog.WebBrowser_GetItem(W, "P"))
        Assert.Equal(0L, ControlDialog.WebBrowser_GetItem(W))
        Assert.Equal(-1L, ControlDialog.WebBrowser_GetItem(W, "TABLE"))
    End Sub

    <Fact>
    Public Sub ConvertsHtmlSpecialCharacters()
        Dim Plain As String = "a<b> & ""c"" 'd' (C)"
        Dim Html As String = "a&lt;b&gt;&nbsp;&amp;&nbsp;&quot;c&quot;&nbsp;&#39;d&#39;&nbsp;&copy;"
        ' Spaces become &nbsp;, the single quote becomes &#39; and "(C)" becomes &copy;.
        Assert.Equal(Html, ControlDialog.Convert_HTMLSpecialCharFromNormal(Plain))
        ' Every entity maps back, &nbsp; to a plain space, so the round trip is exact.
        Assert.Equal(Plain, ControlDialog.Convert_HTMLSpecialChar(Html))
        ' Decoding makes a single pass: "&amp;lt;" yields "&lt;" and is not decoded again.
        Assert.Equal("&lt;b&gt;", ControlDialog.Convert_HTMLSpecialChar("&amp;lt;b&amp;gt;"))
    End Sub

    ' Nested tags and <br> inside, attributes out through Pull, no closing tag.
    <Fact>
    Public Sub GetsHtmlTagContent()
        Dim Html As String = "x<div id=""d"">a<div>b</div><br>c</div><p>open"
        Dim Pull As String = ""
        ' Start 1 finds the outer div; nesting is counted, so the inner </div> does not end the
        ' match.
        Assert.Equal("a<div>b</div><br>c", ControlDialog.HtmlTagGet(Html, 1, "div", Pull))
        Assert.Equal("id=""d""", Pull)
        Assert.Equal("", ControlDialog.HtmlTagGet(Html, 1, "p"))
    End Sub

    ' With and without attributes, by Idx, resuming at Ofs, attributes out through Pull.
    <Fact>
    Public Sub GetsXmlTagContent()
        ' Three i elements; only the second has an attribute.
        Dim Xml As String = "<r><i>A</i><i k=""1"">B</i><i>C</i></r>"
        Assert.Equal("A", ControlDialog.Web_XmlTagGet(Xml, "i"))
        ' Idx counts from 0, so 1 skips "A"; the attributes on the second tag do not stop the
        ' match.
        Assert.Equal("B", ControlDialog.Web_XmlTagGet(Xml, "i", 1, 1))
        Dim Ofs As Integer = 1
        ' Ofs is passed by reference and moved past the found element: "<r><i>A</i>" is 11
        ' characters, so it becomes 12, where the second "<i" begins.
        ControlDialog.Web_XmlTagGet(Xml, "i", Ofs)
        Assert.Equal(12, Ofs)
        ' From 12, Idx 1 skips "B" and returns "C".
        Assert.Equal("C", ControlDialog.Web_XmlTagGet(Xml, "i", Ofs, 1))
        Assert.Equal("", ControlDialog.Web_XmlTagGet(Xml, "x"))
        Dim Pull As String = ""
        ControlDialog.Web_XmlTagGet(Xml, "i", 1, 1, Pull)
        Assert.Equal("k=""1""", Pull)
    End Sub

    ' From a server on 127.0.0.1 that the test starts; a port with no server fails.
    <Fact>
    Public Sub DownloadsBytesAndText()
        ' Next excludes its upper bound, so the port lies in 20000–39999.
        Dim Port As Integer = New Random().Next(20000, 40000)
        Dim Server As New HttpListener
        Server.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Server.Start()
        ' The listener runs on a worker thread because each download below blocks; four GetContext
        ' rounds answer exactly the four downloads.
        Dim Serving = Threading.Tasks.Task.Run(
            Sub()
                For ii As Integer = 1 To 4
                    Dim C As HttpListenerContext = Server.GetContext()
                    ' The reply echoes the request path, so each result shows which URL it came
                    ' from.
                    Dim Body() As Byte = Text.Encoding.UTF8.GetBytes("page " & C.Request.Url.AbsolutePath)
                    C.Response.OutputStream.Write(Body, 0, Body.Length)
                    C.Response.Close()
                Next
            End Sub)
        Dim Url As String = "http://127.0.0.1:" & Port & "/f"
        Dim FileName As String = IO.Path.GetTempFileName()
        Assert.Equal(Text.Encoding.UTF8.GetBytes("page /f"), ControlDialog.Web_DownLoad(Url))
        Assert.Equal("page /f", ControlDialog.Web_DownLoadText(Url))
        ControlDialog.Web_DownLoad(Url, FileName)
        Assert.Equal("page /f", File.ReadAllText(FileName))
        ' The path "/ft" shows that the file was overwritten by this request.
        ControlDialog.Web_DownLoadText(Url & "t", FileName)
        Assert.Equal("page /ft", File.ReadAllText(FileName))
        ' The wait is bounded at 5 seconds, so a missed request cannot hang the test.
        Serving.Wait(5000)
        Server.Stop()
        ' Once the listener has stopped nothing answers, and the failure surfaces as a
        ' WebException rather than an empty string.
        Assert.Throws(Of WebException)(Function() ControlDialog.Web_DownLoadText(Url))
        File.Delete(FileName)
    End Sub

End Class
