' Style property holding a TexturePattern whose default constant is TexturePattern.None.
Imports QuabeTor.Messaging

Public Class TexturePatternStylePropertyStructure
	Inherits TypedStylePropertyStructure(Of TexturePattern)

	Protected Overrides Function GetDefaultConstant() As Object

		Return TexturePattern.None

	End Function
End Class
