Namespace Web
''' <summary>
''' Success is 0 and the default. Timeout and Exception are separate members, so a time limit can be
''' told apart from a thrown error.
''' </summary>
Friend Enum WebBrowserContentExtractionResultType As Byte

#Region "Values"

  ''' <summary>
  ''' Web page content extracted with success.
  ''' </summary>
  ''' <remarks></remarks>
  Success

  ''' <summary>
  ''' Time limit for web page content extraction by the web browser is expired.
  ''' </summary>
  ''' <remarks></remarks>
  Timeout

  ''' <summary>
  ''' An exception was thrown when trying to extract web page content.
  ''' </summary>
  ''' <remarks></remarks>
  Exception

#End Region

End Enum
End Namespace
