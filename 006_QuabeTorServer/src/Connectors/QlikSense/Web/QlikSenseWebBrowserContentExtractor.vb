' Drives a browser view through a fixed series of waits before content is taken from a page. The
' order is: load the URL, wait for the object's render state and an optional caller check, force
' the loading spinner hidden and confirm it, then optionally wait on network requests and on
' screenshots that stop changing, and finally sleep for a configured time. Each stage is timed
' from its own start value and logged under the same ExtractContentId and URL. When debug mode is
' on, each wait dumps the page HTML and a screenshot under its own stage name.
Imports System.Drawing

Namespace Connectors.QlikSense.Web
    Friend Class QlikSenseWebBrowserContentExtractor
        Inherits QuabeTor.Server.Web.WebBrowserContentExtractor

        #Region "Events"
        #End Region

        #Region "Fields"
        ''' <summary>
        ''' Fixed pause after all checks, run as 100 ms sleeps. CInt rounds halves to even, so 1250
        ''' ms gives 12 sleeps (1.2 s) and 1350 ms gives 14 sleeps (1.4 s).
        ''' </summary>
        Private _WaitTime As TimeSpan = TimeSpan.Zero
        Private _CheckForStaticImage As Boolean = False
        Private _CheckForResolvedNetworkRequests As Boolean = False
        ''' <summary>
        ''' When Nothing, the second phase of WaitForRendered ends on its first pass and writes no
        ''' log entry.
        ''' </summary>
        Private _WaitForRenderedEvaluator As Func(Of QuabeTor.Server.Web.WebBrowserView, Boolean) = Nothing
        #End Region

        #Region "Constructors / Destructors"
        ''' <summary>
        ''' Stores the configuration as given, with no checks. Nothing here can change it later,
        ''' because the properties below are private and read-only.
        ''' </summary>
        Friend Sub New(pWaitTime As TimeSpan, pCheckForStaticImage As Boolean, pCheckForResolvedNetworkRequests As Boolean, pWaitForRenderedEvaluator As Func(Of QuabeTor.Server.Web.WebBrowserView, Boolean))
            Me._WaitTime = pWaitTime
            Me._CheckForStaticImage = pCheckForStaticImage
            Me._CheckForResolvedNetworkRequests = pCheckForResolvedNetworkRequests
            Me._WaitForRenderedEvaluator = pWaitForRenderedEvaluator
        End Sub
        #End Region

        #Region "Properties"
        Private ReadOnly Property WaitTime() As TimeSpan
            Get
                Return Me._WaitTime
            End Get
        End Property

        Private ReadOnly Property CheckForStaticImage() As Boolean
            Get
                Return Me._CheckForStaticImage
            End Get
        End Property

        Private ReadOnly Property CheckForResolvedNetworkRequests() As Boolean
            Get
                Return Me._CheckForResolvedNetworkRequests
            End Get
        End Property

        Private ReadOnly Property WaitForRenderedEvaluator() As Func(Of QuabeTor.Server.Web.WebBrowserView, Boolean)
            Get
                Return Me._WaitForRenderedEvaluator
            End Get
        End Property
        #End Region

        #Region "Methods"
        ''' <summary>
        ''' Runs the stages in sequence. lStartTime is reset before each timed stage so each log
        ''' entry covers only that stage. It is not reset between WaitForRendered and the load log,
        ''' and WaitForRendered writes its own entries.
        ''' </summary>
        Protected Overrides Sub ExtractContentInternally()
            Dim lStartTime As Date
            QuabeTor.Server.Debugging.DebuggingContext.DumpText("QlikSenseExtractor_ObjectUrl", Me.Options.Url)
            lStartTime = Date.Now

            ' A thread abort is rethrown unchanged. A TimeoutException from loading becomes a
            ' WebBrowserContentExtractionTimeoutException carrying the URL. Any other exception
            ' propagates as is.
            Try
                Me.View.LoadUrl(Me.Options.Url)
            Catch ex As System.Threading.ThreadAbortException
                Throw
            Catch ex As TimeoutException
                Throw New QuabeTor.Server.Web.WebBrowserContentExtractionTimeoutException(Me.Options.Url)
            End Try

            ' The feature flag is passed to the logger together with a function that builds the
            ' payload, rather than the payload itself.
            Logging.EnhancedTaskExecutionLogger.Instance.Write(FeatureFlags.FeatureFlagService.Instance.EnhancedImageCaptureLogging,
            NameOf(ExtractContentInternally),
            lStartTime,
            Function() New With {.Key = ExtractContentId, .Url = Me.Options.Url, .Stage = "UrlLoaded"})

            ' The spinner is forced hidden only after the render checks return, so the injected
            ' script runs against a page whose object already reports rendered, or that shows the
            ' no-data message.
            Me.WaitForRendered()
            lStartTime = Date.Now
            Me.WaitForHiddenSpinner()

            Logging.EnhancedTaskExecutionLogger.Instance.Write(FeatureFlags.FeatureFlagService.Instance.EnhancedImageCaptureLogging,
            NameOf(ExtractContentInternally),
            lStartTime,
            Function() New With {.Key = ExtractContentId, .Url = Me.Options.Url, .Stage = "SpinnerDisappeared"})

            lStartTime = Date.Now

            ' This stage and the static-image stage are optional. Each logs only when it runs.
            If (Me.CheckForResolvedNetworkRequests) Then
                Me.WaitForResolvedNetworkRequests()

                Logging.EnhancedTaskExecutionLogger.Instance.Write(FeatureFlags.FeatureFlagService.Instance.EnhancedImageCaptureLogging,
                NameOf(ExtractContentInternally),
                lStartTime,
                Function() New With {.Key = ExtractContentId, .Url = Me.Options.Url, .Stage = "NetworkRequestsResolved"})
            End If

            lStartTime = Date.Now

            If (Me.CheckForStaticImage) Then
                Me.WaitForStaticImage()

                Logging.EnhancedTaskExecutionLogger.Instance.Write(FeatureFlags.FeatureFlagService.Instance.EnhancedImageCaptureLogging,
                NameOf(ExtractContentInternally),
                lStartTime,
                Function() New With {.Key = ExtractContentId, .Url = Me.Options.Url, .Stage = "StaticImageReady"})
            End If

            lStartTime = Date.Now

            ' The count is WaitTime in milliseconds divided by 100, for example 500 ms gives 5
            ' iterations. TimeSpan.Zero gives an upper bound of 0, so the loop body never runs.
            For lIndex As Integer = 1 To CInt(Me.WaitTime.TotalMilliseconds / 100)
                System.Threading.Thread.Sleep(TimeSpan.FromMilliseconds(100))
            Next

            Logging.EnhancedTaskExecutionLogger.Instance.Write(FeatureFlags.FeatureFlagService.Instance.EnhancedImageCaptureLogging,
            NameOf(ExtractContentInternally),
            lStartTime,
            Function() New With {.Key = ExtractContentId, .Url = Me.Options.Url, .Stage = "SleepRan"})

            If (Runtime.RuntimeContext.IsDebugModeEnabled) Then
                QuabeTor.Server.Debugging.DebuggingContext.DumpHtml("QlikSenseExtractor_PostWaitTime", Me.View.GetHtmlCode())
                QuabeTor.Server.Debugging.DebuggingContext.DumpImage("QlikSenseExtractor_PostWaitTime", Me.View.GetImage())
            End If
        End Sub

        ''' <summary>
        ''' First adds ng-hide through script to the first element with class single-load-indicator.
        ''' It then re-reads and parses the live HTML every 100 ms until the first div carrying both
        ''' single-load-indicator and spinner is gone or carries ng-hide.
        ''' </summary>
        Protected Sub WaitForHiddenSpinner()
            Dim lDocument As New Io.HtmlDocument()
            Dim lSpinnerElement As Io.HtmlDocument.DocumentDivElement = Nothing


            Me.View.ExecuteJavaScript("var lElement = document.getElementsByClassName('single-load-indicator')[0];
                                       lElement.classList.add('ng-hide');")

            While (True)
                lDocument.SetHtmlCode(Me.View.GetHtmlCode())
                ' Cleared on each pass so that a spinner found in an earlier snapshot cannot
                ' decide the result for the current one.
                lSpinnerElement = Nothing

                For Each lDiv As Io.HtmlDocument.DocumentDivElement In lDocument.RootElement.GetAllChildren(Of Io.HtmlDocument.DocumentDivElement)()
                    If (lDiv.SourceNode.HasClass("single-load-indicator")) AndAlso (lDiv.SourceNode.HasClass("spinner")) Then
                        lSpinnerElement = lDiv

                        ' Only the first matching div is checked. Later spinner divs are ignored.
                        Exit For
                    End If
                Next

                If (lSpinnerElement Is Nothing) Then
                    Exit While
                ElseIf (lSpinnerElement.SourceNode.HasClass("ng-hide")) Then
                    Exit While
                Else
                    System.Threading.Thread.Sleep(100)
                End If
            End While

            ' One extra 100 ms pause after the spinner counts as hidden, before the debug dump and
            ' the next stage.
            System.Threading.Thread.Sleep(100)

            If (Runtime.RuntimeContext.IsDebugModeEnabled) Then
                QuabeTor.Server.Debugging.DebuggingContext.DumpHtml("QlikSenseExtractor_SpinnerDisappeared", Me.View.GetHtmlCode())
                QuabeTor.Server.Debugging.DebuggingContext.DumpImage("QlikSenseExtractor_SpinnerDisappeared", Me.View.GetImage())
            End If
        End Sub

        ''' <summary>
        ''' Has two phases. The first polls the HTML every 100 ms until the page shows the no-data
        ''' message or the div with id single-object has data-render-state "1". The second polls
        ''' WaitForRenderedEvaluator until it returns True.
        ''' </summary>
        Private Sub WaitForRendered()
            Dim lHtmlCode As String = String.Empty
            Dim lDocument As New Io.HtmlDocument()
            Dim lDateTime As DateTime = Date.Now
            Dim lLoopCounter As Integer = 0
            ' lSw1 times HTML fetching and lSw2 times parsing. Start resumes a Stopwatch, so both
            ' add up over all passes.
            Dim lSw1 As New Stopwatch()
            Dim lSw2 As New Stopwatch()

            While (True)
                lLoopCounter += 1

                lSw1.Start()
                lHtmlCode = Me.View.GetHtmlCode()
                lSw1.Stop()

                ' A plain text search on the raw HTML ends the wait before any parsing is done,
                ' because a page with no data has no object to reach a render state.
                If (lHtmlCode.Contains("ⓘ There is no data to display</span>")) Then
                    Exit While
                End If

                lSw2.Start()
                lDocument.SetHtmlCode(lHtmlCode)

                For Each lDivElement As Io.HtmlDocument.DocumentDivElement In lDocument.RootElement.GetAllChildren(Of Io.HtmlDocument.DocumentDivElement)()
                    ' A div without the attribute reads as "0", so it is treated as not yet
                    ' rendered.
                    If (lDivElement.SourceNode.Id = "single-object") AndAlso (lDivElement.SourceNode.GetAttributeValue("data-render-state", "0") = "1") Then
                        Exit While
                    End If
                Next

                lSw2.Stop()
                System.Threading.Thread.Sleep(100)
            End While

            ' TimeSleeping is computed as passes × 100. For example, an exit on the third pass
            ' logs 300.
            Logging.EnhancedTaskExecutionLogger.Instance.Write(FeatureFlags.FeatureFlagService.Instance.EnhancedImageCaptureLogging,
            NameOf(ExtractContentInternally),
            lDateTime,
            Function() New With {.Key = ExtractContentId, .Url = Me.Options.Url, .Iterations = lLoopCounter, .Stage = "Rendered_AttributeReady", .TimeSleeping = lLoopCounter * 100, .TimeGettingHtml = Math.Round(lSw1.Elapsed.TotalMilliseconds, 0), .TimeParsingHtml = Math.Round(lSw2.Elapsed.TotalMilliseconds, 0)})

            lDateTime = Date.Now
            ' The pass counter is reset so the evaluator phase logs its own iteration count.
            lLoopCounter = 0

            While (True)
                lLoopCounter += 1

                ' OrElse stops evaluation when the evaluator is Nothing, so Invoke is never called
                ' on Nothing.
                If (Me.WaitForRenderedEvaluator Is Nothing) OrElse (Me.WaitForRenderedEvaluator.Invoke(Me.View)) Then
                    Exit While
                Else
                    System.Threading.Thread.Sleep(100)
                End If
            End While

            If (Me.WaitForRenderedEvaluator IsNot Nothing) Then
                Logging.EnhancedTaskExecutionLogger.Instance.Write(FeatureFlags.FeatureFlagService.Instance.EnhancedImageCaptureLogging,
                NameOf(ExtractContentInternally),
                lDateTime,
                Function() New With {.Key = ExtractContentId, .Url = Me.Options.Url, .Iterations = lLoopCounter, .Stage = "Rendered_EvaluatorReady"})
            End If

            If (Runtime.RuntimeContext.IsDebugModeEnabled) Then
                QuabeTor.Server.Debugging.DebuggingContext.DumpHtml("QlikSenseExtractor_Rendered", Me.View.GetHtmlCode())
                QuabeTor.Server.Debugging.DebuggingContext.DumpImage("QlikSenseExtractor_Rendered", Me.View.GetImage())
            End If
        End Sub

        ''' <summary>
        ''' Captures a screenshot every 500 ms and compares it with the previous one. It returns
        ''' after 4 equal comparisons in a row, and any difference resets the count. For frames A,
        ''' B, B, B, B, B, the first comparison (B against A) leaves 0, and the count then reaches 4
        ''' at the sixth capture, 2.5 s in.
        ''' </summary>
        Protected Sub WaitForStaticImage()
            Dim lImage1 As Image = Nothing
            Dim lImage2 As Image = Nothing
            Dim lEqualCounter As Integer = 0

            lImage2 = Me.View.GetImage()

            While (True)
                System.Threading.Thread.Sleep(500)

                lImage1 = Me.View.GetImage()

                If (Me.AreEqual(lImage1, lImage2)) Then
                    lEqualCounter += 1
                Else
                    lEqualCounter = 0
                End If

                If (lEqualCounter = 4) Then
                    Exit While
                Else
                    ' The newest capture becomes the baseline for the next comparison.
                    lImage2 = lImage1
                End If
            End While

            If (Runtime.RuntimeContext.IsDebugModeEnabled) Then
                QuabeTor.Server.Debugging.DebuggingContext.DumpHtml("QlikSenseExtractor_StaticImageReceived", Me.View.GetHtmlCode())
                QuabeTor.Server.Debugging.DebuggingContext.DumpImage("QlikSenseExtractor_StaticImageReceived", Me.View.GetImage())
            End If
        End Sub

        ''' <summary>
        ''' Equal means identical BMP encodings, byte for byte. A missing image or a size
        ''' difference is always unequal, so a Nothing snapshot keeps WaitForStaticImage waiting.
        ''' </summary>
        Private Function AreEqual(pImage1 As Image, pImage2 As Image) As Boolean
            Dim lBitmap1 As Bitmap = Nothing
            Dim lBitmap2 As Bitmap = Nothing
            Dim lBytes1 As Byte() = Nothing
            Dim lBytes2 As Byte() = Nothing

            If (pImage1 Is Nothing) Then
                Return False
            End If

            If (pImage2 Is Nothing) Then
                Return False
            End If

            If (pImage1.Width <> pImage2.Width) Then
                Return False
            End If

            If (pImage1.Height <> pImage2.Height) Then
                Return False
            End If

            ' Both images are copied into Bitmaps and encoded as BMP in memory so their pixels can
            ' be compared as plain byte arrays. Each copy is disposed once it has been encoded.
            lBitmap1 = New Bitmap(pImage1)
            lBitmap2 = New Bitmap(pImage2)

            Using lStream1 As New System.IO.MemoryStream()
                lBitmap1.Save(lStream1, Imaging.ImageFormat.Bmp)

                lBytes1 = lStream1.ToArray()
                lBitmap1.Dispose()
            End Using

            Using lStream2 As New System.IO.MemoryStream()
                lBitmap2.Save(lStream2, Imaging.ImageFormat.Bmp)

                lBytes2 = lStream2.ToArray()
                lBitmap2.Dispose()
            End Using

            ' Equal lengths are checked first so the byte loop never indexes past the shorter
            ' array.
            If (lBytes1.Length <> lBytes2.Length) Then
                Return False
            End If

            ' Returns False at the first differing byte, so a whole-array scan happens only when
            ' the images match or differ near the end.
            For lIndex = 0 To lBytes1.Length - 1
                If (lBytes1(lIndex) <> lBytes2(lIndex)) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Calls HasCompletedRequests with a one-second span on every pass and sleeps 100 ms
        ''' between calls until it returns True. There is no separate time limit in this method.
        ''' </summary>
        Private Sub WaitForResolvedNetworkRequests()
            Dim lWaitStartedOn As Date = Date.Now

            While (True)
                If (Me.View.HasCompletedRequests(TimeSpan.FromSeconds(1))) Then
                    Exit While
                End If

                System.Threading.Thread.Sleep(100)
            End While

            ' The dumps use different names for the HTML and the image, so the two files from this
            ' stage are not grouped under one name.
            If (Runtime.RuntimeContext.IsDebugModeEnabled) Then
                QuabeTor.Server.Debugging.DebuggingContext.DumpHtml("QlikSenseExtractor_NetworkRequestsCompleted", Me.View.GetHtmlCode())
                QuabeTor.Server.Debugging.DebuggingContext.DumpImage("QlikSenseExtractor_NetworkRequestCompleted", Me.View.GetImage())
            End If
        End Sub
        #End Region

        #Region "Event-Invokation"
        #End Region

        #Region "Event-Handling"
        #End Region
    End Class
End Namespace
