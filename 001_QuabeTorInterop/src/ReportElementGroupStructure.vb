''' <summary>
''' Represents a group of report elements. Such elements can be conditionally added to a report, but the conditions are only evaluated once.
''' </summary>
Public Class ReportElementGroupStructure
    Inherits EntityStructure

    Public Sub New()
    End Sub

    <InteropStructureProperty(False)>
    Public Property Name As String = String.Empty

    ''' <summary>
    ''' Per the summary, this condition is evaluated once for the whole group, not once per element.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property Condition As ExpressionStructure = Nothing

    ''' <summary>
    ''' This collection is read-only, so callers add to it instead of replacing it.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public ReadOnly Property PreparationActions As New InteropStructureCollection(Of ActionStructure)()

    <InteropStructureProperty(False)>
    Public ReadOnly Property Elements As New InteropStructureCollection(Of ReportElementStructure)()
End Class
