' Stand-in for Microsoft.Owin's middleware base and request context (OwinMiddleware, IOwinContext,
' its request and response, the query and form collections), over one HttpListenerContext. The
' response is kept in memory until the chain is through, so an outer middleware can still change it.
Imports System.Collections.Specialized
Imports System.Net
Imports System.Security.Principal
Imports System.Web

Namespace Microsoft.Owin

  Public MustInherit Class OwinMiddleware

    Protected Sub New([next] As OwinMiddleware)
      Me.Next = [next]
    End Sub

    Protected ReadOnly Property [Next] As OwinMiddleware

    Public MustOverride Function Invoke(context As IOwinContext) As Task

  End Class

  Public Interface IOwinContext
    ReadOnly Property Environment As IDictionary(Of String, Object)
    ReadOnly Property Request As OwinRequest
    ReadOnly Property Response As OwinResponse
    ReadOnly Property Authentication As Security.AuthenticationManager
  End Interface

  Public Class OwinContext
    Implements IOwinContext

    Friend Sub New(pContext As HttpListenerContext)
      Request = New OwinRequest(pContext, Environment)
      Response = New OwinResponse(pContext.Response, Environment)
      Authentication = New Security.AuthenticationManager(Response)
    End Sub

    Public ReadOnly Property Environment As IDictionary(Of String, Object) = New Dictionary(Of String, Object) Implements IOwinContext.Environment
    Public ReadOnly Property Request As OwinRequest Implements IOwinContext.Request
    Public ReadOnly Property Response As OwinResponse Implements IOwinContext.Response
    Public ReadOnly Property Authentication As Security.AuthenticationManager Implements IOwinContext.Authentication

  End Class

  Public Class OwinRequest

    Friend Sub New(pContext As HttpListenerContext, pEnvironment As IDictionary(Of String, Object))
      Environment = pEnvironment
      Method = pContext.Request.HttpMethod
      Uri = pContext.Request.Url
      Headers = pContext.Request.Headers
      Query = New ReadableStringCollection(pContext.Request.QueryString)
      IsLocal = pContext.Request.IsLocal
      User = pContext.User
      Body = pContext.Request.InputStream
    End Sub

    Public ReadOnly Property Environment As IDictionary(Of String, Object)
    Public ReadOnly Property Method As String
    Public ReadOnly Property Uri As Uri
    Public ReadOnly Property Headers As NameValueCollection
    Public ReadOnly Property Query As ReadableStringCollection
    Public ReadOnly Property IsLocal As Boolean
    Public ReadOnly Property User As IPrincipal
    Public Property Body As Stream

    ''' <summary>Reads a form-encoded body once; the body is kept so that later readers get it again.</summary>
    Public Function ReadForm() As FormCollection
      If Not Environment.ContainsKey("Microsoft.Owin.Form#collection") Then
        Dim lBody As New MemoryStream()
        Body.CopyTo(lBody)
        Body = lBody
        Environment("Microsoft.Owin.Form#collection") = New FormCollection(HttpUtility.ParseQueryString(Encoding.UTF8.GetString(lBody.ToArray())))
      End If

      Body.Position = 0
      Return CType(Environment("Microsoft.Owin.Form#collection"), FormCollection)
    End Function

  End Class

  Public Class OwinResponse

    Private ReadOnly Response As HttpListenerResponse

    Friend Sub New(pResponse As HttpListenerResponse, pEnvironment As IDictionary(Of String, Object))
      Response = pResponse
      Environment = pEnvironment
    End Sub

    Public ReadOnly Property Environment As IDictionary(Of String, Object)
    Public Property StatusCode As Integer = 200
    Public ReadOnly Property Headers As IDictionary(Of String, String()) = New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property Body As New MemoryStream()

    Public Sub Redirect(pLocation As String)
      StatusCode = 302
      Headers("Location") = {pLocation}
    End Sub

    ''' <summary>Writes status, headers and body to the listener and ends the response.</summary>
    Friend Sub Send(pWithBody As Boolean)
      Response.StatusCode = StatusCode

      For Each lHeader As KeyValuePair(Of String, String()) In Headers
        Select Case lHeader.Key.ToLowerInvariant()
          Case "content-length", "transfer-encoding", "connection", "keep-alive"
          Case "content-type"
            Response.ContentType = lHeader.Value.FirstOrDefault()
          Case Else
            For Each lValue As String In lHeader.Value
              Response.AppendHeader(lHeader.Key, lValue)
            Next
        End Select
      Next

      Response.ContentLength64 = Body.Length
      If pWithBody Then Response.OutputStream.Write(Body.GetBuffer(), 0, CInt(Body.Length))
      Response.Close()
    End Sub

  End Class

  ''' <summary>Query or form values by name; several values of one name are joined with commas, a missing name gives Nothing.</summary>
  Public Class ReadableStringCollection

    Private ReadOnly Values As NameValueCollection

    Friend Sub New(pValues As NameValueCollection)
      Values = pValues
    End Sub

    Default Public ReadOnly Property Item(pKey As String) As String
      Get
        Return Values(pKey)
      End Get
    End Property

    Friend Function ToNameValueCollection() As NameValueCollection
      Return Values
    End Function

  End Class

  Public Class FormCollection
    Inherits ReadableStringCollection

    Friend Sub New(pValues As NameValueCollection)
      MyBase.New(pValues)
    End Sub

  End Class

End Namespace
