''' <summary>
''' SQL datasource whose connection details are held in a separate configuration object, which is
''' Nothing by default.
''' </summary>
Public Class SnowflakeDatabaseDatasourceStructure
    Inherits SqlDatasourceStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property ConnectionConfiguration As SnowflakeDatabaseConnectionConfigurationStructure

    Public Sub New()

        Me.ConnectionConfiguration = Nothing

    End Sub

    ''' <summary>
    ''' Copies the base features into a list, appends ExecuteSqlStatement and returns the result as
    ''' a new array.
    ''' </summary>
    Public Overrides Function GetFeatures() As DatasourceFeature()

        Dim lFeatures As New List(Of DatasourceFeature)
        lFeatures.AddRange(MyBase.GetFeatures)
        lFeatures.Add(DatasourceFeature.ExecuteSqlStatement)

        Return lFeatures.ToArray

    End Function

End Class
