''' <summary>
''' Byte-backed ways to place data table rows in an Excel worksheet: overwrite, insert rows, insert
''' cells, copy rows, or copy body rows.
''' </summary>
Public Enum MicrosoftExcelWorkbookDataTableRowInsertionMode As Byte
    Overwrite
    InsertRows
    InsertCells
    CopyRows
    CopyBodyRows
End Enum
