' Stand-in for a Qlik Sense engine (a host program, not to be had here): the console program.
'   mono QlikEngine.exe [port] [app.json ...] [--user name:password ...] [--verbose]
' The port defaults to 4848 (the desktop engine's port); without app files the sample app
' Sample/Sales.json beside the program is served. With --user the proxy asks for a forms login.
Imports System.Threading

Namespace QlikEngine.StandIn

  Public Module Program

    Public Sub Main(pArguments As String())
      Dim lPort As Integer = 4848
      Dim lFiles As New List(Of String)
      Dim lUsers As New List(Of String)
      Dim lVerbose As Boolean = False
      For lIndex As Integer = 0 To pArguments.Length - 1
        Dim lNumber As Integer
        If pArguments(lIndex) = "--user" AndAlso lIndex + 1 < pArguments.Length Then
          lUsers.Add(pArguments(lIndex + 1))
          lIndex += 1
        ElseIf pArguments(lIndex) = "--verbose" Then
          lVerbose = True
        ElseIf Integer.TryParse(pArguments(lIndex), lNumber) Then
          lPort = lNumber
        Else
          lFiles.Add(pArguments(lIndex))
        End If
      Next
      If lFiles.Count = 0 Then lFiles.Add(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample", "Sales.json"))
      Dim lHost As New EngineHost(lPort, lFiles)
      For Each lUser In lUsers
        Dim lParts As String() = lUser.Split({":"c}, 2)
        lHost.Users(lParts(0)) = If(lParts.Length > 1, lParts(1), String.Empty)
      Next
      If lVerbose Then lHost.Log = Sub(pText) Console.WriteLine(pText)
      lHost.Start()
      Console.WriteLine("Qlik Sense engine stand-in listening on ws://localhost:" & lPort & "/app/ serving " & String.Join(", ", lHost.Apps.Select(Function(a) "'" & a.Id & "'")))
      Thread.Sleep(Timeout.Infinite)
    End Sub

  End Module

End Namespace
