' A primitive that renders one img element for a System.Drawing.Image with a configurable width
' and height. The size and the image are held in ComponentScalarProperty fields.
' AppendInnerHtmlCode turns them into inline CSS and a src produced by
' HtmlSupporter.ConvertToBase64ImageSource.
Imports QuabeTor.Server.Web

Namespace Ui
Class Picture
  Inherits Primitive

#Region "Properties"

  Friend Property Width As ComponentLength
    Get
      Return m_Width.Value
    End Get
    Set(ByVal pLength As ComponentLength)
      m_Width.Value = pLength
    End Set
  End Property
  Private ReadOnly m_Width As New ComponentScalarProperty(Of ComponentLength)(Me, ComponentLength.FromAutomatic)

  Friend Property Height As ComponentLength
    Get
      Return m_Height.Value
    End Get
    Set(ByVal pLength As ComponentLength)
      m_Height.Value = pLength
    End Set
  End Property
  Private ReadOnly m_Height As New ComponentScalarProperty(Of ComponentLength)(Me, ComponentLength.FromAutomatic)

  Friend Property Image As System.Drawing.Image
    Get
      Return m_Image.Value
    End Get
    Set(ByVal pImage As System.Drawing.Image)
      m_Image.Value = pImage
    End Set
  End Property
  ''' <summary>
  ''' Nothing means no image; rendering then writes an empty src.
  ''' </summary>
  Private ReadOnly m_Image As New ComponentScalarProperty(Of System.Drawing.Image)(Me, Nothing)

#End Region

#Region "Methods"

#Region "Code Generation"

#Region "HTML"

  Friend Sub New(ByVal pImage As System.Drawing.Image)
    Image = pImage
  End Sub

  Friend Sub New()
    Me.New(Nothing)
  End Sub

  Friend Overrides Sub AppendInnerHtmlCode(ByVal pCodeBuilder As System.Text.StringBuilder)
    ' Visibility is expressed as display inline-block or none rather than by omitting the tag, so
    ' an element with this Id is always written.
    Dim lStyles As New CssStylePropertyCollection From {If(Visible, CssStyleDisplayProperty.FromInlineBlock, CssStyleDisplayProperty.FromNone())}
    lStyles.AddRange(UiSupporter.GetComponentWidthCssStyleProperties(Me, Width))
    lStyles.AddRange(UiSupporter.GetComponentHeightCssStyleProperties(Me, Height))

    With pCodeBuilder
      .Append("<img id='" & Id.ToString & "'" &
              "     style='" & lStyles.ToCssDeclaration & "'" &
              "     src='" & If(Image Is Nothing, String.Empty, HtmlSupporter.ConvertToBase64ImageSource(Image)) & "'>")
    End With
  End Sub

#End Region

#End Region

#End Region

End Class
End Namespace
