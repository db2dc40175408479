' Produces an InvokeUrl client instruction holding a URL and a link target. It is created only
' through FromCustomUrl and serialized with Url and Target attributes.
Namespace Ui
  Friend Class InvokeUrlClientInstruction
    Inherits ClientInstruction

    Private _Url As String = Nothing

    Friend ReadOnly Property Url As String
      Get
        Return _Url
      End Get
    End Property

    ''' <summary>
    ''' Defaults to Self, but the private constructor always overwrites it with the caller's target.
    ''' </summary>
    Private _Target As Web.HtmlLinkTarget = Web.HtmlLinkTarget.Self

    Friend ReadOnly Property Target As Web.HtmlLinkTarget
      Get
        Return _Target
      End Get
    End Property

    Private Sub New(ByVal pUrl As String, ByVal pTarget As Web.HtmlLinkTarget)
      Me._Url = pUrl
      Me._Target = pTarget
    End Sub

    Friend Shared Function FromCustomUrl(ByVal pCustomUrl As String, ByVal pTarget As Web.HtmlLinkTarget) As InvokeUrlClientInstruction
      Return New InvokeUrlClientInstruction(pCustomUrl, pTarget)
    End Function

    Friend Overrides Function ToXmlElement() As Xml.XmlElement
      Dim lElement As Xml.XmlElement = New Xml.XmlElement("ClientInstruction")
      lElement.SetAttribute("Type", "InvokeUrl")
      lElement.SetAttribute("Url", Url)
      ' The enum is turned into its attribute text through Web.HtmlAttribute.FromLinkTarget rather
      ' than ToString.
      lElement.SetAttribute("Target", Web.HtmlAttribute.FromLinkTarget(Target).Value)
      Return lElement
    End Function
  End Class
End Namespace
