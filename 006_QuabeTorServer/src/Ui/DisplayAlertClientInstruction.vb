' Carries one message and serializes it as a ClientInstruction element with Type DisplayAlert and
' a Message attribute.
Namespace Ui
  Friend Class DisplayAlertClientInstruction
    Inherits ClientInstruction

    Private _Message As String = String.Empty

    Friend ReadOnly Property Message As String
      Get
        Return _Message
      End Get
    End Property

    ''' <summary>
    ''' The message is stored exactly as given. Unlike TextLiteral.Value, it is not localized here.
    ''' </summary>
    Friend Sub New(ByVal pMessage As String)
      Me._Message = pMessage
    End Sub

    Friend Overrides Function ToXmlElement() As Xml.XmlElement
      Dim lElement As Xml.XmlElement = New Xml.XmlElement("ClientInstruction")
      lElement.SetAttribute("Type", "DisplayAlert")
      lElement.SetAttribute("Message", Message)
      Return lElement
    End Function
  End Class
End Namespace
