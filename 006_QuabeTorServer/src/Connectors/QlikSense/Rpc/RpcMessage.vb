' Builds JSON-RPC 2.0 request messages aimed at a handle and serializes them to a JSON string or
' UTF-8 bytes. Each message gets a random id when it is constructed. Its RpcParameter name/value
' pairs are collected into a "params" object keyed by parameter name. The handle can be replaced
' through ResetHandle before serializing, while id, method and parameters stay as constructed.
Imports QuabeTor.Server.Json
Imports System.Text

Namespace Connectors.QlikSense.Rpc

  Friend Class RpcMessage
    ''' <summary>
    ''' Shared by every message, so all ids come from one random sequence rather than a counter.
    ''' </summary>
    Private Shared _IdGenerator As Random = New Random()

    Private m_Handle As Integer = Integer.MinValue
    Private _Id As Integer = Integer.MinValue
    Private _Method As String = String.Empty
    Private _Parameters As RpcParameter() = Nothing

    Friend ReadOnly Property Id As Integer
      Get
        Return _Id
      End Get
    End Property

    Friend Property Handle As Integer
      Get
        Return m_Handle
      End Get
      Private Set
        m_Handle = Value
      End Set
    End Property

    Friend ReadOnly Property Method As String
      Get
        Return _Method
      End Get
    End Property

    Friend ReadOnly Property Parameters As RpcParameter()
      Get
        Return _Parameters
      End Get
    End Property

    Private Shared ReadOnly Property IdGenerator As Random
      Get
        Return _IdGenerator
      End Get
    End Property

    Friend Sub New(ByVal pHandle As Integer, ByVal pMethod As String, ByVal ParamArray pParameters As RpcParameter())
      ' The upper bound of Next is exclusive, so ids fall between 0 and Integer.MaxValue - 1.
      _Id = IdGenerator.Next(0, Integer.MaxValue)
      Handle = pHandle
      _Method = pMethod
      _Parameters = pParameters
    End Sub

    Friend Sub ResetHandle(ByVal pNewHandle As Integer)
      Handle = pNewHandle
    End Sub

    Private Function ToJsonObject() As JsonObject
      Dim o As New JsonObject()

      o("jsonrpc") = "2.0"
      o("id") = Id
      o("handle") = Handle
      o("method") = Method
      o("params") = New JsonObject()

      ' When no parameters are passed, ParamArray yields an empty array, so this loop is skipped
      ' and "params" serializes as {}.
      For Each p In Parameters
        ' JSON nodes are inserted as they are; any other value is wrapped through
        ' JsonValue.FromValue first.
        If TypeOf p.Value Is JsonNode Then
          o("params")(p.Name) = p.Value
        Else
          o("params")(p.Name) = JsonValue.FromValue(p.Value)
        End If
      Next

      Return o
    End Function

    Friend Function ToByteArray() As Byte()
      Return Encoding.UTF8.GetBytes(ToJsonObject.ToJsonString())
    End Function

    Public Overrides Function ToString() As String
      Return ToJsonObject.ToJsonString()
    End Function

  End Class

End Namespace
