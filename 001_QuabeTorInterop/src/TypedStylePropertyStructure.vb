''' <summary>
''' Generic style property storing its constant as T; SetConstantToObject converts any object with
''' CType.
''' </summary>
Public MustInherit Class TypedStylePropertyStructure(Of T)
    Inherits StylePropertyStructure

    <InteropStructureProperty>
    Public Property Constant As T = Nothing


	Protected Overrides Sub SetConstantToObject(pValue As Object)

		Constant = CType(pValue, T)

	End Sub

End Class
