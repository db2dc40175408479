' Records a pending change to one property of one entity, keeping only the entity's ID rather than
' the entity itself.
Imports QuabeTor.Server.Persistency.EntityModel

Namespace Persistency
Friend Class EntityPropertyPatchInstruction
   Friend ReadOnly Property EntityId As Guid = Guid.Empty

   Friend ReadOnly Property PropertyName As String = String.Empty

   Friend ReadOnly Property PropertyValue As Object = Nothing

   Friend Sub New(pEntity As Entity, pPropertyName As String, pPropertyValue As Object)
      _EntityId = pEntity.Id
      _PropertyName = pPropertyName
      _PropertyValue = pPropertyValue
   End Sub
End Class
End Namespace
