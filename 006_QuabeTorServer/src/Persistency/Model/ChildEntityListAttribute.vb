Namespace Persistency.Model
  
  ''' <summary>
  ''' Defines a list of entities that refer to this entity as their owner.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Property)>
  Public Class ChildEntityListAttribute
    Inherits Attribute

    Private _Features As ChildEntityListFeature() = Nothing
    
    Friend ReadOnly Property Features As ChildEntityListFeature()
      Get
        Return _Features
      End Get
    End Property

    ''' <summary>
    ''' Listing no features gives an empty array through ParamArray, so Features is not Nothing in
    ''' that case.
    ''' </summary>
    Public Sub New(ParamArray pFeatures() As ChildEntityListFeature)
      MyBase.New
      _Features = pFeatures
    End Sub

  End Class

End Namespace
