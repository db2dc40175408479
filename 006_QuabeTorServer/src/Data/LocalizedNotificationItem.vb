Namespace Data

    ''' <summary>
    ''' Represents a localized notification item.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class LocalizedNotificationItem

        ''' <summary>
        ''' The message of the item.
        ''' </summary>
        Friend Property Message As String = String.Empty

    End Class

End Namespace
