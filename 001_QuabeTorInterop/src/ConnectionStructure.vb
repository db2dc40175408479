''' <summary>
''' Base of the connection structures, shaped after the server's Connection entity.
''' </summary>
Public MustInherit Class ConnectionStructure
    Inherits WorkspaceEntityStructure

    <InteropStructureProperty(False)> Public Property Name As String = String.Empty

End Class

Public Class AwsS3BucketConnectionStructure
    Inherits ConnectionStructure

    <InteropStructureProperty(False)> Public Property RegionEndpoint As String = String.Empty
    <InteropStructureProperty(False)> Public Property AccessKeyId As String = String.Empty
    <InteropStructureProperty(False)> Public Property SecretAccessKey As String = String.Empty
    <InteropStructureProperty(False)> Public Property BucketName As String = String.Empty

End Class

Public Class MicrosoftSqlServerDatabaseConnectionConfigurationStructure
    Inherits EntityStructure

    <InteropStructureProperty(False)> Public Property Host As String = String.Empty
    <InteropStructureProperty(False)> Public Property UseCustomPort As Boolean = False
    <InteropStructureProperty(False)> Public Property Port As Short = 1433
    <InteropStructureProperty(False)> Public Property UseCredentials As Boolean = False
    <InteropStructureProperty(False)> Public Property Credentials As CredentialsStructure = Nothing
    <InteropStructureProperty(False)> Public Property Database As String = String.Empty

End Class

Public Class MySqlDatabaseConnectionConfigurationStructure
    Inherits EntityStructure

    <InteropStructureProperty(False)> Public Property Host As String = String.Empty
    <InteropStructureProperty(False)> Public Property UseCustomPort As Boolean = False
    <InteropStructureProperty(False)> Public Property Port As Short = 3306
    <InteropStructureProperty(False)> Public Property UseCredentials As Boolean = False
    <InteropStructureProperty(False)> Public Property Credentials As CredentialsStructure = Nothing
    <InteropStructureProperty(False)> Public Property Database As String = String.Empty

End Class

Public Class OdbcDataExchangeConnectionConfigurationStructure
    Inherits EntityStructure

    <InteropStructureProperty(False)> Public Property ConnectionString As String = String.Empty

End Class

Public Class DatasourceVariableValueCollectionStructure
    Inherits EntityStructure

    <InteropStructureProperty(False)> Public Property Datasource As DatasourceStructure = Nothing
    <InteropStructureProperty(False)> Public ReadOnly Property Values As New InteropStructureCollection(Of VariableValueStructure)

End Class
