' Holds the reconnect policy that ReconnectSocket reads: how many failed connect calls to tolerate
' and how long to sleep between them.
Namespace Connectors.QlikSense.Rpc

    Friend Class RpcConnectionResetSettings

        Private _MaximumNumberOfRetries As Integer = Int32.MinValue
        Private _TimeBeforeRetry As TimeSpan = TimeSpan.MinValue

        ''' <summary>
        ''' Zero disables reconnecting entirely; with 2, the third failed attempt ends the retries.
        ''' </summary>
        Friend ReadOnly Property MaximumNumberOfRetries As Integer
            Get
                Return _MaximumNumberOfRetries
            End Get
        End Property

        Friend ReadOnly Property TimeBeforeRetry As TimeSpan
            Get
                Return _TimeBeforeRetry
            End Get
        End Property

        Friend Sub New(ByVal pMaximumNumberOfRetries As Integer, ByVal pTimeBeforeRetry As TimeSpan)

            Me._MaximumNumberOfRetries = pMaximumNumberOfRetries
            Me._TimeBeforeRetry = pTimeBeforeRetry
        End Sub

    End Class

End Namespace
