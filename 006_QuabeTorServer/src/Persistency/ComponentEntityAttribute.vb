Namespace Persistency

  ''' <summary>
  ''' Attribute for declaring the base class of another component entity.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Class)> _
  Public Class ComponentEntityAttribute
    Inherits EntityAttribute

    ''' <summary>
    ''' Returns the context type of the entity.
    ''' </summary>
    Friend Overrides ReadOnly Property ContextType As EntityContextType
      Get
        ' AttributeUsage keeps the default Inherited = True, so subclasses of an annotated class
        ' also register as entities.
        Return EntityContextType.Component
      End Get
    End Property

  End Class

End Namespace
