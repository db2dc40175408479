' Turns a stored request for report documents into one execution duty group that holds a single
' generated task. GetExecutionDutyGroups builds the task's actions in order: the custom actions,
' then the filter and variable preparation actions, then either one report document or a cycle
' over a datasource field that adds one document per value to a named file collection, and finally
' an optional e-mail action. BuildSendEMailAction is called only from there. It reads the same
' PerformCycle, FeedParameterWithCycleValue, CycleParameterName and ZipFileName properties, so the
' body, subject and attachment match the branch that was taken. Actions find each other's output
' through the fixed names "ReportDocument", "Report Document Collection" and "CurrentCycleValue",
' so these strings must stay identical in both methods. A failure while building does not throw;
' it is returned as a duty that carries the exception.
Imports System.Text
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Entities.Task
Imports QuabeTor.Server.Persistency.Model


Namespace Persistency.Entities

  ''' <summary>
  ''' Defines an internal request issued from within QuabeTor, or via the internal API, to create a report doc
  ''' </summary>
  Friend Class CreateReportDocumentsRequest
    Inherits Request

    Friend Const ReportDocumentRequestPrefix As String = "Report Document Request ("

    'Contains the Language in which the document will be created
    <EntityProperty()>
    Friend Property Language As Language = Nothing

    ''' <summary>
    ''' Contains the specification to create the report document(s) from
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property Specification() As CreateReportDocumentFromReportSpecification = Nothing

    ''' <summary>
    ''' When true, one document is created per value of CycleField and collected, instead of a
    ''' single document. This also switches the e-mail body, subject and attachment to their
    ''' collection variants.
    ''' </summary>
    <EntityProperty()>
    Friend Property PerformCycle() As Boolean = False

    ''' <summary>
    ''' Read only when PerformCycle is true, and then it must be set, because GetCopy is called on
    ''' it unconditionally.
    ''' </summary>
    <EntityProperty()>
    Friend Property CycleField() As DatasourceFieldReference = Nothing

    ''' <summary>
    ''' When cycling, adds a parameter named CycleParameterName to each iteration's specification,
    ''' fed with the current cycle value. That parameter is then left out of the parameter list in
    ''' the e-mail.
    ''' </summary>
    <EntityProperty()>
    Friend Property FeedParameterWithCycleValue() As Boolean = False

    <EntityProperty()>
    Friend Property CycleParameterName As String = String.Empty

    ''' <summary>
    ''' Becomes the constant attachment name of the zipped collection when cycling and sending by
    ''' e-mail.
    ''' </summary>
    <EntityProperty()>
    Friend Property ZipFileName() As String = String.Empty


    <EntityProperty()>
    Friend Property SendByEMail() As Boolean = False

    ''' <summary>
    ''' Each entry becomes its own To-recipients reference on the e-mail action; an empty array adds
    ''' no recipients.
    ''' </summary>
    <EntityProperty()>
    Friend Property EMailAddresses() As String() = New String() {}

    ''' <summary>
    ''' When set, replaces the localized default subject entirely.
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property CustomEMailMessageSubject() As Expression = Nothing

    ''' <summary>
    ''' When set, replaces the localized default body, including the generated parameter list.
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property CustomEMailMessageBody() As Expression = Nothing


    ''' <summary>
    ''' Nothing means no filter preparation actions; otherwise they run after CustomActions and
    ''' before any document is created.
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property CustomFilters() As DatasourceFilterCollection = Nothing

    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property CustomVariableValues() As DatasourceVariableValueCollection = Nothing


    ''' <summary>
    ''' These actions are placed first in the generated task, in both the single and the cycling
    ''' branch.
    ''' </summary>
    <ChildEntityList()>
    Friend ReadOnly Property CustomActions() As New EntityList(Of Action)


    ''' <summary>
    ''' Marked read-only as a child list, and not filled by anything in this class.
    ''' </summary>
    <ChildEntityList(ChildEntityListFeature.ReadOnly)>
    Friend ReadOnly Property ReportDocuments() As New EntityList(Of ReportDocument)

    Protected Overrides Sub CollectValidationMessages(pResult As QuabeTor.Server.Persistency.Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      ' Specification is required because GetExecutionDutyGroups dereferences it on every path,
      ' including the exception path.
      If Specification Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Specification)))


    End Sub

    Friend Overrides Function GetExecutionDutyGroups() As IEnumerable(Of ExecutionDutyGroup)

      Dim lTask As Task = Nothing


      Dim lTimestampString As String = String.Empty

      ' Built from Language and used only to localize the default e-mail texts.
      Dim lLanguageDictionary As New Localization.LanguageDictionary(Language)

      Dim lParameterValues As New EntityList(Of ParameterValue)
      ' Starts as an empty array so that the e-mail builder always receives a sequence.
      Dim lEvaluatedParameterValues As IEnumerable(Of EvaluatedParameterValue) = New EvaluatedParameterValue() {}

      Try

        lTask = New Task

        With lTask
          ' The two If blocks test opposite values of PerformCycle, so exactly one of them builds
          ' the task.
          If PerformCycle = False Then

            .Workspace = Specification.GetWorkspace()

            .Name = "Report Document Request (Report: " & Specification.Report.Name & ")"

            .Actions.AddRange(CustomActions)

            If CustomFilters IsNot Nothing Then .Actions.AddRange(CustomFilters.GetPreparationActions())

            If CustomVariableValues IsNot Nothing Then .Actions.AddRange(CustomVariableValues.GetPreparationActions())

            .Actions.Add(New CreateReportDocumentAction())

            ' Last is the action just added, so it is configured in place.
            With .Actions.Last.CastAs(Of CreateReportDocumentAction)
              .ReportDocumentName = "ReportDocument"
              .Specification = Specification
            End With

            ' This is an exact type match: a subclass of the specification type does not match,
            ' and the parameter list then stays empty.
            If Specification.GetType Is GetType(CreateReportDocumentFromReportSpecification) Then

              lParameterValues = Specification.CastAs(Of CreateReportDocumentFromReportSpecification).ParameterValues

            End If

            lEvaluatedParameterValues = lParameterValues.ToEvaluatedParameterValues

            'Add send-by-mail action
            If SendByEMail Then
              ' Appended after the creation action, so the document named "ReportDocument" already
              ' exists when the e-mail is built and sent.
              .Actions.Add(BuildSendEMailAction(lLanguageDictionary, lEvaluatedParameterValues))
            End If

          End If

          If PerformCycle = True Then

            .Workspace = Specification.GetWorkspace()

            .Name = "Report Document Request (Report: " & Specification.Report.Name & ")"

            .Actions.AddRange(CustomActions)

            If CustomFilters IsNot Nothing Then .Actions.AddRange(CustomFilters.GetPreparationActions())

            If CustomVariableValues IsNot Nothing Then .Actions.AddRange(CustomVariableValues.GetPreparationActions())

            ' The collection is created before the cycle so that every iteration can add its
            ' document to it by name.
            .Actions.Add(New CreateFileCollectionAction())

            .Actions.Last.CastAs(Of CreateFileCollectionAction).Name = "Report Document Collection"

            .Actions.Add(New CycleAction())


            With .Actions.Last.CastAs(Of CycleAction)
              ' Each value of the field drives one iteration. The value is published as
              ' "CurrentCycleValue" and used to filter the data, and a failure for one value moves
              ' on to the next value.
              .Source = CycleAction.CycleActionSource.DatasourceField
              .DatasourceField = CycleField.GetCopy
              .Selector = QuabeTor.Server.Connectors.DatasourceFieldValueSelector.Applicable
              .AutomaticallyFilterToCycleValue = True
              .ValueName = "CurrentCycleValue"
              .ExceptionBehavior = CycleAction.CycleActionExceptionBehavior.ContinueWithNextCycleValue

              With .Actions

                .Add(New CreateReportDocumentAction())

                With .Last.CastAs(Of CreateReportDocumentAction)
                  .ReportDocumentName = "ReportDocument"
                  ' Every iteration's creation action gets its own copy of the specification, to
                  ' which the cycle parameter is added below.
                  .Specification = Specification.GetCopy.CastAs(Of CreateReportDocumentFromReportSpecification)

                  If FeedParameterWithCycleValue = True Then
                    With .Specification.CastAs(Of CreateReportDocumentFromReportSpecification)

                      .ParameterValues.Add(New ParameterValue)

                      With .ParameterValues.Last
                        .ParameterName = CycleParameterName
                        ' The portion name must equal the ValueName set on the cycle action;
                        ' otherwise the parameter gets no cycle value.
                        .Values.Add(Expression.FromPortions({New CycleValueExpressionPortion("CurrentCycleValue")}))
                      End With

                    End With
                  End If

                End With

                ' Runs after the creation action inside the same iteration, adding that document
                ' to the collection under its title.
                .Add(New AddContentToFileCollectionAction())

                With .Last.CastAs(Of AddContentToFileCollectionAction)
                  .FileCollectionName = "Report Document Collection"
                  .ContentReference.ContentType = ContentReference.ContentReferenceContentType.ReportDocument
                  .ContentReference.ContentName = "ReportDocument"
                  .FileName = Expression.FromPortions({New ReportDocumentTitleExpressionPortion("ReportDocument")})
                End With

              End With

            End With

            'Include the parameters in the e-mail (EXCEPT the cycle value if the cycle value was fed in as parameter)
            If Specification.GetType Is GetType(CreateReportDocumentFromReportSpecification) Then
              ' Rebuilt so that the fed cycle parameter is excluded. For example, with parameters
              ' Year and Region, CycleParameterName "Region" and feeding on, only Year is listed
              ' in the e-mail.
              lParameterValues = New EntityList(Of ParameterValue)

              For Each lParameterValue In Specification.CastAs(Of CreateReportDocumentFromReportSpecification).ParameterValues
                If FeedParameterWithCycleValue = False OrElse lParameterValue.ParameterName <> CycleParameterName Then
                  lParameterValues.Add(lParameterValue)
                End If
              Next
            End If

            lEvaluatedParameterValues = lParameterValues.ToEvaluatedParameterValues

            'Add send-by-mail action
            If SendByEMail Then
              .Actions.Add(BuildSendEMailAction(lLanguageDictionary, lEvaluatedParameterValues))
            End If

          End If
        End With

        ' One group keyed by the request Id, containing one duty that executes the task with no
        ' extra parameter values.
        Return New ExecutionDutyGroup() {New ExecutionDutyGroup(Id.ToString,
                                      New ExecutionDuty() {New RequestedTaskExecutionDuty(lTask, Me, New EvaluatedParameterValue() {},
                                                                                          ExecutionDuty.ExecutionDutyContinuationType.Execute, Nothing)})}
      Catch ex As Exception

        ' On failure, a task is still created for the workspace, but the duty carries the
        ' exception and the Exception continuation instead of Execute.
        Return New ExecutionDutyGroup() {New ExecutionDutyGroup(Id.ToString,
                                      New ExecutionDuty() {New RequestedTaskExecutionDuty(Task.Create(Specification.GetWorkspace), Me, New EvaluatedParameterValue() {},
                                                                                          ExecutionDuty.ExecutionDutyContinuationType.Exception, ex)})}
      End Try

    End Function

    ''' <summary>
    ''' Creates a complete action to send the report document or zipped file
    ''' </summary>
    Private Function BuildSendEMailAction(pDictionary As Localization.LanguageDictionary, pParameterValues As IEnumerable(Of EvaluatedParameterValue)) As SendEMailAction

      Dim lResult As New SendEMailAction()

      Dim lParameterValuesHtmlList As String = String.Empty

      'Default message
      With lResult

        ' The mail server is the default server of the report's workspace.
        .EMailServer = EMailServer.GetDefault(Specification.Report.Workspace)

        .BodyType = SendEMailAction.SendEMailActionBodyType.Expression

        If CustomEMailMessageBody Is Nothing Then
          ' Only the default body lists parameters; a custom body is used unchanged.
          If pParameterValues.Count <> 0 Then
            Dim lParameterValuesHtml As New StringBuilder

            For Each lParameterValue In pParameterValues

              ' Skips the fed cycle parameter again, for any caller that passes it in.
              If PerformCycle = False OrElse FeedParameterWithCycleValue = False OrElse lParameterValue.ParameterName <> CycleParameterName Then

                lParameterValuesHtml.Append("<br><blockquote>")
                lParameterValuesHtml.Append("<b>" & System.Net.WebUtility.HtmlEncode(lParameterValue.ParameterName) & "</b><br>")
                lParameterValuesHtml.Append("<blockquote>")
                ' Each value is converted to text and HTML-encoded, and multiple values are joined
                ' with line breaks.
                lParameterValuesHtml.Append(String.Join("<br>", lParameterValue.Value.Select(Function(v) System.Net.WebUtility.HtmlEncode(Convert.ToString(v)))))
                lParameterValuesHtml.Append("</blockquote>")
                lParameterValuesHtml.Append("</blockquote>")

              End If

            Next

            lParameterValuesHtmlList = lParameterValuesHtml.ToString()

            ' A cycle mails many documents, so there is no single title to insert and the body
            ' stays literal.
            If PerformCycle Then
              .BodyExpression = Expression.FromCode(Expression.GetLiteral(pDictionary.LocalizeNonHtmlEncoded("[@Core.Entity.CreateReportDocumentsRequest.Phrase.DefaultEMailBody.WithParameters@]") & lParameterValuesHtmlList))
            Else
              ' The localized text receives the placeholder {{DocumentTitle}}, and the Replace
              ' expression swaps in the document title when the e-mail is evaluated.
              .BodyExpression = Expression.FromCode("Replace(" & Expression.GetLiteral(pDictionary.LocalizeNonHtmlEncoded("[@Core.Entity.CreateReportDocumentRequest.Phrase.DefaultEMailBody.WithParameters@]", "{{DocumentTitle}}") & lParameterValuesHtmlList) & ", " & Expression.GetLiteral("{{DocumentTitle}}") & ", " & (New ReportDocumentTitleExpressionPortion("ReportDocument").ToCode) & ")")
            End If
          ElseIf PerformCycle Then
            .BodyExpression = Expression.FromCode(Expression.GetLiteral(pDictionary.LocalizeNonHtmlEncoded("[@Core.Entity.CreateReportDocumentsRequest.Phrase.DefaultEMailBody.WithoutParameters@]")))
          Else
            .BodyExpression = Expression.FromCode("Replace(" & Expression.GetLiteral(pDictionary.LocalizeNonHtmlEncoded("[@Core.Entity.CreateReportDocumentRequest.Phrase.DefaultEMailBody.WithoutParameters@]", "{{DocumentTitle}}")) & ", " & Expression.GetLiteral("{{DocumentTitle}}") & ", " & (New ReportDocumentTitleExpressionPortion("ReportDocument").ToCode) & ")")
          End If
        Else
          .BodyExpression = CustomEMailMessageBody
        End If


        'Default subject
        If CustomEMailMessageSubject Is Nothing Then

          ' Same placeholder approach as the body: a single document inserts its title, while a
          ' cycle uses a fixed subject.
          If PerformCycle = False Then
            .Subject = Expression.FromCode("Replace(" & Expression.GetLiteral(pDictionary.Localize("[@Core.Entity.CreateReportDocumentRequest.Phrase.DefaultEMailSubject@]", "{{DocumentTitle}}")) & ", " & Expression.GetLiteral("{{DocumentTitle}}") & ", " & (New ReportDocumentTitleExpressionPortion("ReportDocument").ToCode) & ")")
          Else
            .Subject = Expression.FromCode(Expression.GetLiteral(pDictionary.Localize("[@Core.Entity.CreateReportDocumentsRequest.Phrase.DefaultEMailSubject@]")))
          End If

        Else
          .Subject = CustomEMailMessageSubject
        End If


        'Add attachment specification
        .AttachmentSpecifications.Add(New EMailMessageAttachmentSpecification())

        With .AttachmentSpecifications.Last.CastAs(Of EMailMessageAttachmentSpecification)
          .ContentReference = New ContentReference()

          ' When cycling, the whole collection is attached as a zip named ZipFileName; otherwise
          ' the single document is attached under its title.
          If PerformCycle Then
            With .ContentReference
              .ContentName = "Report Document Collection"
              .ContentType = ContentReference.ContentReferenceContentType.ZippedFileCollection
            End With

            .Name = Expression.FromConstant(ZipFileName)
          Else
            With .ContentReference
              .ContentName = "ReportDocument"
              .ContentType = ContentReference.ContentReferenceContentType.ReportDocument
            End With

            .Name = Expression.FromPortions({New ReportDocumentTitleExpressionPortion("ReportDocument")})
          End If
        End With

        'Add custom e-mail addresses
        For Each lEmailAddress In EMailAddresses
          .RecipientsReferences.Add(New EMailMessageRecipientsReference())

          With .RecipientsReferences.Last.CastAs(Of EMailMessageRecipientsReference)
            .Type = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceType.ToRecipients
            ' Each address is wrapped in a constant expression that returns e-mail addresses.
            .Selector = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceSelector.ExpressionReturningEMailAddresses
            .Expression = Expression.FromConstant(lEmailAddress)
          End With
        Next
      End With

      Return lResult

    End Function

  End Class

End Namespace
