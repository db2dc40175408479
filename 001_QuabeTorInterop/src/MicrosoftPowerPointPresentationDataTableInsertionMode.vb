''' <summary>
''' Byte-backed PowerPoint data table targets: a newly created table, an existing table, or an
''' MsoChart.
''' </summary>
Public Enum MicrosoftPowerPointPresentationDataTableInsertionMode As Byte
    CreateNewTable
    WriteIntoExistingTable
    FillMsoChart
End Enum
