''' <summary>
''' Base of every action structure, shaped after the server's Action entity.
''' </summary>
Public MustInherit Class ActionStructure
    Inherits EntityStructure

    <InteropStructureProperty(False)> Public Property HasCustomColor As Boolean = False
    <InteropStructureProperty(False)> Public Property CustomColor As System.Drawing.Color = System.Drawing.Color.Empty
    <InteropStructureProperty(False)> Public Property HasCustomCaption As Boolean = False
    <InteropStructureProperty(False)> Public Property CustomCaption As String = String.Empty

End Class

Public Class ActivateCultureActionStructure
    Inherits ActionStructure

    <InteropStructureProperty(False)> Public Property CultureName As ExpressionStructure = Nothing
End Class

Public Class SortDatasourceObjectActionStructure
    Inherits ActionStructure

    <InteropStructureProperty(False)> Public Property DatasourceObject As DatasourceObjectReferenceStructure = Nothing
    <InteropStructureProperty(False)> Public Property SortSpecifications As ExpressionStructure = Nothing
End Class

Public Class FilterDynamicDatasourceFieldsActionStructure
    Inherits ActionStructure

    <InteropStructureProperty(False)> Public Property TargetDatasource As DatasourceStructure = Nothing
    <InteropStructureProperty(False)> Public Property SourceDatasource As DatasourceStructure = Nothing
    <InteropStructureProperty(False)> Public Property FieldNamesFieldName As String = String.Empty
    <InteropStructureProperty(False)> Public Property ValuesFieldName As String = String.Empty
    <InteropStructureProperty(False)> Public Property InvertFilter As Boolean = False
    <InteropStructureProperty(False)> Public Property PerformMatchFilter As Boolean = False
    <InteropStructureProperty(False)> Public Property IsOptional As Boolean = False
    <InteropStructureProperty(False)> Public Property RemoveFilterRestrictions As Boolean = False
End Class
