''' <summary>
''' Connection settings made of an account identifier, role, database, schema and warehouse names,
''' plus credentials. The five strings start empty, while Credentials stays Nothing until it is
''' assigned, so code that reads it must expect Nothing.
''' </summary>
Public Class SnowflakeDatabaseConnectionConfigurationStructure
    Inherits EntityStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property AccountIdentifier As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property Role As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property Database As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property Schema As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property Warehouse As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property Credentials As CredentialsStructure

    Public Sub New()

        Me.AccountIdentifier = String.Empty
        Me.Role = String.Empty
        Me.Database = String.Empty
        Me.Schema = String.Empty
        Me.Warehouse = String.Empty
        Me.Credentials = Nothing

    End Sub

End Class
