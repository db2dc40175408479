Namespace Ui
''' <summary>
''' Never is 0, so a control with no scrolling type set never shows scrollbars. Automatic is 2, not
''' the default.
''' </summary>
Friend Enum ControlScrollingType As Byte

#Region "Values"

  ''' <summary>
  ''' Scrollbars will be invisible and user will not be able to scroll cotent.
  ''' </summary>
  ''' <remarks></remarks>
  Never

  ''' <summary>
  ''' Scrollbars will always be visible no matter of the control's available size.
  ''' </summary>
  ''' <remarks></remarks>
  Always

  ''' <summary>
  ''' Scrollbars will only be visible when the content can not fit the available control occupied space.
  ''' </summary>
  ''' <remarks></remarks>
  Automatic

#End Region

End Enum
End Namespace
