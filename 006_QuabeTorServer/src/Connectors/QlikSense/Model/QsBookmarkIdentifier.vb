' Captures a bookmark's id and title from an engine JSON-RPC response. The shared factory is the
' only way to build one because the constructor is private, and both values stay fixed afterwards.
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model
  Friend Class QsBookmarkIdentifier

#Region "Instance Variables"

    Private _Id As String = String.Empty
    Private _Title As String = String.Empty

#End Region

#Region "Instance Properties"

    Friend ReadOnly Property Id As String
      Get
        Return _Id
      End Get
    End Property

    Friend ReadOnly Property Title As String
      Get
        Return _Title
      End Get
    End Property

#End Region

#Region "Constructors"

    Private Sub New(ByVal pId As String, ByVal pTitle As String)

      _Id = pId
      _Title = pTitle

    End Sub

#End Region

#Region "Class Methods"

    Friend Shared Function FromRpcResponse(ByVal pResponse As JsonObject) As QsBookmarkIdentifier

      ' Each path is slash-separated into nested objects: qInfo then qId gives the id, and qMeta
      ' then title gives the title.
      Return New QsBookmarkIdentifier(pResponse.GetString("qInfo/qId"), pResponse.GetString("qMeta/title"))

    End Function

#End Region

  End Class
End Namespace
