' An expression portion that points at one datasource object and renders it as bracketed code
' under a VisitorURL segment.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
Friend Class DatasourceObjectVisitorUrlExpressionPortion
    Inherits ExpressionPortion

    <EntityProperty()>
    Friend Property DatasourceObject As DatasourceObjectReference = Nothing

    ''' <summary>
    ''' Leaves DatasourceObject as Nothing. It must be set before ToCode is called.
    ''' </summary>
    Friend Sub New()
    End Sub

    Friend Sub New(pDatasource As Datasource,
                   pObjectId As String)
        DatasourceObject = New DatasourceObjectReference(pDatasource, pObjectId)
    End Sub

    Friend Sub New(pReference As DatasourceObjectReference)
        DatasourceObject = pReference
    End Sub

    Friend Overrides Function ToCode() As String
        ' For example, datasource "Sales" and object ID "abc" give
        ' [Datasource].[Sales].[VisitorURL].[abc].
        Return $"[Datasource].[{DatasourceObject.Datasource.Name}].[VisitorURL].[{DatasourceObject.ObjectId}]"
    End Function
End Class
End Namespace
