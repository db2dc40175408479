' Produces a DownloadFile client instruction holding a single URL. The URL is either supplied
' directly or built from a download id. ToXmlElement emits it as the element's Url attribute.
Namespace Ui
  Friend Class DownloadFileClientInstruction
    Inherits ClientInstruction

    Private _Url As String = Nothing

    Friend ReadOnly Property Url As String
      Get
        Return _Url
      End Get
    End Property

    ''' <summary>
    ''' Private, so instances come only from the two factory functions.
    ''' </summary>
    Private Sub New(ByVal pUrl As String)
      Me._Url = pUrl
    End Sub

    Friend Shared Function FromCustomUrl(ByVal pCustomUrl As String) As DownloadFileClientInstruction
      Return New DownloadFileClientInstruction(pCustomUrl)
    End Function

    Friend Shared Function FromServiceProvidedDownloadId(ByVal pDownloadId As Guid) As DownloadFileClientInstruction
      ' The id is appended as query parameters to the current request's full URL. For example,
      ' FullUrl plus "?RequestType=DownloadFile&DownloadId=" plus the Guid in hyphenated
      ' 8-4-4-4-12 form.
      Return New DownloadFileClientInstruction(Services.ServiceRequestContext.Url.FullUrl & "?RequestType=DownloadFile&DownloadId=" & pDownloadId.ToString)
    End Function

    Friend Overrides Function ToXmlElement() As Xml.XmlElement
      Dim lElement As Xml.XmlElement = New Xml.XmlElement("ClientInstruction")
      lElement.SetAttribute("Type", "DownloadFile")
      lElement.SetAttribute("Url", Url)
      Return lElement
    End Function
  End Class
End Namespace
