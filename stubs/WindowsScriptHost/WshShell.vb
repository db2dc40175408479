' Stand-in for the Windows Script Host's shell object (IWshRuntimeLibrary, "WScript.Shell"),
' which is Windows-only COM. It writes a shortcut as a small text file of its settings instead of
' a Windows .lnk file.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace IWshRuntimeLibrary

    <ProgId("WScript.Shell")>
    Public Class WshShell
        Public Function CreateShortcut(ByVal pathLink As String) As Object
            Return New IWshShortcut(pathLink)
        End Function
    End Class

    Public Class IWshShortcut
        Public ReadOnly Property FullName As String
        Public Property Arguments As String = String.Empty
        Public Property TargetPath As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property IconLocation As String = String.Empty

        Friend Sub New(ByVal pathLink As String)
            FullName = pathLink
        End Sub

        ''' <summary>
        ''' Writes the shortcut; its folder must exist, as for the Windows host.
        ''' </summary>
        Public Sub Save()
            File.WriteAllLines(FullName, {"TargetPath=" & TargetPath, "Arguments=" & Arguments, "Description=" & Description, "IconLocation=" & IconLocation})
        End Sub
    End Class

End Namespace
