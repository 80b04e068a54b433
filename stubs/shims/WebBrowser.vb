' Stand-in shim, compiled only off Windows: puts the stand-in browser (stubs/Browser) under the
' name System.Windows.Forms.WebBrowser, so the part's code and designer use it unchanged. Not IE.
Namespace Global.System.Windows.Forms
    Friend Class WebBrowser
        Inherits Global.Stubs.Browser.Browser
    End Class
End Namespace
