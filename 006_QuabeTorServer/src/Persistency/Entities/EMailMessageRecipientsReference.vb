' Resolves one recipient entry of an e-mail message into a list of e-mail address strings.
' Selector chooses the source: Expression's string results are used as addresses, or matched
' against user names, user match codes or group names, or the users of UserContainers are used.
' The first pass collects whole stored values without case-insensitive duplicates. A second pass
' splits those values on semicolons, trims the pieces and removes duplicates again. Validation
' checks only that Expression is set when an expression-based selector needs it.
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  ''' <summary>
  ''' One To, Cc or Bcc entry whose selector decides how Expression or UserContainers is turned into
  ''' e-mail addresses.
  ''' </summary>
  Friend Class EMailMessageRecipientsReference
    Inherits ComponentEntity

    ''' <summary>
    ''' Only stored here. Neither validation nor GetEMailAddresses reads it, so it does not change
    ''' which addresses are returned.
    ''' </summary>
    Friend Enum EMailMessageRecipientsReferenceType As Byte
      ToRecipients
      CcRecipients
      BccRecipients
    End Enum

    ''' <summary>
    ''' Chooses exactly one branch in GetEMailAddresses. The first four values read Expression's
    ''' string results, and the last reads UserContainers.
    ''' </summary>
    Friend Enum EMailMessageRecipientsReferenceSelector As Byte
      ExpressionReturningEMailAddresses
      ExpressionReturningUserNames
      ExpressionReturningUserMatchCodes
      ExpressionReturningUserGroupNames
      SelectedUsersOrUserGroups
    End Enum

    <EntityProperty>
    Friend Property Type As EMailMessageRecipientsReferenceType = EMailMessageRecipientsReferenceType.ToRecipients

    <EntityProperty>
    Friend Property Selector As EMailMessageRecipientsReferenceSelector = EMailMessageRecipientsReferenceSelector.ExpressionReturningEMailAddresses

    <EntityProperty>
    Friend Property Expression As Expression = Nothing

    ''' <summary>
    ''' Read only when Selector is SelectedUsersOrUserGroups. Validation does not require entries,
    ''' so an empty list resolves to no addresses.
    ''' </summary>
    <ChildEntityList(ChildEntityListFeature.CascadedRemoval)>
    Friend ReadOnly Property UserContainers As New EntityList(Of UserContainer)()

    Protected Overrides Sub CollectValidationMessages(ByVal pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      ' Every expression-based selector needs Expression. SelectedUsersOrUserGroups reads
      ' UserContainers instead and needs none.
      Select Case Selector
        Case EMailMessageRecipientsReferenceSelector.ExpressionReturningEMailAddresses,
           EMailMessageRecipientsReferenceSelector.ExpressionReturningUserNames,
           EMailMessageRecipientsReferenceSelector.ExpressionReturningUserMatchCodes,
           EMailMessageRecipientsReferenceSelector.ExpressionReturningUserGroupNames
          ' Only presence is checked. The values the expression yields and the contents of
          ' UserContainers are not validated here.
          If (Expression Is Nothing) Then
            pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Expression"))
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Returns addresses in first-seen order, unique ignoring case, keeping the first spelling.
    ''' Users with an empty address are skipped.
    ''' </summary>
    Friend Function GetEMailAddresses() As IEnumerable(Of String)
      ' lUnvalidatedEmailAddresses holds whole values that may still contain semicolons.
      ' lEmailAddressesToLower is the lower-cased seen set, reused by both passes.
      ' lValidatedEMailAddresses is the result.
      Dim lUnvalidatedEmailAddresses As New List(Of String)()
      Dim lValidatedEMailAddresses As New List(Of String)()
      Dim lEmailAddressesToLower As New List(Of String)()

      Select Case Selector
        Case EMailMessageRecipientsReferenceSelector.ExpressionReturningEMailAddresses
          ' Values are not split here, so "a@x;b@y" is kept as one entry until the second pass.
          For Each lEMailAddress In Expression.Evaluate(Of System.String)()
            ' This first pass removes case-insensitive duplicates of whole stored values, before
            ' any splitting.
            If (lEmailAddressesToLower.Contains(lEMailAddress.ToLower) = False) Then
              lEmailAddressesToLower.Add(lEMailAddress.ToLower())
              lUnvalidatedEmailAddresses.Add(lEMailAddress)
            End If
          Next
        Case EMailMessageRecipientsReferenceSelector.ExpressionReturningUserNames
          For Each lUserName In Expression.Evaluate(Of System.String)()
            ' One name can match several users. Each match contributes its address.
            For Each lUser In RuntimeContext.Repository.QueryEntities(Of User)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.EqualsCaseInsensitive, lUserName))
              ' VB string comparison treats Nothing as equal to String.Empty, so users whose
              ' address is Nothing are skipped as well.
              If (lUser.EMailAddress <> String.Empty) Then
                If (lEmailAddressesToLower.Contains(lUser.EMailAddress.ToLower) = False) Then
                  lEmailAddressesToLower.Add(lUser.EMailAddress.ToLower())
                  lUnvalidatedEmailAddresses.Add(lUser.EMailAddress)
                End If
              End If
            Next
          Next
        Case EMailMessageRecipientsReferenceSelector.ExpressionReturningUserMatchCodes
          For Each lUserMatchCode In Expression.Evaluate(Of System.String)()
            ' Same rule as the user-name branch, matched on MatchCode instead of Name.
            For Each lUser In RuntimeContext.Repository.QueryEntities(Of User)(New EntityPropertyQueryCondition("MatchCode", EntityPropertyQueryOperator.EqualsCaseInsensitive, lUserMatchCode))
              If (lUser.EMailAddress <> String.Empty) Then
                If (lEmailAddressesToLower.Contains(lUser.EMailAddress.ToLower) = False) Then
                  lEmailAddressesToLower.Add(lUser.EMailAddress.ToLower())
                  lUnvalidatedEmailAddresses.Add(lUser.EMailAddress)
                End If
              End If
            Next
          Next
        Case EMailMessageRecipientsReferenceSelector.ExpressionReturningUserGroupNames
          For Each lUserGroupName In Expression.Evaluate(Of System.String)()
            ' A user who belongs to two matched groups, or appears under two group names, is added
            ' once because the seen set spans all groups.
            For Each lUserGroup In RuntimeContext.Repository.QueryEntities(Of UserGroup)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.EqualsCaseInsensitive, lUserGroupName))
              For Each lUser In lUserGroup.Users
                If (lUser.EMailAddress <> String.Empty) Then
                  If (lEmailAddressesToLower.Contains(lUser.EMailAddress.ToLower) = False) Then
                    lEmailAddressesToLower.Add(lUser.EMailAddress.ToLower())
                    lUnvalidatedEmailAddresses.Add(lUser.EMailAddress)
                  End If
                End If
              Next
            Next
          Next
        Case EMailMessageRecipientsReferenceSelector.SelectedUsersOrUserGroups
          For Each lUserContainer In UserContainers
            ' GetUsers decides which users a container contributes. The seen set removes repeats
            ' across containers.
            For Each lUser In lUserContainer.GetUsers()
              If (lUser.EMailAddress <> String.Empty) Then
                If (lEmailAddressesToLower.Contains(lUser.EMailAddress.ToLower) = False) Then
                  lEmailAddressesToLower.Add(lUser.EMailAddress.ToLower())
                  lUnvalidatedEmailAddresses.Add(lUser.EMailAddress)
                End If
              End If
            Next
          Next
      End Select

      ' The seen set must be emptied because it holds the whole values from the first pass.
      ' Without this, a plain value "a@x" recorded there would match itself in the second pass,
      ' and that address would be lost.
      lEmailAddressesToLower.Clear()
      For Each lValue In lUnvalidatedEmailAddresses
        For Each lEMailAddress In lValue.Split(";"c)
          ' Blank pieces are skipped. The remaining pieces are kept without surrounding spaces.
          If (lEMailAddress.Trim().Length = 0) Then Continue For
          lEMailAddress = lEMailAddress.Trim()

          ' Deduplication is needed again because the same address can sit inside two different
          ' combined values.
          If (lEmailAddressesToLower.Contains(lEMailAddress.ToLower) = False) Then
            lValidatedEMailAddresses.Add(lEMailAddress)
            lEmailAddressesToLower.Add(lEMailAddress.ToLower())
          End If
        Next
      Next

      ' When nothing resolves, an empty list is returned rather than Nothing.
      Return lValidatedEMailAddresses
    End Function
  End Class
End Namespace
