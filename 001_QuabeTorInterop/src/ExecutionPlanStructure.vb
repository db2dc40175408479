''' <summary>
''' Entity holding an active flag, a time-zone name, local start and end times that both default to
''' DateTime.MaxValue with a flag for whether the end applies, a five-minute maximum delay and a
''' frequency. The frequency is a non-root entity, so duplicating a plan duplicates it too.
''' </summary>
Public Class ExecutionPlanStructure
    Inherits EntityStructure


#Region "Properties"

    <InteropStructureProperty(False)>
    Public Property IsActive() As Boolean = False

    <InteropStructureProperty(False)>
    Public Property TimeZone() As String = String.Empty

    <InteropStructureProperty(False)>
    Public Property StartDateTimeLcl() As DateTime = DateTime.MaxValue

    <InteropStructureProperty(False)>
    Public Property HasEndDateTime() As Boolean = False

    <InteropStructureProperty(False)>
    Public Property EndDateTimeLcl() As DateTime = DateTime.MaxValue

    <InteropStructureProperty(False)>
    Public Property MaximumDelay() As TimeSpan = TimeSpan.FromMinutes(5)

    <InteropStructureProperty(False)>
    Public Property Frequency() As ExecutionFrequencyStructure = Nothing

#End Region

End Class
