// Stand-in for the browser engine of Mono's WebBrowser control (the assembly mono-webkit, loaded
// when MONO_BROWSER_ENGINE=webkit), for a machine that has none. It renders nothing: a page's text,
// from Render or from navigation to a file:// or http:// address, becomes a document whose body
// and elements can be read, and the load events tell the control that the page is there. Every
// other member does nothing. It is C#: Visual Basic cannot implement IWebBrowser.CreateNewWindow,
// an event whose delegate returns a value (BC31084).
using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Mono.WebBrowser;
using Mono.WebBrowser.DOM;

namespace Mono.WebKit
{
    public class WebBrowser : IWebBrowser, INavigation
    {
        Document page;

        public WebBrowser() { page = new Document(this, "", "about:blank"); }

        // Takes html as the page at uri, raising the load events around it.
        void LoadPage(string html, string uri)
        {
            // The three load events are raised one after another before Render or Go returns, so
            // their handlers run inside that call; a WebKit engine loads asynchronously and raises
            // its load events later, after the call has returned.
            LoadStarted?.Invoke(this, new LoadStartedEventArgs(uri, ""));
            page = new Document(this, html, uri);
            LoadCommited?.Invoke(this, new LoadCommitedEventArgs(uri));
            LoadFinished?.Invoke(this, new LoadFinishedEventArgs(uri));
        }

        public void Render(string html) { LoadPage(html, "about:blank"); }
        public void Render(string html, string uri, string contentType) { LoadPage(html, uri); }
        public void Render(byte[] data) { LoadPage(Encoding.UTF8.GetString(data), "about:blank"); }

        public void Go(string url)
        {
            var address = new Uri(url);
            string html;
            // A failed load shows the error's message as the page, as a browser shows an error page.
            try { html = address.IsFile ? File.ReadAllText(address.LocalPath) : new WebClient().DownloadString(address); }
            catch (System.Exception e) { html = "<body>" + e.Message + "</body>"; }
            LoadPage(html, url);
        }
        public void Go(string url, LoadFlags flags) { Go(url); }

        public bool Load(IntPtr handle, int width, int height) { return true; }
        public IDocument Document { get { return page; } }
        public INavigation Navigation { get { return this; } }
        public bool Initialized { get { return true; } }

        public bool Offline { get; set; }
        public IWindow Window { get { return null; } }
        public void Activate() { }
        public void Deactivate() { }
        public void ExecuteScript(string script) { }
        public void FocusIn(FocusOption focus) { }
        public void FocusOut() { }
        public void Resize(int width, int height) { }
        public void Shutdown() { }
        public event LoadStartedEventHandler LoadStarted;
        public event LoadCommitedEventHandler LoadCommited;
        public event LoadFinishedEventHandler LoadFinished;
        public event AlertEventHandler Alert { add { } remove { } }
        public event ContextMenuEventHandler ContextMenuShown { add { } remove { } }
        public event CreateNewWindowEventHandler CreateNewWindow { add { } remove { } }
        public event EventHandler Focus { add { } remove { } }
        public event NodeEventHandler KeyDown { add { } remove { } }
        public event NodeEventHandler KeyPress { add { } remove { } }
        public event NodeEventHandler KeyUp { add { } remove { } }
        public event NodeEventHandler MouseClick { add { } remove { } }
        public event NodeEventHandler MouseDoubleClick { add { } remove { } }
        public event NodeEventHandler MouseDown { add { } remove { } }
        public event NodeEventHandler MouseEnter { add { } remove { } }
        public event NodeEventHandler MouseLeave { add { } remove { } }
        public event NodeEventHandler MouseMove { add { } remove { } }
        public event NodeEventHandler MouseUp { add { } remove { } }
        public event NavigationRequestedEventHandler NavigationRequested { add { } remove { } }
        public event ProgressChangedEventHandler ProgressChanged { add { } remove { } }
        public event SecurityChangedEventHandler SecurityChanged { add { } remove { } }
        public event StatusChangedEventHandler StatusChanged { add { } remove { } }

        public bool Back() { return false; }
        public bool Forward() { return false; }
        public void Go(int index) { }
        public void Go(int index, bool relative) { }
        public void Home() { }
        public void Reload() { }
        public void Reload(ReloadOption option) { }
        public void Stop() { }
        public bool CanGoBack { get { return false; } }
        public bool CanGoForward { get { return false; } }
        public int HistoryCount { get { return 0; } }
    }

    // The page: its text, its body, and its elements in document order with their tag names.
    public class Document : Node, IDocument
    {
        internal readonly WebBrowser Browser;
        readonly Element root, body;

        public Document(WebBrowser browser, string html, string uri)
        {
            Browser = browser;
            Url = uri;
            root = new Element(this, "HTML", html);
            // Each opening tag is an element, in the order of the text.
            foreach (Match tag in Regex.Matches(html, "<([A-Za-z][A-Za-z0-9]*)"))
                root.AllElements.Add(new Element(this, tag.Groups[1].Value.ToUpperInvariant(), ""));
            Match b = Regex.Match(html, "<body[^>]*>(.*)</body>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            body = new Element(this, "BODY", b.Success ? b.Groups[1].Value : html);
        }

        public IElement Body { get { return body; } }
        public IElement DocumentElement { get { return root; } }
        public string Url { get; private set; }

        public IElement Active { get { return null; } }
        public string ActiveLinkColor { get; set; }
        public IElementCollection Anchors { get { return null; } }
        public IElementCollection Applets { get { return null; } }
        public string BackColor { get; set; }
        public string Background { get; set; }
        public string Charset { get; set; }
        public string Cookie { get; set; }
        public IDocumentType DocType { get { return null; } }
        public string Domain { get { return null; } }
        public string ForeColor { get; set; }
        public IElementCollection Forms { get { return null; } }
        public IElementCollection Images { get { return null; } }
        public IDOMImplementation Implementation { get { return null; } }
        public string LinkColor { get; set; }
        public IElementCollection Links { get { return null; } }
        public IStylesheetList Stylesheets { get { return null; } }
        public string Title { get; set; }
        public string VisitedLinkColor { get; set; }
        public IWindow Window { get { return null; } }
        public event EventHandler LoadStopped { add { } remove { } }
        public void Write(string text) { }
        public IAttribute CreateAttribute(string name) { return null; }
        public IElement CreateElement(string tagName) { return null; }
        public IElement GetElement(int x, int y) { return null; }
        public IElement GetElementById(string id) { return null; }
        public IElementCollection GetElementsByTagName(string id) { return null; }
        public string InvokeScript(string script) { return null; }
    }

    public class Element : Node, IElement
    {
        readonly Document page;
        internal readonly ElementList AllElements = new ElementList();

        public Element(Document page, string tagName, string innerHtml)
        {
            this.page = page;
            TagName = tagName;
            InnerHTML = innerHtml;
        }

        public string TagName { get; private set; }
        public string InnerHTML { get; set; }
        public IElementCollection All { get { return AllElements; } }
        // The text of the element; setting it loads a new page, as the control's DocumentText does.
        public string OuterHTML { get { return InnerHTML; } set { page.Browser.Render(value); } }

        public IElementCollection Children { get { return null; } }
        public int ClientHeight { get { return 0; } }
        public int ClientWidth { get { return 0; } }
        public Stream ContentStream { get { return null; } }
        public bool Disabled { get; set; }
        public string InnerText { get; set; }
        public int OffsetHeight { get { return 0; } }
        public int OffsetLeft { get { return 0; } }
        public IElement OffsetParent { get { return null; } }
        public int OffsetTop { get { return 0; } }
        public int OffsetWidth { get { return 0; } }
        public string OuterText { get; set; }
        public int ScrollHeight { get { return 0; } }
        public int ScrollLeft { get; set; }
        public int ScrollTop { get; set; }
        public int ScrollWidth { get { return 0; } }
        public string Style { get; set; }
        public int TabIndex { get; set; }
        public void Blur() { }
        public void Focus() { }
        public void ScrollIntoView(bool alignWithTop) { }
        public void SetAttribute(string name, string value) { }
        public IElement AppendChild(IElement child) { return null; }
        public string GetAttribute(string name) { return null; }
        public IElementCollection GetElementsByTagName(string id) { return null; }
        public bool HasAttribute(string name) { return false; }
    }

    public class ElementList : ArrayList, IElementCollection
    {
        INode INodeList.this[int index] { get { return (INode)this[index]; } set { this[index] = value; } }
        IElement IElementCollection.this[int index] { get { return (IElement)this[index]; } set { this[index] = value; } }
    }

    // What the document and its elements share as nodes: nothing that acts.
    public class Node : INode
    {
        public INode AppendChild(INode child) { return null; }
        public INode InsertBefore(INode newChild, INode refChild) { return null; }
        public INode RemoveChild(INode child) { return null; }
        public INode ReplaceChild(INode newChild, INode oldChild) { return null; }
        public void AttachEventHandler(string eventName, Delegate handler) { }
        public void AttachEventHandler(string eventName, EventHandler handler) { }
        public void DetachEventHandler(string eventName, Delegate handler) { }
        public void DetachEventHandler(string eventName, EventHandler handler) { }
        public void FireEvent(string eventName) { }
        public IntPtr AccessibleObject { get { return IntPtr.Zero; } }
        public IAttributeCollection Attributes { get { return null; } }
        public INodeList ChildNodes { get { return null; } }
        public INode FirstChild { get { return null; } }
        public INode LastChild { get { return null; } }
        public string LocalName { get { return null; } }
        public INode Next { get { return null; } }
        public IDocument Owner { get { return null; } }
        public INode Parent { get { return null; } }
        public INode Previous { get { return null; } }
        public NodeType Type { get { return 0; } }
        public string Value { get; set; }
        public event NodeEventHandler Click { add { } remove { } }
        public event NodeEventHandler DoubleClick { add { } remove { } }
        public event NodeEventHandler KeyDown { add { } remove { } }
        public event NodeEventHandler KeyPress { add { } remove { } }
        public event NodeEventHandler KeyUp { add { } remove { } }
        public event NodeEventHandler MouseDown { add { } remove { } }
        public event NodeEventHandler MouseEnter { add { } remove { } }
        public event NodeEventHandler MouseLeave { add { } remove { } }
        public event NodeEventHandler MouseMove { add { } remove { } }
        public event NodeEventHandler MouseOver { add { } remove { } }
        public event NodeEventHandler MouseUp { add { } remove { } }
        public event NodeEventHandler OnBlur { add { } remove { } }
        public event NodeEventHandler OnFocus { add { } remove { } }
    }
}
