' Describes where a file-like piece of content comes from and turns it into in-memory files when a
' task runs. ContentType selects the source: a report document or file collection looked up by
' ContentName in the current TaskExecutionContext, or an external file whose path comes from the
' ContentPath expression. GetContentStructure classifies each type as one unnamed file or several
' named files, and consumers such as attachment specifications branch on that result. GetFiles
' does the actual loading, and the rename notification keeps ContentName pointing at a report
' document after it is renamed.
Imports QuabeTor.Server.Communication
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Execution
Imports System.IO
Imports QuabeTor.Server.Persistency.Entities.ContentReference

Namespace Persistency.Entities
  Friend Class ContentReference
    Inherits ComponentEntity
    Implements IReportDocumentConsumer

    ''' <summary>
    ''' Every value must be handled in GetCaption, GetContentStructure and GetFiles, because each of
    ''' them throws for a type it does not list.
    ''' </summary>
    Friend Enum ContentReferenceContentType As Byte
      ReportDocument
      ExternalFile
      FileCollection
      ZippedFileCollection
    End Enum

    ''' <summary>
    ''' SingleFileWithoutName means the caller must supply a name for the one file produced;
    ''' MultipleFilesWithName means each produced file carries its own name.
    ''' </summary>
    Friend Enum ContentReferenceContentStructure As Byte
      SingleFileWithoutName
      MultipleFilesWithName
    End Enum

    <EntityProperty>
    Friend Property ContentType As ContentReferenceContentType = ContentReferenceContentType.ReportDocument

    <EntityProperty>
    Friend Property ContentName As String = String.Empty

    <EntityProperty>
    Friend Property ContentPath As Expression = Nothing

    <EntityProperty>
    Friend Property HasPassword As Boolean = False

    ''' <summary>
    ''' Only read by GetFiles for ZippedFileCollection when HasPassword is set, where it becomes the
    ''' archive password.
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.InternalSecret)>
    Friend Property Password As Expression = Nothing

    ''' <summary>
    ''' Required fields depend on the source: ExternalFile needs ContentPath, every other type needs
    ''' a non-empty ContentName, and HasPassword requires Password whatever the type.
    ''' </summary>
    Protected Overrides Sub CollectValidationMessages(ByVal pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      Select Case ContentType
        Case ContentReferenceContentType.ExternalFile
          If (ContentPath Is Nothing) Then
            pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("ContentPath"))
          End If
        Case Else
          If (ContentName Is Nothing OrElse ContentName = String.Empty) Then
            pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("ContentName"))
          End If
      End Select

      If (HasPassword = True) Then
        If (Password Is Nothing) Then
          pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Password"))
        End If
      End If
    End Sub

    Friend Overrides Function GetCaption() As LocalizableString
      Select Case ContentType
        Case ContentReferenceContentType.ExternalFile : Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "ExternalFile"), CType(ContentPath.ToCode(), LocalizableString))
        Case ContentReferenceContentType.ReportDocument : Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "ReportDocument"), CType(ContentName, LocalizableString))
        Case ContentReferenceContentType.FileCollection : Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "FileCollection"), CType(ContentName, LocalizableString))
        Case ContentReferenceContentType.ZippedFileCollection : Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "ZippedFileCollection"), CType(ContentName, LocalizableString))
        Case Else : Throw New Exception($"The caption for the content reference with content type '{ContentType.ToString()}' could not be evaluated.")
      End Select
    End Function

    Friend Function GetContentStructure() As ContentReferenceContentStructure
      Return GetContentStructure(ContentType)
    End Function

    ''' <summary>
    ''' ZippedFileCollection counts as a single file because its files are packed into one archive.
    ''' </summary>
    Friend Shared Function GetContentStructure(ByVal pContentType As ContentReferenceContentType) As ContentReferenceContentStructure
      Select Case pContentType
        Case ContentReferenceContentType.ReportDocument, ContentReferenceContentType.ExternalFile, ContentReferenceContentType.ZippedFileCollection
          Return ContentReferenceContentStructure.SingleFileWithoutName
        Case ContentReferenceContentType.FileCollection
          Return ContentReferenceContentStructure.MultipleFilesWithName
        Case Else : Throw New Exception($"The content type '{pContentType.ToString()}' is unknown.")
      End Select
    End Function

    Friend Function SupportsPasswordProtection() As Boolean
      Return SupportsPasswordProtection(ContentType)
    End Function

    ''' <summary>
    ''' Only the zipped collection can be protected, since the password is applied to the archive
    ''' GetFiles builds.
    ''' </summary>
    Friend Shared Function SupportsPasswordProtection(pContentType As ContentReferenceContentType) As Boolean
      Select Case pContentType
        Case ContentReferenceContentType.ZippedFileCollection : Return True
        Case Else : Return False
      End Select
    End Function

    ''' <summary>
    ''' Each branch returns a new list: one file for a report document, an external file or a zipped
    ''' collection, and one copy per member for a plain file collection. Report documents and
    ''' collections are resolved by ContentName through TaskExecutionContext.Current, so this must
    ''' run inside a task execution.
    ''' </summary>
    Friend Function GetFiles() As IEnumerable(Of MemoryFile)
      Dim lResult As New List(Of MemoryFile)()
      Dim lPhysicalFileName As String = String.Empty
      Dim lReportDocument As ReportDocument = Nothing

      Select Case ContentType
        Case ContentReferenceContentType.ReportDocument
          lReportDocument = TaskExecutionContext.Current.GetReportDocument(ContentName)

          ' The extension is derived from the document's FileType, and the password stored for the
          ' document in the execution context travels with the file.
          lResult.Add(New MemoryFile(IoSupporter.GetExtension(lReportDocument.FileType), lReportDocument.Content, TaskExecutionContext.Current.GetReportDocumentPassword(ContentName)))
          Return lResult
        Case ContentReferenceContentType.ExternalFile
          lPhysicalFileName = ContentPath.EvaluateScalar(Of String)()
          ' The whole file is read from disk at call time, so a missing or unreadable path raises
          ' the File.ReadAllBytes exception to the caller.
          lResult.Add(New MemoryFile(IoSupporter.GetExtension(lPhysicalFileName), File.ReadAllBytes(lPhysicalFileName)))
          Return lResult
        Case ContentReferenceContentType.FileCollection
          ' New MemoryFile objects are created rather than returning the collection's own
          ' instances, keeping name, content and password per file.
          For Each lMemoryFile In TaskExecutionContext.Current.GetFileCollection(ContentName).Files
            lResult.Add(New MemoryFile(lMemoryFile.Name, lMemoryFile.Content, lMemoryFile.Password))
          Next
          Return lResult
        Case ContentReferenceContentType.ZippedFileCollection
          ' The archive is disposed after its content is taken; without HasPassword it receives an
          ' empty string as password.
          Using lZipArchive As New ZipArchive(If(HasPassword, Password.EvaluateScalar(Of String)(), String.Empty))
            For Each lMemoryFile In TaskExecutionContext.Current.GetFileCollection(ContentName).Files
              lZipArchive.AddEntry(lMemoryFile.Name, lMemoryFile.Content)
            Next

            lResult.Add(New MemoryFile(IoSupporter.GetExtension(FileType.ZipFile), lZipArchive.GetContent()))
          End Using
          Return lResult
        Case Else : Throw New Exception($"The content type '{ContentType.ToString()}' is unknown.")
      End Select
    End Function

    ''' <summary>
    ''' Only report documents carry tags; every other content type yields an empty array.
    ''' </summary>
    Friend Function GetTags() As String()
      Select Case ContentType
        Case ContentReferenceContentType.ReportDocument
          Return TaskExecutionContext.Current.GetReportDocument(ContentName).Tags
        Case Else
          Return {}
      End Select
    End Function

    ''' <summary>
    ''' Keeps the reference valid when a report document is renamed; only an exact match of the old
    ''' name on a ReportDocument reference is replaced.
    ''' </summary>
    Private Sub NotifyReportDocumentNameChanged(ByVal pOldName As String, ByVal pNewName As String) Implements IReportDocumentConsumer.NotifyReportDocumentNameChanged
      If (ContentType = ContentReferenceContentType.ReportDocument) Then
        If (ContentName = pOldName) Then
          ContentName = pNewName
        End If
      End If
    End Sub
  End Class
End Namespace
