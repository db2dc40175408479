' Chooses a set of recipients and resolves them to a list of distinct users. The Selector decides
' how recipients are found: an Expression's string results are matched case-insensitively against
' user names, match codes, e-mail addresses or group names, or the explicitly chosen
' UserContainers are expanded. Validation requires the Expression only for the expression-based
' selectors.
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
  Partial Friend Class LibraryReportDocumentRecipientsReference
    Inherits ComponentEntity

#Region "Selector"

    Friend Enum LibraryReportDocumentRecipientsReferenceSelector As Byte
      ''' <summary>
      ''' All the users represented by the expression value are recipients.
      ''' </summary>
      ExpressionReturningUserNames = 1
      ''' <summary>
      ''' Matched against User.MatchCode, ignoring case.
      ''' </summary>
      ExpressionReturningUserMatchCodes = 2
      ExpressionReturningUserEMailAddresses = 3
      ''' <summary>
      ''' Every member of every group whose name matches, ignoring case, becomes a recipient.
      ''' </summary>
      ExpressionReturningUserGroupNames = 4
      ''' <summary>
      ''' Users come from UserContainers, and the Expression is neither required nor read.
      ''' </summary>
      SelectedUsersOrUserGroups = 5
    End Enum

#End Region

#Region "Fields"

    <EntityProperty()>
    Friend Property Selector As LibraryReportDocumentRecipientsReferenceSelector = LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserNames

    <EntityProperty()>
    Friend Property Expression As Expression = Nothing

    <ChildEntityList(ChildEntityListFeature.CascadedRemoval)>
    Friend ReadOnly Property UserContainers As New EntityList(Of UserContainer)

#End Region

#Region "Validation"

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      ' SelectedUsersOrUserGroups has no case here, so it passes validation with no Expression and
      ' with an empty UserContainers list.
      Select Case Selector
        Case LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserNames,
             LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserMatchCodes,
             LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserEMailAddresses,
             LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserGroupNames
          If Expression Is Nothing Then
            pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Expression"))
          End If
      End Select
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds the result in first-seen order and skips any user whose Id is already present, so a
    ''' user reached by two strings, two groups or two containers appears once. For example, an
    ''' expression returning the same name in two casings yields one user. Strings that match
    ''' nothing add nothing, and an unknown Selector value returns an empty list.
    ''' </summary>
    Friend Function GetUsers() As EntityList(Of User)
      Dim lResult As New EntityList(Of User)
      Dim lUsers As EntityList(Of User)

      Select Case Selector
        Case LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserNames
          ' Each string the expression yields is looked up separately and may match several users.
          For Each lUserName In Expression.Evaluate(Of String)()
            With RuntimeContext.Repository
              lUsers = .QueryEntities(Of User)(New EntityPropertyQueryCondition(NameOf(User.Name), EntityPropertyQueryOperator.EqualsCaseInsensitive, lUserName))
            End With
            For Each lUser In lUsers
              If Not lResult.Contains(lUser.Id) Then lResult.Add(lUser)
            Next
          Next

        Case LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserMatchCodes
          For Each lMatchCode In Expression.Evaluate(Of String)()
            With RuntimeContext.Repository
              lUsers = .QueryEntities(Of User)(New EntityPropertyQueryCondition(NameOf(User.MatchCode), EntityPropertyQueryOperator.EqualsCaseInsensitive, lMatchCode))
            End With
            For Each lUser In lUsers
              If Not lResult.Contains(lUser.Id) Then lResult.Add(lUser)
            Next
          Next

        Case LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserEMailAddresses
          For Each lEMailAddress In Expression.Evaluate(Of String)()
            With RuntimeContext.Repository
              lUsers = .QueryEntities(Of User)(New EntityPropertyQueryCondition(NameOf(User.EMailAddress), EntityPropertyQueryOperator.EqualsCaseInsensitive, lEMailAddress))
            End With
            For Each lUser In lUsers
              If Not lResult.Contains(lUser.Id) Then lResult.Add(lUser)
            Next
          Next

        Case LibraryReportDocumentRecipientsReferenceSelector.ExpressionReturningUserGroupNames
          For Each lUserGroupName In Expression.Evaluate(Of String)()
            Dim lUserGroups As EntityList(Of UserGroup)

            With RuntimeContext.Repository
              lUserGroups = .QueryEntities(Of UserGroup)(New EntityPropertyQueryCondition(NameOf(UserGroup.Name), EntityPropertyQueryOperator.EqualsCaseInsensitive, lUserGroupName))
            End With
            For Each lUserGroup In lUserGroups
              For Each lUser In lUserGroup.Users
                If Not lResult.Contains(lUser.Id) Then lResult.Add(lUser)
              Next
            Next
          Next

        Case LibraryReportDocumentRecipientsReferenceSelector.SelectedUsersOrUserGroups
          For Each lContainer In UserContainers
            ' Each container resolves its own users, and only deduplication happens here.
            For Each lUser In lContainer.GetUsers()
              If Not lResult.Contains(lUser.Id) Then lResult.Add(lUser)
            Next
          Next
      End Select

      Return lResult
    End Function

#End Region

  End Class

End Namespace
