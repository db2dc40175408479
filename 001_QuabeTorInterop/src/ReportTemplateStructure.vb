''' <summary>
''' Holds a named report template whose raw bytes stay Nothing until content is assigned.
''' </summary>
Public Class ReportTemplateStructure
    Inherits EntityStructure

    Public Sub New()
    End Sub

    <InteropStructureProperty(False)>
    Public Property Name As String = String.Empty

    <InteropStructureProperty(False)>
    Public Property Content As Byte() = Nothing
End Class
