''' <summary>
''' Identifies a user by user directory and user id strings, both empty on a new instance.
''' </summary>
Public Class UserIdentityStructure
    Inherits EntityStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property UserDirectory As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property UserId As String

    Public Sub New()

        Me.UserDirectory = String.Empty
        Me.UserId = String.Empty

    End Sub

End Class
