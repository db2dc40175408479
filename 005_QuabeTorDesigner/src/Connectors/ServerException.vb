' Two exception types carry the server's error payloads. ServerException keeps an
' ExceptionStructure and ServerNotificationException keeps a LocalizedNotificationStructure, and
' each takes the payload's message as its own.
Namespace Connectors

    Public Class ServerException
        Inherits Exception

        Friend Sub New(pException As QuabeTor.Interop.ExceptionStructure)

            MyBase.New(pException.Message)

            _Exception = pException

        End Sub

        Friend ReadOnly Property Exception As QuabeTor.Interop.ExceptionStructure

    End Class

    Friend Class ServerNotificationException
        Inherits Exception

        Friend Sub New(pNotification As QuabeTor.Interop.LocalizedNotificationStructure)

            MyBase.New(pNotification.Message)

            _Notification = pNotification

        End Sub

        Friend ReadOnly Property Notification As QuabeTor.Interop.LocalizedNotificationStructure

    End Class

End Namespace
