' Wraps a DotNetBrowser browser behind the WebBrowserView operations and makes its asynchronous
' navigation, script and frame calls blocking by waiting on each returned task. Zoom is applied
' only after a successful LoadUrl. Screenshots are converted from the library's raw pixel buffer
' into a System.Drawing bitmap. Request tracking is answered by the DotNetBrowserWebBrowser passed
' in, and Dispose releases only the browser.
Imports DotNetBrowser
Imports DotNetBrowser.Navigation
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading

Namespace Web
  Friend Class DotNetBrowserWebBrowserView
    Inherits WebBrowserView

    Private Shared ReadOnly Property LogWriter As New Logging.RawLogWriter(NameOf(DotNetBrowserWebBrowserView))

    ''' <summary>
    ''' The constructor always replaces the Decimal.MinValue default; the value is applied as the
    ''' zoom level after each completed load.
    ''' </summary>
    Private ReadOnly Property ZoomFactor As Decimal = Decimal.MinValue
    Private ReadOnly Property Browser As DotNetBrowser.Browser.IBrowser = Nothing
    Private ReadOnly Property WebBrowser As DotNetBrowserWebBrowser = Nothing
    Private Property IsDisposed As Boolean = False

    Friend Sub New(ByVal pBrowser As DotNetBrowser.Browser.IBrowser,
                   ByVal pWebBrowser As DotNetBrowserWebBrowser,
                   ByVal pZoomFactor As Decimal)
      MyBase.New()

      Me.Browser = pBrowser

      Me.WebBrowser = pWebBrowser

      Me.ZoomFactor = pZoomFactor
    End Sub

#Region "Operations"

    Friend Overrides Sub LoadUrl(ByVal pUrl As String)
      Try
        ' Blocks for up to four minutes, and any result other than LoadResult.Completed is
        ' reported as a loading failure.
        Dim asyncResult = Me.Browser.Navigation.LoadUrl(pUrl, Timespan.FromMinutes(4))

        asyncResult.Wait()

        If asyncResult.Result.LoadResult <> LoadResult.Completed Then
          Throw New WebBrowserContentExtractionLoadingUrlFailedException()
        End If

      Catch ex As ThreadAbortException
        Throw
      Catch ex As AggregateException
        ' A lone TimeoutException is rethrown by itself so callers can catch the timeout directly;
        ' any other aggregate is rethrown unchanged.
        If ex.InnerExceptions.Count = 1 AndAlso TypeOf ex.InnerExceptions.First Is TimeoutException Then
          Throw ex.InnerExceptions.First
        End If
        Throw
      End Try

      ' Reached only after a completed load, so a failed navigation leaves the zoom level
      ' untouched.
      Me.Browser.Zoom.Level = DotNetBrowser.Zoom.Level.Create(Convert.ToDouble(ZoomFactor))
    End Sub

    Friend Overrides Sub ExecuteJavaScript(ByVal pScript As String)
      Me.Browser.MainFrame.ExecuteJavaScript(pScript).Wait()
    End Sub

    Friend Overrides Function ExecuteJavaScript(Of T)(ByVal pScript As String) As T
      Dim asyncResult = Me.Browser.MainFrame.ExecuteJavaScript(Of T)(pScript)

      asyncResult.Wait()

      Return asyncResult.Result
    End Function

    Friend Overrides Function GetImage() As System.Drawing.Image
      Return ConvertDotNetBrowserBitmapToNativeBitmap(Me.Browser.TakeImage())
    End Function

    Friend Overrides Function GetHtmlCode() As String
      Dim t As Thread = Nothing

      Dim result As String = String.Empty

      Try
        ' Reads the main-frame HTML on a separate thread so the read can be cut off; any failure
        ' inside leaves an empty string.
        t = New Thread(Sub()
                         Try
                           result = Me.Browser.MainFrame.Html
                         Catch ex As ThreadAbortException
                         Catch ex As Exception
                           result = String.Empty
                         End Try
                       End Sub)

        t.Name = "DotNetBrowserWebBrowserView.GetHtmlCode"
        t.Start()
        QuabeTor.Server.Services.Metrics.Monitoring.Instance.IncrementThreadStart(t.Name)

        ' Waits at most 500 ms; if the read is still running, the thread is aborted and result is
        ' returned as it stands, normally still empty.
        If t.Join(Timespan.FromMilliseconds(500)) = False Then
          t.Abort()
        End If

        Return result
      Catch ex As ThreadAbortException
        Throw
      Catch ex As Exception
        Return String.Empty
      End Try
    End Function

    Friend Overrides Function HasCompletedRequests(ByVal pSilencePeriod As TimeSpan) As Boolean
      Return Me.WebBrowser.HasCompletedRequests(pSilencePeriod)
    End Function

#End Region

#Region "Helper"

    Private Shared Function ConvertDotNetBrowserBitmapToNativeBitmap(ByVal pBitmap As DotNetBrowser.Ui.Bitmap) As System.Drawing.Bitmap
      Dim width As Integer = CInt(pBitmap.Size.Width)
      Dim height As Integer = CInt(pBitmap.Size.Height)

      Dim bytesArray As Byte() = pBitmap.Pixels.ToArray()

      Dim result As New System.Drawing.Bitmap(width, height, PixelFormat.Format32bppRgb)
      Dim bmpData As BitmapData = result.LockBits(New System.Drawing.Rectangle(0, 0, result.Width, result.Height), ImageLockMode.WriteOnly, result.PixelFormat)
      ' Copies the bytes straight into the locked buffer from Scan0, so they are taken as 4 bytes
      ' per pixel, row after row; a 100×50 image fills 20,000 bytes.
      Marshal.Copy(bytesArray, 0, bmpData.Scan0, bytesArray.Length)
      result.UnlockBits(bmpData)

      Return result
    End Function

#End Region

#Region "IDisposable Support"

    Friend Overrides Sub Dispose()
      ' Because of the flag, only the first call disposes the browser.
      If IsDisposed = False Then
        Me.Browser.Dispose()

        IsDisposed = True
      End If
    End Sub

#End Region

  End Class
End Namespace
