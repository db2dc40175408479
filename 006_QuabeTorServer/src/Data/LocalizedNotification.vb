Namespace Data

    ''' <summary>
    ''' Represents a localized notification.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class LocalizedNotification

        ''' <summary>
        ''' The type.
        ''' </summary>
        ''' <remarks>
        ''' Default value is <see cref="Notification.NotificationType.Information" />.
        ''' </remarks>
        Friend Property Type As Notification.NotificationType = Notification.NotificationType.Information

        ''' <summary>
        ''' The title.
        ''' </summary>
        Friend Property Title As String = String.Empty

        ''' <summary>
        ''' The message.
        ''' </summary>
        Friend Property Message As String = String.Empty

        ''' <summary>
        ''' Additional information (typically settings) related to the message.
        ''' </summary>
        Friend Property AdditionalInformation As String = String.Empty

        ''' <summary>
        ''' The stack trace of the entire exception, which is caught (including inner exceptions).
        ''' </summary>
        Friend Property StackTrace As String = String.Empty

        ''' <summary>
        ''' Gets the items of the notification.
        ''' </summary>
        Friend ReadOnly Property Items As New List(Of LocalizedNotificationItem)

        ''' <summary>
        ''' Gets the categories of the notification.
        ''' </summary>
        Friend ReadOnly Property Categories As New List(Of LocalizedNotificationCategory)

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

        ''' <summary>
        ''' Gets the notification as html code.
        ''' </summary>
        Friend Function ToHtmlCode() As String

            ' The output is a fragment: top-level items as <li> elements first, then each category
            ' as a blockquote containing its title followed by its items. There is no enclosing
            ' list element, and messages and titles are appended verbatim. With no items and no
            ' categories, the result is an empty string.
            Dim lBuilder As New System.Text.StringBuilder

            For Each lItem As LocalizedNotificationItem In Me.Items
                lBuilder.Append("<li>" & lItem.Message & "</li>")

            Next

            For Each lCategory As LocalizedNotificationCategory In Me.Categories
                lBuilder.Append("<blockquote>")
                lBuilder.Append(lCategory.Title)
                For Each lItem As LocalizedNotificationItem In lCategory.Items
                    lBuilder.Append("<li>" & lItem.Message & "</li>")

                Next
                lBuilder.Append("</blockquote>")

            Next

            Return lBuilder.ToString

        End Function

    End Class

End Namespace
