Namespace Ui
''' <summary>
''' Automatic is 0 and the default. Relative multiplies Length by the container's calculated size,
''' so Length acts as a fraction: 0.5 in a 400-pixel container gives 200 pixels.
''' </summary>
Friend Enum ComponentLengthType As Byte

#Region "Values"

  ''' <summary>
  ''' The corresponding length property of the control will not be set explicitly. It will be automatically
  ''' calculated (or assigned) depending on the contained controls size properties and occupied space rules,
  ''' but only when the stack direction of the parent container control is set to "None". Table cells and
  ''' "Switch" content containers follow the same rule as nested containers with "None" stack direction.
  ''' </summary>
  ''' <remarks></remarks>
  Automatic

  ''' <summary>
  ''' The corresponding length property of the control will be set to the value of the "Length" property in pixels.
  ''' In case of a view page, when the actual Ui representation produces Html code, then width and height
  ''' constraints will be represented in "pixels". In case of a dashboard page, when the actual Ui
  ''' representation produces XHtml code, then width and height constraints will be represented in relation to
  ''' the underlying element in the view page.
  ''' </summary>
  ''' <remarks></remarks>
  Absolute

  ''' <summary>
  ''' The corresponding length property of the control will be set to the value of the "Length" property
  ''' multiplied by the unlying container calculated width and height. Text and "Image" controls will not support
  ''' this feature.
  ''' </summary>
  ''' <remarks></remarks>
  Relative

#End Region

End Enum
End Namespace
