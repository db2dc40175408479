' Holds one component's saved value and its selection range, and is built only from an XML element
' through FromXmlElement.
Namespace Ui
Friend Class ViewStateProperty

#Region "Properties"

	Friend ReadOnly Property ComponentId As Guid = Guid.Empty
	Friend ReadOnly Property Value As String = String.Empty
	Friend ReadOnly Property SelectionStartIndex As Integer = Integer.MinValue
	Friend ReadOnly Property SelectionEndIndex As Integer = Integer.MinValue

#End Region

#Region "Constructors"

	Private Sub New(pComponentId As Guid, pValue As String, pSelectionStartIndex As Integer, pSelectionEndIndex As Integer)

		ComponentId = pComponentId

		Value = pValue

		SelectionStartIndex = pSelectionStartIndex
		SelectionEndIndex = pSelectionEndIndex

	End Sub

	Friend Shared Function FromXmlElement(pXmlElement As Xml.XmlElement) As ViewStateProperty

		' All four attributes must be well formed, because an empty ComponentId makes New Guid
		' throw and an empty index makes Convert.ToInt32 throw a FormatException.
		Return New ViewStateProperty(New Guid(pXmlElement.GetAttribute("ComponentId", "")), pXmlElement.GetAttribute("Value", ""), Convert.ToInt32(pXmlElement.GetAttribute("SelectionStartIndex", "")), Convert.ToInt32(pXmlElement.GetAttribute("SelectionEndIndex", "")))

	End Function

#End Region

End Class
End Namespace
