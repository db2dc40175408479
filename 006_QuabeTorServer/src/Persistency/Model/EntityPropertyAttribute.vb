Namespace Persistency.Model

  ''' <summary>
  ''' Marks a property of an entity as a persisted entity property and specifies its features.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Property)>
  Public Class EntityPropertyAttribute
    Inherits Attribute

    Friend ReadOnly Property Features As EntityPropertyFeature() = Nothing

    ''' <summary>
    ''' With no arguments, ParamArray yields an empty array, so Features is empty, not Nothing.
    ''' </summary>
    Public Sub New(ParamArray pFeatures As EntityPropertyFeature())
      Me.Features = pFeatures
    End Sub

  End Class

End Namespace
