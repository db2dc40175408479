' Holds the read-only settings for one content extraction, all fixed by the constructor: target
' URL, intended size, padding to trim, zoom, timeout and JavaScript to inject. The zoomed
' dimensions are worked out on each read from the intended size and the zoom factor.
Namespace Web

  Friend Class WebBrowserContentExtractionOptions

    Private _Url As String = String.Empty
    Private _IntendedWidth As Integer = Integer.MinValue
    Private _IntendedHeight As Integer = Integer.MinValue
    Private _RemovePadding As Integer = Integer.MinValue
    Private _ZoomFactor As Decimal = Decimal.MinValue
    Private _Timeout As TimeSpan = TimeSpan.Zero
    Private _InjectedJavaScriptCode As String = String.Empty

    Friend ReadOnly Property Url As String
      Get
        Return _Url
      End Get
    End Property

    Friend ReadOnly Property IntendedWidth As Integer
      Get
        Return _IntendedWidth
      End Get
    End Property

    Friend ReadOnly Property IntendedHeight As Integer
      Get
        Return _IntendedHeight
      End Get
    End Property

    Friend ReadOnly Property RemovePadding As Integer
      Get
        Return _RemovePadding
      End Get
    End Property

    Friend ReadOnly Property ZoomFactor As Decimal
      Get
        Return _ZoomFactor
      End Get
    End Property

    ''' <summary>
    ''' Integer times Decimal gives a Decimal, which is narrowed back to Integer on return; for
    ''' example, width 1000 with zoom 1.25 gives 1250.
    ''' </summary>
    Friend ReadOnly Property ZoomedWidth As Integer
      Get
        Return IntendedWidth * ZoomFactor
      End Get
    End Property

    Friend ReadOnly Property ZoomedHeight As Integer
      Get
        Return IntendedHeight * ZoomFactor
      End Get
    End Property

    Friend ReadOnly Property Timeout As TimeSpan
      Get
        Return _Timeout
      End Get
    End Property

    Friend ReadOnly Property InjectedJavaScriptCode As String
      Get
        Return _InjectedJavaScriptCode
      End Get
    End Property

    Friend Sub New(pUrl As String, pIntendedWidth As Integer, pIntendedHeight As Integer, pRemovePadding As Integer, pZoomFactor As Decimal, pTimeout As TimeSpan, pInjectedQueryParameters As String, pInjectedJavaScriptCode As String)
      ' The query parameters are appended as they are, with no separator added, so "/app" plus
      ' "?sheet=1" becomes "/app?sheet=1"; the caller must supply any leading ? or &.
      _Url = pUrl + pInjectedQueryParameters
      _IntendedWidth = pIntendedWidth
      _IntendedHeight = pIntendedHeight
      _RemovePadding = pRemovePadding
      _ZoomFactor = pZoomFactor
      _Timeout = pTimeout
      _InjectedJavaScriptCode = pInjectedJavaScriptCode
    End Sub

  End Class

End Namespace
