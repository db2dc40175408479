' Runs a subclass's content extraction from a browser view on a worker thread bounded by a
' timeout, then reports the outcome as a Timeout, Exception or Success result. The public
' ExtractContent stores the view and options in instance fields, starts the worker and joins it.
' The worker runs ExtractContentInternally and records any failure in Exception, which the caller
' checks after the join. Only on success are the image and HTML read through GetContent, on the
' calling thread; on timeout or failure a debug dump is attempted instead.
Imports System.Drawing
Imports System.Threading
Imports QuabeTor.Server.Debugging
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Services.Metrics
Imports QuabeTor.Server.Threading
Imports Task = QuabeTor.Server.Persistency.Entities.Task

Namespace Web

  Friend MustInherit Class WebBrowserContentExtractor

    Private Shared _LogWriter As New RawLogWriter("WebBrowserContentExtractor")

    Private m_View As WebBrowserView = Nothing
    Private m_Options As WebBrowserContentExtractionOptions = Nothing
    Private m_Exception As Exception = Nothing

    ''' <summary>
    ''' ThreadStatic, so each thread has its own copy; it is assigned only on the worker thread at
    ''' the start of a run, so code inside ExtractContentInternally reads that run's fresh id.
    ''' </summary>
    <ThreadStatic> Private Shared m_ExtractContentId As String

    Private Shared ReadOnly Property LogWriter As RawLogWriter
      Get
        Return _LogWriter
      End Get
    End Property

    Friend Shared ReadOnly Property ExtractContentId As String
      Get
        Return m_ExtractContentId
      End Get
    End Property

    Friend Property View As WebBrowserView
      Get
        Return m_View
      End Get
      Private Set(value As WebBrowserView)
        m_View = value
      End Set
    End Property

    Friend Property Options As WebBrowserContentExtractionOptions
      Get
        Return m_Options
      End Get
      Private Set(value As WebBrowserContentExtractionOptions)
        m_Options = value
      End Set
    End Property

    Protected Friend Property Exception As Exception
      Get
        Return m_Exception
      End Get
      Protected Set(value As Exception)
        m_Exception = value
      End Set
    End Property

    Friend Function ExtractContent(ByVal pView As WebBrowserView, pOptions As WebBrowserContentExtractionOptions) As WebBrowserContentExtractionResult
      Dim lExtractContentThread As Thread = Nothing

      View = pView
      Options = pOptions
      ' Cleared so that an error stored by an earlier run on this instance cannot turn this run
      ' into an Exception result.
      Exception = Nothing

      ' Extract content.
      lExtractContentThread = ThreadSupporter.CreateThread(AddressOf ExtractContent)
      Try
        lExtractContentThread.Name = "WebBrowserContentExtractor.ExtractContentInternally"
        ' The caller's Task.TaskGuid becomes the start argument, and the worker assigns it back
        ' before extracting, so the worker sees the same task id.
        lExtractContentThread.Start(Task.TaskGuid)
        Monitoring.Instance.IncrementThreadStart(lExtractContentThread.Name)
        ' Join returns False when the worker is still running after Options.Timeout; the worker is
        ' then aborted, the view is dumped with suffix "TimeOut", and no content is read.
        If Not lExtractContentThread.Join(pOptions.Timeout) Then
          lExtractContentThread.Abort()
          DumpContent("TimeOut")
          Return New WebBrowserContentExtractionResult(WebBrowserContentExtractionResultType.Timeout, Nothing, Nothing)
        End If
      Catch pException As Exception
        ' After a failure while starting or joining, the worker is aborted and the result is
        ' decided only by what the worker stored in Exception.
        lExtractContentThread.Abort()
      End Try

      If Exception IsNot Nothing Then
        DumpContent("Exception")
        Return New WebBrowserContentExtractionResult(WebBrowserContentExtractionResultType.Exception, Nothing, Exception)
      End If

      Return New WebBrowserContentExtractionResult(WebBrowserContentExtractionResultType.Success, GetContent(), Nothing)
    End Function

    ''' <summary>
    ''' Wraps the view's image with Options.ZoomFactor and, when RemovePadding is positive, crops it
    ''' by passing that one value for all four edges, e.g. 5 gives (5, 5, 5, 5); zero or less leaves
    ''' the image as is.
    ''' </summary>
    Private Function GetContent() As WebBrowserContent
      Dim lGraphic As Data.Graphic = Nothing

      lGraphic = New Data.Graphic(View.GetImage(), Options.ZoomFactor)
      If Options.RemovePadding > 0 Then
        lGraphic = lGraphic.GetCroppedGraphic(Options.RemovePadding, Options.RemovePadding, Options.RemovePadding, Options.RemovePadding)
      End If

      Return New WebBrowserContent(lGraphic, View.GetHtmlCode())
    End Function

    ''' <summary>
    ''' HTML and image are fetched in separate Try blocks so a failure in one still lets the other
    ''' be captured; a failure is logged and leaves the HTML empty or the image Nothing. Files are
    ''' written only in debug mode.
    ''' </summary>
    Private Sub DumpContent(ByVal pSuffix As String)
      Dim lHtmlCode As String = String.Empty
      Dim lImage As Image = Nothing

      Try
        lHtmlCode = View.GetHtmlCode
      Catch lGetHtmlCodeException As Exception
        LogWriter.WriteException(New Exception("Exception when trying to retrieve HTML code to dump.", lGetHtmlCodeException), "")
      End Try

      Try
        lImage = View.GetImage
      Catch lGetImageException As Exception
        LogWriter.WriteException(New Exception("Exception when trying to retrieve image to dump.", lGetImageException), "")
      End Try

      If RuntimeContext.IsDebugModeEnabled Then
        DebuggingContext.DumpHtml("QlikSenseExtractor_" + pSuffix, lHtmlCode)
        DebuggingContext.DumpImage("QlikSenseExtractor_" + pSuffix, lImage)
      End If
    End Sub

    ''' <summary>
    ''' Worker entry point. The ThreadAbortException from a timeout abort is dropped so it never
    ''' becomes the stored Exception; any other exception is kept for the caller.
    ''' </summary>
    Private Sub ExtractContent(pTaskGuid As String)
      m_ExtractContentId = Guid.NewGuid().ToString()
      Task.TaskGuid = pTaskGuid
      Try
        ExtractContentInternally()
      Catch lThreadAbortException As ThreadAbortException
      Catch pException As Exception
        Exception = pException
      End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread, reads View and Options set before the thread started, and reports
    ''' failure by throwing.
    ''' </summary>
    Protected MustOverride Sub ExtractContentInternally()

  End Class

End Namespace
