' Defines a named parameter with its input field specification and a read-only list of default
' value expressions that starts empty.
Imports Newtonsoft.Json

''' <summary>
''' Holds all definition of single parameter
''' </summary>
Public Class ParameterStructure
    Inherits EntityStructure

    <InteropStructureProperty(False)> _
    Public Property Name() As String = String.Empty

    ''' <summary>
    ''' Starts as a text input field, so a new parameter has a specification before any is assigned.
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property InputFieldSpecification() As ParameterInputFieldSpecificationStructure = New TextParameterInputFieldSpecificationStructure

    <InteropStructureProperty(False)> _
    Public ReadOnly Property DefaultValues() As New InteropStructureCollection(Of ExpressionStructure)

End Class
