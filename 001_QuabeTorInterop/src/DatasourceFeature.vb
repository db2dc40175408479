''' <summary>
''' Members take values 0 to 17 by position; inserting one shifts later values.
''' </summary>
Public Enum DatasourceFeature As Byte
    Expressions
    Themes
    Reloading
    Saving
    SavingToFileSystem
    SavingReducedToFileSystem
    FieldFilterRestrictions
    SqlQueries
    DaxOrDmvQueries
    Impersonation
    Filterable
    StoredProcedures
    SaveAsQvw
    VariableDefinitions
    InlineTables
    QlikViewUiAlerts
    NPrintingConnections
    ExecuteSqlStatement
End Enum
