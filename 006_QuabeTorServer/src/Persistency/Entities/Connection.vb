' Abstract base for connection entities that adds an indexed Name. After the workspace entity's
' own checks run through MyBase, it reports a message when Name is empty; subclasses such as the
' S3 connection call this first.
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
	''' <summary>Represents a connection type.</summary>
	Friend MustInherit Class Connection
		Inherits WorkspaceEntity

#Region "Public properties"

		<EntityProperty(EntityPropertyFeature.Indexed)>
		Friend Property Name As String = String.Empty

#End Region

#Region "Protected methods"

		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)

			If Name = String.Empty Then _
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Name)))
		End Sub

#End Region

	End Class

End Namespace
