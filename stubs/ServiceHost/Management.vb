' Stand-in for the parts of System.Management (WMI) that the programs read: the Win32_Service
' objects of the query "SELECT * FROM Win32_Service WHERE Name = '...'", with the property
' PathName, the service's program file (see ServiceHostProcess.vb), for the restarter; and the
' instances of the class Win32_Process (ProcessId, Name, CommandLine), this machine's processes as
' /proc lists them, for the server's web browser.
Imports System.Text.RegularExpressions
Imports ServiceHost

Namespace System.Management

  Public Class WqlObjectQuery
    Public Sub New(queryString As String)
      Me.QueryString = queryString
    End Sub
    Public Property QueryString As String
  End Class

  Public Class ManagementBaseObject
    Implements IDisposable

    Private ReadOnly _Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(pProperties As IDictionary(Of String, Object))
      For Each lPair In pProperties
        _Properties(lPair.Key) = lPair.Value
      Next
    End Sub

    Public Function GetPropertyValue(propertyName As String) As Object
      Dim lValue As Object = Nothing
      If Not _Properties.TryGetValue(propertyName, lValue) Then Throw New ManagementException("Not found")
      Return lValue
    End Function

    Default Public ReadOnly Property Item(propertyName As String) As Object
      Get
        Return GetPropertyValue(propertyName)
      End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  Public Class ManagementObject
    Inherits ManagementBaseObject
    Friend Sub New(pProperties As IDictionary(Of String, Object))
      MyBase.New(pProperties)
    End Sub
  End Class

  Public Class ManagementException
    Inherits Exception
    Public Sub New(message As String)
      MyBase.New(message)
    End Sub
  End Class

  Public Class ManagementObjectCollection
    Implements IEnumerable(Of ManagementBaseObject), IDisposable

    Private ReadOnly _Items As List(Of ManagementBaseObject)

    Friend Sub New(pItems As List(Of ManagementBaseObject))
      _Items = pItems
    End Sub

    Public ReadOnly Property Count As Integer
      Get
        Return _Items.Count
      End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of ManagementBaseObject) Implements IEnumerable(Of ManagementBaseObject).GetEnumerator
      Return _Items.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return _Items.GetEnumerator()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  ''' <summary>The class Win32_Process: its instances are the processes running now.</summary>
  Public Class ManagementClass
    Implements IDisposable

    Public Sub New(path As String)
      If Not String.Equals(path, "Win32_Process", StringComparison.OrdinalIgnoreCase) Then Throw New ManagementException("Invalid class")
    End Sub

    ''' <summary>A process whose name or command line can't be read (ended, or a kernel thread) has Nothing there.</summary>
    Public Function GetInstances() As ManagementObjectCollection
      Dim lItems As New List(Of ManagementBaseObject)
      For Each lProcess In Diagnostics.Process.GetProcesses()
        Dim lName As String = Nothing
        Dim lCommandLine As String = Nothing
        Try
          lName = lProcess.ProcessName
          lCommandLine = File.ReadAllText("/proc/" & lProcess.Id & "/cmdline").TrimEnd(ChrW(0)).Replace(ChrW(0), " "c)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is InvalidOperationException
        End Try
        lItems.Add(New ManagementObject(New Dictionary(Of String, Object) From {
          {"ProcessId", CUInt(lProcess.Id)},
          {"Name", lName},
          {"CommandLine", If(lCommandLine = String.Empty, Nothing, lCommandLine)}
        }))
      Next
      Return New ManagementObjectCollection(lItems)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  ''' <summary>Answers "SELECT * FROM Win32_Service [WHERE Name = 'X']" from the known services.</summary>
  Public Class ManagementObjectSearcher
    Implements IDisposable

    Public Sub New(query As WqlObjectQuery)
      Me.Query = query
    End Sub

    Public Sub New(queryString As String)
      Me.New(New WqlObjectQuery(queryString))
    End Sub

    Public Property Query As WqlObjectQuery

    Public Function [Get]() As ManagementObjectCollection
      Dim lText = If(Me.Query?.QueryString, String.Empty)
      If Not Regex.IsMatch(lText, "\bFROM\s+Win32_Service\b", RegexOptions.IgnoreCase) Then Throw New ManagementException("Invalid class")
      Dim lItems As New List(Of ManagementBaseObject)
      Dim lNameMatch = Regex.Match(lText, "\bName\s*=\s*'((?:[^']|'')*)'", RegexOptions.IgnoreCase)
      Dim lServices As IEnumerable(Of ServiceHostProcess)
      If lNameMatch.Success Then
        Dim lService = ServiceHostProcess.Find(lNameMatch.Groups(1).Value.Replace("''", "'"))
        lServices = If(lService Is Nothing, New ServiceHostProcess() {}, {lService})
      Else
        lServices = ServiceHostProcess.GetRunning().Concat(ServiceHostProcess.GetRecorded()).GroupBy(Function(p) p.Name).Select(Function(g) g.First())
      End If
      For Each lService In lServices
        Dim lRunning = lService.Refresh()
        lItems.Add(New ManagementObject(New Dictionary(Of String, Object) From {
          {"Name", lService.Name},
          {"PathName", lService.ProgramPath},
          {"State", If(lRunning, "Running", "Stopped")},
          {"ProcessId", CUInt(lService.ProcessId)}
        }))
      Next
      Return New ManagementObjectCollection(lItems)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

End Namespace
