' Carries the outcome of one extraction: its result type plus either the extracted content or the
' exception.
Namespace Web

  Friend Class WebBrowserContentExtractionResult

    Private _Type As WebBrowserContentExtractionResultType = WebBrowserContentExtractionResultType.Success
    Private _Content As WebBrowserContent = Nothing
    Private _Exception As Exception = Nothing

    Friend ReadOnly Property Type As WebBrowserContentExtractionResultType
      Get
        Return _Type
      End Get
    End Property

    Friend ReadOnly Property Content As WebBrowserContent
      Get
        Return _Content
      End Get
    End Property

    Friend ReadOnly Property Exception As Exception
      Get
        Return _Exception
      End Get
    End Property

    ''' <summary>
    ''' Nothing is passed for whichever of content and exception does not apply; on a timeout the
    ''' extractor passes both as Nothing.
    ''' </summary>
    Friend Sub New(pType As WebBrowserContentExtractionResultType, pContent As WebBrowserContent, pException As Exception)
      _Type = pType
      _Content = pContent
      _Exception = pException
    End Sub

  End Class

End Namespace
