' Persists an encrypted connection string for a component entity, rejects it during validation
' when its plain text is empty, and hands it out as a String through GetConnectionString.
Imports System.Text
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities

	Friend Class OdbcDataExchangeConnectionConfiguration
		Inherits ComponentEntity

		<EntityProperty(EntityPropertyFeature.InternalSecret)>
		Friend Property ConnectionString As EncryptedString = EncryptedString.FromPlainText(String.Empty)

		Public Sub New()
		End Sub

		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)
			' VB string equality treats Nothing as equal to String.Empty, so a null plain text is
			' reported here as well.
			If ConnectionString.PlainText = String.Empty Then
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(ConnectionString)))
			End If
		End Sub

		Friend Function GetConnectionString() As String
			Dim lBuilder As New StringBuilder
			lBuilder.Append(ConnectionString)

			Return lBuilder.ToString
		End Function

	End Class

End Namespace
