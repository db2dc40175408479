Namespace Data

    ''' <summary>
    ''' Represents a localized notification category.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class LocalizedNotificationCategory

        ''' <summary>
        ''' The title.
        ''' </summary>
        Friend Property Title As String = String.Empty

        ''' <summary>
        ''' Gets the items of the category.
        ''' </summary>
        Friend ReadOnly Property Items As New List(Of LocalizedNotificationItem)

        ''' <summary>
        ''' Gets the messages of the items.
        ''' </summary>
        Friend Function GetItemMessages() As IEnumerable(Of String)

            ' Each call returns a new list in item order, so changing it does not alter Items.
            Dim lMessages As New List(Of String)
            For Each lItem As LocalizedNotificationItem In Me.Items
                lMessages.Add(lItem.Message)

            Next

            Return lMessages

        End Function

    End Class

End Namespace
