''' <summary>
''' Specification for the DropDown input field of a parameter.
''' </summary>
Public Class DropDownParameterInputFieldSpecificationStructure
  Inherits ExpressionSourceParameterInputFieldSpecificationStructure
End Class
