Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities

  ''' <summary>
  '''   Represents the create report document action.
  ''' </summary>
  <Action(ActionHierarchyType.FullActionHierarchy)>
  Friend Class CreateReportDocumentAction
    Inherits ReportDocumentCreatingAction

#Region " Base Classes / Implemented Interfaces "

#Region " Properties "

    ''' <summary>
    ''' New instances default to creating the document from a report specification.
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.UserInvisibleInReferencePath)>
    Friend Property Specification As CreateReportDocumentSpecification = New CreateReportDocumentFromReportSpecification()

    <EntityProperty()>
    Friend Property ReportDocumentName As String = String.Empty

#End Region

#Region " Overridden Methods "

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Collects validation messages.
    ''' </summary>
    '''
    ''' <param name="pResult">   The validation result to add validation messages to. </param>
    ''' -------------------------------------------------------------------------------------------------
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)

      ' Base-class messages are collected first.
      MyBase.CollectValidationMessages(pResult)

      If Me.Specification Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Specification"))

      ' The name is required because the document is stored and looked up by it in the execution
      ' context.
      If Me.ReportDocumentName = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("ReportDocumentName"))

    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Gets the formatted action caption.
    ''' </summary>
    '''
    ''' <returns>   The formatted action caption. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString

      ' This needs a non-null Specification. The caption format is left to the specification type.
      Return Me.Specification.GetFormattedActionCaption(Me.ReportDocumentName)

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Executes the action.
    ''' </summary>
    '''
    ''' <exception cref="System.Exception">   Thrown when a value is not within the expected range. </exception>
    '''
    ''' <returns>
    '''   A Boolean value indicating whether execution of the task should continue.
    ''' </returns>
    ''' -------------------------------------------------------------------------------------------------
    Friend Overrides Function ExecuteAction() As Boolean

      Dim executionContext As TaskExecutionContext = TaskExecutionContext.Current
      Dim documentCreationResult As Report.ReportDocumentCreationResult = Nothing

      ' Any document already stored under this name is removed first. If creation fails or its
      ' condition is not met, later steps then find no document under the name rather than one
      ' from an earlier run, such as a previous cycle value.
      executionContext.RemoveReportDocument(Me.ReportDocumentName)

      ' The state context covers only document creation and is disposed before the result is
      ' examined.
      Using executionContext.CreateDatasourceStateContext()
        documentCreationResult = Me.Specification.CreateReportDocument()
      End Using

      With documentCreationResult
        Select Case .Type

          Case Report.ReportDocumentCreationResultType.Success
            executionContext.SetReportDocument(Me.ReportDocumentName, .ReportDocument)
            Return True

          Case Report.ReportDocumentCreationResultType.ConditionNotFulfilled
            ' The name stays empty, and False signals that task execution should not continue.
            Return False

          Case Report.ReportDocumentCreationResultType.None
            ' None is treated as an invalid result and raises an error instead of stopping
            ' quietly.
            Throw New Exception($"The report document creation result is invalid.")

          Case Else
            ' Any other result type also stops the task without storing a document.
            Return False

        End Select
      End With

    End Function

#End Region

#Region " Auxiliary Methods "

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Creates a start execution log entry.
    ''' </summary>
    '''
    ''' <returns>   The start execution log entry. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry

      ' The message key comes from the specification's root namespace, so each specification type
      ' supplies its own start message and parameters.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Data.Notification.NotificationType.Information,
                                   $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me.Specification)}.Notification.CreatingReportDocument.Message@]", Me.Specification.GetStartExecutionLogEntryParameters(Me.ReportDocumentName), String.Empty, String.Empty)

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Creates a finished execution log entry.
    ''' </summary>
    '''
    ''' <returns>   The finished execution log entry. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry

      ' The finished message uses this action's own namespace, unlike the start entry.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Data.Notification.NotificationType.Information, $"[@{LocalizationSupporter.GetEntityTypeRootNamespace(Me)}.Notification.FinishedCreatingReportDocument.Message@]", New LocalizableString() {}, String.Empty, String.Empty)

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Gets report document creation meta information.
    ''' </summary>
    '''
    ''' <returns>   The report document creation meta information. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Protected Overrides Function GetReportDocumentCreationMetaInformation() As ReportDocumentCreatingAction.ReportDocumentCreationMetaInformation

      ' The name is combined with the specification's file type.
      Return ReportDocumentCreationMetaInformation.FromNormal(Me.ReportDocumentName, Me.Specification.FileType)

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Gets the created report document information.
    ''' </summary>
    '''
    ''' <param name="pHierarchy">   The hierarchy. </param>
    '''
    ''' <returns>   The created report document information. </returns>
    ''' -------------------------------------------------------------------------------------------------
    Friend Overrides Function GetCreatedReportDocumentInformation(pHierarchy As ActionHierarchy) As ReportDocumentCreatingAction.CreatedReportDocumentInformation

      ' The file type is resolved from the hierarchy by the base class.
      Return New CreatedReportDocumentInformation(Me.ReportDocumentName, Me.GetCreatedReportDocumentFileType(pHierarchy))

    End Function

#End Region

#End Region

  End Class

End Namespace
