''' <summary>
''' Interop structure with no members beyond an empty parameterless constructor.
''' </summary>
Public Class SuccessStructure
	Inherits InteropStructure

	Public Sub New()

	End Sub
End Class
