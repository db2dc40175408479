' Holds a named parameter with a list of value expressions and flattens them into one evaluated
' value.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class ParameterValue
    Inherits ComponentEntity

#Region "Properties"

    <EntityProperty()>
    Friend Property ParameterName As String = String.Empty

    <ChildEntityList()>
    Friend ReadOnly Property Values As New EntityList(Of Expression)

#End Region

#Region "Methods"

    ''' <summary>
    ''' Appends each expression's results in order. Expressions yielding {a} and {b,c} give {a,b,c},
    ''' and no expressions give an empty list.
    ''' </summary>
    Friend Function Evaluate() As EvaluatedParameterValue

      Dim evaluatedValues As New Collections.ObjectList

      For Each value In Me.Values
        evaluatedValues.AddRange(value.Evaluate)
      Next

      Return New EvaluatedParameterValue(Me.ParameterName, evaluatedValues)

    End Function

#End Region

  End Class
End Namespace
