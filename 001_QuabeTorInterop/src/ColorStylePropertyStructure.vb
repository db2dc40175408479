''' <summary>
''' A typed style property for colors, whose default constant is white.
''' </summary>
Public Class ColorStylePropertyStructure
    Inherits TypedStylePropertyStructure(Of System.Drawing.Color)

  Protected Overrides Function GetDefaultConstant() As Object

    Return System.Drawing.Color.White

  End Function

End Class
