' Static helpers for web addressing and transfer: they map WebProtocol values to URI schemes,
' default ports and a secure flag, map scheme strings back, percent-encode text, give MIME types
' for file types, and download a URL into memory through a temporary file. The mappings differ in
' coverage: GetUriScheme knows only Http, Https and Ftp and returns an empty string for the rest,
' while GetProtocol, GetDefaultPort and GetMimeType throw on values they do not list.
Imports System.IO
Imports System.Text
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime

Namespace Web

  Friend Class WebSupporter

    Friend Shared Function GetUriScheme(ByVal pProtocol As WebProtocol) As String
      Select Case pProtocol
        Case WebProtocol.Http : Return "http"
        Case WebProtocol.Https : Return "https"
        Case WebProtocol.Ftp : Return "ftp"
        Case Else : Return String.Empty
      End Select
    End Function

    ''' <summary>
    ''' Keeps only ASCII digits and letters; every other character becomes "%" plus its UTF-16 code
    ''' in uppercase hex with at least two digits, e.g. " " gives "%20", "-" gives "%2D" and "é"
    ''' (U+00E9) gives "%E9". Codes above U+00FF give more digits, e.g. U+20AC gives "%20AC".
    ''' </summary>
    Friend Shared Function EncodeUriComponent(ByVal pValue As String) As String
      ' Only a starting value; the first loop pass overwrites it.
      Dim lCharacter As Integer = Integer.MinValue
      Dim lEncodedUriComponentBuilder As New StringBuilder()

      For Each lChar In pValue
        lCharacter = AscW(lChar)

        ' Is numeric [0-9].
        If lCharacter >= &H30 AndAlso lCharacter <= &H39 Then
          lEncodedUriComponentBuilder.Append(lChar)

          ' Is upper case letter [A-Z].
        ElseIf lCharacter >= &H41 AndAlso lCharacter <= &H5A Then
          lEncodedUriComponentBuilder.Append(lChar)

          ' Is lower case letter [a-z].
        ElseIf lCharacter >= &H61 AndAlso lCharacter <= &H7A Then
          lEncodedUriComponentBuilder.Append(lChar)

        Else
          lEncodedUriComponentBuilder.Append("%" + lCharacter.ToString("X2"))

        End If
      Next

      Return lEncodedUriComponentBuilder.ToString()
    End Function

    ''' <summary>
    ''' Unlisted file types throw instead of falling back to a generic type, so callers must handle
    ''' that case.
    ''' </summary>
    Friend Shared Function GetMimeType(pFileType As Io.FileType) As String
      Select Case pFileType
        Case Io.FileType.AdobePdfDocument : Return "application/pdf"
        Case Io.FileType.CsvFile : Return "text/csv"
        Case Io.FileType.HtmlDocument : Return "text/html"
        Case Io.FileType.PngImage : Return "image/png"
        Case Io.FileType.BmpImage : Return "image/bmp"
        Case Io.FileType.JpegImage : Return "image/jpeg"
        Case Io.FileType.MicrosoftExcelWorkbook : Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
        Case Io.FileType.MicrosoftExcelMacroEnabledWorkbook : Return "application/vnd.ms-excel.sheet.macroEnabled.main+xml"
        Case Io.FileType.MicrosoftPowerPointPresentation : Return "application/vnd.openxmlformats-officedocument.presentationml.presentation"
        Case Io.FileType.MicrosoftWordDocument : Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
        Case Io.FileType.TextFile : Return "text/plain"
        Case Io.FileType.XmlFile : Return "text/xml"
        Case Io.FileType.ZipFile : Return "application/zip"
        Case Else : Throw New Exception("There is no MIME type for file type '" + pFileType.ToString() + "'.")
      End Select
    End Function

    ''' <summary>
    ''' The WebSocket schemes share the HTTP ports: Ws uses 80 like Http, Wss uses 443 like Https.
    ''' </summary>
    Friend Shared Function GetDefaultPort(ByVal pProtocol As WebProtocol) As Short
      Select Case pProtocol
        Case WebProtocol.Ftp : Return 21
        Case WebProtocol.Http, WebProtocol.Ws : Return 80
        Case WebProtocol.Https, WebProtocol.Wss : Return 443
        Case WebProtocol.SFtp : Return 22
        Case Else : Throw New Exception("The default port for protocol '" + pProtocol.ToString() + "' could not be determined.")
      End Select
    End Function

    ''' <summary>
    ''' Only Https and Wss count as secure; Ftp and SFtp both return False.
    ''' </summary>
    Friend Shared Function IsSecureProtocol(ByVal pProtocol As WebProtocol) As Boolean
      Select Case pProtocol
        Case WebProtocol.Https, WebProtocol.Wss : Return True
        Case Else : Return False
      End Select
    End Function

    ''' <summary>
    ''' Matching ignores case through ToLower, so "HTTPS" and "https" both give Https.
    ''' </summary>
    Friend Shared Function GetProtocol(ByVal pUriScheme As String) As WebProtocol
      Select Case pUriScheme.ToLower()
        Case "ftp" : Return WebProtocol.Ftp
        Case "http" : Return WebProtocol.Http
        Case "https" : Return WebProtocol.Https
        Case "sftp" : Return WebProtocol.SFtp
        Case "ws" : Return WebProtocol.Ws
        Case "wss" : Return WebProtocol.Wss
        Case Else : Throw New Exception("The URI scheme '" + pUriScheme + "' is unknown.")
      End Select
    End Function

    ''' <summary>
    ''' Downloads to a new GUID-named file under the temporary data directory so concurrent
    ''' downloads do not collide, then reads the whole file into memory. The Finally block deletes
    ''' the file whether the download or the read succeeded or threw, which also removes anything
    ''' partly written. pCredentials and its Password are dereferenced, so both must be set.
    ''' </summary>
    Friend Shared Function DownloadData(pUrl As String, pCredentials As Credentials) As Byte()
      Dim lDataFilePath As String = RuntimeContext.TemporaryDataDirectoryPath + "\" + Guid.NewGuid().ToString() + ".download"

      Try
        My.Computer.Network.DownloadFile(pUrl, lDataFilePath, pCredentials.Username, pCredentials.Password.PlainText)
        Return File.ReadAllBytes(lDataFilePath)
      Finally
        If File.Exists(lDataFilePath) Then
          File.Delete(lDataFilePath)
        End If
      End Try
    End Function

  End Class

End Namespace
