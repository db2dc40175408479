Imports System.IO.Compression
Imports System.Xml
Imports QuabeTor.Interop

Namespace Io

    ''' <summary>
    ''' Shared helpers that map file types to icons and extensions, manage the per-instance
    ''' temporary folder, and turn off picture auto-compression inside Office Open XML template
    ''' packages.
    ''' </summary>
    Friend Class IoSupporter

#Region "Methods"

        ''' <summary>
        ''' Gets the icon for a given file type.
        ''' </summary>
        ''' <param name="pFileType"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetImage(pFileType As FileType) As Drawing.Image

            ' Only the seven types listed here have an icon. Any other value,
            ' MicrosoftExcelMacroEnabledWorkbook included, throws instead of returning Nothing.
            Select Case pFileType

                Case FileType.AdobePdfDocument
                    Return My.Resources.Image_Pdf_016

                Case FileType.HtmlDocument
                    Return My.Resources.Image_HtmlPage_016

                Case FileType.MicrosoftExcelWorkbook
                    Return My.Resources.Image_MicrosoftExcel_016

                Case FileType.MicrosoftPowerPointPresentation
                    Return My.Resources.Image_MicrosoftPowerPoint_016

                Case FileType.MicrosoftWordDocument
                    Return My.Resources.Image_MicrosoftWord_016

                Case FileType.CsvFile
                    Return My.Resources.Image_Csv_016

                Case FileType.XmlFile
                    Return My.Resources.Image_Xml_016

                Case Else
                    Throw New Exception(String.Format("No image could be associated with file type '{0}.", pFileType.ToString))

            End Select

        End Function

        ''' <summary>
        ''' Gets the extension for a given file type.
        ''' </summary>
        ''' <param name="pFileType"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetExtension(pFileType As FileType) As String

            ' Every extension carries its leading dot. A type with no case here yields an empty
            ' string, so a caller appending it gets a name with no extension.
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

                Case FileType.XmlFile
                    Return ".xml"

                Case Else
                    Return String.Empty

            End Select

        End Function

        ''' <summary>
        ''' Launches the default application associated with the associated file type.
        ''' </summary>
        ''' <param name="pFilePath">The complete path of the file that has to be opened.</param>
        ''' <remarks></remarks>
        Friend Shared Sub LaunchFile(pFilePath As String)

            ' On .NET Framework, Process.Start with a bare path goes through the shell, so the
            ' file opens in whatever application Windows associates with its extension.
            Process.Start(pFilePath)

        End Sub

        ''' <summary>
        ''' Tries to delete a file.
        ''' </summary>
        ''' <param name="pFilePath"></param>
        ''' <returns>True if the file has been successfully deleted or if the file does not exist. False if the file cannot be deleted.</returns>
        ''' <remarks></remarks>
        Friend Shared Function TryDeleteFile(pFilePath As String) As Boolean

            ' A missing file counts as success, so True means the path is free afterwards.
            If Not System.IO.File.Exists(pFilePath) Then
                Return True
            End If

            Try
                System.IO.File.Delete(pFilePath)
                Return True
            Catch ex As Exception
                ' Any failure, such as a locked file or denied access, is swallowed and reported
                ' only as False.
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Ensures that a filename does not contain invalid characters. 
        ''' </summary>
        ''' <param name="pFileName"></param>
        ''' <param name="pReplacement">If a replacement value is provided, all illegal characters are replaced by the provided value.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetValidFileName(pFileName As String, Optional pReplacement As String = "_") As String

            ' Create the output value.
            Dim returnValue As String = String.Empty

            ' Initialize the array that will contain the illegal chars.
            Dim illegalChars() As String = {"<", ">", ":", Chr(34), "/", "\", "|", "?", "*"}

            ' Only these nine characters are replaced; other characters pass through unchanged.
            ' Example: "a/b:c" with the default replacement becomes "a_b_c".
            returnValue = pFileName

            ' Replace all illegal characters that are part of the value.
            For Each illegalChar As String In illegalChars

                ' Each occurrence is replaced on its own, so "a<>b" becomes "a__b". An empty
                ' replacement removes the characters.
                returnValue = returnValue.Replace(illegalChar, pReplacement)

            Next

            ' Provide the output value.
            Return returnValue

        End Function

        ''' <summary>
        ''' Provides the path of the temporary directory attached to the current runtime instance;
        ''' the directory will be created if not existing.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetTemporaryDirectoryPath() As String

            Dim returnValue As String = String.Empty

            returnValue = System.IO.Path.GetTempPath()

            ' The separator is added only when missing, so the folder name is never glued onto the
            ' last path segment.
            If Not returnValue.EndsWith("\") Then
                returnValue += "\"
            End If

            ' The folder is named after RuntimeId, so every call within the same runtime instance
            ' returns the same path.
            returnValue += Runtime.RuntimeContext.RuntimeId.ToString

            ' The folder is created on any call that finds it missing, so callers may rely on it
            ' existing after this returns.
            If Not System.IO.Directory.Exists(returnValue) Then
                System.IO.Directory.CreateDirectory(returnValue)
            End If

            Return returnValue

        End Function

        ''' <summary>
        ''' Gets the Microsoft Excel Workbook File Type of a given template.
        ''' </summary>
        ''' <param name="pTemplate"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetMicrosoftExcelWorkbookFileType(pTemplate As ReportTemplateStructure) As FileType

            ' The template bytes are opened as a read-only archive; nothing is written back to
            ' pTemplate.Content.
            Using mstream As New System.IO.MemoryStream(pTemplate.Content)

                Using zip As New ZipArchive(mstream)

                    Return GetMicrosoftExcelWorkbookFileType(zip)

                End Using

            End Using

        End Function

        ''' <summary>
        ''' Gets the Microsoft Excel Workbook File Type of a given file.
        ''' </summary>
        ''' <param name="pFilePath"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetMicrosoftExcelWorkbookFileType(pFilePath As String) As FileType

            ' The whole file is read into memory first, so the file on disk is not held open while
            ' the archive is inspected.
            Using mstream As New System.IO.MemoryStream(System.IO.File.ReadAllBytes(pFilePath))

                Using zip As New ZipArchive(mstream)

                    Return GetMicrosoftExcelWorkbookFileType(zip)

                End Using

            End Using

        End Function

        ''' <summary>
        ''' Gets the Microsoft Excel Workbook File Type of a given zip archive.
        ''' </summary>
        ''' <param name="pArchive"></param>
        ''' <remarks></remarks>
        Friend Shared Function GetMicrosoftExcelWorkbookFileType(pArchive As ZipArchive) As FileType

            ' Find the Content Types entry.
            Dim contentTypeEntry As ZipArchiveEntry = Nothing

            ' The match is on the entry's file name only, compared case-insensitively, and the
            ' first hit wins.
            For Each zipEntry As ZipArchiveEntry In pArchive.Entries

                If zipEntry.Name.ToLower = "[content_types].xml" Then

                    contentTypeEntry = zipEntry
                    Exit For

                End If

            Next

            ' A package without a content types part cannot be classified, so it is rejected.
            If contentTypeEntry Is Nothing Then
                Throw New Exception("The Microsoft Excel Workbook template could not be correctly initialized.")
            End If

            ' Load the content types contents.
            Dim contentTypes As String = String.Empty

            Using contentTypeStream As System.IO.Stream = contentTypeEntry.Open()

                ' The part is decoded as UTF-8, with encoding detection from a byte order mark
                ' turned off.
                Using contentTypeReader As New System.IO.StreamReader(contentTypeStream, System.Text.Encoding.UTF8, False)

                    contentTypes = contentTypeReader.ReadToEnd()

                End Using

            End Using

            ' Evaluate the workbook type.
            If contentTypes.Contains("application/vnd.ms-excel.sheet.macroEnabled.main+xml") Then
                ' Only the macro-enabled main part type leads to the .xlsm type; any other content
                ' counts as a plain workbook.
                Return FileType.MicrosoftExcelMacroEnabledWorkbook
            Else
                Return FileType.MicrosoftExcelWorkbook
            End If

        End Function

        ''' <summary>
        ''' Disables the Auto Compression feature of a given Microsoft Excel file.
        ''' </summary>
        ''' <param name="pFilePath"></param>
        ''' <remarks></remarks>
        Friend Shared Sub DisableMicrosoftExcelWorkbookAutoCompression(pFilePath As String)

            ' Get the data of the Microsoft Excel file.
            Dim fileData() As Byte = Nothing
            Dim contents As String = String.Empty
            Dim contentsEntry As ZipArchiveEntry = Nothing
            Dim contentsDocument As XmlDocument = Nothing

            Dim workbookElement As XmlElement = Nothing
            Dim workbookPrElement As XmlElement = Nothing
            Dim precedingElement As XmlElement = Nothing

            ' The first pass reads from an in-memory copy, so the file is not locked while the XML
            ' is edited. After this archive closes, only the entry's FullName is used.
            Using fileStream As New System.IO.MemoryStream(System.IO.File.ReadAllBytes(pFilePath))

                Using zip As New ZipArchive(fileStream)

                    ' Find the workbook.xml.
                    For Each zipEntry As ZipArchiveEntry In zip.Entries

                        ' Unlike the content types lookup, this compares the full path inside the
                        ' package, case-insensitively.
                        If zipEntry.FullName.ToLower = "xl/workbook.xml" Then

                            contentsEntry = zipEntry
                            Exit For

                        End If

                    Next

                    If contentsEntry Is Nothing Then
                        Throw New Exception("The Microsoft Excel Workbook template could not be correctly initialized.")
                    End If

                    ' Prepare the contents, which resides in the zip entry.
                    Using entryStream As System.IO.Stream = contentsEntry.Open

                        Using entryReader As New System.IO.StreamReader(entryStream, System.Text.Encoding.UTF8, False)

                            contents = entryReader.ReadToEnd

                        End Using

                    End Using

                End Using

            End Using

            ' Load the contents into the XML document.
            contentsDocument = New XmlDocument
            ' Malformed XML throws here, before anything is written, so the file stays untouched.
            contentsDocument.LoadXml(contents)
            ' In workbook.xml the workbook element is the root itself.
            workbookElement = contentsDocument.DocumentElement

            ' Move through all the child nodes of the root element.
            For Each rootChildNode As System.Xml.XmlNode In contentsDocument.DocumentElement.ChildNodes

                ' Comments, whitespace and other non-element nodes are skipped.
                If rootChildNode.NodeType <> System.Xml.XmlNodeType.Element Then Continue For

                Dim rootChildElement As XmlElement = DirectCast(rootChildNode, XmlElement)

                ' Name includes any prefix, so only unprefixed elements match these cases.
                Select Case rootChildElement.Name.ToLower
                    Case "workbook"
                        workbookElement = rootChildElement
                    Case "workbookpr"
                        workbookPrElement = rootChildElement
                    Case "fileversion", "filesharing"
                        precedingElement = rootChildElement
                End Select

                ' The scan stops as soon as both elements have been seen.
                If workbookElement IsNot Nothing AndAlso
                   workbookPrElement IsNot Nothing Then
                    Exit For
                End If

            Next

            ' If workbookPrElement is missing or autoCompressPictures is not set to '0',
            ' the XML should be updated.
            If workbookPrElement IsNot Nothing AndAlso
               workbookPrElement.GetAttribute("autoCompressPictures") = "0" Then
                ' Nothing is rewritten when the attribute is already "0", so the file keeps its
                ' bytes and timestamp.
                Exit Sub
            End If

            ' Add or update the element.
            If workbookPrElement Is Nothing Then
                workbookPrElement = contentsDocument.CreateElement("workbookPr", workbookElement.NamespaceURI)
                workbookElement.InsertAfter(workbookPrElement, precedingElement)
            End If

            workbookPrElement.SetAttribute("autoCompressPictures", "0")

            ' Update the file.
            Using fileStream As New System.IO.MemoryStream()

                ' The package is copied into an expandable MemoryStream because update mode needs
                ' a stream it can write to and grow. A stream built over a fixed byte array cannot
                ' grow.
                fileData = System.IO.File.ReadAllBytes(pFilePath)
                fileStream.Write(fileData, 0, fileData.Length)

                ' Disposing this archive writes the updated package into fileStream and closes it.
                ' ToArray still works on a closed MemoryStream, so the write to disk must stay
                ' after End Using.
                Using zip As New ZipArchive(fileStream, ZipArchiveMode.Update)

                    ' Remove the original entry.
                    zip.GetEntry(contentsEntry.FullName).Delete()

                    ' Create and add the new entry.
                    contentsEntry = zip.CreateEntry(contentsEntry.FullName)

                    Using entryStream As System.IO.Stream = contentsEntry.Open

                        ' Encoding.GetBytes never emits a byte order mark, so the new part starts
                        ' directly with the XML.
                        fileData = System.Text.Encoding.UTF8.GetBytes(contentsDocument.OuterXml)
                        entryStream.Write(fileData, 0, fileData.Length)

                    End Using

                End Using

                ' Update the template on disk.
                System.IO.File.WriteAllBytes(pFilePath, fileStream.ToArray())

            End Using

        End Sub

        ''' <summary>
        ''' Disables the auto compress pictures feature of the Microsoft PowerPoint presentation.
        ''' </summary>
        ''' <param name="pFilePath"></param>
        ''' <remarks></remarks>
        Friend Shared Sub DisableMicrosoftPowerPointPresentationAutoCompression(pFilePath As String)

            ' Get the data of the Microsoft PowerPoint file.
            Dim fileData() As Byte = Nothing
            Dim contents As String = String.Empty
            Dim contentsEntry As ZipArchiveEntry = Nothing
            Dim contentsDocument As XmlDocument = Nothing

            Dim presentationElement As XmlElement = Nothing
            ' The root element is collected along with its children because in presentation.xml
            ' the presentation element is the root itself.
            Dim rootChildElements As New List(Of XmlElement)

            Using fileStream As New System.IO.MemoryStream(System.IO.File.ReadAllBytes(pFilePath))

                Using zip As New ZipArchive(fileStream)

                    ' Find the presentation.xml.
                    For Each zipEntry As ZipArchiveEntry In zip.Entries

                        If zipEntry.FullName.ToLower = "ppt/presentation.xml" Then

                            contentsEntry = zipEntry
                            Exit For

                        End If

                    Next

                    If contentsEntry Is Nothing Then
                        Throw New Exception("The Microsoft PowerPoint Presentation template could not be correctly initialized.")
                    End If

                    ' Prepare the contents, which resides in the zip entry.
                    Using entryStream As System.IO.Stream = contentsEntry.Open

                        Using entryReader As New System.IO.StreamReader(entryStream, System.Text.Encoding.UTF8, False)

                            contents = entryReader.ReadToEnd

                        End Using

                    End Using

                End Using

            End Using

            ' Load the contents into the XML document.
            contentsDocument = New XmlDocument
            contentsDocument.LoadXml(contents)
            ' The document element goes first, so it is checked before any of its children.
            rootChildElements.Add(contentsDocument.DocumentElement)

            ' Move through all the child nodes of the root element.
            For Each rootChildNode As Xml.XmlNode In contentsDocument.DocumentElement.ChildNodes

                If rootChildNode.NodeType <> Xml.XmlNodeType.Element Then Continue For

                rootChildElements.Add(DirectCast(rootChildNode, XmlElement))

            Next

            ' Move through the document root and its child elements.
            For Each element As XmlElement In rootChildElements

                ' If the element does not represent the presentation element,
                ' skip it.
                If Not element.Prefix = "p" OrElse
                   Not element.Name.ToLower = "p:presentation" Then Continue For

                ' The first element matching prefix "p" and the name "p:presentation" is the one
                ' that gets updated.
                presentationElement = element

                ' If autoCompressPictures is not set to '0',
                ' the XML should be updated.
                If element.GetAttribute("autoCompressPictures") <> "0" Then
                    ' The attribute is missing or holds another value, so leave the loop and write
                    ' the change.
                    Exit For
                Else
                    ' Already "0": leave without touching the file.
                    Exit Sub
                End If

            Next

            ' Update the element.
            presentationElement.SetAttribute("autoCompressPictures", "0")

            ' Update the file.
            Using fileStream As New System.IO.FileStream(pFilePath, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)

                ' Unlike the Excel and Word variants, this one updates the package in place on
                ' disk. FileShare.None keeps other handles out until the archive is closed.
                Using zip As New ZipArchive(fileStream, ZipArchiveMode.Update)

                    ' Remove the original entry.
                    zip.GetEntry(contentsEntry.FullName).Delete()

                    ' Create and add the new entry.
                    contentsEntry = zip.CreateEntry(contentsEntry.FullName)

                    Using entryStream As System.IO.Stream = contentsEntry.Open

                        ' As in the other variants, the bytes are written without a byte order
                        ' mark.
                        fileData = System.Text.Encoding.UTF8.GetBytes(contentsDocument.OuterXml)
                        entryStream.Write(fileData, 0, fileData.Length)

                    End Using

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Disables the auto compress pictures feature of the Microsoft Word document.
        ''' </summary>
        ''' <param name="pFilePath"></param>
        ''' <remarks></remarks>
        Friend Shared Sub DisableMicrosoftWordDocumentAutoCompression(pFilePath As String)

            ' Get the data of the Microsoft Word file.
            Dim fileData() As Byte = Nothing
            Dim contents As String = String.Empty
            Dim contentsEntry As ZipArchiveEntry = Nothing
            Dim contentsDocument As Xml.XmlDocument = Nothing
            Dim contentsElement As Xml.XmlElement = Nothing
            Dim settingElementFound As Boolean = False

            Using fileStream As New System.IO.MemoryStream(System.IO.File.ReadAllBytes(pFilePath))

                Using zip As New ZipArchive(fileStream)

                    ' Find the settings.xml.
                    For Each zipEntry As ZipArchiveEntry In zip.Entries

                        If zipEntry.FullName.ToLower = "word/settings.xml" Then

                            contentsEntry = zipEntry
                            Exit For

                        End If

                    Next

                    If contentsEntry Is Nothing Then
                        Throw New Exception("The Microsoft Word Document template could not be correctly initialized.")
                    End If

                    ' Prepare the contents, which resides in the zip entry.
                    Using entryStream As System.IO.Stream = contentsEntry.Open

                        Using entryReader As New System.IO.StreamReader(entryStream, System.Text.Encoding.UTF8, False)

                            contents = entryReader.ReadToEnd

                        End Using

                    End Using

                End Using

            End Using

            ' True here means the setting still has to be added. It is cleared once a matching
            ' element is found.
            settingElementFound = True

            ' Load the contents into the XML document.
            contentsDocument = New Xml.XmlDocument
            contentsDocument.LoadXml(contents)

            ' Move through all the child elements of the document root.
            For Each rootChildNode As Xml.XmlNode In contentsDocument.DocumentElement.ChildNodes

                If rootChildNode.NodeType <> Xml.XmlNodeType.Element Then Continue For

                ' Only direct children of the settings root are examined.
                contentsElement = DirectCast(rootChildNode, XmlElement)

                ' If the element represents the do not compress picture element,
                ' there is no need to update it.
                If contentsElement.Prefix.ToLower = "w" AndAlso
                   contentsElement.LocalName.ToLower = "donotautocompresspictures" Then
                    ' Any existing element counts, whatever its val attribute holds, and then the
                    ' file is left unchanged.
                    settingElementFound = False
                Else
                    Continue For
                End If

            Next

            ' If a setting element already exists,
            ' there is no need to update it.
            If Not settingElementFound Then Exit Sub

            ' Create and add a new settings element.
            contentsElement = contentsDocument.CreateElement("w", "doNotAutoCompressPictures", contentsDocument.DocumentElement.NamespaceURI)
            ' val is created in the root element's namespace, so it is written with that
            ' namespace's prefix.
            contentsElement.SetAttribute("val", contentsDocument.DocumentElement.NamespaceURI, "true")
            ' The new setting is appended as the last child of the settings root.
            contentsDocument.DocumentElement.AppendChild(contentsElement)

            ' Update the file.
            Using fileStream As New System.IO.MemoryStream()

                ' The same expandable-copy approach as the Excel variant: update in memory, then
                ' write the whole package back.
                fileData = System.IO.File.ReadAllBytes(pFilePath)
                fileStream.Write(fileData, 0, fileData.Length)

                Using zip As New ZipArchive(fileStream, ZipArchiveMode.Update)

                    ' Remove the original entry.
                    zip.GetEntry(contentsEntry.FullName).Delete()

                    ' Create and add the new entry.
                    contentsEntry = zip.CreateEntry(contentsEntry.FullName)

                    Using entryStream As System.IO.Stream = contentsEntry.Open

                        fileData = System.Text.Encoding.UTF8.GetBytes(contentsDocument.OuterXml)
                        entryStream.Write(fileData, 0, fileData.Length)

                    End Using

                End Using

                ' Update the template on disk.
                System.IO.File.WriteAllBytes(pFilePath, fileStream.ToArray())

            End Using

        End Sub

        ''' <summary>
        ''' The type is decided by the report held in Data.DataContext, not by pTemplate. pTemplate
        ''' is only read for Excel, to tell .xlsx from .xlsm.
        ''' </summary>
        Friend Shared Function GetTemplateFileType(pTemplate As ReportTemplateStructure) As FileType

            ' The lock is held for the whole evaluation, including the archive inspection for
            ' Excel. Using releases it on return and on throw.
            Using Data.DataContext.CreateLock()

                ' Types are compared exactly, so a subclass of one of these structures falls
                ' through to the exception.
                Select Case Data.DataContext.TemplateBasedReport.GetType

                    Case GetType(CsvReportStructure)
                        Return FileType.CsvFile

                    Case GetType(HtmlReportStructure)
                        Return FileType.HtmlDocument

                    Case GetType(XmlReportStructure)
                        Return FileType.XmlFile

                    Case GetType(MicrosoftWordReportStructure)
                        Return FileType.MicrosoftWordDocument

                    Case GetType(MicrosoftPowerPointReportStructure)
                        Return FileType.MicrosoftPowerPointPresentation

                    Case GetType(MicrosoftExcelReportStructure)
                        ' Excel needs its package content inspected, because the report type alone
                        ' does not say whether macros are present.
                        Return GetMicrosoftExcelWorkbookFileType(pTemplate)

                    Case Else
                        Throw New Exception(String.Format("The template file type for report type '{0}' cannot be evaluated.", Data.DataContext.TemplateBasedReport.GetType.Name))

                End Select

            End Using

        End Function

        ''' <summary>
        ''' For a macro-enabled Excel template this yields ".xlsm".
        ''' </summary>
        Friend Shared Function GetTemplateExtension(pTemplate As ReportTemplateStructure) As String

            Return GetExtension(GetTemplateFileType(pTemplate))

        End Function

#End Region

    End Class

End Namespace
