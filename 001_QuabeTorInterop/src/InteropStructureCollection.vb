''' <summary>
''' A List(Of T) of structures that also satisfies IInteropStructureCollection through private
''' members. This lets non-generic code such as the JSON converter and InteropSupporter count,
''' index, clear, add and enumerate items as plain InteropStructure. Items handed in through that
''' interface are converted to T at run time, so a structure of another type raises an
''' InvalidCastException.
''' </summary>
Public NotInheritable Class InteropStructureCollection(Of T As InteropStructure)
    Inherits List(Of T)
    Implements IInteropStructureCollection

    Private ReadOnly Property InteropCount As Integer Implements IInteropStructureCollection.Count
        Get
            Return MyBase.Count
        End Get
    End Property

    Private Property InteropItem(ByVal pIndex As Integer) As InteropStructure Implements IInteropStructureCollection.Item
        Get
            Return MyBase.Item(pIndex)
        End Get
        Set(ByVal pValue As InteropStructure)
            MyBase.Item(pIndex) = pValue
        End Set
    End Property

    Public Function Serialize() As String Implements IInteropObject.Serialize
        Return JsonSerializer.SerializeToJson(Me)
    End Function

    Private Sub InteropClear() Implements IInteropStructureCollection.Clear
        MyBase.Clear()
    End Sub

    Private Sub InteropAdd(ByVal pItem As InteropStructure) Implements IInteropStructureCollection.Add
        MyBase.Add(pItem)
    End Sub

    Private Sub InteropRemove(ByVal pItem As InteropStructure) Implements IInteropStructureCollection.Remove
        MyBase.Remove(pItem)
    End Sub

    ''' <summary>
    ''' Copies pItems to a list before clearing, so passing this same collection or a query over it
    ''' still works; otherwise Clear would empty the source first.
    ''' </summary>
    Public Sub ReplaceAll(ByVal pItems As IEnumerable(Of T))
        Dim _Items As List(Of T) = pItems.ToList
        MyBase.Clear()
        MyBase.AddRange(_Items)
    End Sub

    Private Function InteropGetEnumerator() As IEnumerator(Of InteropStructure) Implements IInteropStructureCollection.GetEnumerator
        Return MyBase.GetEnumerator
    End Function
End Class
