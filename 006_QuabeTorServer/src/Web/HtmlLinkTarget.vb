Namespace Web
''' <summary>
''' Blank is 0, so a link with no target set opens in a new window, not in the same frame.
''' </summary>
Friend Enum HtmlLinkTarget As Byte

#Region "Values"

  ''' <summary>
  ''' Link will open in a new window.
  ''' </summary>
  ''' <remarks></remarks>
  Blank

  ''' <summary>
  ''' Link will open in the same frame as it was clicked.
  ''' </summary>
  ''' <remarks></remarks>
  Self

  ''' <summary>
  ''' Link will open in the parent frameset.
  ''' </summary>
  ''' <remarks></remarks>
  Parent

  ''' <summary>
  ''' Link will open in the full body of the window.
  ''' </summary>
  ''' <remarks></remarks>
  Top

#End Region

End Enum
End Namespace
