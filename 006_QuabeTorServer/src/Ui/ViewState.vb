' Builds a list of ViewStateProperty entries from an XML document or its text, with one entry for
' each ViewStateProperty child of the root. The private constructor leaves these factories as the
' only way to create one.
Namespace Ui
Friend Class ViewState

#Region "Properties"

	Friend ReadOnly Property Properties As New List(Of ViewStateProperty)

#End Region

#Region "Constructors"

	Private Sub New()
	End Sub

	Friend Shared Function FromXmlDocumentCode(pXmlDocumentCode As String) As ViewState

		' VB string equality also treats Nothing as empty, so null or empty text yields an empty
		' state without any parsing.
		If pXmlDocumentCode = String.Empty Then
			Return New ViewState

		Else
			Return ViewState.FromlXmlDocument(Xml.XmlDocument.FromString(pXmlDocumentCode))

		End If

	End Function

	Friend Shared Function FromlXmlDocument(pXmlDocument As Xml.XmlDocument) As ViewState

		Dim qViewState As New ViewState

		For Each qXmlElement In pXmlDocument.RootElement.GetChildElements("ViewStateProperty")
			qViewState.Properties.Add(ViewStateProperty.FromXmlElement(qXmlElement))
		Next

		Return qViewState

	End Function

#End Region

End Class
End Namespace
