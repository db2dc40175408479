''' <summary>
''' An abstract parameter input field specification that holds an expression source, unset by
''' default.
''' </summary>
Public MustInherit Class ExpressionSourceParameterInputFieldSpecificationStructure
  Inherits ParameterInputFieldSpecificationStructure

            <InteropStructureProperty(False)> Public Property Source As ExpressionSourceStructure = Nothing

        End Class
