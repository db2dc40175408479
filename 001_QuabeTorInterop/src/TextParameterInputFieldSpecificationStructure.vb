''' <summary>
''' Parameter input field specification adding nothing beyond an empty parameterless constructor.
''' </summary>
Public Class TextParameterInputFieldSpecificationStructure
	Inherits ParameterInputFieldSpecificationStructure

	Public Sub New()

	End Sub
End Class
