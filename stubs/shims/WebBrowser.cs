// Stand-in shim, compiled only off Windows: puts the stand-in browser (stubs/Browser) under the
// name System.Windows.Forms.WebBrowser, so the part's code and designer use it unchanged. Not IE.
namespace System.Windows.Forms
{
    internal class WebBrowser : Stubs.Browser.Browser
    {
    }
}
