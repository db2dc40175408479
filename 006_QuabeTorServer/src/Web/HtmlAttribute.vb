' Holds one HTML attribute name and value and renders it as markup text, with a factory that maps
' a link-target enum to the matching target attribute.
Imports QuabeTor.Server.Extensions
Imports QuabeTor.Server.Extensions.Types

Namespace Web
  Friend Class HtmlAttribute

    Friend ReadOnly Property Name As String = String.Empty
    Friend ReadOnly Property Value As String = String.Empty

    Friend Sub New(ByVal pName As String, ByVal pValue As String)
      MyBase.New()

      Me.Name = pName
      Me.Value = pValue
    End Sub

    Friend Shared Function FromLinkTarget(ByVal pTarget As HtmlLinkTarget) As HtmlAttribute
      Dim value As String = String.Empty

      ' A target not listed here leaves the value empty, which gives target="".
      Select Case pTarget
        Case HtmlLinkTarget.Blank
          value = "_blank"
        Case HtmlLinkTarget.Parent
          value = "_parent"
        Case HtmlLinkTarget.Self
          value = "_self"
        Case HtmlLinkTarget.Top
          value = "_top"
      End Select

      Return New HtmlAttribute("target", value)
    End Function

#Region "Overrides"

    Friend Function ToHtmlCode() As String
      Return ToHtmlCode(Me.Name, Me.Value)
    End Function

    Friend Shared Function ToHtmlCode(ByVal pName As String, ByVal pValue As String) As String
      ' Renders a leading space and a quoted value encoded by ConvertTextToHtml, ready to append
      ' after a tag name; for example, target with _blank gives  target="_blank".
      Return Space(1) & pName & "=""" & HtmlSupporter.ConvertTextToHtml(pValue) & """"
    End Function

#End Region

  End Class
End Namespace
