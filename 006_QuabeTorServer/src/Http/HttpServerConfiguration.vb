' Holds the HTTP server's service endpoint configurations, supplied once through the constructor
' and read-only afterwards.
Namespace Http
  Class HttpServerConfiguration

    Friend ReadOnly Property ServiceEndpointConfigurations As HttpServiceEndpointConfiguration() = Nothing

    ''' <summary>
    ''' ParamArray accepts endpoints individually or as one array, which is stored as given.
    ''' </summary>
    Public Sub New(ParamArray pServiceEndpointConfigurations As HttpServiceEndpointConfiguration())
      ServiceEndpointConfigurations = pServiceEndpointConfigurations
    End Sub

  End Class
End Namespace
