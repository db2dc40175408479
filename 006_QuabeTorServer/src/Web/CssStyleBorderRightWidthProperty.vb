' Represents the CSS border-right-width declaration as a pixel length. The thin, medium and thick
' factories map to 1, 3 and 5 pixels through FromPixels.
Namespace Web

  ' The border-right-width CSS property sets the width of an element's right border.
  ' https://developer.mozilla.org/en-US/docs/Web/CSS/border-right-width

  Friend Class CssStyleBorderRightWidthProperty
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
        Return "border-right-width"
      End Get
    End Property

#End Region

#End Region

#Region "Methods"

#Region "Methods - Public"

    Friend Shared Function FromThin() As CssStyleBorderRightWidthProperty

      Return FromPixels(1)

    End Function

    Friend Shared Function FromMedium() As CssStyleBorderRightWidthProperty

      Return FromPixels(3)

    End Function

    Friend Shared Function FromThick() As CssStyleBorderRightWidthProperty

      Return FromPixels(5)

    End Function

    ''' <summary>
    ''' Every instance is created through here, so the length type is always pixels.
    ''' </summary>
    Friend Shared Function FromPixels(ByVal pPixels As Integer) As CssStyleBorderRightWidthProperty

      Return New CssStyleBorderRightWidthProperty(pPixels, LengthType.Pixels)

    End Function

#End Region

#End Region

  End Class

End Namespace
