Namespace Connectors

  ''' <summary>
  ''' Which values of a datasource field are read.
  ''' </summary>
  Friend Enum DatasourceFieldValueSelector As Byte
    All
    Filtered
    Applicable
    Selected
    AllValues
    AllSelectedValues
  End Enum

End Namespace
