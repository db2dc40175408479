''' <summary>
''' Action that names a datasource and a States string. Both stay Nothing, not empty, until they are
''' assigned.
''' </summary>
Public Class SetDatasourceObjectStatesActionStructure
    Inherits ActionStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Datasource As DatasourceStructure
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property States As String

    Public Sub New()

        Me.Datasource = Nothing
        Me.States = Nothing

    End Sub

End Class
