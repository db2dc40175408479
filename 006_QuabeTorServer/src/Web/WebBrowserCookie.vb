' Stores a cookie's URL, name and value, and works out its domain and secure flag by parsing the
' URL on each read.
Namespace Web

  Friend Class WebBrowserCookie

    Private _Url As String = String.Empty
    Private _Name As String = String.Empty
    Private _Value As String = String.Empty

    Friend ReadOnly Property Url As String
      Get
        Return _Url
      End Get
    End Property

    Friend ReadOnly Property DomainName As String
      Get
        Return New Uri(Url).Host
      End Get
    End Property

    ''' <summary>
    ''' GetProtocol throws on unknown schemes, so a "file" URL fails here instead of returning
    ''' False; only https and wss count as secure.
    ''' </summary>
    Friend ReadOnly Property IsSecure As Boolean
      Get
        Return WebSupporter.IsSecureProtocol(WebSupporter.GetProtocol(New Uri(Url).Scheme))
      End Get
    End Property

    Friend ReadOnly Property Name As String
      Get
        Return _Name
      End Get
    End Property

    Friend ReadOnly Property Value As String
      Get
        Return _Value
      End Get
    End Property

    Friend Sub New(pUrl As String, pName As String, pValue As String)
      _Url = pUrl
      _Name = pName
      _Value = pValue
    End Sub

  End Class

End Namespace
