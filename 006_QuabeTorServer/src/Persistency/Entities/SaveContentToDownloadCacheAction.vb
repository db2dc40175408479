' Stores one file from a content reference in the HTTP download cache, under an ID and a title
' taken from two evaluated expressions. ExecuteAction evaluates both, writes a summary of them
' into the current task execution context and then caches the file. The finished log entry reads
' that summary back as its additional information, so it depends on ExecuteAction having run
' earlier in the same context.
Imports QuabeTor.Server.Exceptions
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.IO
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
	<Execution.Action(ActionHierarchyType.FullActionHierarchy)>
	Friend Class SaveContentToDownloadCacheAction
		Inherits Action

#Region "Public properties"

		<EntityProperty()>
		Friend Property ContentReference As New ContentReference

		<EntityProperty()>
		Friend Property FileName As Expression = Nothing

		<EntityProperty()>
		Friend Property DownloadId As Expression = Nothing

		''' <summary>
		''' Backed by the current task execution context under a fixed key rather than an instance
		''' field. The value written during execution is therefore what the finished log entry later
		''' sees.
		''' </summary>
		Private Property CachedExecutionLogEntryAdditionalInformation As String
			Get
				Return CStr(TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation"))
			End Get
			Set
				TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = Value
			End Set
		End Property

#End Region

#Region "Protected methods"

		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)

			If ContentReference Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(ContentReference)))
			If FileName Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(FileName)))
			If DownloadId Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(DownloadId)))
		End Sub

#End Region

#Region "Internal methods"

		Friend Overrides Function GetFormattedActionCaption() As LocalizableString
			Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"),
										 LocalizationSupporter.GetEnumValueCaption(ContentReference.ContentType),
										 ContentReference.ContentName)
		End Function

		Friend Overrides Function ExecuteAction() As Boolean
			Dim lDownloadId As String = String.Empty
			Dim lFileName As String = String.Empty
			Dim lDownloadReportDocument As ReportDocument = Nothing
			Dim lExecutionContext As TaskExecutionContext = TaskExecutionContext.Current

			lFileName = FileName.EvaluateScalar(Of String)()
			lDownloadId = DownloadId.EvaluateScalar(Of String)()

			' With ID "42" and file name "report.pdf", the summary reads DOWNLOAD ID, 42, FILE
			' NAME and report.pdf on four lines. The first assignment replaces any earlier value
			' and the second appends to it.
			CachedExecutionLogEntryAdditionalInformation =
				$"DOWNLOAD ID" & Environment.NewLine &
				$"{lDownloadId}" & Environment.NewLine

			CachedExecutionLogEntryAdditionalInformation &=
				$"FILE NAME" & Environment.NewLine &
				$"{lFileName}"

			' Only a single unnamed file is cached, and multiple named files raise an exception.
			' Any other structure matches no case, so nothing is cached but True is still
			' returned.
			Select Case ContentReference.GetContentStructure()
				Case ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
					' The cached document copies the first file's type and content and uses the
					' evaluated file name as its title.
					Dim lMemoryFile As MemoryFile = ContentReference.GetFiles.First
					lDownloadReportDocument = New ReportDocument()
					lDownloadReportDocument.FileType = lMemoryFile.FileType
					lDownloadReportDocument.Content = lMemoryFile.Content
					lDownloadReportDocument.Title = lFileName
					HttpDownloadCache.SetContent(lDownloadId, lDownloadReportDocument)
					lMemoryFile = Nothing

				Case ContentReference.ContentReferenceContentStructure.MultipleFilesWithName
					Throw New Exception("The download cache cannot contain multiple files per download.")
			End Select

			Return True
		End Function

#End Region

#Region "Logging"

		Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
			Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup,
										 Data.Notification.NotificationType.Information,
										 $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.SavingContentToDownloadCache.Message@]",
										 New LocalizableString() {ContentReference.ContentName},
										 String.Empty,
										 String.Empty)
		End Function

		''' <summary>
		''' CloseGroup pairs with the OpenGroup of the start entry. The additional information is
		''' the summary stored during ExecuteAction.
		''' </summary>
		Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
			Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
										 Data.Notification.NotificationType.Information,
										 $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedSavingContentToDownloadCache.Message@]",
										 New LocalizableString() {},
										 CachedExecutionLogEntryAdditionalInformation,
										 String.Empty)
		End Function

#End Region

	End Class

End Namespace
