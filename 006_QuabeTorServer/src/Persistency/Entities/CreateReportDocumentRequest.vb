' Turns a stored request for a report document into one executable task, optionally sending the
' document to a library and by e-mail. Validation requires both a specification and a recipient
' user. GetExecutionDutyGroups builds the task's action list in order: the custom actions, a
' create-report action, then an optional library action and an optional e-mail action. The later
' actions find the generated document through the shared content name "Report". If anything fails
' while the task is built, the method still returns one duty group, which carries the exception
' and an Exception continuation instead of Execute.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class CreateReportDocumentRequest
    Inherits Request

    ''' <summary>
    ''' Same text the task names built in GetExecutionDutyGroups begin with.
    ''' </summary>
    Friend Const ReportDocumentRequestPrefix As String = "Report Document Request ("

#Region "Properties"

    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property Specification As CreateReportDocumentSpecification = Nothing

    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property ReportDocument As ReportDocument = Nothing

    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property RecipientUser As User = Nothing

    <EntityProperty()>
    Friend Property AddToLibrary As Boolean = False

    <EntityProperty()>
    Friend Property SendByEMail As Boolean = False

    ''' <summary>
    ''' When this array is non-empty, its addresses become the e-mail recipients instead of
    ''' RecipientUser.
    ''' </summary>
    <EntityProperty()>
    Friend Property EMailAddresses As String() = New String() {}

    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property CustomEMailMessageSubject As Expression = Nothing

    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property CustomEMailMessageBody As Expression = Nothing

    ''' <summary>
    ''' When True, the HTML report document itself becomes the e-mail body, and
    ''' CustomEMailMessageBody is not used.
    ''' </summary>
    <EntityProperty()>
    Friend Property UseReportDocumentAsEMailMessageBody As Boolean = False

    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property CustomFilters As DatasourceFilterCollection = Nothing

    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property CustomVariableValues As DatasourceVariableValueCollection = Nothing

    ''' <summary>
    ''' These actions are put ahead of the generated actions in the task's action list.
    ''' </summary>
    <ChildEntityList()>
    Friend ReadOnly Property CustomActions As New EntityList(Of Action)

#End Region

#Region "Methods"

#Region "Validation"
    ''' <summary>
    ''' Base rules are collected first, then both references GetExecutionDutyGroups depends on are
    ''' required to be non-empty.
    ''' </summary>
    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If Me.Specification Is Nothing Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Specification)))
      If Me.RecipientUser Is Nothing Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.RecipientUser)))

    End Sub
#End Region

    ''' <summary>
    ''' Returns exactly one group holding one duty, whether building the task succeeds or fails.
    ''' </summary>
    Friend Overrides Function GetExecutionDutyGroups() As IEnumerable(Of ExecutionDutyGroup)

      ' Built before the Try, so a missing RecipientUser throws to the caller instead of producing
      ' an exception duty.
      Dim languageDictionary As New LanguageDictionary(Me.RecipientUser.Language)

      Try
        'prepare the task
        Dim requestTask = New Task
        With requestTask
          ' Matches the exact runtime type only; any other specification type leaves the task name
          ' unset.
          Select Case Me.Specification.GetType
            Case GetType(CreateReportDocumentFromReportSpecification)
              .Name = $"Report Document Request ({NameOf(CreateReportDocumentFromReportSpecification.Report)}: {Me.Specification.CastAs(Of CreateReportDocumentFromReportSpecification)().Report.Name})"
            Case GetType(CreateReportDocumentFromDatasourceObjectSpecification)
              .Name = $"Report Document Request (Datasource: {Me.Specification.CastAs(Of CreateReportDocumentFromDatasourceObjectSpecification)().DatasourceObject.Datasource.Name}, Object: {Me.Specification.CastAs(Of CreateReportDocumentFromDatasourceObjectSpecification)().DatasourceObject.ObjectId})"
          End Select
          .Workspace = Me.Specification.GetWorkspace()

          Dim parameterValues As New EntityList(Of ParameterValue)
          ' Only report-based specifications carry parameter values; for a datasource-object
          ' specification the list stays empty, so the e-mail body later uses the phrase without
          ' parameters.
          If Me.Specification.GetType = GetType(CreateReportDocumentFromReportSpecification) Then
            parameterValues = Me.Specification.CastAs(Of CreateReportDocumentFromReportSpecification)().ParameterValues
          End If

          Dim evaluatedParameterValues = parameterValues.ToEvaluatedParameterValues()

#Region "Initiate custom actions"
          .Actions.AddRange(Me.CustomActions)
#End Region

#Region "Create report action"
          ' The create-report action always follows the custom actions and precedes the
          ' distribution and e-mail actions that consume its output.
          .Actions.Add(New CreateReportDocumentAction)
          With .Actions.Last.CastAs(Of CreateReportDocumentAction)
            ' The preparation actions below are added to the object returned by GetClone, not to
            ' Me.Specification.
            .Specification = DirectCast(Specification.GetClone(), CreateReportDocumentSpecification)
            ' The content name "Report" must match the name used by the library action, the e-mail
            ' body, the attachment and every title portion below.
            .ReportDocumentName = "Report"

            ' Add filters
            If CustomFilters Is Nothing = False Then
              ' Filter preparation actions are appended before variable-value ones, so they come
              ' first in the list.
              .Specification.CustomPreparationActions.AddRange(CustomFilters.GetPreparationActions)
            End If

            ' Add variable values
            If CustomVariableValues Is Nothing = False Then
              ' Variable-value preparation actions follow the filter actions appended above.
              .Specification.CustomPreparationActions.AddRange(CustomVariableValues.GetPreparationActions)
            End If

          End With
#End Region

#Region "Create distribute to library action"
          If Me.AddToLibrary Then

            .Actions.Add(New DistributeReportDocumentToLibraryAction)
            With .Actions.Last.CastAs(Of DistributeReportDocumentToLibraryAction)
              .ReportDocumentName = "Report"
              .RecipientsReferences.Add(New LibraryReportDocumentRecipientsReference)
              With .RecipientsReferences.Last
                .Selector = LibraryReportDocumentRecipientsReference.LibraryReportDocumentRecipientsReferenceSelector.SelectedUsersOrUserGroups
                .UserContainers.Add(Me.RecipientUser)
              End With
            End With
          End If
#End Region

#Region "Create send e-mail action"
          If Me.SendByEMail Then
            ' If the user has no e-mail address and no explicit addresses are given, no e-mail
            ' action is added, even though SendByEMail is set.
            If Me.RecipientUser.EMailAddress <> String.Empty OrElse Me.EMailAddresses.Length > 0 Then
              .Actions.Add(New SendEMailAction)
              With .Actions.Last.CastAs(Of SendEMailAction)

                ' E-mail server
                .EMailServer = EMailServer.GetDefault(requestTask.Workspace)

                ' Email body
                If Me.UseReportDocumentAsEMailMessageBody = False Then
                  ' With the default body, evaluated parameter values are rendered as HTML and
                  ' appended after the localized phrase.
                  .BodyType = SendEMailAction.SendEMailActionBodyType.Expression

                  If Me.CustomEMailMessageBody Is Nothing Then

                    If evaluatedParameterValues.Count <> 0 Then

                      ' Each parameter becomes a nested blockquote, with its encoded name and its
                      ' values joined by line breaks; for example, Region with North and South
                      ' gives
                      ' <br><blockquote><b>Region</b><br><blockquote>North<br>South</blockquote></blockquote>.
                      Dim parameters As New System.Text.StringBuilder
                      For Each pair In evaluatedParameterValues
                        parameters.Append("<br><blockquote>")
                        parameters.Append($"<b>{System.Net.WebUtility.HtmlEncode(pair.ParameterName)}</b><br>")
                        parameters.Append("<blockquote>")
                        parameters.Append(String.Join("<br>", pair.Value.Select(Function(v) System.Net.WebUtility.HtmlEncode(Convert.ToString(v)))))
                        parameters.Append("</blockquote>")
                        parameters.Append("</blockquote>")
                      Next
                      Dim parametersString As String = parameters.ToString()
                      parameters = Nothing
                      ' The localized phrase holds the {{DocumentTitle}} placeholder; the combined
                      ' text becomes a literal, and the Replace expression swaps the placeholder
                      ' for the generated document's title when the e-mail is evaluated.
                      .BodyExpression = Expression.FromCode($"Replace({Expression.GetLiteral(languageDictionary.LocalizeNonHtmlEncoded("[@Core.Entity.CreateReportDocumentRequest.Phrase.DefaultEMailBody.WithParameters@]", "{{DocumentTitle}}") & parametersString)}, {Expression.GetLiteral("{{DocumentTitle}}")}, {New ReportDocumentTitleExpressionPortion("Report").ToCode})")

                    Else

                      ' Same placeholder replacement as above, using the phrase without a
                      ' parameter list.
                      .BodyExpression = Expression.FromCode($"Replace({Expression.GetLiteral(languageDictionary.LocalizeNonHtmlEncoded("[@Core.Entity.CreateReportDocumentRequest.Phrase.DefaultEMailBody.WithoutParameters@]", "{{DocumentTitle}}"))}, {Expression.GetLiteral("{{DocumentTitle}}")}, {New ReportDocumentTitleExpressionPortion("Report").ToCode})")

                    End If
                  Else
                    .BodyExpression = Me.CustomEMailMessageBody
                  End If
                Else
                  ' The body comes from the same "Report" content the create action produces.
                  .BodyType = SendEMailAction.SendEMailActionBodyType.HtmlReportDocument
                  .BodyReportDocumentName = "Report"
                End If

                ' Email message subject
                If Me.CustomEMailMessageSubject Is Nothing Then
                  ' The default subject uses the same {{DocumentTitle}} replacement, but through
                  ' Localize rather than LocalizeNonHtmlEncoded.
                  .Subject = Expression.FromCode($"Replace({Expression.GetLiteral(languageDictionary.Localize("[@Core.Entity.CreateReportDocumentRequest.Phrase.DefaultEMailSubject@]", "{{DocumentTitle}}"))}, {Expression.GetLiteral("{{DocumentTitle}}")}, {New ReportDocumentTitleExpressionPortion("Report").ToCode})")
                Else
                  .Subject = Me.CustomEMailMessageSubject
                End If

                'add the report document as attachment
                .AttachmentSpecifications.Add(New EMailMessageAttachmentSpecification)
                ' The generated document is attached regardless of the body type, and the
                ' attachment is named after the document's title.
                With .AttachmentSpecifications.Last.CastAs(Of EMailMessageAttachmentSpecification)
                  .ContentReference = New ContentReference
                  With .ContentReference
                    .ContentName = "Report"
                    .ContentType = ContentReference.ContentReferenceContentType.ReportDocument
                  End With
                  .Name = Expression.FromPortions({New ReportDocumentTitleExpressionPortion("Report")})
                End With

                ' Email address(es)
                If Me.EMailAddresses.Length > 0 Then
                  ' Each address gets its own To reference holding a constant expression;
                  ' RecipientUser is not added in this branch.
                  For Each mailAddress In Me.EMailAddresses
                    .RecipientsReferences.Add(New EMailMessageRecipientsReference)
                    With .RecipientsReferences.Last.CastAs(Of EMailMessageRecipientsReference)
                      .Type = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceType.ToRecipients
                      .Selector = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceSelector.ExpressionReturningEMailAddresses
                      .Expression = Expression.FromConstant(mailAddress)
                    End With
                  Next
                Else
                  ' Falls back to RecipientUser, which the guard above allows only when that user
                  ' has a non-empty address.
                  .RecipientsReferences.Add(New EMailMessageRecipientsReference)
                  With .RecipientsReferences.Last.CastAs(Of EMailMessageRecipientsReference)
                    .Type = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceType.ToRecipients
                    .Selector = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceSelector.SelectedUsersOrUserGroups
                    .UserContainers.Add(Me.RecipientUser)
                  End With
                End If
              End With
            End If
          End If
#End Region

        End With

        ' The group is keyed by the request Id, and the duty receives an empty evaluated-parameter
        ' array.
        Return {New ExecutionDutyGroup(Me.Id.ToString, {New RequestedTaskExecutionDuty(requestTask, Me, New EvaluatedParameterValue() {}, ExecutionDuty.ExecutionDutyContinuationType.Execute, Nothing)})}

      Catch ex As Exception
        ' The catch path needs a non-null Specification too, otherwise it throws while building
        ' the fallback task.
        Return {New ExecutionDutyGroup(Me.Id.ToString, {New RequestedTaskExecutionDuty(Task.Create(Me.Specification.GetWorkspace), Me, New EvaluatedParameterValue() {}, ExecutionDuty.ExecutionDutyContinuationType.Exception, ex)})}
      End Try

    End Function

#End Region

  End Class
End Namespace
