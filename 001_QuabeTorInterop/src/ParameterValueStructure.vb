''' <summary>
''' Holds definition of one single parameter value
''' </summary>
Public Class ParameterValueStructure
    Inherits EntityStructure

    <InteropStructureProperty(False)> _
    Public Property ParameterName() As String = String.Empty

    ''' <summary>
    ''' This collection is read-only and created with the instance. It holds any number of
    ''' expressions for the named parameter.
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public ReadOnly Property Values() As New InteropStructureCollection(Of ExpressionStructure)

End Class
