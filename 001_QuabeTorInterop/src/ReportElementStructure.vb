''' <summary>
''' Represents a report element. See the child classes for more details.
''' </summary>
Public MustInherit Class ReportElementStructure
    Inherits EntityStructure

    ''' <summary>
    ''' Protected, so only derived element types can be constructed.
    ''' </summary>
    Protected Sub New()
    End Sub

    <InteropStructureProperty(False)>
    Public Property Code As String = String.Empty

    <InteropStructureProperty(False)>
    Public Property Name As String = String.Empty

    <InteropStructureProperty(False)>
    Public Property Condition As ExpressionStructure = Nothing

    <InteropStructureProperty(False)>
    Public Property FailOnFilterException As Boolean = False

    ''' <summary>
    ''' Read-only and created with the instance, so callers add actions to it instead of replacing
    ''' the collection.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public ReadOnly Property PreparationActions As New InteropStructureCollection(Of ActionStructure)()
End Class
