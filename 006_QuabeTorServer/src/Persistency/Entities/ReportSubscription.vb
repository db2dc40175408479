' Turns a stored report subscription into a runnable Task and supplies an expression portion that
' reads a report document's title. CreateTask always adds an action that creates a document named
' "Report" from a clone of Specification. It then optionally adds a library distribution and an
' e-mail to the subscribing user, and both find the document through that same name. E-mail texts
' are localized in the user's language and built as Replace expressions, so the placeholder
' {{DocumentTitle}} is swapped for the created document's title when the expression is evaluated.
' ReportDocumentTitleExpressionPortion renders that title reference as code and follows renames of
' the document it points to.
Imports System.Text
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class ReportSubscription
    Inherits Subscription

    ''' <summary>
    ''' Marked for cascaded deletion, so removing the subscription also removes this specification.
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property Specification As New CreateReportDocumentFromReportSpecification

    <EntityProperty()>
    Friend Property CustomFilters As DatasourceFilterCollection = Nothing

    <EntityProperty()>
    Friend Property CustomVariableValues As DatasourceVariableValueCollection = Nothing

    <EntityProperty()>
    Friend Property AddToLibrary As Boolean = False

    <EntityProperty()>
    Friend Property SendByEMail As Boolean = False

    Protected Overrides Function CreateTask() As Task
      Dim mParamValuesString As String = String.Empty
      ' Every localized subject and body text uses the subscribing user's language.
      Dim mLanguageDictionary As New Localization.LanguageDictionary(Me.User.Language)
      Dim lTask As New Task
      With lTask
        .Name = Me.Specification.Report.Name
        .Workspace = Me.Workspace
        .Actions.Add(New CreateReportDocumentAction)
        With .Actions.Last.CastAs(Of CreateReportDocumentAction)()
          .Specification = DirectCast(Me.Specification.GetClone(), CreateReportDocumentFromReportSpecification)
          ' The name "Report" ties every later action to this document: the library action, the
          ' attachment and each title portion use the same string, so all of them must change
          ' together.
          .ReportDocumentName = "Report"
          ' Custom filter actions are added before custom variable actions, to the clone, so the
          ' subscription's own specification stays as stored. Either step is skipped when its
          ' collection is Nothing.
          If Me.CustomFilters IsNot Nothing Then
            .Specification.CustomPreparationActions.AddRange(Me.CustomFilters.GetPreparationActions())
          End If
          If Me.CustomVariableValues IsNot Nothing Then
            .Specification.CustomPreparationActions.AddRange(Me.CustomVariableValues.GetPreparationActions())
          End If
        End With
        ' The library copy goes only to the subscribing user.
        If Me.AddToLibrary Then
          .Actions.Add(New DistributeReportDocumentToLibraryAction)
          With .Actions.Last.CastAs(Of DistributeReportDocumentToLibraryAction)()
            .ReportDocumentName = "Report"
            .RecipientsReferences.Add(New LibraryReportDocumentRecipientsReference)
            With .RecipientsReferences.Last()
              .Selector = LibraryReportDocumentRecipientsReference.LibraryReportDocumentRecipientsReferenceSelector.SelectedUsersOrUserGroups
              .UserContainers.Add(Me.User)
            End With
          End With
        End If
        ' When SendByEMail is set but the user has no e-mail address, the task is built without an
        ' e-mail step.
        If Me.SendByEMail AndAlso Me.User.EMailAddress <> String.Empty Then
          .Actions.Add(New SendEMailAction)
          With .Actions.Last.CastAs(Of SendEMailAction)()
            .EMailServer = EMailServer.GetDefault(Me.Workspace)
            .BodyType = SendEMailAction.SendEMailActionBodyType.Expression
            ' Each parameter becomes an HTML block with its encoded name in bold above its values.
            ' For a parameter Region with the single value North, this appends
            ' <br><blockquote><b>Region</b><br><blockquote>North</blockquote></blockquote>. Values
            ' of one parameter are appended one after another.
            If Me.Specification.ParameterValues.Count <> 0 Then
              With New StringBuilder
                For Each mParamValue As ParameterValue In Me.Specification.ParameterValues
                  .Append("<br><blockquote>")
                  .Append($"<b>{System.Net.WebUtility.HtmlEncode(mParamValue.ParameterName)}</b><br>")
                  .Append("<blockquote>")
                  For Each mValue As Expression In mParamValue.Values
                    .Append(System.Net.WebUtility.HtmlEncode(mValue.EvaluateScalar(Of String)()))
                  Next
                  .Append("</blockquote>")
                  .Append("</blockquote>")
                Next
                mParamValuesString = .ToString()
              End With
              ' The localized text, carrying the {{DocumentTitle}} placeholder and the parameter
              ' HTML, becomes a string literal. Replace then substitutes the title of the "Report"
              ' document when the body expression is evaluated.
              .BodyExpression = Expression.FromCode("Replace(" &
                                                    Expression.GetLiteral(mLanguageDictionary.LocalizeNonHtmlEncoded("[@Core.Entity.ReportSubscription.Phrase.EMailBody.WithParameters@]", "{{DocumentTitle}}", mParamValuesString)) & ", " &
                                                    Expression.GetLiteral("{{DocumentTitle}}") & ", " &
                                                    New ReportDocumentTitleExpressionPortion("Report").ToCode() & ")")
            Else
              ' Same pattern without the parameter list, used when the specification has no
              ' parameter values.
              .BodyExpression = Expression.FromCode("Replace(" &
                                                    Expression.GetLiteral(mLanguageDictionary.LocalizeNonHtmlEncoded("[@Core.Entity.ReportSubscription.Phrase.EMailBody.WithoutParameters@]", "{{DocumentTitle}}")) & ", " &
                                                    Expression.GetLiteral("{{DocumentTitle}}") & ", " &
                                                    New ReportDocumentTitleExpressionPortion("Report").ToCode() & ")")
            End If
            ' The subject uses the same placeholder replacement, so it also carries the document
            ' title.
            .Subject = Expression.FromCode("Replace(" &
                                           Expression.GetLiteral(mLanguageDictionary.LocalizeNonHtmlEncoded("[@Core.Entity.ReportSubscription.Phrase.EMailSubject@]", "{{DocumentTitle}}")) & ", " &
                                           Expression.GetLiteral("{{DocumentTitle}}") & ", " &
                                           New ReportDocumentTitleExpressionPortion("Report").ToCode() & ")")
            ' The created document is attached through its content name "Report", and the
            ' attachment is named after the document title.
            .AttachmentSpecifications.Add(New EMailMessageAttachmentSpecification)
            With .AttachmentSpecifications.Last.CastAs(Of EMailMessageAttachmentSpecification)()
              .ContentReference = New ContentReference
              With .ContentReference
                .ContentName = "Report"
                .ContentType = ContentReference.ContentReferenceContentType.ReportDocument
              End With
              .Name = Expression.FromPortions(New ReportDocumentTitleExpressionPortion("Report"))
            End With
            ' The subscribing user is the only To recipient, chosen through the selected-users
            ' selector as in the library action.
            .RecipientsReferences.Add(New EMailMessageRecipientsReference)
            With .RecipientsReferences.Last.CastAs(Of EMailMessageRecipientsReference)()
              .Type = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceType.ToRecipients
              .Selector = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceSelector.SelectedUsersOrUserGroups
              .UserContainers.Add(Me.User)
            End With
          End With
        End If
        Return lTask
      End With
    End Function

  End Class

  Friend Class ReportDocumentTitleExpressionPortion
    Inherits ExpressionPortion
    Implements IReportDocumentConsumer

    <EntityProperty()>
    Friend Property ReportDocumentName As String = String.Empty

    ''' <summary>
    ''' Leaves ReportDocumentName empty, so ToCode returns [ReportDocument].[].[Title] until a name
    ''' is set.
    ''' </summary>
    Friend Sub New()
      MyBase.New()
    End Sub

    Friend Sub New(ByVal pReportDocumentName As String)
      MyBase.New()
      Me.ReportDocumentName = pReportDocumentName
    End Sub

    Friend Overrides Function ToCode() As String
      ' For the name "Report", this returns [ReportDocument].[Report].[Title].
      Return "[ReportDocument].[" & Me.ReportDocumentName & "].[Title]"
    End Function

    ''' <summary>
    ''' Only a portion pointing at the renamed document changes, and portions for other documents
    ''' keep their names. A rename from "Report" to "Summary" makes ToCode return
    ''' [ReportDocument].[Summary].[Title].
    ''' </summary>
    Private Sub NotifyReportDocumentNameChanged(ByVal pOldName As String, ByVal pNewName As String) Implements IReportDocumentConsumer.NotifyReportDocumentNameChanged
      If Me.ReportDocumentName = pOldName Then
        Me.ReportDocumentName = pNewName
      End If
    End Sub

  End Class

End Namespace
