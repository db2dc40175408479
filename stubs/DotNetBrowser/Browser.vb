' Stand-in for the browser, frame, navigation and network members of the embedded Chromium
' library (see Engine.vb): a browser keeps its size, zoom and settings and hands each load and
' picture on to one headless Chromium run of its engine.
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

    ''' <summary>Loads the page; it is Completed when Chromium rendered a document for it.</summary>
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

    ''' <summary>The document as Chromium left it after the last load.</summary>
    Public ReadOnly Property Html As String
      Get
        Return Browser.Html
      End Get
    End Property

    Public Function ExecuteJavaScript(pScript As String, Optional pUserGesture As Boolean = False) As Task
      Throw New NotSupportedException("Running JavaScript in a loaded page is not available through the command-line Chromium.")
    End Function

    Public Function ExecuteJavaScript(Of T)(pScript As String) As Task(Of T)
      Throw New NotSupportedException("Running JavaScript in a loaded page is not available through the command-line Chromium.")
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
    Private Url As String = Nothing
    Private Timeout As TimeSpan = TimeSpan.FromMinutes(1)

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
    Friend Property Html As String = String.Empty

    ''' <summary>The switches that give the browser's size, zoom and settings.</summary>
    Private Function GetSwitches() As List(Of String)
      Dim lFactor As Double = If(Zoom.Level.Factor > 0, Zoom.Level.Factor, 1)
      Dim lSwitches As New List(Of String) From {
        "--window-size=" & CInt(Size.Width / lFactor) & "," & CInt(Size.Height / lFactor),
        "--force-device-scale-factor=" & lFactor.ToString(Globalization.CultureInfo.InvariantCulture)}
      If Not Settings.ImagesEnabled OrElse Not Settings.AllowLoadingImagesAutomatically Then lSwitches.Add("--blink-settings=imagesEnabled=false")
      If Settings.AllowRunningInsecureContent Then lSwitches.Add("--allow-running-insecure-content")
      Return lSwitches
    End Function

    Friend Function Load(pUrl As String, pTimeout As TimeSpan) As Boolean
      Dim lRequest As New UrlRequest With {.Url = pUrl}
      Dim lNetwork As Network = Engine.Profiles.Default.Network
      If Not lNetwork.SendRequest(lRequest) Then Return False
      Try
        Dim lSwitches As List(Of String) = GetSwitches()
        lSwitches.Add("--dump-dom")
        Html = Engine.Run(pUrl, lSwitches, pTimeout)
      Finally
        lNetwork.EndRequest(lRequest)
      End Try
      Url = pUrl
      Timeout = pTimeout
      Return Html.Trim() <> String.Empty
    End Function

    ''' <summary>A picture of the last loaded page at the browser's size.</summary>
    Public Function TakeImage() As Ui.Bitmap Implements IBrowser.TakeImage
      If Url Is Nothing Then Throw New InvalidOperationException("No page has been loaded.")
      Dim lFilePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
      Try
        Dim lSwitches As List(Of String) = GetSwitches()
        lSwitches.Add("--screenshot=" & lFilePath)
        Engine.Run(Url, lSwitches, Timeout)
        Using lImage As New System.Drawing.Bitmap(lFilePath)
          Dim lData As BitmapData = lImage.LockBits(New System.Drawing.Rectangle(0, 0, lImage.Width, lImage.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
          Dim lPixels(lData.Stride * lImage.Height - 1) As Byte
          Runtime.InteropServices.Marshal.Copy(lData.Scan0, lPixels, 0, lPixels.Length)
          lImage.UnlockBits(lData)
          Return New Ui.Bitmap With {.Size = New Size(CUInt(lImage.Width), CUInt(lImage.Height)), .Pixels = lPixels}
        End Using
      Finally
        If File.Exists(lFilePath) Then File.Delete(lFilePath)
      End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

  End Class

End Namespace
