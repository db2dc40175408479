''' <summary>
''' Wraps expression code as a string, which is empty by default or set by the one-argument
''' constructor.
''' </summary>
Public Class ExpressionStructure
            Inherits EntityStructure

            <InteropStructureProperty(False)> Public Property Code As String = String.Empty

            Public Sub New()

            End Sub

            Public Sub New(pCode As String)

                Me.Code = pCode

            End Sub

        End Class
