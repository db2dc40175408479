''' <summary>
''' An abstract root entity that gives global styles a name, empty by default.
''' </summary>
Public MustInherit Class GlobalStyleStructure
  Inherits RootEntityStructure

  <InteropStructureProperty(False)> Public Property Name As String = String.Empty

End Class
