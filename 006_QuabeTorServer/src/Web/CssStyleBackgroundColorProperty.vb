' Represents the CSS background-color declaration holding a color. FromArgb unpacks a 32-bit ARGB
' integer into a color and passes it to FromColor, which creates the instance.
Namespace Web

  ' The background-color CSS property sets the background color of an element.
  ' https://developer.mozilla.org/en-US/docs/Web/CSS/background-color

  Friend Class CssStyleBackgroundColorProperty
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
        Return "background-color"
      End Get
    End Property

#End Region

#End Region

#Region "Methods"

#Region "Methods - Friend"

    ''' <summary>
    ''' The alpha channel sits in the top byte, so &amp;HFFFF0000 gives opaque red and
    ''' &amp;H00FF0000 gives fully transparent red.
    ''' </summary>
    Friend Shared Function FromArgb(ByVal pArgb As Integer) As CssStyleBackgroundColorProperty

      Return CssStyleBackgroundColorProperty.FromColor(Drawing.Color.FromArgb(pArgb))

    End Function

    Friend Shared Function FromColor(ByVal pColor As Drawing.Color) As CssStyleBackgroundColorProperty

      Return New CssStyleBackgroundColorProperty(pColor)

    End Function

#End Region

#End Region

  End Class

End Namespace
