' Builds an e-mail from evaluated expressions, a report document or a PNG report document, sends
' it through the configured e-mail server, and then records tracking entries for each distinct
' recipient. Validation requires the properties that ExecuteAction later reads without null
' checks, such as the server, the subject and the body source that matches BodyType. ExecuteAction
' stores a text summary of recipients and headers in the task execution context under a fixed key,
' and the finished log entry reads it back from that key. The class also follows report document
' renames for its body document name.
Option Explicit On
Option Strict On
Option Infer Off

Imports QuabeTor.Server.Communication
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation


Namespace Persistency.Entities
<Execution.Action(New Execution.ActionHierarchyType() {Execution.ActionHierarchyType.FullActionHierarchy})>
Friend Class SendEMailAction
  Inherits Action
  Implements IReportDocumentConsumer

#Region "Constructors"

  ''' <summary>
  ''' Defaults to an expression body with no custom sender addresses, so nothing is sent when there
  ''' are no attachments. The three child lists start empty, and their read-only properties are
  ''' backed by the fields assigned here.
  ''' </summary>
  Public Sub New()
    Me.EMailServer = Nothing
    Me.UseCustomSenderAndReplyToEMailAddresses = False
    Me.CustomSenderEMailAddress = Nothing
    Me.CustomReplyToEMailAddress = Nothing
    Me.SendEMailEvenIfThereAreNoAttachments = False
    Me.Subject = Nothing
    Me.BodyType = SendEMailActionBodyType.Expression
    Me.BodyExpression = Nothing
    ' Starts as String.Empty, not Nothing, because validation tests the name with an equality
    ' comparison against String.Empty.
    Me.BodyReportDocumentName = String.Empty
    _AttachmentSpecifications = New EntityList(Of EMailMessageAttachmentSpecification)
    _RecipientsReferences = New EntityList(Of EMailMessageRecipientsReference)
    _CustomEMailMessageHeaders = New EntityList(Of CustomEMailMessageHeader)
  End Sub

#End Region

#Region "Properties"

  <EntityProperty>
  Friend Property EMailServer As EMailServer

  <EntityProperty>
  Friend Property UseCustomSenderAndReplyToEMailAddresses As Boolean

  <EntityProperty>
  Friend Property CustomSenderEMailAddress As Expression

  <EntityProperty>
  Friend Property CustomReplyToEMailAddress As Expression

  <EntityProperty>
  Friend Property SendEMailEvenIfThereAreNoAttachments As Boolean

  <EntityProperty>
  Friend Property Subject As Expression

  <EntityProperty>
  Friend Property BodyType As SendEMailActionBodyType

  <EntityProperty>
  Friend Property BodyExpression As Expression

  <EntityProperty>
  Friend Property BodyReportDocumentName As String

  <ChildEntityList>
  Friend ReadOnly Property AttachmentSpecifications As EntityList(Of EMailMessageAttachmentSpecification)

  <ChildEntityList>
  Friend ReadOnly Property RecipientsReferences As EntityList(Of EMailMessageRecipientsReference)

  <ChildEntityList>
  Friend ReadOnly Property CustomEMailMessageHeaders As EntityList(Of CustomEMailMessageHeader)

#End Region

#Region "Private Properties"

  ''' <summary>
  ''' Kept in the current TaskExecutionContext rather than in a field, so the value belongs to the
  ''' running execution and not to the persisted entity. ExecuteAction writes it once, before
  ''' sending, and CreateFinishedExecutionLogEntry reads it.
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

#Region "Protected Methods"

  ''' <summary>
  ''' Adds one message per missing or conflicting setting after the base class checks. It never
  ''' stops at the first problem, so several messages can come from one call.
  ''' </summary>
  Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
    MyBase.CollectValidationMessages(pResult)

    If (Me.EMailServer Is Nothing) Then _
      pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("EMailServer"))

    ' Only checked when a server is set. A missing server is already reported above, and calling
    ' SupportsSenderAndReplyToEMailAddresses on it would fail.
    If (Me.EMailServer IsNot Nothing AndAlso Not Me.EMailServer.SupportsSenderAndReplyToEMailAddresses() AndAlso Me.UseCustomSenderAndReplyToEMailAddresses) Then _
      pResult.AddValidationMessage(CreateEMailServerDoesNotSupportSenderAndReplyToEMailAddressesValidationMessage())

    ' Both addresses are required together. They are only evaluated when this flag is set, so they
    ' may stay empty otherwise.
    If (Me.UseCustomSenderAndReplyToEMailAddresses) Then
      If (Me.CustomSenderEMailAddress Is Nothing) Then _
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("CustomSenderEMailAddress"))

      If (Me.CustomReplyToEMailAddress Is Nothing) Then _
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("CustomReplyToEMailAddress"))
    End If

    If (Me.Subject Is Nothing) Then _
      pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Subject"))

    ' Only the body source that BodyType selects is required. The HTML and PNG modes both read the
    ' report document named in BodyReportDocumentName.
    Select Case (Me.BodyType)

      Case SendEMailActionBodyType.Expression
        If (Me.BodyExpression Is Nothing) Then
          pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("BodyExpression"))
        End If

      Case SendEMailActionBodyType.HtmlReportDocument, SendEMailActionBodyType.PngImage
        ' In Visual Basic, a Nothing string equals String.Empty in this comparison, so a name of
        ' Nothing is also reported.
        If (Me.BodyReportDocumentName = String.Empty) Then
          pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("BodyReportDocumentName"))
        End If
    End Select

  End Sub

#End Region

#Region "Private Methods"

  ''' <summary>
  ''' Creates a localizable message keyed by a resource phrase with no format arguments, attached to
  ''' this entity.
  ''' </summary>
  Protected Function CreateEMailServerDoesNotSupportSenderAndReplyToEMailAddressesValidationMessage() As EntityValidationMessage
    Return New EntityValidationMessage(Me, New LocalizableString("[@Core.Entity.SendEMailAction.ValidationMessage.EMailServerDoesNotSupportSenderAndReplyEMailAddresses@]", New LocalizableString() {}))
  End Function

#End Region

#Region "Friend Methods"

  Friend Overrides Function GetFormattedActionCaption() As LocalizableString
    Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, "Action"), New LocalizableString() {})
  End Function

  ''' <summary>
  ''' Evaluates every expression, gathers attachments and recipients, and returns False without
  ''' sending when there are no attachments and SendEMailEvenIfThereAreNoAttachments is off.
  ''' Otherwise it sends, tracks the sent report documents per distinct recipient, and returns True.
  ''' A body document of the wrong file type raises an exception before anything is sent.
  ''' </summary>
  Friend Overrides Function ExecuteAction() As Boolean
    ' INITIALIZATION || INPUT VALIDATION

    Dim mailMessage As EMailMessage
    Dim executionLogEntryAdditionalInformationBuilder As System.Text.StringBuilder
    Dim trackedEMailAddresses As List(Of String)
    Dim bodyReportDocument As ReportDocument
    Dim pngImageBodyReportDocument As ReportDocument
    Dim fullImage As System.Drawing.Image
    Dim convertedImage As System.Drawing.Image
    Dim remainingHeight As Integer
    Dim extractedHeight As Integer
    Dim topOfNextPart As Integer

    mailMessage = Nothing
    executionLogEntryAdditionalInformationBuilder = Nothing
    trackedEMailAddresses = New List(Of String)
    bodyReportDocument = Nothing
    pngImageBodyReportDocument = Nothing
    fullImage = Nothing
    convertedImage = Nothing
    remainingHeight = 0
    extractedHeight = 0
    topOfNextPart = 0

    ' EXECUTION

    mailMessage = New EMailMessage
    ' Subject is evaluated without a null check, so this relies on validation having required it.
    mailMessage.Subject = Me.Subject.EvaluateScalar(Of String)()

    If (Me.UseCustomSenderAndReplyToEMailAddresses) Then
      mailMessage.SenderEMailAddress = Me.CustomSenderEMailAddress.EvaluateScalar(Of String)()
      mailMessage.ReplyToEMailAddress = Me.CustomReplyToEMailAddress.EvaluateScalar(Of String)()
    End If

    ' Each specification may add zero or more attachments. The total count decides the skip check
    ' further down.
    For Each attachmentSpecification As EMailMessageAttachmentSpecification In Me.AttachmentSpecifications
      mailMessage.Attachments.AddRange(attachmentSpecification.GetAttachments())
    Next

    Select Case Me.BodyType
      Case SendEMailActionBodyType.Expression
        mailMessage.BodyIsHtml = True
        mailMessage.Body = Me.BodyExpression.EvaluateScalar(Of String)()

      Case SendEMailActionBodyType.HtmlReportDocument
        bodyReportDocument = TaskExecutionContext.Current.GetReportDocument(Me.BodyReportDocumentName)
        ' The type check happens before decoding, so a PNG document cannot be read as HTML text.
        If (bodyReportDocument.FileType <> FileType.HtmlDocument) Then _
          Throw New Exception("The report document used as an e-mail body must be of file type '" & FileType.HtmlDocument.ToString() & "'.")
        mailMessage.BodyIsHtml = True
        ' The document bytes are decoded as UTF-8 and used as the HTML body unchanged.
        mailMessage.Body = System.Text.Encoding.UTF8.GetString(bodyReportDocument.Content)
        bodyReportDocument = Nothing

      Case SendEMailActionBodyType.PngImage
        pngImageBodyReportDocument = TaskExecutionContext.Current.GetReportDocument(Me.BodyReportDocumentName)
        If (pngImageBodyReportDocument.FileType <> FileType.PngImage) Then _
          Throw New Exception("The report document used as an e-mail body must be of file type '" & FileType.PngImage.ToString() & "'.")
        mailMessage.BodyIsHtml = True
        ' The PNG is cut into horizontal strips at most 100 pixels high. Each strip is embedded as
        ' a base64 image source, and the block display with zero margin stacks the strips without
        ' gaps. For example, a 250-pixel-high image gives strips of 100, 100 and 50 pixels,
        ' starting at rows 0, 100 and 200.
        Using stream As New System.IO.MemoryStream(pngImageBodyReportDocument.Content)
          fullImage = System.Drawing.Image.FromStream(stream)
          mailMessage.Body = "<html><body>"
          remainingHeight = fullImage.Height
          topOfNextPart = 0
          ' The loop ends exactly at zero because extractedHeight never exceeds remainingHeight.
          ' An image of height zero leaves a body with only the html and body tags.
          Do While (remainingHeight <> 0)
            extractedHeight = Math.Min(100, remainingHeight)
            convertedImage = New System.Drawing.Bitmap(fullImage.Width, extractedHeight)
            Using graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(convertedImage)
              ' Drawing at a negative vertical offset shifts the full image up by topOfNextPart
              ' rows. The strip bitmap then holds rows topOfNextPart onward, and anything below
              ' its height is clipped.
              graphics.DrawImage(fullImage, 0, topOfNextPart * -1)
            End Using
            mailMessage.Body = mailMessage.Body & "<img width='" & convertedImage.Width.ToString() & "px' height='" & convertedImage.Height.ToString() & "' style='margin:0;display:block;' src='" & Web.HtmlSupporter.ConvertToBase64ImageSource(convertedImage) & "'></img>"
            convertedImage.Dispose()
            remainingHeight = remainingHeight - extractedHeight
            topOfNextPart = topOfNextPart + extractedHeight
          Loop
          mailMessage.Body = mailMessage.Body & "</body></html>"
          fullImage.Dispose()
        End Using
        pngImageBodyReportDocument = Nothing

    End Select

    ' Each reference is routed by its type to To, Cc or Bcc. A reference of any other type adds no
    ' addresses.
    For Each recipientsReference As EMailMessageRecipientsReference In Me.RecipientsReferences
      Select Case recipientsReference.Type
        Case EMailMessageRecipientsReference.EMailMessageRecipientsReferenceType.ToRecipients
          mailMessage.ToEMailAddresses.AddRange(recipientsReference.GetEMailAddresses())
        Case EMailMessageRecipientsReference.EMailMessageRecipientsReferenceType.CcRecipients
          mailMessage.CcEmailAddresses.AddRange(recipientsReference.GetEMailAddresses())
        Case EMailMessageRecipientsReference.EMailMessageRecipientsReferenceType.BccRecipients
          mailMessage.BccEMailAddresses.AddRange(recipientsReference.GetEMailAddresses())
      End Select
    Next

    ' Builds one list of distinct addresses across To, Cc and Bcc, in order of first appearance.
    ' List.Contains compares case-sensitively, so "A@x" and "a@x" are both kept. An address listed
    ' in both To and Bcc is tracked once.
    For Each toEMailAddress As String In mailMessage.ToEMailAddresses
      If (Not trackedEMailAddresses.Contains(toEMailAddress)) Then _
        trackedEMailAddresses.Add(toEMailAddress)
    Next

    For Each ccEMailAddress As String In mailMessage.CcEmailAddresses
      If (Not trackedEMailAddresses.Contains(ccEMailAddress)) Then _
        trackedEMailAddresses.Add(ccEMailAddress)
    Next

    For Each bccEMailAddress As String In mailMessage.BccEMailAddresses
      If (Not trackedEMailAddresses.Contains(bccEMailAddress)) Then _
        trackedEMailAddresses.Add(bccEMailAddress)
    Next

    ' Header names and values are both expressions, evaluated in list order and assigned by the
    ' evaluated name.
    For Each headerDefinition As CustomEMailMessageHeader In Me.CustomEMailMessageHeaders
      mailMessage.CustomHeaders(headerDefinition.Name.EvaluateScalar(Of String)()) = headerDefinition.Value.EvaluateScalar(Of String)()
    Next

    ' This check runs after all expressions have been evaluated, so evaluation errors still
    ' surface when the message would be skipped. Only the warning entry is logged in that case.
    If (mailMessage.Attachments.Count = 0 AndAlso Not Me.SendEMailEvenIfThereAreNoAttachments) Then
      TaskExecutionContext.Current.Log.AppendEntry(Me.CreateNoEMailWasSentBecauseThereAreNoAttachmentsExecutionLogEntry())
      Return False
    End If

    ' The summary always contains the TO section, even when it is empty. The Cc, Bcc and header
    ' sections appear only when they are non-empty, each preceded by a blank line.
    executionLogEntryAdditionalInformationBuilder = New System.Text.StringBuilder()

    executionLogEntryAdditionalInformationBuilder.AppendLine("TO RECIPIENTS:")
    For Each toEMailAddress As String In mailMessage.ToEMailAddresses
      executionLogEntryAdditionalInformationBuilder.AppendLine("  " & toEMailAddress)
    Next

    If (mailMessage.CcEmailAddresses.Count > 0) Then
      executionLogEntryAdditionalInformationBuilder.AppendLine()
      executionLogEntryAdditionalInformationBuilder.AppendLine("CC RECIPIENTS:")
      For Each ccEMailAddress As String In mailMessage.CcEmailAddresses
        executionLogEntryAdditionalInformationBuilder.AppendLine("  " & ccEMailAddress)
      Next
    End If

    If (mailMessage.BccEMailAddresses.Count > 0) Then
      executionLogEntryAdditionalInformationBuilder.AppendLine()
      executionLogEntryAdditionalInformationBuilder.AppendLine("BCC RECIPIENTS:")
      For Each bccEMailAddress As String In mailMessage.BccEMailAddresses
        executionLogEntryAdditionalInformationBuilder.AppendLine("  " & bccEMailAddress)
      Next
    End If

    If (mailMessage.CustomHeaders.Count > 0) Then
      executionLogEntryAdditionalInformationBuilder.AppendLine()
      executionLogEntryAdditionalInformationBuilder.AppendLine("CUSTOM HEADERS:")
      For Each customHeader As KeyValuePair(Of String, String) In mailMessage.CustomHeaders
        executionLogEntryAdditionalInformationBuilder.AppendLine("  " & customHeader.Key & "=" & customHeader.Value)
      Next
    End If

    ' Stored before SendMessage, so the summary is already in the context if sending throws.
    Me.CachedExecutionLogEntryAdditionalInformation = executionLogEntryAdditionalInformationBuilder.ToString()

    Me.EMailServer.SendMessage(mailMessage)

    ' Tracking runs only after a successful send. Each attachment specification's condition is
    ' evaluated again here, and only report-document content is tracked, once per distinct
    ' recipient.
    For Each attachmentSpecification As EMailMessageAttachmentSpecification In Me.AttachmentSpecifications
      If (TaskExecutionContext.Current.EvaluateCondition(attachmentSpecification.Condition)) Then
        Select Case attachmentSpecification.ContentReference.ContentType
          Case ContentReference.ContentReferenceContentType.ReportDocument
            bodyReportDocument = TaskExecutionContext.Current.GetReportDocument(attachmentSpecification.ContentReference.ContentName)
            For Each recipient As String In trackedEMailAddresses
              TaskExecutionContext.Current.TrackEMail(recipient, bodyReportDocument, TaskExecutionContext.Current.Task.Id, TaskExecutionContext.Current.Task.Workspace.Id, mailMessage.Subject)
            Next
        End Select
      End If
    Next

    ' The HTML and PNG body documents are tracked like attachments. An expression body has no
    ' document and is not tracked.
    If (Me.BodyType = SendEMailActionBodyType.HtmlReportDocument) Then
      For Each recipientEMailAddress As String In trackedEMailAddresses
        TaskExecutionContext.Current.TrackEMail(recipientEMailAddress, TaskExecutionContext.Current.GetReportDocument(Me.BodyReportDocumentName), TaskExecutionContext.Current.Task.Id, TaskExecutionContext.Current.Task.Workspace.Id, mailMessage.Subject)
      Next
    End If

    If (Me.BodyType = SendEMailActionBodyType.PngImage) Then
      For Each recipientEMailAddress As String In trackedEMailAddresses
        TaskExecutionContext.Current.TrackEMail(recipientEMailAddress, TaskExecutionContext.Current.GetReportDocument(Me.BodyReportDocumentName), TaskExecutionContext.Current.Task.Id, TaskExecutionContext.Current.Task.Workspace.Id, mailMessage.Subject)
      Next
    End If

    Return True
  End Function

  ''' <summary>
  ''' Opens a log group that CreateFinishedExecutionLogEntry closes.
  ''' </summary>
  Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.SendingEMail.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
  End Function

  ''' <summary>
  ''' Carries the recipient and header summary that ExecuteAction cached as additional information.
  ''' </summary>
  Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedSendingEMail.Message@]", New LocalizableString() {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)
  End Function

  ''' <summary>
  ''' A warning that keeps the current indent, so it sits inside the group opened by the start
  ''' entry.
  ''' </summary>
  Private Function CreateNoEMailWasSentBecauseThereAreNoAttachmentsExecutionLogEntry() As ExecutionLogEntry
    Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.KeepCurrent, Data.Notification.NotificationType.Warning, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.NoEMailWasSentBecauseThereAreNoAttachments.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
  End Function

#End Region

#Region "IReportDocumentConsumer Interface Implementation"

  ''' <summary>
  ''' The name is updated only while BodyType uses a body document. In expression mode, a stored
  ''' name is left as it is. Attachment content names are not handled here.
  ''' </summary>
  Private Sub psNotifyReportDocumentNameChanged(pOldName As String, pNewName As String) Implements IReportDocumentConsumer.NotifyReportDocumentNameChanged
    If (Me.BodyType = SendEMailActionBodyType.HtmlReportDocument OrElse Me.BodyType = SendEMailActionBodyType.PngImage) Then
      If (Me.BodyReportDocumentName = pOldName) Then _
        Me.BodyReportDocumentName = pNewName
    End If
  End Sub

#End Region

#Region "SendEMailAction Enumerations"

  ''' <summary>
  ''' Byte-backed values. The validation and the execution both branch on all three values.
  ''' </summary>
  Friend Enum SendEMailActionBodyType As Byte
    Expression = 0
    HtmlReportDocument = 1
    PngImage = 2
  End Enum

#End Region

End Class
End Namespace
