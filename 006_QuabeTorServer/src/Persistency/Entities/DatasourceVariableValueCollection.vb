' Holds the variable values tied to one datasource and turns each into a preparation action bound
' to that datasource.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class DatasourceVariableValueCollection : Inherits ComponentEntity
    'constructor
    Public Sub New()
      Me.Datasource = Nothing
    End Sub
    'properties
    '$Datasource
    <EntityProperty()>
    Friend Property Datasource As Datasource
    '$Values
    <ChildEntityList()>
    Friend ReadOnly Property Values As New EntityList(Of VariableValue)
    'methods
    Friend Function GetPreparationActions() As IEnumerable(Of Action)
      Dim lActions As New List(Of Action)
      ' Yields one action per value in list order, all sharing Me.Datasource; an empty list gives
      ' no actions.
      For Each lValue In Me.Values
        lActions.Add(lValue.GetPreparationAction(Me.Datasource))
      Next
      Return lActions
    End Function
  End Class
End Namespace
