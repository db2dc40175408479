Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  <Action(ActionHierarchyType.FullActionHierarchy)> Partial Class ConvertContentAction
    Inherits ReportDocumentCreatingAction

#Region "Attributes"

    <EntityProperty> Friend Property ContentReference As New ContentReference

    <EntityProperty> Friend Property NewReportDocumentName As String = String.Empty

    <EntityProperty> Friend Property NewReportDocumentTitle As Expression = Nothing

    ''' <summary>
    ''' PDF is the default target until another type is chosen.
    ''' </summary>
    <EntityProperty> Friend Property TargetFileType As FileType = FileType.AdobePdfDocument

    <EntityProperty> Friend Property FileTypeSettings As FileTypeSettings = Nothing

#End Region

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      'Make sure that there actually is a new report document specified.
      If NewReportDocumentName = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("NewReportDocumentName"))

      'Make sure that there actually is a new report document title specified.
      If ContentReference.ContentType <> ContentReference.ContentReferenceContentType.ReportDocument Then
        If NewReportDocumentTitle Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("NewReportDocumentTitle"))
      End If
    End Sub

    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), NewReportDocumentName, LocalizationSupporter.GetEnumValueCaption(TargetFileType))
    End Function

    Friend Overrides Function ExecuteAction() As Boolean
      Dim lContent() As Byte = Nothing
      Dim lFile As IO.MemoryFile = Nothing

      Dim lHasReportDocument As Boolean = False
      Dim lOriginReportDocument As ReportDocument = Nothing
      Dim lNewReportDocument As ReportDocument = Nothing

      'Parse all the files the actual object represents
      Dim lFiles = ContentReference.GetFiles

      ' Zero files and several files both fail here, so at least one file is always available
      ' below.
      If lFiles.Count <> 1 Then Throw New Exception("Only a single file can be converted using a Convert Content action.")

      lFile = lFiles.First()

      ' An origin document exists only for SingleFile content. Otherwise the origin fields fall
      ' back to ConversionOperation, Guid.Empty, an empty name and the configured expiration.
      If ContentReference.ContentType = ContentReference.ContentReferenceContentType.ReportDocument Then
        'Get the single report document using the given name
        lHasReportDocument = True
        lOriginReportDocument = TaskExecutionContext.Current.GetReportDocument(ContentReference.ContentName)
      End If

      ' Unsupported pairs fail here with a clear message, before any file is opened.
      If Not IoSupporter.GetSupportedOutputFileTypes(lFile.FileType).Contains(TargetFileType) Then
        Throw New Exception("A file of type '" & lFile.FileType.ToString & "' cannot be converted to file type '" & TargetFileType.ToString & "'.")
      End If

      ' Any source type or target without a branch leaves lContent Nothing and reaches the throw
      ' below. For example, HTML to a target that is neither HTML nor PDF ends there.
      Select Case lFile.FileType
        ' The output is always the PDF itself, whatever the target. Passwords are removed so the
        ' new document opens without the source password.
        Case FileType.AdobePdfDocument
          'Create the document based on the Adobe PDF file.
          Using lAdobePdfFile As New Io.AdobePdfDocument(lFile.Content, lFile.Password)
            'Remove the passwords.
            lAdobePdfFile.RemovePasswords()
            'Get the content of the document
            lContent = lAdobePdfFile.GetContent()
          End Using

        ' The image is decoded and then re-encoded in the target format, for example PNG to JPEG.
        Case FileType.BmpImage, FileType.PngImage, FileType.JpegImage
          'Create the document based on the image file.

          lContent = ImageSupporter.ConvertToBytes(ImageSupporter.ConvertToImage(lFile.Content), ImageSupporter.GetImageFormat(TargetFileType))

        ' CSV bytes are copied unchanged for any target. Clone gives a separate array, so the new
        ' document does not share a buffer with the source file.
        Case FileType.CsvFile

          'Create the document based on the CSV file.
          lContent = lFile.Content.Clone

        Case FileType.HtmlDocument
          'Create the document based on the HTML file.

          Select Case TargetFileType
            Case FileType.HtmlDocument
              'Create the document based on the HTML file.
              lContent = lFile.Content.Clone()
            Case FileType.AdobePdfDocument
              Throw New Exception("Files of type '" & FileType.HtmlDocument.ToString & "' cannot be converted to file type '" & FileType.AdobePdfDocument.ToString & "'.")
          End Select

        Case FileType.MicrosoftExcelWorkbook, FileType.MicrosoftExcelMacroEnabledWorkbook
          'Create the document based on the Microsoft Excel file.
          Using lMicrosoftExcelFile As New Io.MicrosoftExcelWorkbook(lFile.Content)
            'Get the content of the document
            lContent = lMicrosoftExcelFile.GetContent(TargetFileType)
          End Using

        Case FileType.MicrosoftPowerPointPresentation
          'Create the document based on the Microsoft PowerPoint file.
          Using lMicrosoftPowerPointFile As New Io.MicrosoftPowerPointPresentation(lFile.Content)
            'Get the content of the document
            lContent = lMicrosoftPowerPointFile.GetContent(TargetFileType)
          End Using

        Case FileType.MicrosoftWordDocument
          'Create the document based on the Microsoft Word file.
          Using lMicrosoftWordFile As New Io.MicrosoftWordDocument(lFile.Content)
            'Get the content of the document
            lContent = lMicrosoftWordFile.GetContent(TargetFileType)
          End Using

        Case FileType.XmlFile
          'Create the document based on the XML file.
          lContent = lFile.Content.Clone()

      End Select


      ' Nothing here means no branch produced output for this source and target pair.
      If lContent Is Nothing Then
        Throw New Exception("The conversion from file type '" & lFile.FileType.ToString & " to file type'" & TargetFileType.ToString & "' is not supported.")
      Else

        'Create the new report document.
        lNewReportDocument = New ReportDocument(TaskExecutionContext.Current.Task.Workspace,
                                                If(lHasReportDocument, lOriginReportDocument.Origin, ReportDocument.ReportDocumentOrigin.ConversionOperation),
                                                If(lHasReportDocument, lOriginReportDocument.OriginId, Guid.Empty),
                                                If(lHasReportDocument, lOriginReportDocument.OriginName, String.Empty),
                                                If(NewReportDocumentTitle Is Nothing, lOriginReportDocument.Title, NewReportDocumentTitle.EvaluateScalar(Of String)()),
                                                TargetFileType,
                                                lContent,
                                                If(lHasReportDocument, lOriginReportDocument.ParameterValues, New EntityList(Of EvaluatedParameterValue)),
                                                If(lHasReportDocument, lOriginReportDocument.ExpirationDateTimeUtc, ServerConfiguration.Read().GetEffectiveReportDocumentExpirationDateTimeUtc))

        'Set the file type settings
        If FileTypeSettings IsNot Nothing Then FileTypeSettings.Apply(lNewReportDocument)

        'Define the new report document
        TaskExecutionContext.Current.SetReportDocument(NewReportDocumentName, lNewReportDocument)

      End If

      Return True
    End Function

    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.ConvertingReportDocument.Message@]", {NewReportDocumentName, LocalizationSupporter.GetEnumValueCaption(TargetFileType)}, String.Empty, String.Empty)
    End Function
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedConvertingReportDocument.Message@]", {}, String.Empty, String.Empty)
    End Function

    Protected Overrides Function GetReportDocumentCreationMetaInformation() As ReportDocumentCreationMetaInformation
      ' Name and type must match what ExecuteAction stores, or the reported metadata would
      ' describe a different document.
      Return ReportDocumentCreationMetaInformation.FromNormal(NewReportDocumentName, TargetFileType)
    End Function
    Friend Overrides Function GetCreatedReportDocumentInformation(pHierarchy As ActionHierarchy) As CreatedReportDocumentInformation
      Return New CreatedReportDocumentInformation(NewReportDocumentName, TargetFileType)
    End Function

  End Class
End Namespace
