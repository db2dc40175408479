''' <summary>
''' Three authorization structures pair a permission array with an optional target: workspace-wide
''' rights, rights on one task, and rights on one report. Permission arrays start empty rather than
''' Nothing, while the Task and Report targets start as Nothing.
''' </summary>
Public Class WorkspaceAuthorizationStructure
    Inherits AuthorizationStructure

    ''' <summary>
    ''' Byte values follow declaration order from 0, so ManageContent is 6; reordering members
    ''' shifts the value of every later member.
    ''' </summary>
    Public Enum WorkspacePermission As Byte
        RequestReportDocumentsFromReports
        RequestReportDocumentsFromDatasourceObjects
        SubscribeToReports
        SubscribeToDatasourceObjects
        ExecuteTasks
        UseAlerting
        ManageContent
    End Enum

    Public Sub New()

    End Sub

    <InteropStructureProperty(False)>
    Public Property Permissions As WorkspacePermission() = New WorkspacePermission() {}
End Class

Public Class TaskAuthorizationStructure
    Inherits AuthorizationStructure

    Public Enum TaskPermission As Byte
        Execute
    End Enum

    Public Sub New()

    End Sub

    <InteropStructureProperty(False)>
    Public Property Task As TaskStructure = Nothing

    <InteropStructureProperty(False)>
    Public Property Permissions As TaskPermission() = New TaskPermission() {}
End Class

Public Class ReportAuthorizationStructure
    Inherits AuthorizationStructure

    Public Enum ReportPermission As Byte
        Request
        Subscribe
    End Enum

    Public Sub New()

    End Sub

    <InteropStructureProperty(False)>
    Public Property Report As ReportStructure = Nothing

    <InteropStructureProperty(False)>
    Public Property Permissions As ReportPermission() = New ReportPermission() {}
End Class
