' Stand-in for the QlikView desktop program that the server's QlikView connector drives through
' COM (the program is a Windows host, not to be had here). It is found under the program's class
' name, ProgId "QlikTech.QlikView", and opens a small document: a JSON file (at the path the
' datasource names) holding the data rows, sheets and objects, variables, bookmarks and reports;
' see Document.vb. Selections, values, variables, exports (text, XLSX and bitmaps) are worked
' out for real on that document. A placeholder child process stands for the program's own
' process, so that ending that process (as the server does when a task ends) ends the program.
' Not provided: QlikView Server documents (qvp://), BIFF export, printing of reports, and
' expressions beyond literals, variables and Sum/Count/Min/Max/Avg/Only of a field.
Imports System.Runtime.InteropServices

Namespace QlikView.StandIn

  <ProgId("QlikTech.QlikView"), Guid("0E4678AA-415E-11D1-934D-0040333C91CC"), ComVisible(True)>
  Public Class QlikViewApplication
    Implements Application

    Private ReadOnly Host As Process
    Private Preferences As New UserPreferences()
    Private ReadOnly Documents As New List(Of DocumentObject)

    Public Sub New()
      Host = Process.Start(New ProcessStartInfo("sleep", "infinity") With {.UseShellExecute = False, .CreateNoWindow = True})
    End Sub

    Friend Sub CheckRunning()
      If Host.HasExited Then Throw New COMException("The QlikView program has exited.", &H800706BA)
    End Sub

    Public Sub RevokeClassObjects() Implements Application.RevokeClassObjects
      CheckRunning()
    End Sub

    ''' <summary>Every call of this stand-in finishes its work before it returns.</summary>
    Public Sub WaitForIdle(pMilliseconds As Integer) Implements Application.WaitForIdle
      CheckRunning()
    End Sub

    Public Function GetProcessId() As Integer Implements Application.GetProcessId
      Return Host.Id
    End Function

    Public Function QvVersion() As String Implements Application.QvVersion
      CheckRunning()
      Return "12.50.20000.0"
    End Function

    Public Function OpenDocEx(pPath As String, pMode As Integer, pReadOnly As Boolean, pUser As String, pPassword As String, pSerial As Object, pNoData As Boolean, pNoActivate As Boolean) As Document Implements Application.OpenDocEx
      CheckRunning()
      ' A Windows path names this machine's root through its drive (C:\tmp\a.qvw is /tmp/a.qvw).
      If pPath IsNot Nothing AndAlso pPath.Length > 2 AndAlso pPath(1) = ":"c Then pPath = pPath.Substring(2).Replace("\"c, "/"c)
      ' Documents on a QlikView Server cannot be reached; a local file that is missing, or whose
      ' section access refuses the user, opens no document either.
      If pPath Is Nothing OrElse pPath.StartsWith("qvp:", StringComparison.OrdinalIgnoreCase) OrElse Not File.Exists(pPath) Then Return Nothing
      Dim lDocument As DocumentObject = DocumentObject.Load(Me, pPath)
      If Not lDocument.GrantsAccess(pUser, pPassword) Then Return Nothing
      Documents.Add(lDocument)
      Return DirectCast(ComObject.Wrap(lDocument), Document)
    End Function

    Public Function GetUserPreferences() As Object Implements Application.GetUserPreferences
      CheckRunning()
      Return ComObject.Wrap(Preferences.Clone())
    End Function

    Public Sub SetUserPreferences(pPreferences As Object) Implements Application.SetUserPreferences
      CheckRunning()
      Preferences = DirectCast(ComObject.Unwrap(pPreferences), UserPreferences).Clone()
    End Sub

    Public Sub Quit(pMode As Integer) Implements Application.Quit
      Documents.Clear()
      If Not Host.HasExited Then Host.Kill()
    End Sub

  End Class

  Public Class UserPreferences
    Inherits ComObject

    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"IUserPreferences"}
    Public Property ChartUseCapNBorder As Boolean = True
    Public Property SelectionStampInBIFFExport As Boolean = True

    Friend Function Clone() As UserPreferences
      Return New UserPreferences With {.ChartUseCapNBorder = ChartUseCapNBorder, .SelectionStampInBIFFExport = SelectionStampInBIFFExport}
    End Function

  End Class

End Namespace
