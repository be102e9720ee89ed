// Stand-in for the browser engine behind the WebBrowser control under Mono: Mono's WinForms loads
// this assembly (mono-webkit) when MONO_BROWSER_ENGINE=webkit. It renders nothing. Navigation.Go
// fetches the page over HTTP and keeps its <title> for Document.Title, then raises LoadFinished
// on the UI thread; a page that can't be fetched has an empty title and still finishes.
using System;
using System.Net;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Mono.WebBrowser;
using Mono.WebBrowser.DOM;

namespace Mono.WebKit
{
    public class WebBrowser : IWebBrowser
    {
        internal string Title = "";

        /// <summary>
        /// Load ignores the handle and size and creates no view, yet always reports success,
        /// whereas a real engine attaches its renderer to that window handle.
        /// </summary>
        public bool Load(IntPtr handle, int width, int height) { Initialized = true; return true; }
        public bool Initialized { get; private set; }
        public INavigation Navigation { get { return (INavigation)new Members(this, typeof(INavigation)).GetTransparentProxy(); } }
        public IDocument Document { get { return (IDocument)new Members(this, typeof(IDocument)).GetTransparentProxy(); } }

        internal void Go(string url)
        {
            SynchronizationContext ui = new System.Windows.Forms.WindowsFormsSynchronizationContext();
            new Thread(() =>
            {
                string title = "";
                try
                {
                    string page = new WebClient { Encoding = Encoding.UTF8 }.DownloadString(url);
                    Match m = Regex.Match(page, "<title[^>]*>(.*?)</title>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                    if (m.Success) title = WebUtility.HtmlDecode(m.Groups[1].Value.Trim());
                }
                catch (WebException) { }
                ui.Post(_ =>
                {
                    Title = title;
                    if (LoadFinished != null) LoadFinished(this, new LoadFinishedEventArgs(url));
                }, null);
            }) { IsBackground = true }.Start();
        }

        public void Shutdown() { }
        public void FocusIn(FocusOption focus) { }
        public void FocusOut() { }
        public void Activate() { }
        public void Deactivate() { }
        public void Resize(int width, int height) { }
        public void Render(byte[] data) { }
        public void Render(string html) { }
        public void Render(string html, string uri, string contentType) { }
        /// <summary>
        /// Scripts are dropped here, unlike a real engine, which runs them in the loaded page.
        /// </summary>
        public void ExecuteScript(string script) { }
        /// <summary>
        /// Window is always null in this stub, where a real engine gives back the page's window
        /// object.
        /// </summary>
        public IWindow Window { get { return null; } }
        public bool Offline { get; set; }

        public event NodeEventHandler KeyDown, KeyPress, KeyUp, MouseClick, MouseDoubleClick, MouseDown,
            MouseEnter, MouseLeave, MouseMove, MouseUp;
        public event EventHandler Focus;
        public event CreateNewWindowEventHandler CreateNewWindow;
        public event AlertEventHandler Alert;
        public event LoadStartedEventHandler LoadStarted;
        public event LoadCommitedEventHandler LoadCommited;
        public event ProgressChangedEventHandler ProgressChanged;
        public event LoadFinishedEventHandler LoadFinished;
        public event StatusChangedEventHandler StatusChanged;
        public event SecurityChangedEventHandler SecurityChanged;
        public event ContextMenuEventHandler ContextMenuShown;
        public event NavigationRequestedEventHandler NavigationRequested;
    }

    // Serves INavigation and IDocument: Go(url) navigates, Title reads the page's title, and every
    // other member does nothing.
    class Members : RealProxy
    {
        readonly WebBrowser browser;

        public Members(WebBrowser browser, Type type) : base(type) { this.browser = browser; }

        public override IMessage Invoke(IMessage msg)
        {
            IMethodCallMessage call = (IMethodCallMessage)msg;
            object result = null;
            if (call.MethodName == "Go" && call.ArgCount > 0 && call.Args[0] is string)
                browser.Go((string)call.Args[0]);
            else if (call.MethodName == "get_Title")
                result = browser.Title;
            Type returns = ((System.Reflection.MethodInfo)call.MethodBase).ReturnType;
            if (result == null && returns.IsValueType && returns != typeof(void))
                result = Activator.CreateInstance(returns);
            return new ReturnMessage(result, null, 0, call.LogicalCallContext, call);
        }
    }
}
