' Points the client at one component and sends that component's freshly rendered HTML. The HTML is
' generated when ToXmlElement runs, not when the instruction is created, so later property changes
' are included.
Namespace Ui
  Friend Class SetComponentContentClientInstruction
    Inherits ClientInstruction

    Private _Component As Component = Nothing

    Friend ReadOnly Property Component As Component
      Get
        Return _Component
      End Get
    End Property

    Friend Sub New(ByVal pComponent As Component)
      Me._Component = pComponent
    End Sub

    Friend Overrides Function ToXmlElement() As Xml.XmlElement
      Dim lElement As Xml.XmlElement = New Xml.XmlElement("ClientInstruction")
      With lElement
        .SetAttribute("Type", "SetComponentContent")
        .SetAttribute("ComponentId", Me.Component.Id.ToString)
        ' InnerHtml sends only the content, and OuterHtml sends the whole element. Any other scope
        ' value leaves only Type and ComponentId set.
        Select Case Me.Component.UpdateScope
          Case ComponentUpdateScope.InnerHtml
            .SetAttribute("Scope", "InnerHtml")
            .SetAttribute("ContentHtmlCode", Me.Component.ToInnerHtmlCode)
          Case ComponentUpdateScope.OuterHtml
            .SetAttribute("Scope", "OuterHtml")
            .SetAttribute("ContentHtmlCode", Me.Component.ToOuterHtmlCode)
        End Select
      End With
      Return lElement
    End Function
  End Class
End Namespace
