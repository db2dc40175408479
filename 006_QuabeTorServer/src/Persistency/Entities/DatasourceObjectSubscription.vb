' Defines a subscription that builds a task to create a report from a datasource object
' specification and, when the owning user has an e-mail address, to mail that report to the user.
' CreateTask works on a clone of the stored specification, so the filter and variable overrides
' are added to the copy and not to the entity. The report action and the e-mail attachment are
' linked through the shared content name "Report".
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

    Friend Class DatasourceObjectSubscription
        Inherits Subscription

#Region "Constructors"
        ''' <summary>
        ''' Starts with no specification. CreateTask clones Specification without a null check, so
        ''' it must be assigned before a task is created.
        ''' </summary>
        Public Sub New()
            Me.Specification = Nothing
            Me.CustomFilters = Nothing
            Me.CustomVariableValues = Nothing
            Me.SendAsLink = False
            Me.SendAsAttachment = False
            Me.FailureNotificationEMailAddress = String.Empty
        End Sub
#End Region

#Region "Properties"
        <EntityProperty()>
        Friend Property Specification As CreateReportDocumentFromDatasourceObjectSpecification

        <EntityProperty()>
        Friend Property CustomFilters As DatasourceFilterCollection

        <EntityProperty()>
        Friend Property CustomVariableValues As DatasourceVariableValueCollection

        <EntityProperty()>
        Friend Property SendAsLink As Boolean

        <EntityProperty()>
        Friend Property SendAsAttachment As Boolean

        <EntityProperty()>
        Friend Property FailureNotificationEMailAddress As String

#End Region

#Region "Internals"
        ''' <summary>
        ''' Builds one task in the subscription's workspace. It always has a report action and adds
        ''' an e-mail action only for users with an address, so the result holds one or two actions.
        ''' </summary>
        Protected Overrides Function CreateTask() As Task
            Dim lTask As Task = Nothing
            Dim lPredefinedLanguageDictionary As LanguageDictionary = Nothing

            lPredefinedLanguageDictionary = New LanguageDictionary(Me.User.Language)

            lTask = New Task

            With lTask
                .Workspace = Me.Workspace
                .Name = "Subscription"

                ' Create report document action
                .Actions.Add(New CreateReportDocumentAction())
                With .Actions.Last().CastAs(Of CreateReportDocumentAction)()
                    ' The clone keeps the AddRange calls below from growing the stored
                    ' specification's preparation list each time a task is created.
                    .Specification = DirectCast(Me.Specification.GetClone(), CreateReportDocumentFromDatasourceObjectSpecification)
                    ' A null filter or variable collection is skipped, which leaves only the
                    ' specification's own preparation actions.
                    If Me.CustomFilters IsNot Nothing Then
                        .Specification.CustomPreparationActions.AddRange(Me.CustomFilters.GetPreparationActions())
                    End If
                    If Me.CustomVariableValues IsNot Nothing Then
                        .Specification.CustomPreparationActions.AddRange(Me.CustomVariableValues.GetPreparationActions())
                    End If
                    ' The attachment's ContentName must match this name for the mail to pick up
                    ' the generated document.
                    .ReportDocumentName = "Report"
                End With

                ' Check whether to create e-mail action
                If Me.User.EMailAddress <> String.Empty Then
                    ' Create e-mail action
                    .Actions.Add(New SendEMailAction())
                    With .Actions.Last().CastAs(Of SendEMailAction)()
                        ' Uses the workspace's default mail server; this branch is reached only
                        ' when the user's address is not empty.
                        .EMailServer = EMailServer.GetDefault(Me.Workspace)
                        ' Subject
                        .Subject = Expression.FromConstant(lPredefinedLanguageDictionary.Localize("[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Phrase.EMailSubject@]", Me.Name))
                        ' Body
                        .BodyType = SendEMailAction.SendEMailActionBodyType.Expression
                        ' The body is localized without HTML encoding, with the user name and
                        ' subscription name filling the phrase's two placeholders.
                        .BodyExpression = Expression.FromConstant(lPredefinedLanguageDictionary.LocalizeNonHtmlEncoded("[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Phrase.EMailBody@]", Me.User.Name, Me.Name))
                        ' Attachments
                        .AttachmentSpecifications.Add(New EMailMessageAttachmentSpecification())
                        With .AttachmentSpecifications.Last().CastAs(Of EMailMessageAttachmentSpecification)()
                            .ContentReference = New ContentReference()
                            With .ContentReference
                                .ContentType = ContentReference.ContentReferenceContentType.ReportDocument
                                .ContentName = "Report"
                            End With
                            ' The attachment is named after the subscription, while the content it
                            ' points to keeps the internal name "Report".
                            .Name = Expression.FromConstant(Me.Name)
                        End With
                        ' Recipients
                        .RecipientsReferences.Add(New EMailMessageRecipientsReference())
                        With .RecipientsReferences.Last()
                            .Type = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceType.ToRecipients
                            .Selector = EMailMessageRecipientsReference.EMailMessageRecipientsReferenceSelector.SelectedUsersOrUserGroups
                            ' The only recipient is the subscribing user, sent as a To recipient.
                            .UserContainers.Add(Me.User)
                        End With
                    End With

                End If
            End With

            Return lTask
        End Function
#End Region

    End Class

End Namespace
