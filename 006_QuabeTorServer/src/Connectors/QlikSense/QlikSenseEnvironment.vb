Imports Qlik.Sense.JsonRpc

Namespace Connectors.QlikSense
    ''' <summary>
    ''' Manages the Qlik Sense environment.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class QlikSenseEnvironment

        ''' <summary>
        ''' Initializes the global options for the environment.
        ''' </summary>
        Friend Shared Sub Initialize()
            'Set the default timeout to infinite (in social waiting time is not applicable).
            RpcConnection.Timeout = Integer.MaxValue
        End Sub
    End Class

End Namespace
