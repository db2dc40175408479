' Stand-in for the browser, frame, navigation and network members of the embedded Chromium
' library (see Engine.vb): a browser keeps its size, zoom and settings (images are always loaded)
' and is one page of its engine's Chromium, which loads, runs the scripts and takes the pictures.
Imports System.Drawing.Imaging
Imports DotNetBrowser.Browser
Imports DotNetBrowser.Browser.Handlers
Imports DotNetBrowser.Engine
Imports DotNetBrowser.Events
Imports DotNetBrowser.Frames
Imports DotNetBrowser.Geometry
Imports DotNetBrowser.Handlers
Imports DotNetBrowser.Navigation
Imports DotNetBrowser.Net
Imports DotNetBrowser.Net.Handlers
Imports Newtonsoft.Json.Linq

Namespace DotNetBrowser.Geometry

  Public Structure Size
    Public Sub New(pWidth As UInteger, pHeight As UInteger)
      Width = pWidth
      Height = pHeight
    End Sub

    Public ReadOnly Property Width As UInteger
    Public ReadOnly Property Height As UInteger
  End Structure

End Namespace

Namespace DotNetBrowser.Ui

  ''' <summary>A picture as 4 bytes a pixel (blue, green, red, alpha), row after row.</summary>
  Public Class Bitmap
    Public Property Size As Size
    Public Property Pixels As Byte()
  End Class

End Namespace

Namespace DotNetBrowser.Handlers

  Public Class Handler(Of TParameters)
    Public Sub New(pHandler As Action(Of TParameters))
      Invoke = pHandler
    End Sub

    Public ReadOnly Property Invoke As Action(Of TParameters)
  End Class

  Public Class Handler(Of TParameters, TResponse)
    Public Sub New(pHandler As Func(Of TParameters, TResponse))
      Invoke = pHandler
    End Sub

    Public ReadOnly Property Invoke As Func(Of TParameters, TResponse)
  End Class

End Namespace

Namespace DotNetBrowser.Net

  Public Class HttpHeader
    Public Sub New(pName As String, pValue As String)
      Name = pName
      Value = pValue
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property Value As String
  End Class

  Public Class UrlRequest
    Public Property Url As String
  End Class

  Public Class HttpAuthPreferences
    Public Property ServerWhiteList As String = String.Empty
  End Class

  ''' <summary>
  ''' The network settings and handlers of a profile. The request handler and events are raised for
  ''' each page that a browser loads; the other handlers are kept.
  ''' </summary>
  Public Class Network
    Public Property AcceptLanguage As String = String.Empty
    Public ReadOnly Property HttpAuthPreferences As New HttpAuthPreferences
    Public Property AuthenticateHandler As Handler(Of AuthenticateParameters, AuthenticateResponse)
    Public Property VerifyCertificateHandler As Handler(Of VerifyCertificateParameters, VerifyCertificateResponse)
    Public Property StartTransactionHandler As Handler(Of StartTransactionParameters, StartTransactionResponse)
    Public Property SendUrlRequestHandler As Handler(Of SendUrlRequestParameters, SendUrlRequestResponse)

    Public Event RedirectResponseCodeReceived As EventHandler(Of RedirectResponseCodeReceivedEventArgs)
    Public Event RequestDestroyed As EventHandler(Of RequestDestroyedEventArgs)

    ''' <summary>Asks the request handler before a load; False means the request is cancelled.</summary>
    Friend Function SendRequest(pRequest As UrlRequest) As Boolean
      If SendUrlRequestHandler Is Nothing Then Return True
      Return SendUrlRequestHandler.Invoke(New SendUrlRequestParameters With {.UrlRequest = pRequest}).IsContinued
    End Function

    Friend Sub EndRequest(pRequest As UrlRequest)
      RaiseEvent RequestDestroyed(Me, New RequestDestroyedEventArgs With {.UrlRequest = pRequest})
    End Sub
  End Class

End Namespace

Namespace DotNetBrowser.Net.Handlers

  Public Class AuthenticateParameters
  End Class

  Public Class AuthenticateResponse
    Public Property Username As String
    Public Property Password As String

    Public Shared Function [Continue](pUsername As String, pPassword As String) As AuthenticateResponse
      Return New AuthenticateResponse With {.Username = pUsername, .Password = pPassword}
    End Function
  End Class

  Public Class VerifyCertificateParameters
  End Class

  Public Class VerifyCertificateResponse
    ''' <summary>Chromium's own verification decides.</summary>
    Public Shared Function [Default]() As VerifyCertificateResponse
      Return New VerifyCertificateResponse
    End Function
  End Class

  Public Class StartTransactionParameters
    Public Property Headers As IEnumerable(Of HttpHeader) = New HttpHeader() {}
  End Class

  Public Class StartTransactionResponse
    Public Property Headers As IEnumerable(Of HttpHeader)

    Public Shared Function OverrideHeaders(pHeaders As IEnumerable(Of HttpHeader)) As StartTransactionResponse
      Return New StartTransactionResponse With {.Headers = pHeaders}
    End Function
  End Class

  Public Class SendUrlRequestParameters
    Public Property UrlRequest As UrlRequest
  End Class

  Public Class SendUrlRequestResponse
    Friend Property IsContinued As Boolean

    Public Shared Function [Continue]() As SendUrlRequestResponse
      Return New SendUrlRequestResponse With {.IsContinued = True}
    End Function
  End Class

End Namespace

Namespace DotNetBrowser.Events

  Public Class RedirectResponseCodeReceivedEventArgs
    Inherits EventArgs
    Public Property UrlRequest As UrlRequest
  End Class

  Public Class RequestDestroyedEventArgs
    Inherits EventArgs
    Public Property UrlRequest As UrlRequest
  End Class

End Namespace

Namespace DotNetBrowser.Zoom

  Public Class Level
    Private Sub New(pFactor As Double)
      Factor = pFactor
    End Sub

    ''' <summary>A zoom level by factor: 1 is 100 %, 2 doubles every length.</summary>
    Public Shared Function Create(pFactor As Double) As Level
      Return New Level(pFactor)
    End Function

    Public ReadOnly Property Factor As Double
  End Class

  Public Class Zoom
    Public Property Level As Level = Level.Create(1)
  End Class

End Namespace

Namespace DotNetBrowser.Navigation

  Public Enum LoadResult
    Completed
    Failed
  End Enum

  Public Class NavigationResult
    Public Property LoadResult As LoadResult
  End Class

  Public Class Navigation

    Private ReadOnly Browser As ChromiumBrowser

    Friend Sub New(pBrowser As ChromiumBrowser)
      Browser = pBrowser
    End Sub

    ''' <summary>Loads the page; it is Completed once its document has loaded, Failed when it could not be loaded.</summary>
    Public Function LoadUrl(pUrl As String, pTimeout As TimeSpan) As Task(Of NavigationResult)
      Return Task.Run(Function() New NavigationResult With {.LoadResult = If(Browser.Load(pUrl, pTimeout), LoadResult.Completed, LoadResult.Failed)})
    End Function

  End Class

End Namespace

Namespace DotNetBrowser.Frames

  Public Class Frame

    Private ReadOnly Browser As ChromiumBrowser

    Friend Sub New(pBrowser As ChromiumBrowser)
      Browser = pBrowser
    End Sub

    ''' <summary>The document as it stands in the page now.</summary>
    Public ReadOnly Property Html As String
      Get
        Return If(CStr(Browser.Evaluate("document.documentElement ? document.documentElement.outerHTML : ''", False)), String.Empty)
      End Get
    End Property

    ''' <summary>Runs the script in the page; a script that throws is written to the log.</summary>
    Public Function ExecuteJavaScript(pScript As String, Optional pUserGesture As Boolean = False) As Task
      Browser.Evaluate(pScript, pUserGesture)
      Return Task.FromResult(True)
    End Function

    ''' <summary>The script's value in T; Nothing (the default of T) for undefined, null or a script that throws.</summary>
    Public Function ExecuteJavaScript(Of T)(pScript As String) As Task(Of T)
      Dim lValue As JToken = Browser.Evaluate(pScript, False)
      Return Task.FromResult(If(lValue Is Nothing OrElse lValue.Type = JTokenType.Null, Nothing, lValue.ToObject(Of T)()))
    End Function

  End Class

End Namespace

Namespace DotNetBrowser.Browser.Handlers

  Public Class InjectJsParameters
    Public Property Frame As Frame
  End Class

End Namespace

Namespace DotNetBrowser.Browser

  Public Class BrowserSettings
    Public Property ImagesEnabled As Boolean = True
    Public Property AllowRunningInsecureContent As Boolean = False
    Public Property AllowLoadingImagesAutomatically As Boolean = True
  End Class

  Public Interface IBrowser
    Inherits IDisposable
    Property Size As Size
    Property InjectJsHandler As Handler(Of InjectJsParameters)
    ReadOnly Property Settings As BrowserSettings
    ReadOnly Property Navigation As Navigation.Navigation
    ReadOnly Property Zoom As Zoom.Zoom
    ReadOnly Property MainFrame As Frame
    Function TakeImage() As Ui.Bitmap
  End Interface

  Friend Class ChromiumBrowser
    Implements IBrowser

    Private ReadOnly Engine As ChromiumEngine
    Private Page As DevToolsPage = Nothing
    Private Metrics As String = Nothing

    Friend Sub New(pEngine As ChromiumEngine)
      Engine = pEngine
      Navigation = New Navigation.Navigation(Me)
      MainFrame = New Frame(Me)
    End Sub

    Public Property Size As Size = New Size(800, 600) Implements IBrowser.Size
    Public Property InjectJsHandler As Handler(Of InjectJsParameters) Implements IBrowser.InjectJsHandler
    Public ReadOnly Property Settings As New BrowserSettings Implements IBrowser.Settings
    Public ReadOnly Property Navigation As Navigation.Navigation Implements IBrowser.Navigation
    Public ReadOnly Property Zoom As New Zoom.Zoom Implements IBrowser.Zoom
    Public ReadOnly Property MainFrame As Frame Implements IBrowser.MainFrame

    ''' <summary>The page, opened on first use, shown at the browser's size and zoom.</summary>
    Private Function GetPage() As DevToolsPage
      SyncLock Me
        If Page Is Nothing Then Page = Engine.OpenPage()
        Dim lFactor As Double = If(Zoom.Level.Factor > 0, Zoom.Level.Factor, 1)
        Dim lMetrics As New JObject From {{"width", CInt(Size.Width / lFactor)}, {"height", CInt(Size.Height / lFactor)}, {"deviceScaleFactor", lFactor}, {"mobile", False}}
        If lMetrics.ToString() <> Metrics Then
          Page.Send("Emulation.setDeviceMetricsOverride", lMetrics, TimeSpan.FromMinutes(1))
          Metrics = lMetrics.ToString()
        End If
        Return Page
      End SyncLock
    End Function

    Friend Function Evaluate(pScript As String, pUserGesture As Boolean) As JToken
      Dim lError As String = Nothing
      Dim lValue As JToken = GetPage().Evaluate(pScript, pUserGesture, lError)
      If lError IsNot Nothing Then Logging.LoggerProvider.Instance.Write("Script error: " & lError)
      Return lValue
    End Function

    ''' <summary>
    ''' Loads the URL with the engine's cookies; False when it could not be loaded (an HTTP error
    ''' page is loaded). Past the timeout it throws TimeoutException.
    ''' </summary>
    Friend Function Load(pUrl As String, pTimeout As TimeSpan) As Boolean
      Dim lRequest As New UrlRequest With {.Url = pUrl}
      Dim lNetwork As Network = Engine.Profiles.Default.Network
      If Not lNetwork.SendRequest(lRequest) Then Return False
      Try
        Dim lDeadline As DateTime = DateTime.UtcNow + pTimeout
        Dim lPage As DevToolsPage = GetPage()
        For Each lCookie In Engine.Profiles.Default.CookieStore.GetAllCookies().Result
          lPage.Send("Network.setCookie", New JObject From {{"name", lCookie.Name}, {"value", lCookie.Value}, {If(lCookie.DomainName.Contains("://"), "url", "domain"), lCookie.DomainName}, {"path", lCookie.Path}, {"secure", lCookie.Secure}, {"httpOnly", lCookie.HttpOnly}}, pTimeout)
        Next
        If lPage.Send("Page.navigate", New JObject From {{"url", pUrl}}, pTimeout)("errorText") IsNot Nothing Then Return False
        Do Until CStr(Evaluate("document.readyState", False)) = "complete"
          If DateTime.UtcNow > lDeadline Then Throw New TimeoutException("Chromium did not load '" & pUrl & "' within " & pTimeout.ToString() & ".")
          Threading.Thread.Sleep(50)
        Loop
        Return True
      Finally
        lNetwork.EndRequest(lRequest)
      End Try
    End Function

    ''' <summary>A picture of the page at the browser's size.</summary>
    Public Function TakeImage() As Ui.Bitmap Implements IBrowser.TakeImage
      Dim lPng As Byte() = Convert.FromBase64String(CStr(GetPage().Send("Page.captureScreenshot", New JObject From {{"format", "png"}}, TimeSpan.FromMinutes(1))("data")))
      Using lImage As New System.Drawing.Bitmap(New MemoryStream(lPng))
        Dim lData As BitmapData = lImage.LockBits(New System.Drawing.Rectangle(0, 0, lImage.Width, lImage.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Dim lPixels(lData.Stride * lImage.Height - 1) As Byte
        Runtime.InteropServices.Marshal.Copy(lData.Scan0, lPixels, 0, lPixels.Length)
        lImage.UnlockBits(lData)
        Return New Ui.Bitmap With {.Size = New Size(CUInt(lImage.Width), CUInt(lImage.Height)), .Pixels = lPixels}
      End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
      SyncLock Me
        If Page IsNot Nothing Then Page.Dispose()
        Page = Nothing
      End SyncLock
    End Sub

  End Class

End Namespace
