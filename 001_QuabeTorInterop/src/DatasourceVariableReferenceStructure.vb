''' <summary>
''' Identifies a datasource variable by datasource Guid and variable name, both empty by default.
''' </summary>
Public Class DatasourceVariableReferenceStructure
  Inherits EntityStructure

  <InteropStructureProperty(False)>
  Public Property DatasourceId As Guid = Guid.Empty
  <InteropStructureProperty(False)>
  Public Property VariableName As String = String.Empty

End Class
