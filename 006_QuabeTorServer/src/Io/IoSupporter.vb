Imports System.IO

Namespace Io
    ''' <summary>
    ''' Path checks, file-type mapping and retrying file and folder operations for the server's
    ''' working files.
    ''' </summary>
    Friend Class IoSupporter

#Region "Local or UNC path"

        Friend Shared Function IsValidLocalPath(pPath As String) As Boolean

            ' Create a list with valid characters
            Dim lValidCharacters As New List(Of String)

            ' Make sure the path is at least the length of "C:\"
            If pPath.Length < 3 Then
                Return False
            End If

            ' Add A-Z
            For li = 65 To 90
                lValidCharacters.Add(ChrW(li))
            Next

            ' Add a-z
            For li = 97 To 122
                lValidCharacters.Add(ChrW(li))
            Next

            ' Test drive
            If lValidCharacters.Contains(pPath.First) = False Then
                Return False
            End If

            ' Make sure it starts with a letter followed by a colon and a backslash
            If pPath(1) <> ":" OrElse pPath(2) <> "\" Then
                Return False
            End If

            ' Test each directory and file name
            Dim lRest = pPath.Substring(3)
            If lRest = String.Empty Then
                Return True
            End If
            If lRest.EndsWith("\") Then
                lRest = lRest.Substring(0, lRest.Length - 1)
            End If
            Dim lNames = lRest.Split("\")
            For Each lName In lNames
                If IsValidDirectoryOrFileName(lName) = False Then
                    Return False
                End If
            Next

            Return True

        End Function

        Friend Shared Function IsValidUncPath(pPath As String) As Boolean

            ' Declare the split path
            Dim lNames() As String = Nothing

            ' Make sure the path starts with \\
            If pPath.StartsWith("\\") = False Then
                Return False
            End If

            ' Make sure the path isn't only \\
            If pPath.Length = 2 Then
                Return False
            Else
                lNames = pPath.Substring(2).TrimEnd("\"c).Split("\")
            End If

            ' Make sure the path isn't only \\hostname
            If lNames.Count = 1 Then
                Return False
            End If

            ' Test each directory and file name
            For Each lName In lNames
                If IsValidDirectoryOrFileName(lName) = False Then
                    Return False
                End If
            Next

            Return True

        End Function

        Friend Shared Function IsValidLocalOrUncPath(pPath As String) As Boolean

            ' The local form is tried first; a path passes if either form accepts it.
            If IsValidLocalPath(pPath) = True Then
                Return True
            ElseIf IsValidUncPath(pPath) = True Then
                Return True
            Else
                Return False
            End If

        End Function

        Private Shared Function IsValidDirectoryOrFileName(pName As String) As Boolean

            ' Create a list with invalid characters for files and folders
            Dim lInvalidCharacters As New List(Of String)

            ' Make sure the name is not an empty string
            If pName = String.Empty Then
                Return False
            End If

            ' Add 0-31 to the list
            For li = 0 To 31
                lInvalidCharacters.Add(ChrW(li))
            Next

            ' Add the other invalid characters to the list
            lInvalidCharacters.Add("\")
            lInvalidCharacters.Add("/")
            lInvalidCharacters.Add("?")
            lInvalidCharacters.Add("*")
            lInvalidCharacters.Add(":")
            lInvalidCharacters.Add("|")
            lInvalidCharacters.Add(Chr(34))
            lInvalidCharacters.Add("<")
            lInvalidCharacters.Add(">")

            ' Check if the name contains any invalid characters
            For Each lChar In pName
                If lInvalidCharacters.Contains(lChar) Then
                    Return False
                End If
            Next

            Return True

        End Function

#End Region

#Region "File"

        ''' <summary>
        ''' Returns only once the file exists and can be opened exclusively for read and write,
        ''' retrying without any pause between attempts.
        ''' </summary>
        Friend Shared Function WaitForFile(pFilePath As String) As Boolean

            Do

                Try

                    ' If the file does not exist, raise an exception
                    If File.Exists(pFilePath) = False Then
                        Throw New Exception
                    End If

                    ' Open the file for reading and writing
                    Using lFileStream As New FileStream(pFilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    End Using

                    ' Reaching this point means that either the file was not locked by another process
                    ' or that the locking process has released the file
                    Return True

                Catch ex As Exception

                    ' Do not throw the error. Simply try again until the other process has released the file.

                End Try

            Loop

        End Function

        ''' <summary>
        ''' Like WaitForFile, but it pauses between attempts and returns the file contents.
        ''' </summary>
        Friend Shared Function WaitForFileAndRead(pFilePath As String) As Byte()

            Do

                Try

                    ' If the file does not exist, raise an exception
                    If File.Exists(pFilePath) = False Then
                        Throw New Exception
                    End If

                    ' Open the file for reading and writing
                    Using lFileStream As New FileStream(pFilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    End Using

                    ' Reaching this point means that either the file was not locked by another process
                    ' or that the locking process has released the file
                    Return File.ReadAllBytes(pFilePath)

                Catch ex As Exception

                    ' Do not throw the error. Simply wait a moment until the other process has released the file
                    ' and then try again.
                    System.Threading.Thread.Sleep(250)

                End Try

            Loop

        End Function

#End Region

#Region "File type"

        ''' <summary>
        ''' The result includes the leading dot, matching the strings returned by the FileType
        ''' overload below.
        ''' </summary>
        Friend Shared Function GetExtension(pNameOrPath As String) As String

            Return Path.GetExtension(pNameOrPath)

        End Function

        Friend Shared Function GetExtension(pFileType As FileType) As String

            Select Case pFileType
                Case FileType.AdobePdfDocument
                    Return ".pdf"
                Case FileType.CsvFile
                    Return ".csv"
                Case FileType.HtmlDocument
                    Return ".htm"
                Case FileType.MicrosoftExcelWorkbook
                    Return ".xlsx"
                Case FileType.MicrosoftExcelMacroEnabledWorkbook
                    Return ".xlsm"
                Case FileType.MicrosoftPowerPointPresentation
                    Return ".pptx"
                Case FileType.MicrosoftWordDocument
                    Return ".docx"
                Case FileType.BmpImage
                    Return ".bmp"
                Case FileType.PngImage
                    Return ".png"
                Case FileType.JpegImage
                    Return ".jpg"
                Case FileType.TextFile
                    Return ".txt"
                Case FileType.XmlFile
                    Return ".xml"
                Case FileType.ZipFile
                    Return ".zip"
                Case Else
                    Return String.Empty
            End Select

        End Function

        Friend Shared Function GetShortName(pFileType As FileType) As String

            ' The translated short names must not contain special characters
            ' as they are used as values in select lists.

            Select Case pFileType
                Case FileType.AdobePdfDocument
                    Return "PDF"
                Case FileType.CsvFile
                    Return "CSV"
                Case FileType.HtmlDocument
                    Return "HTML"
                Case FileType.MicrosoftExcelWorkbook
                    Return "XLSX"
                Case FileType.MicrosoftExcelMacroEnabledWorkbook
                    Return "XLSM"
                Case FileType.MicrosoftPowerPointPresentation
                    Return "PPTX"
                Case FileType.MicrosoftWordDocument
                    Return "DOCX"
                Case FileType.BmpImage
                    Return "BMP"
                Case FileType.PngImage
                    Return "PNG"
                Case FileType.JpegImage
                    Return "JPG"
                Case FileType.TextFile
                    Return "TXT"
                Case FileType.XmlFile
                    Return "XML"
                ' ZipFile and Unknown have no short name and return an empty string.
                Case Else
                    Return String.Empty
            End Select

        End Function

        Friend Shared Function GetFileType(pFilePath As String) As FileType

            Dim lExtension As String = String.Empty

            ' Get the file extension
            If pFilePath.Contains(".") = False Then
                lExtension = String.Empty
            Else
                ' Takes the text after the last dot anywhere in the path, without the dot. For
                ' example, "report.v2.XLSX" gives "XLSX", which is lowercased to "xlsx" below.
                lExtension = pFilePath.Split(".").Last
            End If

            ' Convert it to a file type
            Select Case lExtension.ToLower
                Case "pdf"
                    Return FileType.AdobePdfDocument
                Case "docx"
                    Return FileType.MicrosoftWordDocument
                Case "pptx"
                    Return FileType.MicrosoftPowerPointPresentation
                Case "xlsx"
                    Return FileType.MicrosoftExcelWorkbook
                Case "xlsm"
                    Return FileType.MicrosoftExcelMacroEnabledWorkbook
                ' Only "htm" is recognised, so ".html" files map to Unknown. "jpeg" is accepted
                ' below, but GetExtension returns ".jpg" for that type.
                Case "htm"
                    Return FileType.HtmlDocument
                Case "csv"
                    Return FileType.CsvFile
                Case "bmp"
                    Return FileType.BmpImage
                Case "png"
                    Return FileType.PngImage
                Case "jpg", "jpeg"
                    Return FileType.JpegImage
                Case "txt"
                    Return FileType.TextFile
                Case "xml"
                    Return FileType.XmlFile
                Case "zip"
                    Return FileType.ZipFile
                Case Else
                    Return FileType.Unknown
            End Select

        End Function

        Friend Shared Function GetSupportedOutputFileTypes(pFileType As FileType) As IEnumerable(Of FileType)

            Select Case pFileType
                Case FileType.AdobePdfDocument
                    Return New FileType(0) {}
                Case FileType.CsvFile
                    Return CsvFile.GetSupportedOutputFileTypes()
                Case FileType.HtmlDocument
                    Return HtmlDocument.GetSupportedOutputFileTypes()
                Case FileType.MicrosoftWordDocument
                    Return MicrosoftWordDocument.GetSupportedOutputFileTypes()
                ' Macro-enabled workbooks share the conversion list of plain workbooks.
                Case FileType.MicrosoftExcelWorkbook, FileType.MicrosoftExcelMacroEnabledWorkbook
                    Return MicrosoftExcelWorkbook.GetSupportedOutputFileTypes()
                Case FileType.MicrosoftPowerPointPresentation
                    Return MicrosoftPowerPointPresentation.GetSupportedOutputFileTypes()
                ' Images convert among the three formats, including to their own type.
                Case FileType.BmpImage, FileType.JpegImage, FileType.PngImage
                    Return {FileType.BmpImage, FileType.JpegImage, FileType.PngImage}
                Case FileType.XmlFile
                    Return XmlFile.GetSupportedOutputFileTypes()
                Case Else
                    ' Text, zip and unknown files have no conversion list and end up here.
                    Throw New Exception("The supported output file types for file type'" & pFileType.ToString & "' could not be determined.")
            End Select

        End Function

#End Region

#Region "File name"

        Friend Shared Function GetFileName(pFilePath As String) As String

            Return Path.GetFileName(pFilePath)

        End Function

        Friend Shared Function GetFileNameWithoutExtension(pFilePath As String) As String

            Return Path.GetFileNameWithoutExtension(pFilePath)

        End Function

        ''' <summary>
        ''' Each reserved character is replaced on its own. For example, "Q1: a/b?" becomes "Q1_
        ''' a_b_".
        ''' </summary>
        Friend Shared Function GetValidFileName(pFileName As String,
                                                Optional pReplacement As String = "_") As String

            Dim lResult As String = String.Empty
            Dim lInvalidChars As String() = {"<", ">", ":", Chr(34), "/", "\", "|", "?", "*"}

            lResult = pFileName
            For Each lInvalidChar In lInvalidChars
                lResult = lResult.Replace(lInvalidChar, pReplacement)
            Next

            Return lResult

        End Function

        Friend Shared Function GetDirectoryPath(pFilePath As String) As String

            Return Path.GetDirectoryName(pFilePath)

        End Function

#End Region

#Region "Directory"

        Friend Shared Sub DeleteDirectory(pDirectoryPath As String)

            ' Returns only once the directory no longer exists. A path that does not exist returns
            ' immediately.
            Do While Directory.Exists(pDirectoryPath) = True

                Try

                    ' Try to delete the directory
                    Directory.Delete(pDirectoryPath, True)

                    ' If the directory has been successfully deleted, the while loop will automatically stop.
                    ' If the directory could not be deleted because Windows is still using it, this cannot be
                    ' detected immediately. Because of this, a little delay is needed.
                    ' If the directory was in fact deleted, the while loop will automatically stop and there
                    ' will be no additional delay.
                    If Directory.Exists(pDirectoryPath) = True Then
                        System.Threading.Thread.Sleep(100)
                    End If

                Catch ex As Exception

                    ' If the directory was locked by another process for AV scanning, a delay can solve the problem
                    System.Threading.Thread.Sleep(100)

                End Try

            Loop

        End Sub

        Friend Shared Sub EmptyDirectory(pDirectoryPath As String)

            ' A missing directory is a no-op.
            If Directory.Exists(pDirectoryPath) = True Then

                Try

                    ' Remove all subdirectories
                    For Each lSubdirectoryPath In Directory.GetDirectories(pDirectoryPath)
                        ' The Try wraps the whole loop, so the first subdirectory that cannot be
                        ' deleted stops the rest from being tried. Only subdirectories are
                        ' removed; files directly inside pDirectoryPath are left in place.
                        Directory.Delete(lSubdirectoryPath, True)
                    Next

                Catch ex As Exception

                    ' If a directory or file is locked for reading, moving or deleting, we will
                    ' not be able to remove it
                    ' This error is not critical so we will not throw an exception

                End Try

            End If

        End Sub

#End Region

    End Class
End Namespace
