''' <summary>
''' Wraps a Guid value, which is Guid.Empty by default or set by the one-argument constructor.
''' </summary>
Public Class GuidStructure
            Inherits InteropStructure

            <InteropStructureProperty(False)> Public Property Value As Guid = Guid.Empty

            Public Sub New()

            End Sub

            Public Sub New(pValue As Guid)

                Me.Value = pValue

            End Sub

        End Class
