''' <summary>
''' Defines the connection settings for four kinds of SQL-based datasource, each derived from
''' SqlDatasourceStructure and carrying its settings as properties marked with
''' InteropStructurePropertyAttribute(False). What each kind can do comes from GetFeatures. A
''' subclass either keeps the base list unchanged, extends it, or replaces it outright, so a change
''' to the base list reaches only the kinds that do not replace it.
''' </summary>
Public Class OracleDatabaseDatasourceStructure
    Inherits SqlDatasourceStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The host address of the database server.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Host As String = String.Empty
    ''' <summary>
    ''' The port of the database server.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Port As Short = 1433
    ''' <summary>
    ''' The credentials.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Credentials As CredentialsStructure
    ''' <summary>
    ''' The service name.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property ServiceName As String = String.Empty
#End Region
End Class

Public Class MicrosoftSqlServerDatabaseDatasourceStructure
    Inherits SqlDatasourceStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The connection configuration.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property ConnectionConfiguration As MicrosoftSqlServerDatabaseConnectionConfigurationStructure = Nothing
#End Region

#Region "Methods"
    ''' <summary>
    ''' Starts from the base list and appends StoredProcedures, so the result keeps the base entries
    ''' in their order with StoredProcedures last. Any feature later added to the base list also
    ''' shows up here.
    ''' </summary>
    Public Overrides Function GetFeatures() As DatasourceFeature()
        Dim features As New List(Of DatasourceFeature)
        features.AddRange(MyBase.GetFeatures())
        features.Add(DatasourceFeature.StoredProcedures)
        Return features.ToArray()
    End Function
#End Region
End Class

Public Class MySqlDatabaseDatasourceStructure
    Inherits SqlDatasourceStructure

    ''' <summary>
    ''' This class has no GetFeatures override, so it reports exactly the base
    ''' SqlDatasourceStructure feature list.
    ''' </summary>
    <InteropStructurePropertyAttribute(False)>
    Public Property ConnectionConfiguration As MySqlDatabaseConnectionConfigurationStructure = Nothing
End Class

''' <summary>
''' Each AuthenticationType reads its own properties: ConnectionString, or TenantId, ClientId,
''' ClientSecret, WorkspaceName and DatasetName.
''' </summary>
Public Class PowerBiDatasourceStructure
    Inherits SqlDatasourceStructure

    <InteropStructurePropertyAttribute(False)>
    Public Property ConnectionString As String = String.Empty
    <InteropStructurePropertyAttribute(False)>
    Public Property TenantId As String = String.Empty
    <InteropStructurePropertyAttribute(False)>
    Public Property ClientId As String = String.Empty
    <InteropStructurePropertyAttribute(False)>
    Public Property ClientSecret As String = String.Empty
    <InteropStructurePropertyAttribute(False)>
    Public Property WorkspaceName As String = String.Empty
    <InteropStructurePropertyAttribute(False)>
    Public Property DatasetName As String = String.Empty
    <InteropStructurePropertyAttribute(False)>
    Public Property AuthenticationType As PowerBiAuthenticationType = PowerBiAuthenticationType.ConnectionString

    ''' <summary>
    ''' Does not call MyBase, so no base feature is inherited. The result is always exactly these
    ''' two entries.
    ''' </summary>
    Public Overrides Function GetFeatures() As DatasourceFeature()
        Return {DatasourceFeature.SqlQueries, DatasourceFeature.DaxOrDmvQueries}
    End Function

    ''' <summary>
    ''' The values are fixed explicitly as 0 and 2, so a Byte value of 1 matches no named member.
    ''' </summary>
    Public Enum PowerBiAuthenticationType As Byte
        ConnectionString = 0
        AzureServicePrincipal = 2
    End Enum
End Class
