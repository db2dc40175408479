''' <summary>
''' Holds a task identifier, initially Nothing, together with an initially empty array of task
''' permission values, extending the inherited authorization structure.
''' </summary>
Public Class EffectiveTaskAuthorizationStructure
    Inherits EffectiveAuthorizationStructure

    Public Sub New()
        MyBase.New()
    End Sub

    <InteropStructureProperty(False)>
    Public Property Task() As TaskIdentifierStructure = Nothing

    <InteropStructureProperty(False)>
    Public Property Permissions() As TaskAuthorizationStructure.TaskPermission() = {}

End Class
