' Defines what an extractor needs from a browser: navigate to a URL, read the HTML and capture an
' image.
Imports System.Drawing

Namespace Web

  Friend Interface WebBrowserView

    Sub Navigate(pUrl As String)
    Function GetHtmlCode() As String
    Function GetImage() As Image

  End Interface

End Namespace
