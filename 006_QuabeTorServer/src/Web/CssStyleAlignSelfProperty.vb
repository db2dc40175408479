' Represents the CSS align-self declaration as a text value. Instances can only come from the
' factory methods for flex-start, center, stretch and flex-end, because the constructor is
' private.
Namespace Web

  ' https://developer.mozilla.org/en-US/docs/Web/CSS/align-self

  Friend Class CssStyleAlignSelfProperty
    Inherits CssStyleTextValueProperty

#Region "Constructors"

    ''' <summary>
    ''' Being private, the constructor keeps callers outside this class from setting any keyword
    ''' other than the four offered by the factories.
    ''' </summary>
    Private Sub New(ByVal pText As String)

      MyBase.New(pText)

    End Sub

#End Region

#Region "Properties"

#Region "Properties - Friend"

    Friend Overrides ReadOnly Property Name As String
      Get
        Return "align-self"
      End Get
    End Property

#End Region

#End Region

#Region "Methods"

#Region "Methods - Public"

    Friend Shared Function FromFlexStart() As CssStyleAlignSelfProperty

      Return New CssStyleAlignSelfProperty("flex-start")

    End Function

    Friend Shared Function FromCenter() As CssStyleAlignSelfProperty

      Return New CssStyleAlignSelfProperty("center")

    End Function

    Friend Shared Function FromStretch() As CssStyleAlignSelfProperty

      Return New CssStyleAlignSelfProperty("stretch")

    End Function

    Friend Shared Function FromFlexEnd() As CssStyleAlignSelfProperty

      Return New CssStyleAlignSelfProperty("flex-end")

    End Function

#End Region

#End Region

  End Class

End Namespace
