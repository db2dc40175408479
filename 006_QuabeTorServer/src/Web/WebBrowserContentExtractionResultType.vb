' Lists the three ways an extraction can end.
Namespace Web

  Friend Enum WebBrowserContentExtractionResultType
    Success
    Timeout
    Exception
  End Enum

End Namespace
