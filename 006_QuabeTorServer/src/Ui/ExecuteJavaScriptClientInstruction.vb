' Wraps a JavaScript snippet as a client instruction and turns it into a ClientInstruction XML
' element, with Type set to ExecuteJavaScript and the snippet stored unchanged in the Code
' attribute.
Namespace Ui
    Friend Class ExecuteJavaScriptClientInstruction
        Inherits ClientInstruction

#Region "Properties"

        Friend ReadOnly Property Code As String = String.Empty

#End Region

        Friend Sub New(pCode As String)
            Me.Code = pCode
        End Sub

        Friend Overrides Function ToXmlElement() As QuabeTor.Server.Xml.XmlElement
            Dim oXmlElement = New QuabeTor.Server.Xml.XmlElement("ClientInstruction")
            oXmlElement.SetAttribute("Type", "ExecuteJavaScript")
            oXmlElement.SetAttribute("Code", Me.Code)
            Return oXmlElement
        End Function
    End Class
End Namespace
