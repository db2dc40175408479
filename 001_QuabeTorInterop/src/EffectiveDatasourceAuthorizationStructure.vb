''' <summary>
''' Pairs one datasource, initially Nothing, with an array of its permission values, initially
''' empty, on top of the inherited authorization fields.
''' </summary>
Public Class EffectiveDatasourceAuthorizationStructure
    Inherits EffectiveAuthorizationStructure

    Public Sub New()
        MyBase.New()
    End Sub

    <InteropStructureProperty(False)>
    Public Property Datasource() As DatasourceStructure = Nothing

    <InteropStructureProperty(False)>
    Public Property Permissions() As DatasourceAuthorizationStructure.DatasourcePermission() = {}

End Class
