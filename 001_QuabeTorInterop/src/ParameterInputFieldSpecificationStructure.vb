''' <summary>
''' Abstract base for parameter input field settings: a display position starting at 0, plus hidden
''' and multi-value flags that both start off.
''' </summary>
Public MustInherit Class ParameterInputFieldSpecificationStructure
    Inherits EntityStructure

    <InteropStructureProperty(False)> _
    Public Property DisplayIndex() As Integer = 0

    <InteropStructureProperty(False)> _
    Public Property Hidden() As Boolean = False

    <InteropStructureProperty(False)> _
    Public Property AllowMultipleValues() As Boolean = False

End Class
