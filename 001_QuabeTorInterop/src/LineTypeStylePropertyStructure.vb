''' <summary>
''' Style property typed to LineType, whose GetDefaultConstant override supplies LineType.None.
''' </summary>
Public Class LineTypeStylePropertyStructure
    Inherits TypedStylePropertyStructure(Of LineType)

    Protected Overrides Function GetDefaultConstant() As Object
        Return LineType.None
    End Function
End Class
