' Keeps the persisted properties of a print action (content, printer, paper source and page
' range), while every overridden operation throws NotSupportedException. Validation, captioning,
' execution and both execution log entries therefore fail as soon as they are invoked on such an
' entity.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Printing

Namespace Persistency.Entities
	<Execution.Action(ActionHierarchyType.FullActionHierarchy)>
	Friend Class PrintContentAction
		Inherits Action

#Region "Public properties"

		<EntityProperty()>
		Friend Property ContentReference As New ContentReference

		<EntityProperty()>
		Friend Property PrinterName As Expression = Nothing

		<EntityProperty()>
		Friend Property UseCustomPaperSource As Boolean = False

		<EntityProperty()>
		Friend Property CustomPaperSourceName As Expression = Nothing

		<EntityProperty()>
		Friend Property RangeType As PrintRangeType = PrintRangeType.AllPages

		<EntityProperty()>
		Friend Property FromPageNumber As Expression = Nothing

		<EntityProperty()>
		Friend Property ToPageNumber As Expression = Nothing

#End Region

#Region "Protected methods"

		''' <summary>
		''' Unlike the other actions, validation throws instead of adding messages and never reaches
		''' the base class checks. A caller validating this entity gets an exception rather than a
		''' result.
		''' </summary>
		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			Throw New NotSupportedException($"No longer supported.")
		End Sub

#End Region

#Region "Internal methods"

		Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
			Throw New NotSupportedException($"No longer supported.")
		End Function

		''' <summary>
		''' Execution cannot succeed, and the exception reaches whatever runs the action.
		''' </summary>
		Friend Overrides Function ExecuteAction() As Boolean
			Throw New NotSupportedException($"No longer supported.")
		End Function

		Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
			Throw New NotSupportedException($"No longer supported.")
		End Function

		Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
			Throw New NotSupportedException($"No longer supported.")
		End Function

#End Region

	End Class

End Namespace
