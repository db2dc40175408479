' Gets the text shown in a Qlik Sense text-and-image object by rendering the object with a
' web-browser content extractor and parsing the returned HTML. The wait time and the two check
' flags come from the settings; when a setting is absent, the default graphic wait time or false
' is used instead. The text is read from the element whose id is the visualization id followed by
' "_content".
Imports HtmlAgilityPack

Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Connectors.QlikSense.Web
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.QlikSense.Extractors
    ''' <summary>
    ''' Only Extract is specialised; the constructor passes straight to the base text extractor.
    ''' </summary>
    Friend Class QlikSenseTextImageTextExtractor : Inherits QlikSenseTextExtractor

#Region "Constructors"

        Friend Sub New(pAppConnector As QsAppConnector, pDatasourceObject As DatasourceObject, pVisualization As QsVisualization, pSettings As NamedValueCollection)
            MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pSettings)
            'Non servono codici specifici per questo tipo di visualizzazione
        End Sub

#End Region

#Region "Methods"

        Friend Overrides Function Extract() As Object
            Dim lHtmlCode As String = String.Empty, lCleanedText As String = String.Empty
            Dim lHtmlDocument As HtmlDocument = Nothing
            Dim lTextNode As HtmlNode = Nothing

            'Estrazione del codice HTML dell'oggetto
            lHtmlCode = Me.ExtractSingleObjectHtmlCode(New QlikSenseWebBrowserContentExtractor(TimeSpan.FromMilliseconds(Me.Settings.GetFirstValueAs(Of Double)("WaitTime", QlikSenseDefaultGraphicExtractor.DefaultWaitTime.TotalMilliseconds)),
                                                                                               Me.Settings.GetFirstValueAs(Of Boolean)("CheckForStaticImage", False),
                                                                                               Me.Settings.GetFirstValueAs(Of Boolean)("CheckForResolvedNetworkRequests", False),
                                                                                               Nothing))

            'Parsing dell'HTML
            lHtmlDocument = New HtmlDocument()
            lHtmlDocument.LoadHtml(lHtmlCode)

            'Estrazione del testo contenuto nella visualizzazione
            lTextNode = lHtmlDocument.GetElementbyId(Me.Visualization.Id & "_content")
            If lTextNode IsNot Nothing Then
                ' Tabs and line feeds are removed without putting a space in their place, so lines
                ' joined by a line feed run together, and only the ends are trimmed. If the
                ' element is missing, an empty string is returned.
                lCleanedText = lTextNode.InnerText.Replace(ControlChars.Tab, String.Empty).Replace(ControlChars.Lf, String.Empty).Trim()
            End If

            Return lCleanedText
        End Function

#End Region

    End Class
End Namespace
