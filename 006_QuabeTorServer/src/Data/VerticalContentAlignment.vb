Namespace Data
''' <summary>
''' Top is 0 and the default. Numbers match Ui.ControlVerticalAlignment, where the middle member is
''' named Center instead of Middle.
''' </summary>
Friend Enum VerticalContentAlignment As Byte

#Region "Values"

  ''' <summary>
  ''' Top aligned content.
  ''' </summary>
  ''' <remarks></remarks>
  Top

  ''' <summary>
  ''' Middle aligned content.
  ''' </summary>
  ''' <remarks></remarks>
  Middle

  ''' <summary>
  ''' Bottom aligned content.
  ''' </summary>
  ''' <remarks></remarks>
  Bottom

#End Region

End Enum
End Namespace
