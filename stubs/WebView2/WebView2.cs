// Stand-in for the Edge WebView2 control (Microsoft.Web.WebView2.WinForms/Core), whose runtime is
// Windows-only. A plain control: it shows the address it is sent to and lets the person in front of
// it post a message as the page would (the text typed is the message's JSON).
using System;
using System.ComponentModel;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using Microsoft.Web.WebView2.Core;

namespace Microsoft.Web.WebView2.Core
{
    public partial class CoreWebView2CreationProperties { public string UserDataFolder { get; set; } }
    public partial class CoreWebView2Settings { public bool IsWebMessageEnabled { get; set; } }
    public partial class CoreWebView2 { public CoreWebView2Settings Settings { get; } = new CoreWebView2Settings(); }
    public partial class CoreWebView2InitializationCompletedEventArgs : EventArgs
    {
        public bool IsSuccess => InitializationException == null;
        public Exception InitializationException { get; internal set; }
    }
    public partial class CoreWebView2NavigationStartingEventArgs : EventArgs
    {
        public string Uri { get; internal set; }
        public bool Cancel { get; set; }
    }
    public partial class CoreWebView2WebMessageReceivedEventArgs : EventArgs
    {
        public string WebMessageAsJson { get; internal set; }
    }
}

namespace Microsoft.Web.WebView2.WinForms
{
    public partial class WebView2 : Control, ISupportInitialize
    {
        readonly TextBox address = new TextBox { ReadOnly = true, Dock = DockStyle.Top };
        readonly Label hint = new Label { Text = "Message the page posts (its JSON):", Dock = DockStyle.Top, Height = 20 };
        readonly TextBox message = new TextBox { Multiline = true, WordWrap = true, ScrollBars = ScrollBars.Vertical, Dock = DockStyle.Fill, AccessibleName = "Message" };
        readonly Button post = new Button { Text = "Post message", Dock = DockStyle.Bottom, Height = 30 };
        Uri _source;
        TaskCompletionSource<bool> _init;

        public event EventHandler<CoreWebView2InitializationCompletedEventArgs> CoreWebView2InitializationCompleted;
        public event EventHandler<CoreWebView2NavigationStartingEventArgs> NavigationStarting;
        public event EventHandler<CoreWebView2WebMessageReceivedEventArgs> WebMessageReceived;

        public WebView2()
        {
            Controls.Add(message); Controls.Add(post); Controls.Add(hint); Controls.Add(address);
            post.Click += (s, e) => PostWebMessage(message.Text);
        }

        public bool AllowExternalDrop { get; set; }
        public CoreWebView2CreationProperties CreationProperties { get; set; }
        public Color DefaultBackgroundColor { get => BackColor; set => BackColor = value; }
        public double ZoomFactor { get; set; } = 1.0;
        public CoreWebView2 CoreWebView2 { get; private set; }

        public Uri Source
        {
            get => _source;
            // Before initialisation the address is only stored here and is shown when
            // initialisation runs, while the real control's Source setter starts initialisation
            // itself.
            set { _source = value; if (CoreWebView2 != null) navigate(); }
        }

        public Task EnsureCoreWebView2Async()
        {
            if (_init != null) return _init.Task;
            _init = new TaskCompletionSource<bool>();
            if (IsHandleCreated) BeginInvoke((Action)initialise); else HandleCreated += (s, e) => BeginInvoke((Action)initialise);
            return _init.Task;
        }

        /// <summary>
        /// Initialisation here cannot fail, so InitializationException stays null and IsSuccess is
        /// true, while the real control starts a browser runtime and can report a failure.
        /// </summary>
        void initialise()
        {
            if (CoreWebView2 != null) return;
            CoreWebView2 = new CoreWebView2();
            CoreWebView2InitializationCompleted?.Invoke(this, new CoreWebView2InitializationCompletedEventArgs());
            _init.TrySetResult(true);
            if (_source != null) navigate();
        }

        void navigate()
        {
            var e = new CoreWebView2NavigationStartingEventArgs { Uri = _source.ToString() };
            NavigationStarting?.Invoke(this, e);
            if (!e.Cancel) address.Text = e.Uri;
        }

        /// <summary>What the page's postMessage does: raises WebMessageReceived when messages are enabled.</summary>
        public void PostWebMessage(string json)
        {
            if (CoreWebView2 == null || !CoreWebView2.Settings.IsWebMessageEnabled) return;
            WebMessageReceived?.Invoke(this, new CoreWebView2WebMessageReceivedEventArgs { WebMessageAsJson = json.Trim() });
        }

        public void BeginInit() { }
        public void EndInit() { }
    }
}
