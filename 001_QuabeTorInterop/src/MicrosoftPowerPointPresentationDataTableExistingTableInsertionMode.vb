''' <summary>
''' Byte-backed choice for writing into an existing PowerPoint table: overwrite its contents or
''' insert rows.
''' </summary>
Public Enum MicrosoftPowerPointPresentationDataTableExistingTableInsertionMode As Byte
    Overwrite
    InsertRows
End Enum
