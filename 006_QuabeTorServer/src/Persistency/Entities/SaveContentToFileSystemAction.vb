' Writes the files behind a content reference to disk at a path produced by evaluating the
' OutputPath expression at run time. Validation reports either property when it is Nothing.
' ExecuteAction evaluates the path and stores it in the current TaskExecutionContext rather than
' in a field, so the finished log entry, which is created separately, can attach it. The evaluated
' path is used as a file name stem for a single unnamed file, or as a directory for several named
' files.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  <Execution.Action(ActionHierarchyType.FullActionHierarchy)>
  Friend Class SaveContentToFileSystemAction
    Inherits Action

    ''' <summary>
    ''' OutputPath starts as Nothing, so an action that has not been configured fails validation on
    ''' it.
    ''' </summary>
    Public Sub New()
      ContentReference = New Persistency.Entities.ContentReference
      OutputPath = Nothing
    End Sub

    <Persistency.Model.EntityProperty()>
    Friend Property ContentReference As Persistency.Entities.ContentReference

    <Persistency.Model.EntityProperty()>
    Friend Property OutputPath As Expression

    Friend Enum WriteMode As Byte
      OverwriteFile = 0
      AppendToFile = 1
    End Enum

    ''' <summary>
    ''' Keyed by a fixed string in the per-execution context, so the value written in ExecuteAction
    ''' is what CreateFinishedExecutionLogEntry later reads back within the same context.
    ''' </summary>
    Private Property CachedExecutionLogEntryAdditionalInformation As String
      Get
        Return DirectCast(TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation"), String)
      End Get
      Set(value As String)
        TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
      End Set
    End Property

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)

      If ContentReference Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("ContentReference"))
      End If
      If OutputPath Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("OutputPath"))
      End If

    End Sub

    ''' <summary>
    ''' Reads ContentReference without a check, so it requires that property to be set.
    ''' </summary>
    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), LocalizationSupporter.GetEnumValueCaption(ContentReference.ContentType), ContentReference.ContentName)
    End Function

    Friend Overrides Function ExecuteAction() As Boolean

      Dim vValue As String = String.Empty

      Dim vContext = TaskExecutionContext.Current

      ' The expression is re-evaluated on every execution, so the target path can differ from run
      ' to run.
      vValue = OutputPath.EvaluateScalar(Of String)()

      ' The path is cached before any file is written; it records the path exactly as evaluated,
      ' before any extension or trailing backslash is added below.
      CachedExecutionLogEntryAdditionalInformation = "OUTPUT PATH" & Environment.NewLine & vValue

      Select Case ContentReference.GetContentStructure()

        ' The file's extension is appended to the evaluated path: with a path of C:\out\report and
        ' an extension of .pdf, the file becomes C:\out\report.pdf. Its parent directory is
        ' created first, and WriteAllBytes replaces any existing file.
        Case Persistency.Entities.ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
          With ContentReference.GetFiles().First()
            vValue &= .Extension
            System.IO.Directory.CreateDirectory(Io.IoSupporter.GetDirectoryPath(vValue))
            System.IO.File.WriteAllBytes(vValue, .Content)
          End With

        ' Appending a missing trailing backslash lets file names be joined directly, so C:\out
        ' plus a.txt becomes C:\out\a.txt; any other content structure writes nothing, yet the
        ' method still returns True.
        Case Persistency.Entities.ContentReference.ContentReferenceContentStructure.MultipleFilesWithName
          If Not vValue.EndsWith("\") Then
            vValue &= "\"
          End If
          System.IO.Directory.CreateDirectory(vValue)
          For Each vContentFile As Io.MemoryFile In ContentReference.GetFiles()
            System.IO.File.WriteAllBytes(vValue & vContentFile.Name, vContentFile.Content)
          Next

      End Select

      Return True

    End Function

    ''' <summary>
    ''' Opens a log group that the entry from CreateFinishedExecutionLogEntry closes.
    ''' </summary>
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup,
                                   Notification.NotificationType.Information,
                                   "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.SavingContentToFileSystem.Message@]",
                                   New LocalizableString() {ContentReference.ContentName},
                                   String.Empty, String.Empty)
    End Function

    ''' <summary>
    ''' Closes the group opened at start and attaches the output path cached by ExecuteAction as
    ''' additional information.
    ''' </summary>
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup,
                                   Notification.NotificationType.Information,
                                   "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedSavingContentToFileSystem.Message@]",
                                   New LocalizableString() {},
                                   CachedExecutionLogEntryAdditionalInformation, String.Empty)
    End Function

  End Class

End Namespace
