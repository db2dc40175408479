''' <summary>
''' Abstract root-entity shape holding a name plus sender and reply-to addresses, all defaulting to
''' empty strings rather than Nothing; only subclasses can construct it.
''' </summary>
Public MustInherit Class EMailServerStructure
    Inherits RootEntityStructure

    Protected Sub New()
        MyBase.New()
    End Sub

    <InteropStructureProperty(False)>
    Public Property Name() As String = String.Empty

    <InteropStructureProperty(False)>
    Public Property SenderEMailAddress() As String = String.Empty

    <InteropStructureProperty(False)>
    Public Property ReplyToEMailAddress() As String = String.Empty

End Class
