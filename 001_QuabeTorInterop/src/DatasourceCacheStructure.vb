''' <summary>
''' Caches what is known about one datasource: its field, variable and bookmark names as arrays, and
''' collections of its objects and reports. The arrays start empty rather than Nothing. The two
''' collections are created once in the constructor and exposed read-only, so callers add to them
''' instead of replacing them. GetObject looks up an entry in Objects.
''' </summary>
Public Class DatasourceCacheStructure
    Inherits WorkspaceEntityStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property Datasource As DatasourceStructure
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property FieldNames As String()
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property VariableNames As String()
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public Property BookmarkNames As String()
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public ReadOnly Property Objects As InteropStructureCollection(Of DatasourceObjectStructure)
    <InteropStructureProperty(isWorkspaceScoped:=False)> Public ReadOnly Property Reports As InteropStructureCollection(Of DatasourceReportStructure)

    Public Sub New()

        Me.Datasource = Nothing
        Me.FieldNames = New String() {}
        Me.VariableNames = New String() {}
        Me.BookmarkNames = New String() {}
        Me.Objects = New InteropStructureCollection(Of DatasourceObjectStructure)
        Me.Reports = New InteropStructureCollection(Of DatasourceReportStructure)

    End Sub

    ''' <summary>
    ''' Linear scan that returns the first object whose ObjectId equals the given id using VB string
    ''' equality. It returns Nothing when nothing matches or Objects is empty.
    ''' </summary>
    Public Function GetObject(pObjectId As String) As DatasourceObjectStructure

        For Each lObject In Me.Objects
            If lObject.ObjectId = pObjectId Then Return lObject
        Next

        Return Nothing

    End Function

End Class
