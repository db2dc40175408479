''' <summary>
''' A named global module implementing IModule, whose name and code strings start empty.
''' </summary>
Public Class GlobalModuleStructure
  Inherits RootEntityStructure
  Implements IModule

  <InteropStructureProperty(False)> Public Property Name As String = String.Empty Implements IModule.Name
  <InteropStructureProperty(False)> Public Property Code As String = String.Empty Implements IModule.Code

End Class
