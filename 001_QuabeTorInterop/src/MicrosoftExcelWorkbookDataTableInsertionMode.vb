''' <summary>
''' Byte-backed choice between writing an Excel data table to a worksheet or filling an MsoChart
''' with it.
''' </summary>
Public Enum MicrosoftExcelWorkbookDataTableInsertionMode As Byte
    WriteToWorksheet
    FillMsoChart
End Enum
