''' <summary>
''' Adds one non-workspace-scoped authentication JSON string to the SQL datasource settings; it
''' starts empty, not Nothing.
''' </summary>
Public Class BigQueryDatasourceStructure
    Inherits SqlDatasourceStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property AuthenticationJson As String

    Public Sub New()

        Me.AuthenticationJson = String.Empty

    End Sub

End Class
