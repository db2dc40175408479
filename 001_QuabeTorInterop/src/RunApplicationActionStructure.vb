''' <summary>
''' Action whose application path and arguments are expressions, with optional run-as credentials
''' and a retry limit. By default both expressions and the credentials are Nothing,
''' RunAsSpecificUser is off and the retry count is zero.
''' </summary>
Public Class RunApplicationActionStructure
    Inherits ActionStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property ApplicationPath As ExpressionStructure
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Arguments As ExpressionStructure
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property RunAsSpecificUser As Boolean
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property RunAsCredentials As CredentialsStructure
    ''' <summary>
    ''' Int16, so the largest retry count it can hold is 32767.
    ''' </summary>
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property MaximumNumberOfRetries As Int16

    Public Sub New()

        Me.ApplicationPath = Nothing
        Me.Arguments = Nothing
        Me.RunAsSpecificUser = False
        Me.RunAsCredentials = Nothing
        Me.MaximumNumberOfRetries = 0

    End Sub

End Class
