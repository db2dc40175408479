''' <summary>
''' A typed style property for horizontal content alignment, whose default constant is Left.
''' </summary>
Public Class HorizontalContentAlignmentStylePropertyStructure
            Inherits TypedStylePropertyStructure(Of HorizontalContentAlignment)

            Protected Overrides Function GetDefaultConstant() As Object

                Return HorizontalContentAlignment.Left

            End Function

        End Class
