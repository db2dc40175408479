''' <summary>
''' SQL datasource settings built from a connection string plus three query strings, for fields,
''' tables and views. All four start empty rather than Nothing.
''' </summary>
Public Class OdbcDatasourceStructure
    Inherits SqlDatasourceStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property ConnectionString As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property FieldQuery As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property TableQuery As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property ViewQuery As String

    Public Sub New()

        Me.ConnectionString = String.Empty
        Me.FieldQuery = String.Empty
        Me.TableQuery = String.Empty
        Me.ViewQuery = String.Empty

    End Sub

    ''' <summary>
    ''' Copies the base class's features into a list and appends ExecuteSqlStatement. If the base
    ''' already reports that feature, the returned array holds it twice.
    ''' </summary>
    Public Overrides Function GetFeatures() As DatasourceFeature()

        Dim lFeatures As New List(Of DatasourceFeature)
        lFeatures.AddRange(MyBase.GetFeatures)
        lFeatures.Add(DatasourceFeature.ExecuteSqlStatement)

        Return lFeatures.ToArray

    End Function

End Class
