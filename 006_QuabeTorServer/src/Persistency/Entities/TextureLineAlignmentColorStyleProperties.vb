' Gives each of five enum or color style property types its own default value by overriding
' GetDefaultConstant of the typed base class, which returns it boxed as Object.
Imports System.Drawing
Imports QuabeTor.Server.Data

Namespace Persistency.Entities
  Friend Class TexturePatternStyleProperty
    Inherits TypedStyleProperty(Of TexturePattern)

    Protected Overrides Function GetDefaultConstant() As Object
      Return TexturePattern.None
    End Function

  End Class

  Friend Class LineTypeStyleProperty
    Inherits TypedStyleProperty(Of LineType)

    Protected Overrides Function GetDefaultConstant() As Object
      ' As with texture patterns, a line type defaults to None.
      Return LineType.None
    End Function

  End Class

  Friend Class VerticalContentAlignmentStyleProperty
    Inherits TypedStyleProperty(Of VerticalContentAlignment)

    Protected Overrides Function GetDefaultConstant() As Object
      Return VerticalContentAlignment.Top
    End Function

  End Class

  Friend Class HorizontalContentAlignmentStyleProperty
    Inherits TypedStyleProperty(Of HorizontalContentAlignment)

    Protected Overrides Function GetDefaultConstant() As Object
      Return HorizontalContentAlignment.Left
    End Function

  End Class

  Friend Class ColorStyleProperty
    Inherits TypedStyleProperty(Of Color)

    Protected Overrides Function GetDefaultConstant() As Object
      ' Color.Empty reports IsEmpty as True, so it stays distinct from any defined color,
      ' including transparent or black.
      Return Color.Empty
    End Function

  End Class
End Namespace
