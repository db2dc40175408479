' Holds the bytes and media type of one inline resource for an e-mail, together with a unique
' content ID.
Namespace Communication
    Friend Class EMailMessageLinkedResource

#Region "Properties"
        ''' <summary>
        ''' A new GUID per instance gives every resource a distinct Content-ID.
        ''' </summary>
        Private _ContentId As String = Guid.NewGuid.ToString
        Private _Content As Byte() = Nothing
        Private _ContentMediaType As String = String.Empty


        Friend ReadOnly Property ContentId As String
            Get
                Return _ContentId
            End Get
        End Property

        Friend ReadOnly Property Content As Byte()
            Get
                Return _Content
            End Get
        End Property

        Friend ReadOnly Property ContentMediaType As String
            Get
                Return _ContentMediaType
            End Get
        End Property

        Friend ReadOnly Property ContentUri As Uri
            Get
                ' Builds "cid:" plus ContentId, the form an HTML body uses to reference this
                ' resource.
                Return New Uri("cid:" + Me.ContentId)
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(ByVal pContent As Byte(), ByVal pContentMediaType As String)
            _Content = pContent
            _ContentMediaType = pContentMediaType
        End Sub

#End Region

    End Class
End Namespace
