''' <summary>
''' Pairs a variable name with its value, both held as strings and empty on a new instance.
''' </summary>
Public Class VariableValueStructure
    Inherits EntityStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property VariableName As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Value As String

    Public Sub New()

        Me.VariableName = String.Empty
        Me.Value = String.Empty

    End Sub

End Class
