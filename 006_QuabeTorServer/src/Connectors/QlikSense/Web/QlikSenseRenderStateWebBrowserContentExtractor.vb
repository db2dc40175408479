' Loads a Qlik Sense object URL in the inherited browser view and blocks until the object is ready
' to capture. It first waits until the page reports the object as rendered or shows the no-data
' message. It then removes padding, waits for the spinner to be hidden and sleeps for the
' configured extra time. HTML and screenshots are dumped after rendering and again after the wait.
Namespace Connectors.QlikSense.Web
    Friend Class QlikSenseRenderStateWebBrowserContentExtractor
        Inherits QlikSenseWebBrowserContentExtractor

#Region "Properties"
        ''' <summary>
        ''' Extra settle time after the spinner is hidden; zero adds no delay.
        ''' </summary>
        Private _WaitTime As TimeSpan = TimeSpan.Zero

        Private ReadOnly Property WaitTime As TimeSpan
            Get
                Return _WaitTime
            End Get
        End Property
#End Region

#Region "Constructors"
        Friend Sub New(ByVal pWaitTime As TimeSpan)
            _WaitTime = pWaitTime
        End Sub
#End Region

#Region "Methods"
        Protected Overrides Sub ExtractContentInternally()
            Debugging.DebuggingContext.DumpText("QlikSenseExtractor_ObjectUrl", Options.Url)

            Try
                View.LoadUrl(Options.Url)
            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As TimeoutException
                Throw New Global.QuabeTor.Server.Web.WebBrowserContentExtractionTimeoutException()
            End Try

            WaitForRendered()
            RemovePadding()
            WaitForHiddenSpinner()

            ' The extra wait runs as 100 ms sleeps. The count is rounded by CInt to the nearest
            ' even number on ties, so 1.25 s gives 12.5, which rounds to 12 sleeps (1200 ms). A
            ' zero or negative wait runs no iterations.
            For i As Integer = 1 To CInt(WaitTime.TotalMilliseconds / 100)
                System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(100))
            Next

            Debugging.DebuggingContext.DumpHtml("QlikSenseExtractor_PostWaitTime", View.GetHtmlCode())
            Debugging.DebuggingContext.DumpImage("QlikSenseExtractor_PostWaitTime", View.GetImage())
        End Sub

        Private Sub WaitForRendered()
            Dim html As String = String.Empty
            ' One parser instance is reused, and its HTML is replaced on each poll.
            Dim doc As New Io.HtmlDocument()

            ' Polls every 100 ms. The loop ends when the no-data text appears or when a div with
            ' id single-object carries data-render-state 1.
            Do
                html = View.GetHtmlCode()

                If html.Contains("ⓘ There is no data to display</span>") Then
                    Exit Do
                End If

                doc.SetHtmlCode(html)

                For Each div As Io.HtmlDocument.DocumentDivElement In doc.RootElement.GetAllChildren(Of Io.HtmlDocument.DocumentDivElement)()
                    If div.SourceNode.Id = "single-object" AndAlso div.SourceNode.GetAttributeValue("data-render-state", "0") = "1" Then
                        ' GoTo leaves both the div loop and the polling loop at once.
                        GoTo RENDERED
                    End If
                Next

                System.Threading.Thread.Sleep(100)
            Loop

RENDERED:
            Debugging.DebuggingContext.DumpHtml("QlikSenseExtractor_Rendered", View.GetHtmlCode())
            Debugging.DebuggingContext.DumpImage("QlikSenseExtractor_Rendered", View.GetImage())
        End Sub
#End Region
    End Class
End Namespace
