' An expression portion that refers to one datasource object's title. It renders that reference as
' bracketed expression code.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
Friend Class DatasourceObjectTitleExpressionPortion
    Inherits ExpressionPortion

    <EntityProperty()>
    Friend Property DatasourceObject As DatasourceObjectReference = Nothing

    Friend Sub New()
    End Sub

    Friend Sub New(pDatasource As Datasource, pObjectId As String)
        DatasourceObject = New DatasourceObjectReference(pDatasource, pObjectId)
    End Sub

    Friend Sub New(pReference As DatasourceObjectReference)
        DatasourceObject = pReference
    End Sub

    ''' <summary>
    ''' The text is built by plain concatenation, so DatasourceObject and its Datasource must be
    ''' set. Example: datasource Sales with object id 42 gives
    ''' [Datasource].[Sales].[ObjectTitle].[42].
    ''' </summary>
    Friend Overrides Function ToCode() As String
        Return "[Datasource].[" & DatasourceObject.Datasource.Name & "].[ObjectTitle].[" & DatasourceObject.ObjectId & "]"
    End Function

End Class
End Namespace
