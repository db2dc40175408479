' Defines an abstract browser and its views, used to render a URL and extract content from it,
' plus the exceptions raised when that fails. GetContent opens a temporary view sized from the
' extraction options, hands it to a WebBrowserContentExtractor, records the timing in the task log
' and monitoring counters, and turns the result into returned content or an exception. Concrete
' subclasses supply view creation, cookie handling, request tracking and disposal; both factories
' return the same concrete class.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Services.Metrics

Namespace Web

    Friend MustInherit Class WebBrowser
        Implements IDisposable
#Region "Properties"
        ''' <summary>
        ''' Delegate that yields extra HTTP headers; Nothing by default.
        ''' </summary>
        Friend Property HeaderProvider As Func(Of IEnumerable(Of WebBrowserHttpHeader)) = Nothing
        ''' <summary>
        ''' Shared, so every browser instance writes to the same "WebBrowser" log.
        ''' </summary>
        Private Shared ReadOnly Property LogWriter As RawLogWriter = New RawLogWriter("WebBrowser")

#End Region

#Region "Factory Methods"

        Friend Shared Function CreateInstance() As WebBrowser
            Return New DotNetBrowserWebBrowser()
        End Function

        Friend Shared Function CreateInstance(pCredentials As Persistency.Entities.Credentials) As WebBrowser
            Return New DotNetBrowserWebBrowser(pCredentials)
        End Function

#End Region

#Region "Methods"
        ''' <summary>
        ''' Case-insensitive suffix match against two fixed API paths; a URL with a query string or
        ''' trailing slash after those paths does not match.
        ''' </summary>
        Protected Function IsRequestUrlToIgnore(pUrl As String) As Boolean
            If (pUrl.ToLower().EndsWith("qlikcloud.com/api/v1/users/me")) Then
                Return True
            ElseIf (pUrl.ToLower().EndsWith("qlikcloud.com/api/v1/tenants/me")) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' An exception thrown by the extractor itself is not caught here, so it propagates without
        ''' the timing log or counter, though Using still disposes the view.
        ''' </summary>
        Friend Function GetContent(pOptions As WebBrowserContentExtractionOptions, pExtractor As WebBrowserContentExtractor, Optional pPostExtractionInterceptor As Action(Of WebBrowserContent, WebBrowserView) = Nothing) As WebBrowserContent
            'We create a temporary view to extract content...
            Dim tExtractionResult As WebBrowserContentExtractionResult = Nothing
            ' Each dimension grows by RemovePadding on both sides, e.g. 800x600 with a padding of
            ' 10 opens an 820x620 view.
            Using tView As WebBrowserView = Me.CreateView(pOptions.IntendedWidth + (2 * pOptions.RemovePadding), pOptions.IntendedHeight + (2 * pOptions.RemovePadding), pOptions.ZoomFactor, pOptions.InjectedJavaScriptCode)
                Dim tStart As DateTime = DateTime.Now
                tExtractionResult = pExtractor.ExtractContent(tView, pOptions)
                Dim tDuration As TimeSpan = DateTime.Now - tStart
                ' Written for every result type before branching, with the status and URL built
                ' lazily by the lambda.
                EnhancedTaskExecutionLogger.Instance.Write($"{NameOf(WebBrowser)}.{NameOf(GetContent)}", tStart, Function() New With {.Status = tExtractionResult.Type.ToString(), .Url = pOptions.Url.ToString()})

                'We concatenate the extraction result together with the Content...
                Select Case tExtractionResult.Type
                    Case WebBrowserContentExtractionResultType.Success
                        ' Duration is rounded to whole milliseconds and counted under the label
                        ' "None"; the failure branches use "Timeout" and "Exception".
                        Monitoring.Instance.IncrementImageCaptureTotalMilliseconds("None", CInt(Math.Round(tDuration.TotalMilliseconds, 0)))
                        LogWriter.WriteDebug($"Success after {tDuration} ({tDuration.TotalSeconds}s)")
                        ' The interceptor runs while the view is still open, because Using
                        ' disposes it only when the method leaves; it must not keep the view
                        ' afterwards.
                        If pPostExtractionInterceptor IsNot Nothing Then
                            pPostExtractionInterceptor.Invoke(tExtractionResult.Content, tView)
                        End If
                        Return tExtractionResult.Content
                    Case WebBrowserContentExtractionResultType.Timeout
                        Monitoring.Instance.IncrementImageCaptureTotalMilliseconds("Timeout", CInt(Math.Round(tDuration.TotalMilliseconds, 0)))
                        LogWriter.WriteDebug($"Timeout after {tDuration} ({tDuration.TotalSeconds}s)")
                        ' A dedicated exception type lets callers tell timeouts apart from other
                        ' extraction failures.
                        Throw New WebBrowserContentExtractionTimeoutException(pOptions.Url)
                    Case WebBrowserContentExtractionResultType.Exception
                        Monitoring.Instance.IncrementImageCaptureTotalMilliseconds("Exception", CInt(Math.Round(tDuration.TotalMilliseconds, 0)))
                        LogWriter.WriteDebug($"Error '{tExtractionResult.Exception.Message}' after {tDuration} ({tDuration.TotalSeconds}s)")
                        Throw New Exception($"An exception occurred when extracting data from '{pOptions.Url}'.", tExtractionResult.Exception)
                    Case Else
                        Throw New Exception($"Unsupported result type '{tExtractionResult.Type}")
                End Select
            End Using
        End Function

        Friend MustOverride Function HasCompletedRequests(pSilencePeriod As TimeSpan) As Boolean

#End Region

#Region "Default Implementation"

        Friend MustOverride Function CreateView(pWidth As Integer, pHeight As Integer, pZoomFactor As Decimal, pInjectedJavaScriptCode As String) As WebBrowserView
        Friend MustOverride Function HasCookie(pName As String) As Boolean
        Friend MustOverride Sub SetCookie(pCookie As WebBrowserCookie)

#Region "IDisposable Support"
        ''' <summary>
        ''' Does nothing here; subclasses override it to release what they hold.
        ''' </summary>
        Friend Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
#End Region

#End Region
    End Class

    Friend MustInherit Class WebBrowserView
        Implements IDisposable

#Region "Methods"
        Friend MustOverride Sub LoadUrl(pUrl As String)
        Friend MustOverride Sub ExecuteJavaScript(pScript As String)
        Friend MustOverride Function ExecuteJavaScript(Of T)(pScript As String) As T
        Friend MustOverride Function GetImage() As Image
        Friend MustOverride Function GetHtmlCode() As String
        Friend MustOverride Function HasCompletedRequests(pSilencePeriod As TimeSpan) As Boolean
#End Region

#Region "IDisposable Support"
        Protected Sub New()
        End Sub

        Friend Overridable Sub Dispose() Implements IDisposable.Dispose

        End Sub

#End Region
    End Class

    Friend Class WebBrowserContentExtractionTimeoutException
        Inherits Exception
        Friend Sub New(pUrl As String)
            MyBase.New($"A timeout occurred when extracting data from '{pUrl}'.")
        End Sub
    End Class

    Friend Class WebBrowserContentExtractionLoadingUrlFailedException
        Inherits Exception
        Friend Sub New()
            MyBase.New($"Loading the URL has failed.")
        End Sub
    End Class

End Namespace
