' Client instruction asking the client to focus one input, serialised as a ClientInstruction
' element with Type "FocusInput" and the input's Guid as Id.
Namespace Ui
	Friend Class FocusInputClientInstruction
		Inherits ClientInstruction

		#Region "Friend - Properties"

		Friend ReadOnly Property InputId As Guid = Guid.Empty

		#End Region

		#Region "(Constructors)"

		Friend Sub New(pInputId As Guid)
			Me.InputId = pInputId
		End Sub

		#End Region

		#Region "(Methods)"

		Friend Overrides Function ToXmlElement() As Xml.XmlElement
			Dim Result As Xml.XmlElement = New Xml.XmlElement("ClientInstruction")

			Result.SetAttribute("Type", "FocusInput")
			' Guid.ToString gives the default hyphenated 36-character form.
			Result.SetAttribute("Id", Me.InputId.ToString)

			Return Result
		End Function

		#End Region

	End Class

End Namespace
