Namespace Ui
''' <summary>
''' Normal is 0 and the default. Absolute is 1 and Relative 2, the same numbers as the same-named
''' members of ComponentLengthType, though the meanings are unrelated.
''' </summary>
Friend Enum ControlPosition As Byte

#Region "Values"

  ''' <summary>
  ''' Control position does not differ from the standart position property.
  ''' </summary>
  ''' <remarks></remarks>
  Normal

  ''' <summary>
  ''' Control is not restricted by document flow. It is fixed to the page itself, and the control's position in relation
  ''' to the page is controlled by setting the control's "X" and "Y" properties.
  ''' </summary>
  ''' <remarks></remarks>
  Absolute

  ''' <summary>
  ''' Control is not affected by other controls in the document flow and the control's position is
  ''' relative to the next parent control that has a "Relative" or "Absolute" position.
  ''' </summary>
  ''' <remarks></remarks>
  Relative

#End Region

End Enum
End Namespace
