''' <summary>
''' Serializable, indexed collection of InteropStructure items that exposes count, add, remove and
''' clear operations, and declares its own typed GetEnumerator for iterating the items.
''' </summary>
Public Interface IInteropStructureCollection
    Inherits IInteropObject

    ReadOnly Property Count As Integer
    Default Property Item(pIndex As Integer) As InteropStructure
    Sub Clear()
    Sub Add(pItem As InteropStructure)
    Sub Remove(pItem As InteropStructure)
    Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of InteropStructure)

End Interface
