' Holds one Power BI workspace's settings together with its datasets. The debugger shows the
' workspace's name, type and dataset count.
Namespace Connectors.PowerBi
  <DebuggerDisplay("PowerBiWorkspace: {Name}, {Type}, {Datasets.Count} Datasets")>
  Public Class PowerBiWorkspace
    Public Property Id As String
    Public Property IsReadOnly As Boolean
    Public Property IsOnDedicatedCapacity As Boolean
    Public Property CapacityId As String
    Public Property DefaultDatasetStorageFormat As String
    Public Property Type As String
    Public Property Name As String
    ''' <summary>
    ''' The list is created with the workspace and cannot be replaced, so callers fill it by adding
    ''' datasets to it.
    ''' </summary>
    Public ReadOnly Property Datasets As New List(Of PowerBiDataset)
  End Class
End Namespace
