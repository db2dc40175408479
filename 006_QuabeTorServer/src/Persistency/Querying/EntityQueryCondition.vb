Imports QuabeTor.Server.Data

Namespace Persistency.Querying
#Region "Query - Parent Components"
  ''' <summary>
  ''' Provides the base class of all query condition classes.
  ''' </summary>
  Friend MustInherit Class EntityQueryCondition
    Inherits EntityQueryComponent

#Region "Construction and Destruction"
    ''' <summary>
    ''' Protected, so only derived condition classes can be created.
    ''' </summary>
    Protected Sub New()
      ' nothing to do
    End Sub
#End Region

    ''' <summary>
    ''' Whether an entity in memory meets the condition (EntityList.QueryEntities).
    ''' </summary>
    Friend MustOverride Function Evaluate(pEntity As Entity) As Boolean

  End Class
#End Region

End Namespace
