' Base for root entities, which carry a Version Guid kept in the inherited property store under
' the key "Version"; the getter and setter must use the same key string.
Namespace Persistency.Abstraction
  
  ''' <summary>
  ''' Abstract base class for all root entities.
  ''' </summary>
  Friend Class AbstractRootEntity
    Inherits AbstractEntity

    Friend Property Version As Guid
      Get
        Return Me.GetPropertyValueAs(Of Guid)("Version")
      End Get
      Set(value As Guid)
        Me.SetPropertyValue("Version", value)
      End Set
    End Property

    Friend Sub New(pEntityTypeName As String)
      MyBase.New(pEntityTypeName)
      ' Each new root entity starts with a fresh random Version.
      Me.Version = Guid.NewGuid
    End Sub

  End Class

End Namespace
