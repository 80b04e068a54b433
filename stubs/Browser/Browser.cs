// Stand-in for Internet Explorer's WebBrowser control: fetches pages over HTTP, parses them with
// AngleSharp, runs their inline scripts in Jint and paints them as text. Not the real thing.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Windows.Forms;
using AngleSharp.Dom;
using AngleSharp.Html.Dom;
using AngleSharp.Html.Parser;
using Jint;
using Jint.Native;

namespace Stubs.Browser
{
    public class BrowserDocument
    {
        internal BrowserDocument(mshtml.HTMLDocument dom)
        {
            DomDocument = dom;
        }

        public object DomDocument { get; }
    }

    public class Browser : Control
    {
        private readonly CookieContainer cookies = new CookieContainer();
        private readonly mshtml.HTMLDocument doc;
        private Engine engine;
        private (Uri, string)? pending;
        private Timer timer;

        public Browser()
        {
            doc = new mshtml.HTMLDocument { Owner = this };
            Document = new BrowserDocument(doc);
            BackColor = Color.White;
            SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);
        }

        public event WebBrowserDocumentCompletedEventHandler DocumentCompleted;

        public string StatusText { get; private set; } = "";

        public bool ScriptErrorsSuppressed { get; set; }

        public BrowserDocument Document { get; }

        public void Navigate(Uri url)
        {
            Navigate(url.OriginalString);
        }

        /// <summary>
        /// The newWindow flag is ignored and the page always loads in this control, whereas
        /// WebBrowser.Navigate opens a new browser window when it is true.
        /// </summary>
        public void Navigate(string url, bool newWindow)
        {
            Navigate(url);
        }

        public void Navigate(string url)
        {
            if (url.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase))
            {
                RunScript(Uri.UnescapeDataString(url.Substring(11)));
                Flush();
                return;
            }
            Uri target;
            try
            {
                target = new Uri(doc.Url, url);
            }
            catch (UriFormatException)
            {
                target = new Uri("about:blank");
            }
            Go(target, null);
        }

        /// <summary>
        /// The request runs to completion before Navigate returns, unlike WebBrowser, whose
        /// Navigate starts the download and returns at once; a failed request becomes a locally
        /// built error page.
        /// </summary>
        internal void Go(Uri url, string body)
        {
            pending = null;
            StatusText = "Opening page " + url;
            string html;
            try
            {
                var req = WebRequest.Create(url);
                if (req is HttpWebRequest h)
                {
                    h.CookieContainer = cookies;
                    h.AllowAutoRedirect = true;
                    h.UserAgent = "Mozilla/4.0 (compatible; MSIE 7.0; Windows NT 6.1)";
                }
                if (body != null)
                {
                    req.Method = "POST";
                    req.ContentType = "application/x-www-form-urlencoded";
                    var bytes = Encoding.UTF8.GetBytes(body);
                    using (var s = req.GetRequestStream())
                    {
                        s.Write(bytes, 0, bytes.Length);
                    }
                }
                using (var resp = req.GetResponse())
                {
                    url = resp.ResponseUri;
                    html = Read(resp);
                }
            }
            catch (Exception ex)
            {
                var server = (ex as WebException)?.Response;
                html = "<html><head><title>Cannot open page</title></head><body><p>Cannot open "
                    + WebUtility.HtmlEncode(url + ": " + ex.Message) + "</p>"
                    + (server != null ? Read(server) : "") + "</body></html>";
            }
            Load(url, html);
        }

        private static string Read(WebResponse resp)
        {
            var enc = Encoding.UTF8;
            var type = resp.ContentType ?? "";
            var i = type.IndexOf("charset=", StringComparison.OrdinalIgnoreCase);
            if (i >= 0)
            {
                try
                {
                    enc = Encoding.GetEncoding(type.Substring(i + 8).Trim(' ', '"', ';'));
                }
                catch (ArgumentException)
                {
                }
            }
            using (var r = new StreamReader(resp.GetResponseStream(), enc))
            {
                return r.ReadToEnd();
            }
        }

        private void Load(Uri url, string html)
        {
            doc.Dom = new HtmlParser().ParseDocument(html);
            doc.Url = url;
            engine = new Engine(o => o.TimeoutInterval(TimeSpan.FromSeconds(5)));
            var forms = doc.Dom.Forms.ToList();
            engine.SetValue("__loc", new JsLocation(this));
            engine.SetValue("__submit", new Action<int>(i => pending = doc.Submission(forms[i], null)));
            engine.SetValue("__names", forms.Select(f => f.Name ?? "").ToArray());
            // Only window, location, a no-op alert and document.forms with name and submit are
            // defined, and only inline scripts run; a real WebBrowser offers the full IE DOM,
            // loads external scripts and shows a message box for alert.
            RunScript("var window = this, alert = function () {}; "
                + "var document = { forms: [] }; "
                + "[window, document].forEach(function (o) { Object.defineProperty(o, 'location', "
                + "{ get: function () { return __loc; }, set: function (v) { __loc.href = v; } }); }); "
                + "for (var i = 0; i < __names.length; i++) (function (i) { var f = { name: __names[i], "
                + "submit: function () { __submit(i); } }; document.forms.push(f); "
                + "if (f.name) document.forms[f.name] = document[f.name] = f; })(i);");
            foreach (var s in doc.Dom.Scripts.ToList())
            {
                if (string.IsNullOrEmpty(s.Source) && ((s.Type ?? "").Length == 0 || s.Type.Contains("javascript")))
                {
                    RunScript(s.Text);
                }
            }
            Invalidate();
            timer?.Dispose();
            // DocumentCompleted fires from a 250 ms timer after loading rather than when the
            // page's resources finish; a newer Load disposes the older timer, so only the latest
            // page raises it.
            var t = new Timer { Interval = 250 };
            t.Tick += (sender, e) =>
            {
                t.Dispose();
                if (timer != t)
                {
                    return;
                }
                timer = null;
                StatusText = "Done";
                Invalidate();
                DocumentCompleted?.Invoke(this, new WebBrowserDocumentCompletedEventArgs(url));
            };
            timer = t;
            t.Start();
            Flush();
        }

        /// <summary>
        /// Every script error is swallowed whatever ScriptErrorsSuppressed holds; WebBrowser shows
        /// a script error dialog when that property is false.
        /// </summary>
        internal JsValue RunScript(string code)
        {
            try
            {
                return engine?.Evaluate(code) ?? JsValue.Undefined;
            }
            catch (Exception)
            {
                return JsValue.Undefined;
            }
        }

        internal void Flush()
        {
            if (pending.HasValue)
            {
                Go(pending.Value.Item1, pending.Value.Item2);
            }
        }

        internal void Pend(Uri url, string body)
        {
            pending = (url, body);
        }

        internal mshtml.HTMLDocument Doc => doc;

        protected override void Dispose(bool disposing)
        {
            timer?.Dispose();
            timer = null;
            base.Dispose(disposing);
        }

        /// <summary>
        /// Paints the title and a text outline of the body instead of rendering the HTML.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var lines = new List<string> { doc.Dom.Title ?? "", "" };
            var line = new StringBuilder();
            Walk(doc.Dom.Body, lines, line);
            lines.Add(line.ToString());
            var y = 2;
            foreach (var l in lines.Where((l, i) => i < 2 || l.Trim().Length > 0))
            {
                e.Graphics.DrawString(l, Font, Brushes.Black, 2, y);
                y += Font.Height + 2;
            }
        }

        private static void Walk(INode node, List<string> lines, StringBuilder line)
        {
            if (node == null)
            {
                return;
            }
            foreach (var n in node.ChildNodes)
            {
                if (n is IText t)
                {
                    line.Append(System.Text.RegularExpressions.Regex.Replace(t.Data, @"\s+", " "));
                    continue;
                }
                if (!(n is IElement e) || e.LocalName == "script" || e.LocalName == "style")
                {
                    continue;
                }
                var inline = "span b i u em strong font label small big sup sub".Split(' ').Contains(e.LocalName);
                if (!inline)
                {
                    lines.Add(line.ToString());
                    line.Clear();
                }
                var el = new mshtml.HTMLElement(null, e);
                var type = el.type;
                if (e is IHtmlAnchorElement && e.HasAttribute("href"))
                {
                    line.Append("[link] " + el.outerText + " ");
                }
                else if (type == "radio" || type == "checkbox")
                {
                    line.Append((el.@checked ? "(x) " : "( ) ") + el.name + " = " + el.value + "  ");
                }
                else if (type == "submit" || type == "button" || type == "reset")
                {
                    line.Append("<" + (e.LocalName == "button" ? el.outerText : el.value) + "> ");
                }
                else if (type.StartsWith("select"))
                {
                    var i = el.selectedIndex;
                    line.Append("[" + el.name + ": " + (i >= 0 ? ((mshtml.HTMLElement)el.options[i]).text : "") + " v] ");
                }
                else if (type.Length > 0 && type != "hidden" && type != "image")
                {
                    line.Append("[" + el.name + ": " + (type == "password" ? new string('*', el.value.Length) : el.value) + "] ");
                }
                else
                {
                    Walk(e, lines, line);
                }
                if (!inline)
                {
                    lines.Add(line.ToString());
                    line.Clear();
                }
            }
        }
    }

    public class JsLocation
    {
        private readonly Browser browser;

        internal JsLocation(Browser browser)
        {
            this.browser = browser;
        }

        public string href
        {
            get => browser.Doc.Url.ToString();
            set => assign(value);
        }

        public void assign(string url)
        {
            browser.Pend(new Uri(browser.Doc.Url, url), null);
        }

        public override string ToString() => href;
    }
}
