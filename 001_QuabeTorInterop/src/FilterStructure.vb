''' <summary>
''' Pairs a field name with a read-only collection of filter values, which is created empty with
''' each instance.
''' </summary>
Public Class FilterStructure
            Inherits EntityStructure

            <InteropStructureProperty(False)> Public Property FieldName As String = String.Empty

            <InteropStructureProperty(False)> Public ReadOnly Property Values As InteropStructureCollection(Of FilterValueStructure) = New InteropStructureCollection(Of FilterValueStructure)

        End Class
