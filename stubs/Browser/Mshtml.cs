// Stand-in for the mshtml document objects (HTMLDocument, element collections, elements) over an
// AngleSharp DOM, with the IE member names the callers use late bound. Not the real thing.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using AngleSharp.Dom;
using AngleSharp.Html.Dom;
using AngleSharp.Html.Parser;
using Jint;
using Jint.Native;

namespace mshtml
{
    public class HTMLDocument
    {
        internal Stubs.Browser.Browser Owner;
        internal IHtmlDocument Dom = new HtmlParser().ParseDocument("");
        internal Uri Url = new Uri("about:blank");

        /// <summary>
        /// Each read builds a fresh snapshot list, whereas mshtml collections are live and reflect
        /// later DOM changes.
        /// </summary>
        public HTMLElementCollection forms => new HTMLElementCollection(Dom.Forms.Select(Wrap));

        public HTMLElementCollection links => new HTMLElementCollection(Dom.Links.Select(Wrap));

        public HTMLElement documentElement => Wrap(Dom.DocumentElement);

        /// <summary>
        /// Does nothing here; in mshtml, close ends the output stream opened by document.open and
        /// lets the written content render.
        /// </summary>
        public void close()
        {
        }

        private HTMLElement Wrap(IElement e) => new HTMLElement(this, e);

        /// <summary>
        /// The body is always URL-encoded in UTF-8, ignoring the form's enctype and the page
        /// charset, and an image submitter adds no coordinates; a real browser honours
        /// multipart/form-data and sends name.x and name.y for an image button.
        /// </summary>
        internal (Uri, string) Submission(IHtmlFormElement f, IElement submitter)
        {
            var pairs = new List<string>();
            void Add(string n, string v) => pairs.Add(WebUtility.UrlEncode(n) + "=" + WebUtility.UrlEncode(v));
            foreach (HTMLElement el in HTMLElement.Listed(this, f))
            {
                var e = el.Element;
                var t = el.type;
                if (el.name.Length == 0 || e.HasAttribute("disabled"))
                {
                    continue;
                }
                if (e is IHtmlSelectElement s)
                {
                    for (var i = 0; i < s.Options.Length; i++)
                    {
                        if (HTMLElement.SelIndex(s) == i || s.IsMultiple && s.Options[i].IsSelected)
                        {
                            Add(el.name, s.Options[i].Value);
                        }
                    }
                }
                else if (t == "radio" || t == "checkbox" ? el.@checked : !new[] { "submit", "button", "reset", "file" }.Contains(t) || e == submitter)
                {
                    Add(el.name, el.value);
                }
            }
            var body = string.Join("&", pairs);
            var action = f.GetAttribute("action");
            var url = string.IsNullOrEmpty(action) ? Url : new Uri(Url, action);
            if ((f.GetAttribute("method") ?? "").Equals("post", StringComparison.OrdinalIgnoreCase))
            {
                return (url, body);
            }
            return (new UriBuilder(url) { Query = body }.Uri, null);
        }
    }

    public class HTMLElementCollection
    {
        private readonly List<HTMLElement> list;

        internal HTMLElementCollection(IEnumerable<HTMLElement> items)
        {
            list = items.ToList();
        }

        public int length => list.Count;

        [IndexerName("item")]
        public object this[object index] => HTMLElement.Pick(list, index);
    }

    public class HTMLElement
    {
        private readonly HTMLDocument doc;

        internal HTMLElement(HTMLDocument doc, IElement e)
        {
            this.doc = doc;
            Element = e;
        }

        internal IElement Element { get; }

        public string tagName => Element.LocalName.ToUpperInvariant();

        public string type
        {
            get
            {
                switch (Element)
                {
                    case IHtmlInputElement _:
                        return (Element.GetAttribute("type") ?? "").Trim().ToLowerInvariant() is var t && t.Length > 0 ? t : "text";
                    case IHtmlSelectElement s:
                        return s.IsMultiple ? "select-multiple" : "select-one";
                    case IHtmlTextAreaElement _:
                        return "textarea";
                    case IHtmlButtonElement _:
                        return (Element.GetAttribute("type") ?? "").Trim().ToLowerInvariant() is var b && b.Length > 0 ? b : "submit";
                }
                return "";
            }
        }

        public string name => Element.GetAttribute("name") ?? "";

        public string value
        {
            get
            {
                switch (Element)
                {
                    case IHtmlInputElement i:
                        return (type == "radio" || type == "checkbox") && !i.HasAttribute("value") ? "on" : i.Value ?? "";
                    case IHtmlSelectElement s:
                        return SelIndex(s) is var n && n >= 0 ? s.Options[n].Value : "";
                    case IHtmlTextAreaElement a:
                        return a.Value ?? "";
                    case IHtmlOptionElement o:
                        return o.Value ?? "";
                }
                return Element.GetAttribute("value") ?? "";
            }
            set
            {
                switch (Element)
                {
                    case IHtmlInputElement i:
                        i.Value = value;
                        break;
                    case IHtmlSelectElement s:
                        foreach (var o in s.Options)
                        {
                            o.IsSelected = o.Value == value;
                        }
                        break;
                    case IHtmlTextAreaElement a:
                        a.Value = value;
                        break;
                    default:
                        Element.SetAttribute("value", value);
                        break;
                }
                Changed();
            }
        }

        public HTMLElementCollection options =>
            new HTMLElementCollection((Element as IHtmlSelectElement)?.Options.Select(o => new HTMLElement(doc, o)) ?? new HTMLElement[0]);

        public int selectedIndex
        {
            get => Element is IHtmlSelectElement s ? SelIndex(s) : -1;
            set
            {
                if (Element is IHtmlSelectElement s)
                {
                    for (var i = 0; i < s.Options.Length; i++)
                    {
                        s.Options[i].IsSelected = i == value;
                    }
                    Changed();
                }
            }
        }

        public string text => Element is IHtmlOptionElement o ? o.Text : Element.TextContent;

        public string outerText => Regex.Replace(Element.TextContent, @"\s+", " ").Trim();

        public string outerHTML => Element.OuterHtml;

        public bool @checked
        {
            get => Element is IHtmlInputElement i && i.IsChecked;
            set
            {
                if (Element is IHtmlInputElement i)
                {
                    if (value && type == "radio")
                    {
                        var group = (IElement)i.Form ?? Element.Owner.DocumentElement;
                        foreach (var r in group.QuerySelectorAll("input").OfType<IHtmlInputElement>())
                        {
                            if (r.Type == "radio" && r.Name == i.Name && r.Form == i.Form)
                            {
                                r.IsChecked = false;
                            }
                        }
                    }
                    i.IsChecked = value;
                    Changed();
                }
            }
        }

        public int length => Element is IHtmlFormElement f ? Listed(doc, f).Count : options.length;

        [IndexerName("item")]
        public object this[object index] => Element is IHtmlFormElement f ? Pick(Listed(doc, f), index) : options[index];

        /// <summary>
        /// Only the onclick attribute runs, not listeners attached from script, a reset button does
        /// nothing, and returning false leaves a toggled checkbox toggled; IE dispatches a full
        /// click event, resets the form for a reset button and reverts a cancelled checkbox.
        /// </summary>
        public void click()
        {
            var t = type;
            if (t == "radio")
            {
                @checked = true;
            }
            else if (t == "checkbox")
            {
                @checked = !@checked;
            }
            var browser = doc?.Owner;
            if (browser == null)
            {
                return;
            }
            var onclick = Element.GetAttribute("onclick");
            if (onclick != null && browser.RunScript("(function () {" + onclick + "\n})()") is JsValue r && r.IsBoolean() && !r.AsBoolean())
            {
                browser.Flush();
                return;
            }
            var href = Element.GetAttribute("href");
            var form = (Element as IHtmlInputElement)?.Form ?? (Element as IHtmlButtonElement)?.Form;
            if ((Element is IHtmlAnchorElement || Element is IHtmlAreaElement) && href != null)
            {
                if (href.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase))
                {
                    browser.RunScript(Uri.UnescapeDataString(href.Substring(11)));
                }
                else if (!href.StartsWith("#"))
                {
                    browser.Pend(new Uri(doc.Url, href), null);
                }
            }
            else if (form != null && (t == "submit" || t == "image"))
            {
                var (url, body) = doc.Submission(form, Element);
                browser.Pend(url, body);
            }
            browser.Flush();
            browser.Invalidate();
        }

        public void submit()
        {
            if (Element is IHtmlFormElement f && doc?.Owner != null)
            {
                var (url, body) = doc.Submission(f, null);
                doc.Owner.Go(url, body);
            }
        }

        private void Changed() => doc?.Owner?.Invalidate();

        internal static List<HTMLElement> Listed(HTMLDocument doc, IHtmlFormElement f) =>
            f.Elements.Where(e => e is IHtmlSelectElement || e is IHtmlTextAreaElement || e is IHtmlButtonElement
                || e is IHtmlInputElement i && !"image".Equals(i.GetAttribute("type"), StringComparison.OrdinalIgnoreCase))
                .Select(e => new HTMLElement(doc, e)).ToList();

        internal static int SelIndex(IHtmlSelectElement s)
        {
            for (var i = 0; i < s.Options.Length; i++)
            {
                if (s.Options[i].IsSelected)
                {
                    return i;
                }
            }
            return s.IsMultiple || s.Options.Length == 0 ? -1 : 0;
        }

        /// <summary>
        /// A name or id gives the first match only; mshtml's item returns a collection when several
        /// elements share that name.
        /// </summary>
        internal static object Pick(List<HTMLElement> list, object index)
        {
            if (index is string n && !int.TryParse(n, out _))
            {
                return list.FirstOrDefault(e => e.name == n || e.Element.Id == n);
            }
            var i = Convert.ToInt32(index);
            return i >= 0 && i < list.Count ? list[i] : null;
        }
    }
}
