Imports QuabeTor.Server.Data

Namespace Persistency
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

  End Class
#End Region

End Namespace
