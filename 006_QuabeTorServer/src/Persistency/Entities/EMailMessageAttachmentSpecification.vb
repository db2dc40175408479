' Describes one e-mail attachment source: an optional Condition, a ContentReference that supplies
' the file content, and a Name expression. GetAttachments evaluates the condition in the current
' task execution, then uses the content structure to decide whether the attachment name comes from
' the Name expression plus the file's extension or from each produced file's own name.
Imports QuabeTor.Server.Communication
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Execution

Namespace Persistency.Entities
  Friend Class EMailMessageAttachmentSpecification
    Inherits ComponentEntity

    <EntityProperty>
    Friend Property Condition As Expression = Nothing

    <EntityProperty>
    Friend Property ContentReference As ContentReference = New ContentReference()

    <EntityProperty>
    Friend Property Name As Expression = Nothing

    ''' <summary>
    ''' Name is only required when the content yields a single unnamed file; named multi-file
    ''' content needs none.
    ''' </summary>
    Protected Overrides Sub CollectValidationMessages(ByVal pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      Select Case ContentReference.GetContentStructure()
        Case ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
          If (Name Is Nothing) Then
            pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Name"))
          End If
      End Select
    End Sub

    Friend Overrides Function GetCaption() As LocalizableString
      Return ContentReference.GetCaption()
    End Function

    Friend Function GetAttachments() As IEnumerable(Of EMailMessageAttachment)
      Dim lAttachments As New List(Of EMailMessageAttachment)()

      ' A false condition yields an empty list, so no files are loaded at all.
      If (TaskExecutionContext.Current.EvaluateCondition(Condition) = False) Then Return lAttachments

      Select Case ContentReference.GetContentStructure()
        Case ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
          lAttachments.Add(New EMailMessageAttachment())

          lAttachments.Last().Name = Name.EvaluateScalar(Of String)()

          ' For single-file structures GetFiles returns exactly one file, so First takes that
          ' file.
          Dim lFile As MemoryFile = ContentReference.GetFiles().First()

          lAttachments.Last().Content = lFile.Content
          ' The extension is appended as is: a Name evaluating to "Report" and an extension ".pdf"
          ' give "Report.pdf".
          lAttachments.Last().Name &= lFile.Extension
        Case ContentReference.ContentReferenceContentStructure.MultipleFilesWithName
          For Each lFile In ContentReference.GetFiles()
            lAttachments.Add(New EMailMessageAttachment())

            lAttachments.Last().Name = lFile.Name
            lAttachments.Last().Content = lFile.Content
          Next
      End Select

      Return lAttachments
    End Function
  End Class
End Namespace
