''' <summary>
''' Adds a report identifier, initially Nothing, and an initially empty array of report permission
''' values to the inherited authorization fields.
''' </summary>
Public Class EffectiveReportAuthorizationStructure
    Inherits EffectiveAuthorizationStructure

    Public Sub New()
        MyBase.New()
    End Sub

    <InteropStructureProperty(False)>
    Public Property Report() As ReportIdentifierStructure = Nothing

    <InteropStructureProperty(False)>
    Public Property Permissions() As ReportAuthorizationStructure.ReportPermission() = {}

End Class
