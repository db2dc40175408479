''' <summary>
''' Action holding a single Code expression, which stays Nothing until it is assigned.
''' </summary>
Public Class ExecuteCodeActionStructure
    Inherits ActionStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Code As ExpressionStructure

    Public Sub New()

        Me.Code = Nothing

    End Sub

End Class
