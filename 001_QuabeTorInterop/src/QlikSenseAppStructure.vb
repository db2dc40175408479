''' <summary>
''' Identifies an app by its id, its name and its container name. All three strings start empty, so
''' none is Nothing on a new instance.
''' </summary>
Public Class QlikSenseAppStructure
    Inherits InteropStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property AppId As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property AppName As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property ContainerName As String

    Public Sub New()

        MyBase.New

        Me.AppId = String.Empty
        Me.AppName = String.Empty
        Me.ContainerName = String.Empty

    End Sub

End Class
