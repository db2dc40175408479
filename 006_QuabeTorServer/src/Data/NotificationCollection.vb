Imports System.IO
Imports QuabeTor.Server.Io

Namespace Data

    ''' <summary>
    ''' Represents a collection of notifications.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class NotificationCollection
        Inherits List(Of Notification)

        Friend Sub New()

        End Sub

        ''' <summary>
        ''' Serializes the notification collection.
        ''' </summary>
        Friend Function Serialize() As Byte()

            ' The writer is disposed before ToArray so that its buffer is flushed. ToArray still
            ' works on a closed MemoryStream.
            Using lStream As New MemoryStream
                Using lWriter As New BinaryWriter(lStream)
                    Me.Serialize(lWriter)

                End Using
                Return lStream.ToArray

            End Using

        End Function

        ''' <summary>
        ''' Serializes the notification collection using the specified <see cref="BinaryWriter" />.
        ''' </summary>
        ''' <param name="pWriter">
        ''' The specified <see cref="BinaryWriter" />.
        ''' </param>
        Friend Sub Serialize(ByVal pWriter As BinaryWriter)

            ' The layout is an Int32 count followed by each notification in list order.
            ' Deserialize reads the same layout, so both must change together.
            pWriter.Write(Me.Count)
            For Each lNotification As Notification In Me
                lNotification.Serialize(pWriter)

            Next

        End Sub

        ''' <summary>
        ''' Deserializes the notification collection.
        ''' </summary>
        ''' <param name="pContent">
        ''' The content of the collection.
        ''' </param>
        Friend Shared Function Deserialize(ByVal pContent() As Byte) As NotificationCollection

            ' Only as many bytes as the count requires are read, and any trailing bytes are
            ' ignored.
            Using lStream As New MemoryStream(pContent)
                Using lReader As New BinaryReader(lStream)
                    Return NotificationCollection.Deserialize(lReader)

                End Using
            End Using

        End Function

        ''' <summary>
        ''' Deserializes the notification collection using the specified <see cref="BinaryReader" />.
        ''' </summary>
        ''' <param name="pReader">
        ''' The specified <see cref="BinaryReader" />.
        ''' </param>
        Friend Shared Function Deserialize(ByVal pReader As BinaryReader) As NotificationCollection

            Dim lNotifications As New NotificationCollection
            Dim lCount As New Int32
            ' A count of zero or less yields an empty collection, because the loop does not run.
            ' Content shorter than four bytes makes ReadInt32 throw EndOfStreamException.
            lCount = pReader.ReadInt32
            For lIndex As Int32 = 1 To lCount
                lNotifications.Add(Notification.Deserialize(pReader))

            Next

            Return lNotifications

        End Function

        ''' <summary>
        ''' Gets the content of the collection that is exported to a file of the specified file type.
        ''' </summary>
        ''' <param name="pFileType">
        ''' The specified file type.
        ''' </param>
        ''' <param name="pTitle">
        ''' The title, used in syslog.
        ''' </param>
        ''' <param name="pLanguage">
        ''' The language that is used for the export.
        ''' </param>
        Friend Function Export(ByVal pFileType As FileType, ByVal pTitle As String, ByVal pLanguage As Persistency.Entities.Language) As Byte()

            Select Case pFileType
                Case FileType.HtmlDocument
                    Dim lBuilder As New System.Text.StringBuilder
                    ' The title and messages are HTML-encoded before they are appended.
                    lBuilder.AppendLine("<html><head><title>" & System.Net.WebUtility.HtmlEncode(pTitle) & "</title></head><body style='font-family:Segoe UI;'>")
                    For Each lNotification As Notification In Me
                        ' Only line feeds become <br>, so a carriage return from a CRLF pair stays
                        ' in the text and renders as whitespace. Each notification is followed by
                        ' one more <br>.
                        lBuilder.Append(System.Net.WebUtility.HtmlEncode(lNotification.Message.GetLocalizedText(New Localization.LanguageDictionary(pLanguage))).Replace(vbLf, "<br>"))
                        lBuilder.Append("<br>")
                    Next
                    lBuilder.AppendLine("</body></html>")

                    ' Encoding.UTF8.GetBytes writes no byte order mark.
                    Return System.Text.Encoding.UTF8.GetBytes(lBuilder.ToString)

                ' HTML is the only export format, and every other file type throws.
                Case Else : Throw New Exception("A notification collection cannot be exported to file type '" & pFileType.ToString & "'.")

            End Select

        End Function

    End Class

End Namespace
