' Adds files from a content reference to a named file collection held by the current task
' execution context. Validation requires a collection name, plus a FileName expression when the
' content is a single unnamed file. ExecuteAction gathers the files, resolves name clashes by
' throwing or removing the existing file, caches a list of the added names in the task context,
' and then appends the files. The closing log entry reads that cached text back, so it shows the
' list only after ExecuteAction has run in the same context.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

    <Action(ActionHierarchyType.FullActionHierarchy)>
    Friend Class AddContentToFileCollectionAction
        Inherits Action

#Region "Constructors"
        ''' <summary>
        ''' An empty collection name fails validation until it is set. A Nothing FileName is
        ''' accepted only when the content structure does not need a name.
        ''' </summary>
        Public Sub New()
            Me.FileCollectionName = String.Empty
            Me.ContentReference = New ContentReference()
            Me.FileName = Nothing
            Me.ReplaceExistingFilesWithTheSameName = False
        End Sub
#End Region

#Region "Properties"
        <EntityProperty()>
        Friend Property FileCollectionName As String

        <EntityProperty()>
        Friend Property ContentReference As ContentReference

        <EntityProperty()>
        Friend Property FileName As Expression

        <EntityProperty()>
        Friend Property ReplaceExistingFilesWithTheSameName As Boolean

        ''' <summary>
        ''' Kept in TaskExecutionContext.Current under a fixed key instead of a field, so
        ''' ExecuteAction can hand the text to CreateFinishedExecutionLogEntry. Because the key is
        ''' fixed, every run of this action in the same context overwrites the previous value.
        ''' </summary>
        Private Property CachedExecutionLogEntryAdditionalInformation As String
            Get
                Return CType(TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation"), String)
            End Get
            Set(value As String)
                TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
            End Set
        End Property
#End Region

#Region "Methods"
        Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
            MyBase.CollectValidationMessages(pResult)

            If Me.FileCollectionName = String.Empty Then
                pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("FileCollectionName"))
            End If

            ' Only SingleFileWithoutName needs a caller-supplied name, so the other structures add
            ' no FileName message.
            Select Case Me.ContentReference.GetContentStructure()
                Case ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
                    If Me.FileName Is Nothing Then
                        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("FileName"))
                    End If
            End Select
        End Sub
#End Region

#Region "Execution"
        ''' <summary>
        ''' The caption phrase is filled with the target collection name.
        ''' </summary>
        Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
            Return New Localization.LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), Me.FileCollectionName)
        End Function

        Friend Overrides Function ExecuteAction() As Boolean
            Dim lFileCollection As FileCollection = Nothing
            Dim lContentFiles As New List(Of MemoryFile)
            Dim lSameNameFile As MemoryFile = Nothing
            Dim lStringBuilder As System.Text.StringBuilder = Nothing

            ' Retrieve file collection
            lFileCollection = TaskExecutionContext.Current.GetFileCollection(Me.FileCollectionName)

            ' Prepare files to be added, replacing files with the same name, if any
            Select Case Me.ContentReference.GetContentStructure()
                ' Only the first file is taken. Its name is the evaluated expression plus the
                ' file's own extension, so "Sales" and ".pdf" give "Sales.pdf". A structure
                ' matching neither case leaves the list empty, and nothing is added.
                Case ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
                    lContentFiles.Add(Me.ContentReference.GetFiles().First())
                    With lContentFiles.Last()
                        ' Set the name of the content file
                        .Name = Me.FileName.EvaluateScalar(Of String)() & .Extension
                    End With
                Case ContentReference.ContentReferenceContentStructure.MultipleFilesWithName
                    lContentFiles.AddRange(Me.ContentReference.GetFiles())
            End Select

            ' Every clash is checked before anything is added. With replacing off, the first clash
            ' throws while the collection is still unchanged. Files in the list are not compared
            ' with each other, so two of them with the same name are both added.
            For Each lContentFile As MemoryFile In lContentFiles
                lSameNameFile = lFileCollection.GetFile(lContentFile.Name)

                If lSameNameFile IsNot Nothing Then
                    If Me.ReplaceExistingFilesWithTheSameName = False Then
                        Throw New Exception("A file name '" & lContentFile.Name & "' already exists in file collection '" & Me.FileCollectionName & "'.")
                    Else
                        lFileCollection.Files.Remove(lSameNameFile)
                    End If
                End If
            Next

            ' Log text is a header line followed by one added file name per line.
            lStringBuilder = New System.Text.StringBuilder
            With lStringBuilder
                .AppendLine("ADDED FILES:")

                For Each lAddedContentFile As MemoryFile In lContentFiles
                    .AppendLine(lAddedContentFile.Name)
                Next
            End With

            ' Cached before the add, so the finished log entry can show it.
            Me.CachedExecutionLogEntryAdditionalInformation = lStringBuilder.ToString()

            ' Add files to the collection
            lFileCollection.Files.AddRange(lContentFiles)

            Return True
        End Function

        ''' <summary>
        ''' Opens a log group with the collection name as the message argument.
        ''' CreateFinishedExecutionLogEntry closes the group.
        ''' </summary>
        Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
            Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.AddingContentToFileCollection.Message@]", New Localization.LocalizableString() {Me.FileCollectionName}, String.Empty, String.Empty)
        End Function

        ''' <summary>
        ''' Closes the log group and attaches the file list cached by ExecuteAction as additional
        ''' information.
        ''' </summary>
        Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
            Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedAddingContentToFileCollection.Message@]", New Localization.LocalizableString() {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)
        End Function
#End Region

    End Class

End Namespace
