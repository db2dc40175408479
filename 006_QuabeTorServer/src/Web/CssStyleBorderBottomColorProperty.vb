' Represents the CSS border-bottom-color declaration holding a color. FromArgb unpacks a 32-bit
' ARGB integer into a color and passes it to FromColor, which creates the instance.
Namespace Web

  ' The border-bottom-color property specifies the color of the bottom border of an element.
  ' https://developer.mozilla.org/en-US/docs/Web/CSS/border-bottom-color

  Friend Class CssStyleBorderBottomColorProperty
    Inherits CssStyleColorValueProperty

#Region "Constructors"

    Protected Sub New(ByVal pColor As Drawing.Color)

      MyBase.New(pColor)

    End Sub

#End Region

#Region "Properties"

#Region "Properties - Friend"

    Friend Overrides ReadOnly Property Name As String
      Get
        Return "border-bottom-color"
      End Get
    End Property

#End Region

#End Region

#Region "Methods"

    ''' <summary>
    ''' The alpha channel sits in the top byte, so &amp;HFF0000FF gives opaque blue and
    ''' &amp;H000000FF gives fully transparent blue.
    ''' </summary>
    Friend Shared Function FromArgb(ByVal pArgb As Integer) As CssStyleBorderBottomColorProperty

      Return CssStyleBorderBottomColorProperty.FromColor(Drawing.Color.FromArgb(pArgb))

    End Function

    Friend Shared Function FromColor(ByVal pColor As Drawing.Color) As CssStyleBorderBottomColorProperty

      Return New CssStyleBorderBottomColorProperty(pColor)

    End Function

#End Region

  End Class

End Namespace
