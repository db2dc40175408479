''' <summary>
''' Report document adding a Users collection that is created with the instance, so cloning and
''' deserialization fill it in place.
''' </summary>
Public Class LibraryReportDocumentStructure
    Inherits ReportDocumentStructure

    Private _Users As New InteropStructureCollection(Of UserStructure)

    <InteropStructurePropertyAttribute(False)>
    Public ReadOnly Property Users As InteropStructureCollection(Of UserStructure)
        Get
            Return _Users
        End Get
    End Property
End Class
