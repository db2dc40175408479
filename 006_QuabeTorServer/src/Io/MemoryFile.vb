' Holds a file as a name, a byte array and an optional password, and works out the extension and
' file type from the name each time they are read. Merge keeps only the given files of one file
' type and loads each into the matching document class. It appends them in order to the first one
' and returns the combined content as a new in-memory file.
Namespace Io
  ''' <summary>
  ''' Represents a file that exists in memory.
  ''' </summary>
  Friend Class MemoryFile

#Region " Instance "

#Region " Declarations "

    Friend Property Name As String = String.Empty
    Friend ReadOnly Property NameWithoutExtension As String
      Get
        ' Everything before the last dot is kept: "report.final.pdf" gives "report.final", and a
        ' name without a dot is returned whole.
        If Not Me.Name.Contains(".") Then
          Return Me.Name
        Else
          Return Me.Name.Substring(0, Me.Name.LastIndexOf("."))
        End If
      End Get
    End Property
    Friend ReadOnly Property Extension As String
      Get
        If Not Me.Name.Contains(".") Then
          Return String.Empty
        Else
          ' The returned extension includes the dot, so "report.final.pdf" gives ".pdf".
          Return Me.Name.Substring(Me.Name.LastIndexOf("."))
        End If
      End Get
    End Property
    Friend ReadOnly Property FileType As FileType
      Get
        ' Computed from Name on every read, so renaming the file changes its type.
        Return IoSupporter.GetFileType(Me.Name)
      End Get
    End Property
    Friend Property Content As Byte() = Nothing
    Friend Property Password As String = String.Empty

#End Region

#Region " Constructors "

    Friend Sub New()
      MyBase.New()
    End Sub

    Friend Sub New(pName As String, pContent As Byte(), pPassword As String)
      MyBase.New
      Me.Name = pName
      Me.Content = pContent
      Me.Password = pPassword
    End Sub

    Friend Sub New(pName As String, pContent As Byte())
      Me.New(pName, pContent, String.Empty)
    End Sub

#End Region

#Region " Methods "

    Friend Shared Function Merge(pMemoryFiles As IEnumerable(Of MemoryFile), pFileType As FileType) As MemoryFile
      Dim documents As New List(Of MemoryFile)
      'Get all content
      For Each currentFile In pMemoryFiles
        ' Files of other types are skipped rather than rejected.
        If currentFile.FileType = pFileType Then
          documents.Add(currentFile)
        End If
      Next
      'Check for no content
      If documents.Count = 0 Then
        Throw New Exception("You cannot run a merge operation with no content.")
      End If
      'Check for just one content
      If documents.Count = 1 Then
        ' A single match is returned as the same object, not as a copy.
        Return documents.First()
      End If

      ' Every file left has pFileType, so this picks the merger for that type.
      Select Case documents.First().FileType
        Case FileType.AdobePdfDocument
          ' Each PDF is opened with its own password, and the merged file carries the first file's
          ' password alongside the merged content.
          Using document As New AdobePdfDocument(documents.First().Content, documents.First().Password)
            For count = 1 To documents.Count - 1
              Using nextDocument As New AdobePdfDocument(documents(count).Content, documents(count).Password)
                ' Each appended document is disposed right after its pages are added, and the
                ' first document is disposed once its content has been read.
                document.Append(nextDocument)
              End Using
            Next
            Return New MemoryFile("merged.pdf", document.GetContent(), documents.First().Password)
          End Using
        Case FileType.MicrosoftWordDocument
          Using document As New MicrosoftWordDocument(documents.First().Content)
            For count = 1 To documents.Count - 1
              Using nextDocument As New MicrosoftWordDocument(documents(count).Content)
                document.Append(nextDocument)
              End Using
            Next
            Return New MemoryFile("merged.docx", document.GetContent(FileType.MicrosoftWordDocument))
          End Using
        Case FileType.MicrosoftExcelWorkbook,
             FileType.MicrosoftExcelMacroEnabledWorkbook
          Using documentExcel As New MicrosoftExcelWorkbook(documents.First().Content)
            For count = 1 To documents.Count - 1
              Using nextDocument As New MicrosoftExcelWorkbook(documents(count).Content)
                documentExcel.Append(nextDocument)
              End Using
            Next
            ' Word and PowerPoint results are always named with .docx and .pptx, while Excel
            ' results take the extension of the first file's type.
            Return New MemoryFile("merged." & IoSupporter.GetExtension(documents.First().FileType), documentExcel.GetContent(documents.First().FileType))
          End Using
        Case FileType.MicrosoftPowerPointPresentation
          Using document As New MicrosoftPowerPointPresentation(documents.First().Content)
            For count = 1 To documents.Count - 1
              Using nextDocument As New MicrosoftPowerPointPresentation(documents(count).Content)
                document.Append(nextDocument)
              End Using
            Next
            Return New MemoryFile("merged.pptx", document.GetContent(FileType.MicrosoftPowerPointPresentation))
          End Using
        Case Else
          ' Types with no merger here throw even when several files match.
          Throw New Exception("Files of type '" & documents.First().FileType.ToString() & "' cannot be merged.")
      End Select
    End Function

#End Region

#End Region

  End Class
End Namespace
