''' <summary>
''' A named global page size that pairs a name with a page size structure, unset by default.
''' </summary>
Public Class GlobalPageSizeStructure
            Inherits RootEntityStructure

            <InteropStructureProperty(False)> Public Property Name As String = String.Empty
            <InteropStructureProperty(False)> Public Property Size As PageSizeStructure = Nothing

        End Class
