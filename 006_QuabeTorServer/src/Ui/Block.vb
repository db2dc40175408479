' A sized, styleable control with no content of its own: it takes a width, a height and an
' optional custom CSS class name, and its inner HTML is left empty.
Namespace Ui
Class Block
  Inherits StyleableControl

#Region "Methods"

#Region "Construction and Destruction"

  Friend Sub New(ByVal pWidth As ComponentLength,
                 ByVal pHeight As ComponentLength,
                 ByVal pCustomCssClassName As String)
    Width = pWidth
    Height = pHeight
    CustomCssClassName = pCustomCssClassName
  End Sub

  ''' <summary>
  ''' Omitting the class name passes String.Empty to the full constructor.
  ''' </summary>
  Friend Sub New(ByVal pWidth As ComponentLength,
                 ByVal pHeight As ComponentLength)
    Me.New(pWidth, pHeight, String.Empty)
  End Sub

#End Region

#Region "Code Generation"

#Region "HTML"

  Friend Overrides Sub AppendInnerHtmlCode(ByVal pCodeBuilder As System.Text.StringBuilder)
  End Sub

#End Region

#End Region

#End Region

End Class
End Namespace
