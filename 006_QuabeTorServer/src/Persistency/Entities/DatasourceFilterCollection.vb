' Holds a datasource together with the filters bound to it. It turns each filter into a
' preparation action that runs against that datasource.
Imports QuabeTor.Server.Construction
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
Friend Class DatasourceFilterCollection
    Inherits ComponentEntity

    <EntityProperty()>
    Friend Property Datasource As Datasource = Nothing

    <ChildEntityList>
    Friend ReadOnly Property Filters As New EntityList(Of Filter)

    ''' <summary>
    ''' Builds one action per filter, in list order. An empty filter list gives an empty list, and
    ''' Datasource is passed unchanged even when it is Nothing.
    ''' </summary>
    Friend Function GetPreparationActions() As IEnumerable(Of Action)
        Dim vActions As New List(Of Action)

        For Each vFilter In Filters
            vActions.Add(vFilter.GetPreparationAction(Datasource))
        Next

        Return vActions
    End Function

End Class
End Namespace
