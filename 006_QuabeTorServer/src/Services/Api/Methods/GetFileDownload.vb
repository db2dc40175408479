' Sends files read from the server's file system to the caller. FileUris holds paths separated by
' semicolons, and ZipFileName must be present even when only one file is asked for. A single path
' is returned raw under its own file name. Several paths are read into one ZIP, which is named
' ZipFileName.
Imports System.Globalization
Imports System.IO
Imports QuabeTor.Interop
Imports QuabeTor.Server.Io

Namespace Services.Api.Methods

  Friend Class GetFileDownload
    Inherits ApiMethod

    Friend Overrides ReadOnly Property RequiredHttpRequestMethod As String = "GET"

    Friend Sub New(pRequest As Http.HttpRequest)
      MyBase.New(pRequest)
    End Sub

    Friend Overrides Function Execute() As IInteropObject
      Dim vFileUris() As String = Nothing
      Dim vZipArchive As ZipArchive = Nothing
      Dim vFileName As String = String.Empty
      Dim vFileNameWithoutExtension As String = String.Empty
      Dim vFileExtension As String = String.Empty
      Dim vFileNames As New HashSet(Of String)
      Dim vFileNameCount As Integer = Integer.MinValue

      ValidateParameters(ParameterValidationType.All, "FileUris", "ZipFileName")

      ' The Split result has one element even for input with no semicolon, so any input without a
      ' semicolon takes the single-file branch.
      vFileUris = Request.Parameters("FileUris").Split(";"c)
      If vFileUris.Count = 1 Then
        Return New FileStructure With {.Content = File.ReadAllBytes(vFileUris.First), .Name = IoSupporter.GetFileName(vFileUris.First)}
      ElseIf vFileUris.Count > 1 Then
        vZipArchive = New ZipArchive
        For Each vFileUri As String In vFileUris
          ' The counter restarts for each file, so the suffix numbering is per name.
          vFileNameCount = 1

          vFileNameWithoutExtension = IoSupporter.GetFileNameWithoutExtension(vFileUri)
          vFileExtension = IoSupporter.GetExtension(vFileUri)

          vFileName = vFileNameWithoutExtension
          ' Tries name, then name (2), name (3) and so on until the name is unused, e.g. three
          ' paths ending in report.csv become report.csv, report (2).csv and report (3).csv.
          Do
            If vFileNames.Contains(vFileName & vFileExtension) = False Then Exit Do
            vFileNameCount += 1
            vFileName = vFileNameWithoutExtension & " (" & vFileNameCount.ToString(CultureInfo.InvariantCulture) & ")"
          Loop

          vZipArchive.AddEntry(vFileName & vFileExtension, File.ReadAllBytes(vFileUri))
          ' Recording the final name is what lets later files with the same name find the clash.
          vFileNames.Add(vFileName & vFileExtension)
        Next

        Return New FileStructure With {.Content = vZipArchive.GetContent, .Name = Request.Parameters("ZipFileName")}
      Else
        Throw New Exception("At least one file URI needs to be provided.")
      End If
    End Function

  End Class

End Namespace
