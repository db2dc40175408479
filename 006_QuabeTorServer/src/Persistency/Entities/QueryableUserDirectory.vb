' Extends a user directory with a list of named user group queries. Validation requires the names
' to be unique regardless of case. GetUserGroupQuery looks a query up by name, matching exactly
' (case-insensitively) or as a regular expression, depending on each query's own matching method.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
Friend MustInherit Class QueryableUserDirectory
   Inherits UserDirectory

#Region "Properties"
   ''' <summary>
   ''' A list holding the queries allowing to resolve the groups of users.
   ''' </summary>
   <ChildEntityList()> _
   Friend ReadOnly Property UserGroupQueries As EntityList(Of UserDirectoryUserGroupQuery) = New EntityList(Of UserDirectoryUserGroupQuery)
#End Region

#Region "Methods"
#Region "Inherited methods"
   Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      Dim lNames As Generic.List(Of String) = New Generic.List(Of String)

      MyBase.CollectValidationMessages(pResult)

      ' Names are compared in lower case, so "Sales" and "SALES" count as duplicates. The loop
      ' exits at the first clash, so several duplicates still yield a single message.
      For Each lUserGroupQuery As UserDirectoryUserGroupQuery In Me.UserGroupQueries
         If (lNames.Contains(lUserGroupQuery.Name.ToLower())) Then
            pResult.AddValidationMessage(Me.CreateUserGroupQueryNamesMustBeUniqueValidationMessage())
            Exit Sub
         End If

         lNames.Add(lUserGroupQuery.Name.ToLower())
      Next
   End Sub
#End Region

#Region "Validation support methods"
   ''' <summary>
   ''' The message key is built from the root namespace of QueryableUserDirectory itself rather than
   ''' the runtime type, so every subclass reports the same localized text.
   ''' </summary>
   Protected Function CreateUserGroupQueryNamesMustBeUniqueValidationMessage() As Validation.EntityValidationMessage
      Return New Validation.EntityValidationMessage(Me, New Localization.LocalizableString("[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(GetType(QueryableUserDirectory)) & ".ValidationMessage.UserGroupQueryNamesMustBeUnique@]"))
   End Function
#End Region

#Region "Settings access support methods"
   ''' <summary>
   ''' Queries are tried in list order and the first match is returned, so a regular-expression
   ''' query listed earlier can shadow a later exact one. The method returns Nothing when no query
   ''' matches, and a matching method other than the two handled here never matches.
   ''' </summary>
   Friend Function GetUserGroupQuery(pName As String) As UserDirectoryUserGroupQuery
      For Each lUserGroupQuery As UserDirectoryUserGroupQuery In Me.UserGroupQueries
         Select Case lUserGroupQuery.NameMatchingMethod
            Case UserDirectoryUserGroupQuery.UserDirectoryUserGroupQueryNameMatchingMethod.ExactMatch
               If (lUserGroupQuery.Name.ToLower() = pName.ToLower()) Then Return lUserGroupQuery
            Case UserDirectoryUserGroupQuery.UserDirectoryUserGroupQueryNameMatchingMethod.RegularExpression
               If (Text.RegularExpressionSupporter.Matches(lUserGroupQuery.Name, pName)) Then Return lUserGroupQuery
         End Select
      Next
      Return Nothing
   End Function
#End Region
#End Region
End Class
End Namespace
