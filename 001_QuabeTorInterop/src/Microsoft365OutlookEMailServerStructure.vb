''' <summary>
''' Mail server settings that add tenant id, client id and client secret strings. The base
''' constructor runs first, then all three strings are set to empty.
''' </summary>
Public Class Microsoft365OutlookEMailServerStructure
    Inherits EMailServerStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property TenantId As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property ClientId As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property ClientSecret As String

    Public Sub New()

        MyBase.New()

        Me.TenantId = String.Empty
        Me.ClientId = String.Empty
        Me.ClientSecret = String.Empty

    End Sub

End Class
