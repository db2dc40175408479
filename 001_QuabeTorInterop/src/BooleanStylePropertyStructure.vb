''' <summary>
''' A Boolean style property whose default constant, supplied to its base, is False.
''' </summary>
Public Class BooleanStylePropertyStructure
	Inherits TypedStylePropertyStructure(Of Boolean)

#Region "Constructors"
	Public Sub New()

	End Sub
#End Region

#Region "Methods"
	Protected Overrides Function GetDefaultConstant() As Object
		Return False
	End Function
#End Region
End Class
