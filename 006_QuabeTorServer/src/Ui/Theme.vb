' Loads named string settings from an XML file and substitutes them into text wherever they appear
' as @@Name@@ tokens.
Imports System.Text

Namespace Ui
Friend Class Theme

#Region "Properties"

	Friend ReadOnly Property Settings As New Dictionary(Of String, String)

#End Region

#Region "Constructors"

	Friend Sub New(pFilePath As String)

		With Xml.XmlDocument.FromFile(pFilePath)

			For Each qSettingElement In .RootElement.GetChildElements("Setting")
				' Dictionary.Add throws on a repeated Name, so each Setting element needs a
				' distinct name.
				Settings.Add(qSettingElement.GetAttribute("Name", ""), qSettingElement.GetAttribute("Value", ""))
			Next

		End With

	End Sub

#End Region

#Region "Methods"

	Friend Function Apply(pText As String) As String

		Dim qSb As New StringBuilder(pText)

		For Each qKvp In Settings
			' For example, a setting named Accent with value red turns "color:@@Accent@@" into
			' "color:red".
			qSb.Replace("@@" & qKvp.Key & "@@", qKvp.Value)
		Next

		Return qSb.ToString

	End Function

#End Region

End Class
End Namespace
