' Describes a connection to an Amazon S3 bucket through four persisted settings, and adds a
' non-empty check for each one to the inherited connection validation. Validation only gathers
' messages, so one call reports every missing setting together with any messages raised by the
' base class.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
	''' <summary>Represents a connection to a Aws bucket.</summary>
	Friend Class AwsS3BucketConnection
		Inherits Connection

#Region "Public properties"

		<EntityProperty()>
		Friend Property RegionEndpoint As String = String.Empty

		<EntityProperty()>
		Friend Property AccessKeyId As String = String.Empty

		<EntityProperty(EntityPropertyFeature.InternalSecret)>
		Friend Property SecretAccessKey As EncryptedString = EncryptedString.FromPlainText(String.Empty)

		<EntityProperty()>
		Friend Property BucketName As String = String.Empty

#End Region

#Region "Protected methods"

		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)

			If RegionEndpoint = String.Empty Then _
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(RegionEndpoint)))

			If AccessKeyId = String.Empty Then _
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(AccessKeyId)))

			' The secret is compared through its PlainText value. The default is built from an
			' empty plain text, so a new instance fails this check until a key is assigned.
			If SecretAccessKey.PlainText = String.Empty Then _
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(SecretAccessKey)))

			If BucketName = String.Empty Then _
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(BucketName)))
		End Sub

#End Region

	End Class

End Namespace
