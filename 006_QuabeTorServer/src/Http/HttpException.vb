' Carries a reason to the controller, which answers SessionExpired with status 498 and any other
' reason with a final 401.
Namespace Http
Friend Class HttpException
    Inherits Exception

    Friend ReadOnly Property Reason As HttpExceptionReason = HttpExceptionReason.SessionExpired

    Friend Sub New(pReason As HttpExceptionReason)
        Me.Reason = pReason
    End Sub

End Class
End Namespace
