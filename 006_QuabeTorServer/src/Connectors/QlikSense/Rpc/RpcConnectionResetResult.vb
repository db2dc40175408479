' Carries a callback recipient's answer after RpcConnection reconnects: whether the interrupted
' request should be resent, and which new handle replaces each old one.
Namespace Connectors.QlikSense.Rpc

    Friend Class RpcConnectionResetResult

        Private _RequestContinue As Boolean = False
        Private _NewHandlesByOldHandle As New Dictionary(Of Integer, Integer)

        Friend ReadOnly Property RequestContinue As Boolean
            Get
                Return _RequestContinue
            End Get
        End Property

        Private ReadOnly Property NewHandlesByOldHandle As Dictionary(Of Integer, Integer)
            Get
                Return _NewHandlesByOldHandle
            End Get
        End Property

        Friend Sub New(ByVal pRequestContinue As Boolean)

            Me._RequestContinue = pRequestContinue
        End Sub

        ''' <summary>
        ''' Registering the same old handle again overwrites its earlier mapping.
        ''' </summary>
        Friend Sub RegisterNewHandle(ByVal pOldHandle As Integer, ByVal pNewHandle As Integer)

            Me.NewHandlesByOldHandle.Item(pOldHandle) = pNewHandle
        End Sub

        ''' <summary>
        ''' -1 maps to -1 without a lookup; any other handle that was never registered raises
        ''' KeyNotFoundException.
        ''' </summary>
        Friend Function GetNewHandle(ByVal pOldHandle As Integer) As Integer

            If pOldHandle = -1 Then
                Return -1
            Else
                Return Me.NewHandlesByOldHandle.Item(pOldHandle)
            End If
        End Function
    End Class
End Namespace
