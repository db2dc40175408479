''' <summary>
''' Wraps one filter value string, which is empty by default or set by the one-argument constructor.
''' </summary>
Public Class FilterValueStructure
            Inherits EntityStructure

            <InteropStructureProperty(False)> Public Property Value As String = String.Empty

            Public Sub New()

            End Sub

            Public Sub New(pValue As String)

                Me.Value = pValue

            End Sub

        End Class
