' Abstract base whose subclasses each turn one client instruction into an XML element.
Namespace Ui
  Friend MustInherit Class ClientInstruction

    Friend MustOverride Function ToXmlElement() As Xml.XmlElement

  End Class
End Namespace
