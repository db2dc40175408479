''' <summary>
''' Byte-backed choice of which field values to take from a datasource: all of them, the applicable
''' ones, or the filtered ones.
''' </summary>
Public Enum DatasourceFieldValueSelector As Byte
    All
    Applicable
    Filtered
End Enum
