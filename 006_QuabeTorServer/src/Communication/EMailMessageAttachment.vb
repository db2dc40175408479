' Holds one attachment's file name (empty by default) and its raw byte content.
Namespace Communication
    Friend Class EMailMessageAttachment

#Region "Properties"

        Friend Property Name As String = String.Empty
        Friend Property Content As Byte() = Nothing

#End Region

    End Class
End Namespace
