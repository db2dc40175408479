' Holds one read-only name/value pair, which RpcMessage places under its "params" object using
' Name as the key.
Namespace Connectors.QlikSense.Rpc
  Friend Class RpcParameter

    Private _Name As String = String.Empty
    Private _Value As Object = Nothing

    Friend ReadOnly Property [Name] As String
      Get
        Return _Name
      End Get
    End Property

    Friend ReadOnly Property Value As Object
      Get
        Return _Value
      End Get
    End Property

    Friend Sub New(ByVal pName As String, ByVal pValue As Object)
      _Name = pName
      ' Value may be a JSON node or any plain object.
      _Value = pValue
    End Sub

  End Class
End Namespace
