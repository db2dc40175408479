''' <summary>
''' Represents a report document, a report that was executed and rendered to a specific output type.
''' </summary>
Public Class ReportDocumentStructure
    Inherits RootEntityStructure

    Public Sub New()
    End Sub

    <InteropStructureProperty(False)>
    Public Property Title As String = String.Empty

    <InteropStructureProperty(False)>
    Public Property FileType As FileType = FileType.AdobePdfDocument

    ''' <summary>
    ''' Stays Nothing until rendered content is assigned.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property Content As Byte() = Nothing

    ''' <summary>
    ''' Defaults to Date.MaxValue rather than the current time, so the creation time has to be
    ''' assigned explicitly.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property CreationDateTimeUtc As Date = Date.MaxValue

    <InteropStructureProperty(False)>
    Public Property Tags As String() = New String() {}

    <InteropStructureProperty(False)>
    Friend Property SearchText As String = String.Empty
End Class
