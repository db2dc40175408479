Namespace Persistency.Patching

  ''' <summary>
  ''' Provides a description of the modification of a specific property of a specific entity.
  ''' This class to expose is public for enabling external programmers to compose complex patches.
  ''' </summary>
  Friend Class EntityPropertyPatchInstruction

    Friend ReadOnly Property EntityId As Guid = Guid.Empty
    Friend ReadOnly Property PropertyName As String = String.Empty
    Friend ReadOnly Property PropertyValue As Object = Nothing

    ''' <summary>
    ''' Keeps only the entity's Id, not the entity itself, so pEntity must not be Nothing. The value
    ''' is stored as given, Nothing included.
    ''' </summary>
    Friend Sub New(pEntity As Entity, pPropertyName As String, pPropertyValue As Object)
      Me.EntityId = pEntity.Id
      Me.PropertyName = pPropertyName
      Me.PropertyValue = pPropertyValue
    End Sub

  End Class

End Namespace
