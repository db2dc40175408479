' Base for components rendered without an outer wrapper: the outer HTML is exactly the inner HTML.
Namespace Ui
MustInherit Class Primitive
  Inherits Component

  Protected Sub New()
  End Sub

#Region "Methods"

#Region "Code Generation"

#Region "HTML"

  Friend Overrides Sub AppendOuterHtmlCode(ByVal pCodeBuilder As System.Text.StringBuilder)
    AppendInnerHtmlCode(pCodeBuilder)
  End Sub

#End Region

#End Region

#End Region

End Class
End Namespace
