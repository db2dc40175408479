' Represents the CSS border-top-width declaration as a pixel length. The thin, medium and thick
' factories map to 1, 3 and 5 pixels through FromPixels.
Namespace Web

  ' The border-top-width CSS property sets the width of an element's top border.
  ' https://developer.mozilla.org/en-US/docs/Web/CSS/border-top-width

  Friend Class CssStyleBorderTopWidthProperty
    Inherits CssStyleLengthValueProperty

#Region "Constructors"

    Protected Sub New(ByVal pValue As Integer, ByVal pType As LengthType)

      MyBase.New(pValue, pType)

    End Sub

#End Region

#Region "Properties"

#Region "Properties - Friend"

    Friend Overrides ReadOnly Property Name As String
      Get
        Return "border-top-width"
      End Get
    End Property

#End Region

#End Region

#Region "Methods"

#Region "Methods - Public"

    Friend Shared Function FromThin() As CssStyleBorderTopWidthProperty

      Return FromPixels(1)

    End Function

    Friend Shared Function FromMedium() As CssStyleBorderTopWidthProperty

      Return FromPixels(3)

    End Function

    Friend Shared Function FromThick() As CssStyleBorderTopWidthProperty

      Return FromPixels(5)

    End Function

    ''' <summary>
    ''' Every instance is created through here, so the length type is always pixels.
    ''' </summary>
    Friend Shared Function FromPixels(ByVal pPixels As Integer) As CssStyleBorderTopWidthProperty

      Return New CssStyleBorderTopWidthProperty(pPixels, LengthType.Pixels)

    End Function

#End Region

#End Region

  End Class

End Namespace
