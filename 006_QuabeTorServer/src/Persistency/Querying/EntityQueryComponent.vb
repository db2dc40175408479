Imports QuabeTor.Server.Data

Namespace Persistency.Querying

#Region "Query - Parent Components"
  Friend MustInherit Class EntityQueryComponent
    Inherits BaseObject

#Region "Construction and Destruction"
    Protected Sub New()
      ' nothing to do
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' The base accepts everything. Subclasses throw to reject a query that is invalid for the type
    ''' being read.
    ''' </summary>
    Friend Overridable Sub Validate(pReadEntityType As System.Type)
      ' nothing to do
    End Sub
#End Region

  End Class
#End Region

End Namespace
