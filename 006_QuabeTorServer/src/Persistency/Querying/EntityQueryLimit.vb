' Holds the entity count for a query limit; the constructor always replaces the default.
Namespace Persistency.Querying
Friend Class EntityQueryLimit
   Inherits EntityQueryComponent

   Friend ReadOnly Property NumberOfEntities As Integer = Integer.MinValue

   Friend Sub New(pNumberOfEntities As Integer)
      _NumberOfEntities = pNumberOfEntities
   End Sub
End Class
End Namespace
