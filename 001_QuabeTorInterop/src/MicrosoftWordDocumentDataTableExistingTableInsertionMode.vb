''' <summary>
''' Byte-backed choice for writing into an existing Word table: overwrite its contents or insert
''' rows.
''' </summary>
Public Enum MicrosoftWordDocumentDataTableExistingTableInsertionMode As Byte
    Overwrite
    InsertRows
End Enum
