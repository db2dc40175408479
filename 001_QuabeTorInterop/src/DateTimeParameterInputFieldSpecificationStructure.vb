''' <summary>
''' Adds a single AllowToSpecifyTime flag, False by default, to the parameter input-field
''' specification.
''' </summary>
Public Class DateTimeParameterInputFieldSpecificationStructure
  Inherits ParameterInputFieldSpecificationStructure

  <InteropStructureProperty(False)>
  Public Property AllowToSpecifyTime As Boolean = False


End Class
