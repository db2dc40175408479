''' <summary>
''' Action that names a datasource and a VariableValues string. Unlike most strings here, that
''' string starts as Nothing instead of empty.
''' </summary>
Public Class SetDatasourceVariablesActionStructure
    Inherits ActionStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Datasource As DatasourceStructure
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property VariableValues As String

    Public Sub New()

        Me.Datasource = Nothing
        Me.VariableValues = Nothing

    End Sub

End Class
