' Pairs the rendered graphic of a loaded page with its HTML code; both are set once in the
' constructor and only read afterwards.
Namespace Web

  Friend Class WebBrowserContent

    Private _Graphic As Data.Graphic = Nothing
    Private _HtmlCode As String = String.Empty

    Friend ReadOnly Property Graphic As Data.Graphic
      Get
        Return _Graphic
      End Get
    End Property

    Friend ReadOnly Property HtmlCode As String
      Get
        Return _HtmlCode
      End Get
    End Property

    Friend Sub New(pGraphic As Data.Graphic, pHtmlCode As String)
      _Graphic = pGraphic
      _HtmlCode = pHtmlCode
    End Sub

  End Class

End Namespace
