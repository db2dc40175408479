Namespace Data

    ''' <summary>
    ''' Provides handy methods in the context of a notification.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class NotificationSupporter

        ''' <summary>
        ''' Gets the localized stack trace of a specified exception. The localized stack trace returns the stack trace of the exception itself plus the localized stack traces of all inner exceptions.
        ''' </summary>
        ''' <param name="pException">
        ''' The specified exception.
        ''' </param>
        Friend Shared Function GetStackTrace(pException As Exception) As String

            Dim lException As Exception = pException
            Dim lStackTrace As String = String.Empty
            Dim lSeparator As String = String.Empty

            ' The walk goes outermost exception first. Each block is the type name, the message
            ' and the stack trace, and blocks after the first are preceded by a line break. A
            ' stack trace of Nothing concatenates as an empty string, and a Nothing argument
            ' returns an empty string.
            Do Until lException Is Nothing
                lStackTrace &= lSeparator & lException.GetType.Name & ": " & lException.Message & Environment.NewLine & lException.StackTrace
                lSeparator = Environment.NewLine
                lException = lException.InnerException

            Loop

            Return lStackTrace

        End Function

    End Class

End Namespace
