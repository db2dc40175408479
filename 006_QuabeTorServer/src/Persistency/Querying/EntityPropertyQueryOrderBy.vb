' Describes ordering query results by one property in a given direction, and validation allows
' only properties marked as indexed.
Imports QuabeTor.Server.Persistency.EntityModel

Namespace Persistency.Querying
Friend Class EntityPropertyQueryOrderBy
   Inherits EntityQueryComponent

   Friend ReadOnly Property PropertyName As String = String.Empty

   Friend ReadOnly Property SortOrder As EntityQuerySortOrder = EntityQuerySortOrder.Ascending

   Friend Sub New(pPropertyName As String, pSortOrder As EntityQuerySortOrder)
      _PropertyName = pPropertyName
      _SortOrder = pSortOrder
   End Sub

   Friend Overrides Sub Validate(pReadEntityType As Type)
      ' Looks the property up by name in the read type's entity definition and throws unless its
      ' features include Indexed.
      If Not EntityModel.GetEntityDefinition(pReadEntityType)(PropertyName).Features.Contains(EntityPropertyFeature.Indexed) Then
         Throw New Exception("The property '" & PropertyName & "' of entity type '" & pReadEntityType.Name & "' cannot be ordered because it is not indexed.")
      End If
   End Sub
End Class
End Namespace
