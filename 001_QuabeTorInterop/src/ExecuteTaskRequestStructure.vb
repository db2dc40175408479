''' <summary>
''' Request holding a task, initially Nothing, and a read-only parameter-value collection created
''' with each instance, so callers fill it rather than replace it.
''' </summary>
Public Class ExecuteTaskRequestStructure
    Inherits RequestStructure

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Properties"

    <InteropStructureProperty(False)>
    Public Property Task() As TaskStructure = Nothing

    <InteropStructureProperty(False)>
    Public ReadOnly Property ParameterValues() As InteropStructureCollection(Of ParameterValueStructure) = New InteropStructureCollection(Of ParameterValueStructure)()

#End Region

End Class
