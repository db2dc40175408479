' Defines an action that splits a named report document into files of a target type and resolution
' and adds them to a named file collection in the current task execution. ExecuteAction records
' the produced file names in a value kept on the execution context. The finish log entry reads
' that value back, so it must run after ExecuteAction in the same context. The start and finish
' entries open and close one log group.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Utils

Namespace Persistency.Entities

	<[Action](ActionHierarchyType.FullActionHierarchy)>
	Friend Class SaveSplittedReportDocumentToFileCollectionAction
		Inherits Action

		<EntityProperty>
		Friend Property ReportDocumentName As String = String.Empty

		<EntityProperty>
		Friend Property FileCollectionName As String = String.Empty

		<EntityProperty>
		Friend Property TargetFileType As FileType = FileType.ZipFile

		<EntityProperty>
		Friend Property Dpi As Short = 300

		<EntityProperty>
		Friend Property OutputFileName As Expression = Nothing

		''' <summary>
		''' Backed by a fixed key on TaskExecutionContext.Current, not by the entity, so every
		''' instance of this action running in the same context shares one slot.
		''' </summary>
		Private Property CachedExecutionLogEntryAdditionalInformation As String
			Get
				Return CType(TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation"), String)
			End Get
			Set(value As String)
				TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
			End Set
		End Property

		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)
			If ReportDocumentName = String.Empty Then
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(ReportDocumentName)))
			End If
			If FileCollectionName = String.Empty Then
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(FileCollectionName)))
			End If
			If OutputFileName Is Nothing Then
				pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(OutputFileName)))
			End If
		End Sub

		Friend Overrides Function GetFormattedActionCaption() As LocalizableString
			Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), {ReportDocumentName, FileCollectionName})
		End Function

		Friend Overrides Function ExecuteAction() As Boolean
			Dim lFileCollection As Data.FileCollection = Nothing
			With TaskExecutionContext.Current
				lFileCollection = .GetFileCollection(FileCollectionName)

				' Resets the text before splitting, so names from an earlier run in the same
				' context are not carried over.
				Me.CachedExecutionLogEntryAdditionalInformation = "FILE NAMES:"
				For Each lSplittedReportDocument In .SplitReportDocument(ReportDocumentName, TargetFileType, Dpi, OutputFileName)
					lFileCollection.Files.Add(New MemoryFile(lSplittedReportDocument.PathOrName, lSplittedReportDocument.Content))
					' For two parts named a and b, the text becomes the header followed by a and
					' b, each on its own line; with no parts only the header remains.
					Me.CachedExecutionLogEntryAdditionalInformation &= Environment.NewLine & lSplittedReportDocument.PathOrName
				Next
			End With
			Return True
		End Function

		Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
			Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.SavingSplittedReportDocumentToFileCollection.Message@]", {ReportDocumentName, FileCollectionName}, String.Empty, String.Empty)
		End Function

		Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
			' Passes the collected file names as the additional information of the closing entry.
			Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedSavingSplittedReportDocumentToFileCollection.Message@]", New LocalizableString() {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)
		End Function

	End Class

End Namespace
