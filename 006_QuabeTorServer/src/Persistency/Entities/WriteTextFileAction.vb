Imports System.Reflection
Imports System.Text
Imports QuabeTor.Server.Cryptography
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Execution.Filter
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Platform.Windows
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Web
Imports QuabeTor.Server.Xml

Namespace Persistency.Entities
    <Action(ActionHierarchyType.FullActionHierarchy)>
    Friend Class WriteTextFileAction
        Inherits Action

#Region "Types"

        ''' <summary>
        ''' Enumerates the available write modes.
        ''' </summary>
        Friend Enum WriteMode As Byte
            ''' <summary>
            ''' Write to text file without appending to existing content.
            ''' </summary>
            OverwriteFile

            ''' <summary>
            ''' Write to text file by appending to existing content.
            ''' </summary>
            AppendToFile
        End Enum

#End Region

#Region "Instance construction"

        ''' <summary>
        ''' Creates a new transient instance.
        ''' </summary>
        Public Sub New()
            Me.Mode = WriteTextFileAction.WriteMode.OverwriteFile
            ' The default is the UTF-8 code page, 65001.
            Me.CodePage = Encoding.UTF8.CodePage
            Me.FilePath = Nothing
            Me.Content = Nothing
        End Sub

#End Region

#Region "Instance properties"

        <EntityProperty()>
        Friend Property Mode As WriteMode

        <EntityProperty()>
        Friend Property CodePage As Integer

        Friend Property Encoding As Encoding
            Get
                ' Only CodePage is persisted, and the Encoding is rebuilt from it on every read.
                ' An unknown code page number makes GetEncoding throw.
                Return Encoding.GetEncoding(Me.CodePage)
            End Get
            Set(value As Encoding)
                ' Only the code page survives. Passing Nothing throws NullReferenceException.
                Me.CodePage = value.CodePage
            End Set
        End Property

        <EntityProperty()>
        Friend Property FilePath As Expression

        <EntityProperty()>
        Friend Property Content As Expression

        ' <comment>
        ' Caches a text to be added to the following execution log entry that will describe the outcome of the last task execution.
        ' </comment>
        Private Property CachedExecutionLogEntryAdditionalInformation As String
            Get
                Return TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation")
            End Get
            Set(value As String)
                TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
            End Set
        End Property

#End Region

#Region "Instance methods"

        ''' <summary>
        ''' Collects all validation messages pertaining to this instance.
        ''' </summary>
        ''' <param name="pResult">A <see cref="EntityValidationResult"/> object to which validation messages can be added.</param>
        Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
            MyBase.CollectValidationMessages(pResult)

            ' Both checks run, so a single validation pass reports every missing property.
            If Me.FilePath Is Nothing Then
                pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("FilePath"))
            End If

            If Me.Content Is Nothing Then
                pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Content"))
            End If
        End Sub

        ''' <summary>
        ''' Gets this action instance's caption with its most relevant property values included in that text for quick identification.  
        ''' The actual format of the caption is defined specifically by the action instance's <see cref="MethodInfo.DeclaringType"/>'s .
        ''' </summary>
        Friend Overrides Function GetFormattedActionCaption() As LocalizableString
            Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"))
        End Function

        ''' <summary>
        ''' Executes the action.
        ''' </summary>
        ''' <returns>Returns <i> true</i> to mark the action as successful and to proceed with execution of the following action; <i> false</i>, otherwise.</returns>
        Friend Overrides Function ExecuteAction() As Boolean
            Dim vOutputPath As String = String.Empty
            Dim vOutputContent As String = String.Empty

            Dim vExecutionContext As TaskExecutionContext = TaskExecutionContext.Current

            ' Both expressions are evaluated before any folder or file is touched, so a failing
            ' expression leaves the disk unchanged. Validation rejects a missing FilePath or
            ' Content.
            vOutputPath = Me.FilePath.EvaluateScalar(Of String)()
            vOutputContent = Me.Content.EvaluateScalar(Of String)()

            ' This is set before the write so the finished log entry can show the path. It is kept
            ' in the current TaskExecutionContext, not on the entity, so it belongs to this run
            ' only. For example, "OUTPUT PATH", a line break, then "C:\Out\report.txt".
            Me.CachedExecutionLogEntryAdditionalInformation = $"OUTPUT PATH{Environment.NewLine}{vOutputPath}"

            ' CreateDirectory creates every missing folder on the path and does nothing if the
            ' folder already exists. Without it, writing to a new folder would fail with
            ' DirectoryNotFoundException.
            System.IO.Directory.CreateDirectory(IoSupporter.GetDirectoryPath(vOutputPath))

            Select Case Me.Mode
                Case WriteTextFileAction.WriteMode.OverwriteFile
                    ' WriteAllText creates the file or replaces its whole content. AppendAllText
                    ' creates a missing file and otherwise adds to its end.
                    System.IO.File.WriteAllText(vOutputPath, vOutputContent, Me.Encoding)
                Case WriteTextFileAction.WriteMode.AppendToFile
                    System.IO.File.AppendAllText(vOutputPath, vOutputContent, Me.Encoding)
                Case Else
            End Select

            ' Write errors surface as exceptions, not as False.
            Return True
        End Function

        ''' <summary>
        ''' Creates an <see cref="ExecutionLogEntry"/> to signal the start of the action's execution.
        ''' </summary>
        ''' <returns>An <see cref="ExecutionLogEntry"/> object.</returns>
        Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
            ' MoreIndent here pairs with LessIndent in the finished entry, so log lines written in
            ' between are nested.
            Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.WritingTextFile.Message@]", New LocalizableString() {}, String.Empty, String.Empty)
        End Function

        ''' <summary>
        ''' Creates an <see cref="ExecutionLogEntry"/> to signal the end of the action's execution.
        ''' </summary>
        ''' <returns>An <see cref="ExecutionLogEntry"/> object.</returns>
        Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
            Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedWritingTextFile.Message@]", New LocalizableString() {}, Me.CachedExecutionLogEntryAdditionalInformation, String.Empty)
        End Function

#End Region

    End Class
End Namespace
