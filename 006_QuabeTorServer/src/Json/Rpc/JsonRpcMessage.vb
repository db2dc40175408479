' Base for JSON-RPC 2.0 requests and responses. It holds the numeric Id and writes the envelope
' both share ("id" and "jsonrpc":"2.0") before the subclass adds its own fields. When parsing, it
' picks the subclass to use.
Imports QuabeTor.Server.Threading

Namespace Json.Rpc
    Friend MustInherit Class JsonRpcMessage

#Region "Properties"

        Private Shared ReadOnly Property IdCreationLock As New Lockable
        Private Shared Property LastCreatedId As Integer = 0
        Friend ReadOnly Property Id As Integer = Integer.MinValue

#End Region

#Region "Constructors"

        Protected Sub New(pId As Integer)
            _Id = pId
        End Sub

#End Region

#Region "Methods"

        Friend Shared Function FromJsonObject(pObject As JsonObject) As JsonRpcMessage
            ' Any object with a "method" property is read as a request; everything else is read as
            ' a response.
            If pObject.HasProperty("method") = True Then
                Return JsonRpcRequest.FromJsonObject(pObject)
            Else
                Return JsonRpcResponse.FromJsonObject(pObject)
            End If
        End Function

        Friend Function AsRequest() As JsonRpcRequest
            Return DirectCast(Me, JsonRpcRequest)
        End Function

        Friend Function AsResponse() As JsonRpcResponse
            Return DirectCast(Me, JsonRpcResponse)
        End Function

        ''' <summary>
        ''' IDs come from one counter shared by all messages and guarded by a lock. After
        ''' Integer.MaxValue the counter resets, so the next ID is 1, never 0 or negative.
        ''' </summary>
        Protected Shared Function CreateId() As Integer
            Using IdCreationLock.CreateLock()
                If LastCreatedId = Integer.MaxValue Then
                    LastCreatedId = 0
                End If
                LastCreatedId += 1
                Return LastCreatedId
            End Using
        End Function

        Protected MustOverride Sub ToJsonObject(pObject As JsonObject)

        Friend Function ToJsonObject() As JsonObject
            Dim lReturn As New JsonObject
            lReturn("id") = Me.Id
            lReturn("jsonrpc") = "2.0"

            ToJsonObject(lReturn)

            Return lReturn
        End Function

        Friend Function ToByteArray() As Byte()
            Return System.Text.Encoding.UTF8.GetBytes(ToJsonObject().ToJsonString())
        End Function

#End Region

    End Class

End Namespace
