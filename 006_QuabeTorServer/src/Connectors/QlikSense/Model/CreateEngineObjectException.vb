Namespace Connectors.QlikSense.Model
''' <summary>
''' Exception that carries only a message. It is Friend, so it is not visible outside this assembly.
''' </summary>
Friend Class CreateEngineObjectException: Inherits Exception

    ''' <summary>
    ''' Initializes a new instance of the <see cref="CreateEngineObjectException"/> class.
    ''' </summary>
    ''' <param name="pMessage">The message.</param>
    Friend Sub New(pMessage As String)
        MyBase.New(pMessage)
    End Sub

End Class
End Namespace
