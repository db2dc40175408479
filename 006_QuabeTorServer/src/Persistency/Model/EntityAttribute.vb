Namespace Persistency.Model
  
  ''' <summary>
  ''' Meta-attribute that gives additional information on how to
  ''' deal with this enitity in the UI.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Class)>
  Public Class EntityAttribute
    Inherits Attribute

    ''' <summary>
    ''' Types without this attribute keep both flags False in EntityDefinition.
    ''' </summary>
    Private _BreaksUserVisibleReferencePath As Boolean = False
    Private _EndsUserVisibleReferencePath As Boolean = False

    ''' <summary>
    ''' If true, the parent entity's name is not included in 
    ''' this entity's name.
    ''' </summary>
    Friend ReadOnly Property BreaksUserVisibleReferencePath As Boolean
      Get
        Return _BreaksUserVisibleReferencePath
      End Get
    End Property

    ''' <summary>
    ''' If true, this entity's name does not use its parent entity's name.
    ''' </summary>
    Friend ReadOnly Property EndsUserVisibleReferencePath As Boolean
      Get
        Return _EndsUserVisibleReferencePath
      End Get
    End Property

    ''' <summary>
    ''' Both flags must be given positionally. They have no setters, so named attribute arguments
    ''' cannot set them.
    ''' </summary>
    Sub New(pBreaksUserVisibleReferencePath As Boolean,
            pEndsUserVisibleReferencePath As Boolean)
      MyBase.New
      _BreaksUserVisibleReferencePath = pBreaksUserVisibleReferencePath
      _EndsUserVisibleReferencePath = pEndsUserVisibleReferencePath
    End Sub

  End Class

End Namespace
