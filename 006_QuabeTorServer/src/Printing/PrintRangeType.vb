Namespace Printing
''' <summary>
''' AllPages is 0, so every page is printed unless PageRange is set.
''' </summary>
Friend Enum PrintRangeType As Byte

#Region "Values"

  ''' <summary>
  ''' Print all pages.
  ''' </summary>
  ''' <remarks></remarks>
  AllPages

  ''' <summary>
  ''' Print a specific page range.
  ''' </summary>
  ''' <remarks></remarks>
  PageRange

#End Region

End Enum
End Namespace
