' Style property holding a VerticalContentAlignment whose default constant is
' VerticalContentAlignment.Top.
Imports QuabeTor.Messaging

Public Class VerticalContentAlignmentStylePropertyStructure
	Inherits TypedStylePropertyStructure(Of VerticalContentAlignment)

	Protected Overrides Function GetDefaultConstant() As Object

		Return VerticalContentAlignment.Top

	End Function
End Class
