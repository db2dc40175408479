Namespace Persistency

  ''' <summary>
  ''' Attribute for declaring the base class of another master entity.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Class)> _
  Public Class MasterEntityAttribute
    Inherits EntityAttribute

    ''' <summary>
    ''' Returns the context type of the entity.
    ''' </summary>
    Friend Overrides ReadOnly Property ContextType As EntityContextType
      Get
        ' AttributeUsage keeps the default Inherited = True, so subclasses of an annotated class
        ' also register as entities.
        Return EntityContextType.Master
      End Get
    End Property

  End Class

End Namespace
