Namespace Ui
''' <summary>
''' Standard is 0, so an unset font type is proportional rather than monospace.
''' </summary>
Friend Enum UiFontType As Byte

#Region "Values"

  ''' <summary>
  ''' Proportional font type that represents standard characters.
  ''' </summary>
  ''' <remarks></remarks>
  Standard

  ''' <summary>
  ''' Monospace font represents all its characters with the same width. 
  ''' </summary>
  ''' <remarks></remarks>
  Monospace

#End Region

End Enum
End Namespace
