Imports System.Globalization
Imports System.Reflection
Imports QuabeTor.Interop
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Deployment
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Json

Namespace Interop

  ''' <summary>Conversion between internal server objects and interop structures.</summary>
  Friend Class InteropConverter

#Region "Internal to interop structure"

    ''' <summary>Converts an internal object or value to its matching interop structure.</summary>
    ''' <param name="pObject">The internal object or value to convert.</param>
    ''' <returns>The <see cref="InteropStructure"/> containing the converted internal object.</returns>
    Friend Shared Function ConvertToInteropStructure(pObject As Object) As InteropStructure
      ' Branches are tested in order and the first match wins, so a type that derives from a type
      ' checked further down must be tested above it, or it is converted by the wrong method.
      If pObject Is Nothing Then

        ' A Nothing input gives Nothing back instead of throwing.
        Return Nothing
      ElseIf TypeOf (pObject) Is DatasourceFieldReference Then

        Return ConvertDatasourceFieldReferenceToInteropStructure(DirectCast(pObject, DatasourceFieldReference))
      ElseIf TypeOf (pObject) Is DatasourceObjectReference Then

        Return ConvertDatasourceObjectReferenceToInteropStructure(DirectCast(pObject, DatasourceObjectReference))
      ElseIf TypeOf (pObject) Is DatasourceVariableReference Then

        Return ConvertDatasourceVariableReferenceToInteropStructure(DirectCast(pObject, DatasourceVariableReference))
      ElseIf TypeOf (pObject) Is PastTaskExecution Then

        Return ConvertPastTaskExecutionToInteropStructure(DirectCast(pObject, PastTaskExecution))
      ElseIf TypeOf (pObject) Is Expression Then

        Return ConvertExpressionToInteropStructure(DirectCast(pObject, Expression))
      ElseIf TypeOf (pObject) Is Entity Then

        Return ConvertEntityToInteropStructure(DirectCast(pObject, Entity))
      ElseIf TypeOf (pObject) Is ExecutionLogEntry Then

        Return ConvertExecutionLogEntryToInteropStructure(DirectCast(pObject, ExecutionLogEntry))
      ElseIf TypeOf (pObject) Is ExecutionResult Then

        Return ConvertExecutionResultToInteropStructure(DirectCast(pObject, ExecutionResult))
      ElseIf TypeOf (pObject) Is ExecutionDutyStatus Then

        Return ConvertExecutionDutyStatusToInteropStructure(DirectCast(pObject, ExecutionDutyStatus))
      ElseIf TypeOf (pObject) Is RepositoryOperationResult Then

        Return ConvertRepositoryOperationResultToInteropStructure(DirectCast(pObject, RepositoryOperationResult))
      ElseIf TypeOf (pObject) Is Server.Data.Notification Then

        Return ConvertNotificationToInteropStructure(DirectCast(pObject, Server.Data.Notification))
      ElseIf TypeOf (pObject) Is LocalizedNotification Then

        Return ConvertLocalizedNotificationToInteropStructure(DirectCast(pObject, LocalizedNotification))
      ElseIf TypeOf (pObject) Is EffectiveDatasourceAuthorization Then

        Return ConvertEffectiveDatasourceAuthorizationToInteropStructure(DirectCast(pObject, EffectiveDatasourceAuthorization))
      ElseIf TypeOf (pObject) Is EffectiveReportAuthorization Then

        Return ConvertEffectiveReportAuthorizationToInteropStructure(DirectCast(pObject, EffectiveReportAuthorization))
      ElseIf TypeOf (pObject) Is EffectiveTaskAuthorization Then

        Return ConvertEffectiveTaskAuthorizationToInteropStructure(DirectCast(pObject, EffectiveTaskAuthorization))
      ElseIf TypeOf (pObject) Is LocalizableString Then

        Return ConvertLocalizableStringToInteropStructure(DirectCast(pObject, LocalizableString))
      ElseIf TypeOf (pObject) Is DeploymentResult Then

        Return ConvertDeploymentResultToInteropStructure(DirectCast(pObject, DeploymentResult))
      Else

        ' Unknown types throw rather than passing through unchanged, so every new exchangeable
        ' type needs its own branch.
        Throw New Exception("An object of type '" & pObject.GetType.Name & "' cannot be converted to an interop structure.")
      End If

    End Function

    ''' <summary>Converts an <see cref="Entity"/> to its matching <see cref="InteropStructure"/>.</summary>
    ''' <param name="pEntity">The <see cref="Entity"/> to convert.</param>
    ''' <returns>The <see cref="InteropStructure"/> containing the converted <see cref="Entity"/>.</returns>
    Private Shared Function ConvertEntityToInteropStructure(pEntity As Entity) As EntityStructure
      Dim lInternalEntity As Entity = Nothing
      Dim lChildEntityList As ChildEntityList = Nothing
      Dim lResultStructure As EntityStructure = Nothing
      Dim lChildEntityPropertyName As String = String.Empty
      Dim lPropertyList As System.Collections.IList = Nothing

      If pEntity Is Nothing Then

        Return Nothing
      Else

        lInternalEntity = pEntity
        ' The structure type is found by name as the entity type name plus "Structure". For
        ' example, a Datasource entity needs a registered DatasourceStructure.
        lResultStructure = DirectCast(InteropContext.CreateInteropStructureTypeInstance(GetMatchingInteropStructureType(pEntity.GetType)), EntityStructure)

        'Set direct properties of internal entity to interop structure
        For Each lInteropStructureProperty In lResultStructure.GetProperties
          SetInteropStructurePropertyFromEntityProperty(lInteropStructureProperty, lInternalEntity)
        Next

        'Set child entities of internal entity to interop structure
        For Each lProperty In lResultStructure.GetCollectionPropertyInfos

          lChildEntityPropertyName = lProperty.Name
          ' The structure's collection property name must equal the entity's child list name.
          lChildEntityList = lInternalEntity.GetChildEntityList(lChildEntityPropertyName)
          ' The structure's list must already exist, because items are appended to it, never
          ' replaced.
          lPropertyList = DirectCast(lProperty.GetValue(lResultStructure), System.Collections.IList)

          For Each lItem In lChildEntityList.Entities

            If lItem Is Nothing Then

              ' Null children are kept as Nothing so that positions match the entity's child list.
              lPropertyList.Add(Nothing)
            Else

              ' The EntityStructure target type is not consulted for entities, because the Entity
              ' branch ignores pTargetType.
              lPropertyList.Add(ConvertEntityPropertyValueToInteropStructurePropertyValue(lItem.GetType, lItem, GetType(EntityStructure)))
            End If
          Next
        Next

        Return lResultStructure
      End If

    End Function

    ''' <summary>Converts an <see cref="Entity"/> property value to its matching <see cref="InteropStructure"/> property value.</summary>
    ''' <param name="pType">The type of the <see cref="Entity"/> property value.</param>
    ''' <param name="pValue">The value of the <see cref="Entity"/> property value.</param>
    ''' <returns>The converted <see cref="InteropStructureProperty"/> value.</returns>
    Private Shared Function ConvertEntityPropertyValueToInteropStructurePropertyValue(pType As Type, pValue As Object, pTargetType As Type) As Object
      If pValue Is Nothing Then

        Return Nothing
      ElseIf pType.IsEnum Then

        ' Enums are mapped by numeric value, not by member name. For example, an internal member
        ' with value 2 becomes the target member with value 2. pTargetType must be an enum type,
        ' or Enum.ToObject throws an ArgumentException.
        Return [Enum].ToObject(pTargetType, Convert.ChangeType(pValue, pType.GetEnumUnderlyingType))
      ElseIf GetType(Entity).IsAssignableFrom(pType) Then

        ' Nested entities are converted in full by recursion, and secret properties are stripped
        ' at every level.
        Return ConvertToInteropStructure(DirectCast(pValue, Entity))
      ElseIf pType Is GetType(Server.Data.EncryptedString) Then

        ' Encrypted values go out as plain text. Only properties marked InternalSecret are
        ' withheld, in SetInteropStructurePropertyFromEntityProperty.
        Return DirectCast(pValue, Server.Data.EncryptedString).PlainText
      ElseIf pType Is GetType(TimeZoneInfo) Then

        ' Time zones travel as their Id. The reverse conversion looks the Id up with
        ' FindSystemTimeZoneById.
        Return DirectCast(pValue, TimeZoneInfo).Id
      ElseIf pType Is GetType(CultureInfo) Then

        ' Cultures travel as their name and are restored with CultureInfo.GetCultureInfo.
        Return DirectCast(pValue, CultureInfo).Name
      ElseIf pType Is GetType(NeutralDateTime) Then

        ' Neutral date wrappers are flattened to their DateTime, and the reverse conversion wraps
        ' the DateTime again.
        Return DirectCast(pValue, NeutralDateTime).Value
      ElseIf pType Is GetType(NeutralDayDateTime) Then

        Return DirectCast(pValue, NeutralDayDateTime).Value
      ElseIf pType Is GetType(NeutralMinuteDateTime) Then

        Return DirectCast(pValue, NeutralMinuteDateTime).Value
      ElseIf pType Is GetType(JsonObject) Then

        ' JSON travels as text and is parsed again by JsonObject.FromJsonString.
        Return DirectCast(pValue, JsonObject).ToJsonString
      Else

        ' Any other value is passed unchanged, so it must already fit the structure property type.
        Return pValue
      End If
    End Function

    ''' <summary>Converts a <see cref="DatasourceFieldReference"/> to its matching <see cref="DatasourceFieldReferenceStructure"/>.</summary>
    ''' <param name="pReference">The <see cref="DatasourceFieldReference"/> to convert.</param>
    ''' <returns>The <see cref="DatasourceFieldReferenceStructure"/> containing the converted <see cref="DatasourceFieldReference"/>.</returns>
    Private Shared Function ConvertDatasourceFieldReferenceToInteropStructure(pReference As DatasourceFieldReference) As DatasourceFieldReferenceStructure
      Dim lResultStructure = New DatasourceFieldReferenceStructure

      lResultStructure.Id = pReference.Id

      With lResultStructure

        ' A reference without a datasource is sent with Guid.Empty as DatasourceId.
        .DatasourceId = If(pReference.Datasource Is Nothing, Guid.Empty, pReference.Datasource.Id)
        .FieldName = pReference.FieldName
      End With

      Return lResultStructure
    End Function

    ''' <summary>
    '''  Converts a <see cref="DatasourceObjectReference"/> to its matching
    '''  <see cref="DatasourceObjectReferenceStructure"/>.
    ''' </summary>
    ''' <param name="pReference">The <see cref="DatasourceObjectReference"/> to convert.</param>
    ''' <returns>
    '''  The <see cref="DatasourceObjectReferenceStructure"/> containing the converted
    '''  <see cref="DatasourceObjectReference"/>.
    ''' </returns>
    Private Shared Function ConvertDatasourceObjectReferenceToInteropStructure(pReference As DatasourceObjectReference) As DatasourceObjectReferenceStructure
      Dim lResultStructure = New DatasourceObjectReferenceStructure

      lResultStructure.Id = pReference.Id

      With lResultStructure

        .DatasourceId = If(pReference.Datasource Is Nothing, Guid.Empty, pReference.Datasource.Id)
        .ObjectId = pReference.ObjectId
      End With

      Return lResultStructure
    End Function

    ''' <summary>
    '''  Converts a <see cref="DatasourceVariableReference"/> to its matching
    '''  <see cref="DatasourceVariableReferenceStructure"/>.
    ''' </summary>
    ''' <param name="pReference">The <see cref="DatasourceVariableReference"/> to convert.</param>
    ''' <returns>
    '''  The <see cref="DatasourceVariableReferenceStructure"/> containing the converted
    '''  <see cref="DatasourceVariableReference"/>.
    ''' </returns>
    Private Shared Function ConvertDatasourceVariableReferenceToInteropStructure(pReference As DatasourceVariableReference) As DatasourceVariableReferenceStructure
      Dim lResultStructure = New DatasourceVariableReferenceStructure

      lResultStructure.Id = pReference.Id

      With lResultStructure

        .DatasourceId = If(pReference.Datasource Is Nothing, Guid.Empty, pReference.Datasource.Id)
        .VariableName = pReference.VariableName
      End With

      Return lResultStructure
    End Function

    ''' <summary>Converts a <see cref="Expression"/> to its matching <see cref="ExpressionStructure"/>.</summary>
    ''' <param name="pExpression">The <see cref="Expression"/> to convert.</param>
    ''' <returns>The <see cref="ExpressionStructure"/> containing the converted <see cref="Expression"/>.</returns>
    Private Shared Function ConvertExpressionToInteropStructure(pExpression As Expression) As InteropStructure
      ' Expressions travel as code text, and the reverse conversion parses it with
      ' Expression.FromCode.
      Return New ExpressionStructure(pExpression.ToCode)
    End Function

    ''' <summary>Sets the value of the specified <see cref="InteropStructureProperty"/> from a matching <see cref="EntityProperty"/> of the specified <see cref="Entity"/>.</summary>
    ''' <param name="pStructureProperty">The <see cref="InteropStructureProperty"/> to set.</param>
    ''' <param name="pEntity">The <see cref="Entity"/> which is used as property value source.</param>
    Protected Shared Sub SetInteropStructurePropertyFromEntityProperty(pStructureProperty As InteropStructureProperty, pEntity As Entity)
      Dim lPropertyName As String = String.Empty
      Dim lEntityProperty As EntityProperty = Nothing

      lPropertyName = pStructureProperty.Name

      lEntityProperty = pEntity.GetProperty(lPropertyName)

      ' Every structure property must have an entity property of the same name, otherwise the
      ' whole conversion fails here.
      If lEntityProperty Is Nothing Then Throw New Exception("The property '" & lPropertyName & "' could not be found in entity type '" & pEntity.GetType.Name & "'.")

      'Internal secret properties (e.g. password) may not be set by the caller. Therefore, we do not set the structure property value.
      If Not lEntityProperty.HasFeature(EntityPropertyFeature.InternalSecret) Then

        ' A secret property leaves the structure property at the value the new instance was
        ' created with, so the secret never reaches the client.
        pStructureProperty.Value =
          ConvertEntityPropertyValueToInteropStructurePropertyValue(lEntityProperty.Definition.ValueType, lEntityProperty.Value, pStructureProperty.PropertyInfo.PropertyType)
      End If

    End Sub

    ''' <summary>
    '''  Converts a <see cref="Server.Data.Notification"/> to its matching
    '''  <see cref="NotificationStructure"/>.
    ''' </summary>
    ''' <param name="pNotification">The <see cref="Server.Data.Notification"/> to convert.</param>
    ''' <returns>
    '''  The <see cref="NotificationStructure"/> containing the converted
    '''  <see cref="Server.Data.Notification"/>.
    ''' </returns>
    Private Shared Function ConvertNotificationToInteropStructure(pNotification As Server.Data.Notification) As InteropStructure
      Dim lResultStructure = New NotificationStructure

      With lResultStructure

        .Type = pNotification.Type
        ' Title and message stay as phrase plus parameters instead of resolved text.
        .Title = ConvertLocalizableStringToInteropStructure(pNotification.Title)
        .Message = ConvertLocalizableStringToInteropStructure(pNotification.Message)
        .AdditionalInformation = pNotification.AdditionalInformation
        .StackTrace = pNotification.StackTrace

        For Each lItem In pNotification.Items

          .Items.Add(New NotificationItemStructure())

          ' This writes to Last, which relies on Add having appended the new item at the end.
          .Items.Last.Message = ConvertLocalizableStringToInteropStructure(lItem.Message)
        Next

        For Each lCategory In pNotification.Categories

          .Categories.Add(New NotificationCategoryStructure)

          ' This works on Last, which relies on Add having appended the new category at the end.
          With .Categories.Last

            .Title = ConvertLocalizableStringToInteropStructure(lCategory.Title)

            For Each lItem In lCategory.Items

              .Items.Add(New NotificationItemStructure())

              .Items.Last.Message = ConvertLocalizableStringToInteropStructure(lItem.Message)
            Next
          End With
        Next

      End With

      Return lResultStructure
    End Function

    ''' <summary>
    '''  Converts a <see cref="LocalizedNotification"/> to its matching
    '''  <see cref="LocalizedNotificationStructure"/>.
    ''' </summary>
    ''' <param name="pNotification">The <see cref="LocalizedNotification"/> to convert.</param>
    ''' <returns>
    '''  The <see cref="LocalizedNotificationStructure"/> containing the converted
    '''  <see cref="LocalizedNotification"/>.
    ''' </returns>
    Private Shared Function ConvertLocalizedNotificationToInteropStructure(pNotification As LocalizedNotification) As InteropStructure
      Dim lResultStructure = New LocalizedNotificationStructure

      With lResultStructure

        ' A localized notification already holds final text, so the strings are copied as they
        ' are.
        .Type = pNotification.Type
        .Title = pNotification.Title
        .Message = pNotification.Message
        .AdditionalInformation = pNotification.AdditionalInformation
        .StackTrace = pNotification.StackTrace

        For Each lItem In pNotification.Items

          .Items.Add(New LocalizedNotificationItemStructure())

          .Items.Last.Message = lItem.Message
        Next

        For Each lCategory In pNotification.Categories

          .Categories.Add(New LocalizedNotificationCategoryStructure)

          With .Categories.Last

            .Title = lCategory.Title

            For Each lItem In lCategory.Items

              .Items.Add(New LocalizedNotificationItemStructure())

              .Items.Last.Message = lItem.Message
            Next
          End With
        Next

      End With

      Return lResultStructure
    End Function

    ''' <summary>Converts a <see cref="ExecutionLogEntry"/> to its matching <see cref="ExecutionLogEntryStructure"/>.</summary>
    ''' <param name="pEntry">The <see cref="ExecutionLogEntry"/> to convert.</param>
    ''' <returns>The <see cref="ExecutionLogEntryStructure"/> containing the converted <see cref="ExecutionLogEntry"/>.</returns>
    Private Shared Function ConvertExecutionLogEntryToInteropStructure(pEntry As ExecutionLogEntry) As ExecutionLogEntryStructure
      Return New ExecutionLogEntryStructure() With
             {
                 .IndentType = pEntry.IndentType,
                 .IndentParameter = pEntry.IndentParameter,
                 .DateTimeOfOccurrenceUtc = pEntry.DateTimeOfOccurrenceUtc,
                 .Notification = ConvertToInteropStructure(pEntry.Notification.GetLocalizedNotification)
             }
    End Function

    ''' <summary>Converts a <see cref="ExecutionResult"/> to its matching <see cref="ExecutionResultStructure"/>.</summary>
    ''' <param name="pResult">The <see cref="ExecutionResult"/> to convert.</param>
    ''' <returns>The <see cref="ExecutionResultStructure"/> containing the converted <see cref="ExecutionResult"/>.</returns>
    Private Shared Function ConvertExecutionResultToInteropStructure(pResult As ExecutionResult) As ExecutionResultStructure
      Dim lResultStructure As New ExecutionResultStructure

      With lResultStructure

        ' There is no Case Else, so a result type not listed here leaves Status at the structure's
        ' default.
        Select Case pResult.Type
          Case ExecutionResultType.Skipped : .Status = ExecutionStatus.Skipped
          Case ExecutionResultType.Aborted : .Status = ExecutionStatus.Aborted
          Case ExecutionResultType.Failed : .Status = ExecutionStatus.Failed
          Case ExecutionResultType.Success : .Status = ExecutionStatus.Success
        End Select

        .StartDateTimeUtc = pResult.StartDateTimeUtc
        .EndDateTimeUtc = pResult.EndDateTimeUtc

        'Add all log entries of this execution cycle to result structure
        For Each lLogEntry In pResult.Log.GetEntries
          ' The DirectCast relies on the dispatcher mapping an ExecutionLogEntry to an
          ' ExecutionLogEntryStructure.
          .LogEntries.Add(DirectCast(ConvertToInteropStructure(lLogEntry), ExecutionLogEntryStructure))
        Next

        'Add all produced report documents to the result structure
        For Each lDocument In pResult.CreatedReportDocuments
          ' The document's entity type must map by name to ReportDocumentStructure or a type
          ' derived from it, or the DirectCast throws.
          .CreatedReportDocuments.Add(DirectCast(ConvertEntityToInteropStructure(lDocument), ReportDocumentStructure))
        Next
      End With

      Return lResultStructure
    End Function

    ''' <summary>Converts a <see cref="ExecutionDutyStatus"/> to its matching <see cref="ExecutionStatusStructure"/>.</summary>
    ''' <param name="pStatus">The <see cref="ExecutionDutyStatus"/> to convert.</param>
    ''' <returns>The <see cref="ExecutionStatusStructure"/> containing the converted <see cref="ExecutionDutyStatus"/>.</returns>
    Private Shared Function ConvertExecutionDutyStatusToInteropStructure(pStatus As ExecutionDutyStatus) As ExecutionStatusStructure
      Dim lResultStructure As New ExecutionStatusStructure

      With lResultStructure

        ' A duty that is still in progress is always reported as Running, with a start time but no
        ' end time.
        .Status = ExecutionStatus.Running
        .StartDateTimeUtc = pStatus.StartDateTimeUtc

        'Add all log entries of this execution status to result structure
        For Each lLogEntry In pStatus.Log.GetEntries
          .LogEntries.Add(DirectCast(ConvertToInteropStructure(lLogEntry), ExecutionLogEntryStructure))
        Next
      End With

      Return lResultStructure
    End Function

    ''' <summary>Converts a <see cref="PastTaskExecution"/> to its matching <see cref="ExecutionStatusStructure"/>.</summary>
    ''' <param name="pExecution">The <see cref="PastTaskExecution"/> to convert.</param>
    ''' <returns>The <see cref="ExecutionStatusStructure"/> containing the converted <see cref="PastTaskExecution"/>.</returns>
    Private Shared Function ConvertPastTaskExecutionToInteropStructure(pExecution As PastTaskExecution) As ExecutionStatusStructure
      Dim lResultStructure As New ExecutionStatusStructure

      With lResultStructure

        ' There is no Case Else, so an unlisted past result leaves Status at the structure's
        ' default.
        Select Case pExecution.Result
          Case PastTaskExecution.PastTaskExecutionResult.Skipped : .Status = ExecutionStatus.Skipped
          Case PastTaskExecution.PastTaskExecutionResult.Aborted : .Status = ExecutionStatus.Aborted
          Case PastTaskExecution.PastTaskExecutionResult.Failed : .Status = ExecutionStatus.Failed
          Case PastTaskExecution.PastTaskExecutionResult.Success : .Status = ExecutionStatus.Success
        End Select

        .StartDateTimeUtc = pExecution.StartDateTimeUtc
        .EndDateTimeUtc = pExecution.EndDateTimeUtc

        'Add all log entries of this execution status to result structure
        For Each lLogEntry In pExecution.Log.GetEntries
          .LogEntries.Add(DirectCast(ConvertToInteropStructure(lLogEntry), ExecutionLogEntryStructure))
        Next
      End With

      Return lResultStructure
    End Function

    ''' <summary>
    '''  Converts an <see cref="EffectiveDatasourceAuthorization"/> to its matching
    '''  <see cref="EffectiveDatasourceAuthorizationStructure"/>.
    ''' </summary>
    ''' <param name="pAuthorization">The <see cref="EffectiveDatasourceAuthorization"/> to convert.</param>
    ''' <returns>
    '''  The <see cref="EffectiveDatasourceAuthorizationStructure"/> containing the converted
    '''  <see cref="EffectiveDatasourceAuthorization"/>.
    ''' </returns>
    Private Shared Function ConvertEffectiveDatasourceAuthorizationToInteropStructure(pAuthorization As EffectiveDatasourceAuthorization) As EffectiveDatasourceAuthorizationStructure
      Dim lResultStructure As New EffectiveDatasourceAuthorizationStructure

      With lResultStructure

        ' The datasource goes through the full entity conversion, so its secret properties are
        ' withheld as well.
        .Datasource = DirectCast(ConvertToInteropStructure(pAuthorization.Datasource), DatasourceStructure)
        .Permissions = Server.Data.DataSupporter.ConvertToArray(pAuthorization.Permissions, GetType(DatasourceAuthorizationStructure.DatasourcePermission))
      End With

      Return lResultStructure
    End Function

    ''' <summary>
    '''  Converts an <see cref="EffectiveReportAuthorization"/> to its matching
    '''  <see cref="EffectiveReportAuthorizationStructure"/>.
    ''' </summary>
    ''' <param name="pAuthorization">The <see cref="EffectiveReportAuthorization"/> to convert.</param>
    ''' <returns>
    '''  The <see cref="EffectiveReportAuthorizationStructure"/> containing the converted
    '''  <see cref="EffectiveReportAuthorization"/>.
    ''' </returns>
    Private Shared Function ConvertEffectiveReportAuthorizationToInteropStructure(pAuthorization As EffectiveReportAuthorization) As EffectiveReportAuthorizationStructure
      Dim lResultStructure As New EffectiveReportAuthorizationStructure

      With lResultStructure

        ' The report is reduced to an identifier and not sent as a full entity. Report and
        ' Report.Workspace must not be Nothing.
        .Report = New ReportIdentifierStructure(pAuthorization.Report.Id, pAuthorization.Report.Name, pAuthorization.Report.TypeName, pAuthorization.Report.Workspace.Id)
        .Permissions = Server.Data.DataSupporter.ConvertToArray(pAuthorization.Permissions, GetType(ReportAuthorizationStructure.ReportPermission))
      End With

      Return lResultStructure
    End Function

    ''' <summary>
    '''  Converts an <see cref="EffectiveTaskAuthorization"/> to its matching
    '''  <see cref="EffectiveTaskAuthorizationStructure"/>.
    ''' </summary>
    ''' <param name="pAuthorization">The <see cref="EffectiveTaskAuthorization"/> to convert.</param>
    ''' <returns>
    '''  The <see cref="EffectiveTaskAuthorizationStructure"/> containing the converted
    '''  <see cref="EffectiveTaskAuthorization"/>.
    ''' </returns>
    Private Shared Function ConvertEffectiveTaskAuthorizationToInteropStructure(pAuthorization As EffectiveTaskAuthorization) As EffectiveTaskAuthorizationStructure
      Dim lResultStructure As New EffectiveTaskAuthorizationStructure

      With lResultStructure

        ' The task is reduced to an identifier. Task and Task.Workspace must not be Nothing.
        .Task = New TaskIdentifierStructure(pAuthorization.Task.Id, pAuthorization.Task.Name, pAuthorization.Task.Workspace.Id)
        .Permissions = Server.Data.DataSupporter.ConvertToArray(pAuthorization.Permissions, GetType(TaskAuthorizationStructure.TaskPermission))
      End With

      Return lResultStructure
    End Function

    ''' <summary>
    '''  Converts a <see cref="RepositoryOperationResult"/> to its matching
    '''  <see cref="InteropStructure"/>.
    ''' </summary>
    ''' <returns>The <see cref="InteropStructure"/> to return to the caller.</returns>
    Friend Shared Function ConvertRepositoryOperationResultToInteropStructure(pResult As RepositoryOperationResult) As InteropStructure
      ' Success wins over any stored exception. A failure without an exception is reported as a
      ' generic exception carrying the notification.
      If pResult.Success Then

        Return New SuccessStructure()
      ElseIf pResult.Exception IsNot Nothing Then

        Return New ExceptionStructure(pResult.Exception)
      Else

        Return New ExceptionStructure("Exception", "The repository operation failed.",
                                      ConvertToInteropStructure(pResult.GetNotification.GetLocalizedNotification(ServiceRequestContext.LanguageDictionary)))
      End If
    End Function

    ''' <summary>
    '''  Converts a <see cref="LocalizableString"/> to its matching <see cref="LocalizableStringStructure"/>.
    ''' </summary>
    ''' <returns>The <see cref="LocalizableStringStructure"/> to return to the caller.</returns>
    Private Shared Function ConvertLocalizableStringToInteropStructure(pLocalizableString As LocalizableString) As InteropStructure
      Dim lResult As New LocalizableStringStructure

      lResult.Phrase = pLocalizableString.Phrase

      ' Parameters are themselves localizable strings, so conversion recurses to any depth.
      For Each lParameter In pLocalizableString.Parameters

        lResult.Parameters.Add(ConvertLocalizableStringToInteropStructure(lParameter))
      Next

      Return lResult
    End Function

    ''' <summary>Converts a <see cref="DeploymentResult"/> to its matching <see cref="DeploymentResultStructure"/>.</summary>
    ''' <returns>The <see cref="DeploymentResultStructure"/> to return to the caller.</returns>
    Private Shared Function ConvertDeploymentResultToInteropStructure(pResult As DeploymentResult) As InteropStructure
      Dim lResult As New DeploymentResultStructure

      'Add notifications to result
      For Each lNotification In pResult.Notifications
        ' Deployment notifications keep phrase and parameters, not localized text.
        lResult.Notifications.Add(ConvertNotificationToInteropStructure(lNotification))
      Next

      Return lResult
    End Function

#End Region

#Region "Interop to internal structure"

    ''' <summary>Converts an interop structure to its matching internal object or value.</summary>
    ''' <returns>The internal object to return to the caller.</returns>
    Friend Shared Function ConvertFromInteropStructure(pInteropStructure As InteropStructure) As Object
      If pInteropStructure Is Nothing Then

        Return Nothing
      ElseIf TypeOf (pInteropStructure) Is DatasourceFieldReferenceStructure Then

        Return ConvertDatasourceFieldReferenceStructureToEntity(DirectCast(pInteropStructure, DatasourceFieldReferenceStructure))
      ElseIf TypeOf (pInteropStructure) Is DatasourceObjectReferenceStructure Then

        Return ConvertDatasourceObjectReferenceStructureToEntity(DirectCast(pInteropStructure, DatasourceObjectReferenceStructure))
      ElseIf TypeOf (pInteropStructure) Is DatasourceVariableReferenceStructure Then

        Return ConvertDatasourceVariableReferenceStructureToEntity(DirectCast(pInteropStructure, DatasourceVariableReferenceStructure))
      ElseIf TypeOf (pInteropStructure) Is ExpressionStructure Then

        Return ConvertExpressionFromInteropStructure(DirectCast(pInteropStructure, ExpressionStructure))
      ElseIf TypeOf (pInteropStructure) Is EntityStructure Then

        Return ConvertEntityFromInteropStructure(DirectCast(pInteropStructure, EntityStructure))
      ElseIf TypeOf (pInteropStructure) Is NotificationStructure Then

        Return ConvertNotificationFromInteropStructure(DirectCast(pInteropStructure, NotificationStructure))
      ElseIf TypeOf (pInteropStructure) Is LocalizableStringStructure Then

        Return ConvertLocalizableStringFromInteropStructure(DirectCast(pInteropStructure, LocalizableStringStructure))
      ElseIf TypeOf (pInteropStructure) Is DeploymentResultStructure Then

        Return ConvertDeploymentResultFromInteropStructure(DirectCast(pInteropStructure, DeploymentResultStructure))
      Else

        ' Unknown structure types throw, so every new structure needs its own branch.
        Throw New Exception("An interop structure of type '" & pInteropStructure.GetType.Name & "' cannot be converted to an internal object.")
      End If
    End Function


    ''' <summary>Converts an <see cref="EntityStructure"/> to its matching <see cref="Entity"/>.</summary>
    ''' <param name="pEntityStructure">The <see cref="EntityStructure"/> to convert.</param>
    ''' <returns>The converted <see cref="Entity"/>.</returns>
    Private Shared Function ConvertEntityFromInteropStructure(pEntityStructure As EntityStructure) As Entity
      Dim lResultEntity As Entity = Nothing

      If pEntityStructure Is Nothing Then

        Return Nothing
      Else

        'Create entity
        lResultEntity = EntityModel.CreateEntity(GetMatchingInternalType(pEntityStructure.GetType))

        ' Patching is shared with updates of existing entities, and here it fills a freshly
        ' created one.
        PatchEntityFromInteropStructure(pEntityStructure, lResultEntity)

        Return lResultEntity
      End If

    End Function

    ''' <summary>Patches an <see cref="Entity"/> from its matching <see cref="EntityStructure"/>.</summary>
    ''' <param name="pEntityStructure">The <see cref="EntityStructure"/> to patch from.</param>
    Friend Shared Sub PatchEntityFromInteropStructure(pEntityStructure As EntityStructure, pEntity As Entity)
      Dim lChildEntityList As ChildEntityList = Nothing
      Dim lEntityStructure As EntityStructure = Nothing
      Dim lChildEntityPropertyName As String = String.Empty
      Dim lPropertyList As System.Collections.IList = Nothing
      Dim lWorkspaceEntityStructure As WorkspaceStructure = Nothing

      lEntityStructure = pEntityStructure
      Dim lStructureType = pEntityStructure.GetType()

      'Workspace entities contain the workspace to set the session workspace to.
      If TypeOf pEntityStructure Is WorkspaceEntityStructure Then

        ' This changes the shared Entities.Workspace.Current and does not restore it. It runs
        ' before any property is set, so every repository lookup made while converting the
        ' properties and children below sees the new current workspace. A structure whose
        ' Workspace is Nothing throws here.
        lWorkspaceEntityStructure = pEntityStructure.CastAs(Of WorkspaceEntityStructure).Workspace
        Entities.Workspace.Current = RuntimeContext.Repository.QueryEntity(Of Entities.Workspace)(lWorkspaceEntityStructure.Id)
      End If

      'Set direct properties of interop structure to internal entity
      For Each lEntityStructureProperty In lEntityStructure.GetProperties
        SetEntityPropertyFromInteropStructureProperty(lEntityStructureProperty, pEntity)
      Next

      'Set child entities of interop structure to internal entity
      For Each lProperty In lEntityStructure.GetCollectionPropertyInfos

        lChildEntityPropertyName = lProperty.Name
        lChildEntityList = pEntity.GetChildEntityList(lChildEntityPropertyName)
        lPropertyList = DirectCast(lProperty.GetValue(lEntityStructure), System.Collections.IList)

        ' The child list is replaced, not merged. Children absent from the structure are removed,
        ' and order follows the structure's list.
        lChildEntityList.Entities.Clear()

        For Each lItem In lPropertyList
          If lItem Is Nothing Then

            ' Null entries are kept so that positions match the structure's list.
            lChildEntityList.Entities.Add(Nothing)
          Else

            ' The list's declared child type is the target, so a root child type is resolved by Id
            ' from the repository.
            lChildEntityList.Entities.Add(DirectCast(ConvertEntityPropertyValueFromInteropStructurePropertyValue(lItem.GetType, lItem, lChildEntityList.Definition.ChildEntityType), Entity))
          End If
        Next
      Next
    End Sub

    ''' <summary>
    '''  Converts a <see cref="InteropStructureProperty"/> value to its matching <see cref="EntityProperty"/>
    '''  value.
    ''' </summary>
    ''' <param name="pType">The type of the <see cref="InteropStructureProperty"/>.</param>
    ''' <param name="pValue">The value of the <see cref="InteropStructureProperty"/>.</param>
    ''' <returns>The converted <see cref="EntityProperty"/> value.</returns>
    Private Shared Function ConvertEntityPropertyValueFromInteropStructurePropertyValue(pType As Type, pValue As Object, pTargetType As Type) As Object
      If pValue Is Nothing Then

        Return Nothing
      ElseIf pType.IsEnum Then

        Return [Enum].ToObject(pTargetType, Convert.ChangeType(pValue, pType.GetEnumUnderlyingType))
      ElseIf GetType(EntityStructure).IsAssignableFrom(pType) Then

        ' Root entities are never built from client data. The nested structure is converted only
        ' to read its Id, and the entity is then re-read from the repository, so any other values
        ' the client sent for it are dropped. The throwaway conversion still runs in full,
        ' including the workspace switch for workspace entity structures.
        If EntityModel.IsRootEntityType(pTargetType) Then

          If pValue Is Nothing Then Return Nothing
          Return RuntimeContext.Repository.QueryEntity(pTargetType, DirectCast(ConvertFromInteropStructure(DirectCast(pValue, EntityStructure)), Entity).Id)
        Else

          ' Owned, non-root entities are rebuilt from the structure's own values.
          Return ConvertFromInteropStructure(DirectCast(pValue, EntityStructure))
        End If
      ElseIf pTargetType Is GetType(Server.Data.EncryptedString) Then

        ' Any structure value is turned into text through ToString before it is encrypted.
        Return Server.Data.EncryptedString.FromPlainText(pValue.ToString)
      ElseIf pTargetType Is GetType(TimeZoneInfo) Then

        ' The Id must name a time zone known on this machine, otherwise FindSystemTimeZoneById
        ' throws TimeZoneNotFoundException.
        Return TimeZoneInfo.FindSystemTimeZoneById(pValue.ToString)
      ElseIf pTargetType Is GetType(CultureInfo) Then

        ' An unknown culture name makes GetCultureInfo throw CultureNotFoundException.
        Return CultureInfo.GetCultureInfo(pValue.ToString)
      ElseIf pTargetType Is GetType(NeutralDateTime) Then

        ' DirectCast needs a boxed DateTime. A string or any other type throws
        ' InvalidCastException.
        Return New NeutralDateTime(DirectCast(pValue, DateTime))
      ElseIf pTargetType Is GetType(NeutralDayDateTime) Then

        Return New NeutralDayDateTime(DirectCast(pValue, DateTime))
      ElseIf pTargetType Is GetType(NeutralMinuteDateTime) Then

        Return New NeutralMinuteDateTime(DirectCast(pValue, DateTime))
      ElseIf pTargetType Is GetType(JsonObject) Then

        ' The structure must carry the JSON as a String, otherwise DirectCast throws.
        Return JsonObject.FromJsonString(DirectCast(pValue, String))
      Else

        ' Any other value is passed unchanged, so SetPropertyValue must accept it as it is.
        Return pValue
      End If
    End Function

    ''' <summary>Converts a <see cref="DatasourceFieldReferenceStructure"/> to its matching <see cref="DatasourceFieldReference"/>.</summary>
    ''' <param name="pReference">The <see cref="DatasourceFieldReferenceStructure"/> to convert.</param>
    ''' <returns>The converted <see cref="DatasourceFieldReference"/>.</returns>
    Private Shared Function ConvertDatasourceFieldReferenceStructureToEntity(pReference As DatasourceFieldReferenceStructure) As DatasourceFieldReference
      Return New DatasourceFieldReference With
             {
                 .Datasource = RuntimeContext.Repository.QueryEntity(Of Datasource)(pReference.DatasourceId),
                 .FieldName = pReference.FieldName
             }
    End Function

    ''' <summary>
    '''  Converts a <see cref="DatasourceObjectReferenceStructure"/> to its matching
    '''  <see cref="DatasourceObjectReference"/>.
    ''' </summary>
    ''' <param name="pReference">The <see cref="DatasourceObjectReferenceStructure"/> to convert.</param>
    ''' <returns>The converted <see cref="DatasourceObjectReference"/>.</returns>
    Private Shared Function ConvertDatasourceObjectReferenceStructureToEntity(pReference As DatasourceObjectReferenceStructure) As DatasourceObjectReference
      Return New DatasourceObjectReference With
             {
                 .Datasource = RuntimeContext.Repository.QueryEntity(Of Datasource)(pReference.DatasourceId),
                 .ObjectId = pReference.ObjectId
             }
    End Function

    ''' <summary>
    '''  Converts a <see cref="DatasourceVariableReferenceStructure"/> to its matching
    '''  <see cref="DatasourceVariableReference"/>.
    ''' </summary>
    ''' <param name="pReference">The <see cref="DatasourceVariableReferenceStructure"/> to convert.</param>
    ''' <returns>The converted <see cref="DatasourceVariableReference"/>.</returns>
    Private Shared Function ConvertDatasourceVariableReferenceStructureToEntity(pReference As DatasourceVariableReferenceStructure) As DatasourceVariableReference
      Return New DatasourceVariableReference With
             {
                 .Datasource = RuntimeContext.Repository.QueryEntity(Of Datasource)(pReference.DatasourceId),
                 .VariableName = pReference.VariableName
             }
    End Function

    ''' <summary>Converts a <see cref="ExpressionStructure"/> to its matching <see cref="Expression"/>.</summary>
    ''' <param name="pExpressionStructure">The <see cref="ExpressionStructure"/> to convert.</param>
    ''' <returns>The converted <see cref="Expression"/>.</returns>
    Private Shared Function ConvertExpressionFromInteropStructure(pExpressionStructure As ExpressionStructure) As Expression
      ' The code text is parsed here, so invalid code fails at this point.
      Return Expression.FromCode(pExpressionStructure.Code)
    End Function

    ''' <summary>Sets the value of the specified <see cref="EntityProperty"/> from a matching <see cref="InteropStructureProperty"/> of the specified <see cref="EntityStructure"/>.</summary>
    ''' <param name="pStructureProperty">The <see cref="InteropStructureProperty"/> to read the value from.</param>
    ''' <param name="pEntity">The <see cref="Entity"/> to set its property value.</param>
    Protected Shared Sub SetEntityPropertyFromInteropStructureProperty(pStructureProperty As InteropStructureProperty, pEntity As Entity)
      Dim lPropertyName As String = String.Empty
      Dim lEntityProperty As EntityProperty = Nothing

      lPropertyName = pStructureProperty.Name

      lEntityProperty = pEntity.GetProperty(lPropertyName)

      ' Every structure property must have an entity property of the same name, otherwise the
      ' whole patch fails here and leaves the entity partly set.
      If lEntityProperty Is Nothing Then Throw New Exception("The property '" & lPropertyName & "' could not be found in entity type '" & pEntity.GetType.Name & "'.")

      'Internal secret properties (e.g. password) go out empty, so an empty one coming back keeps the stored value.
      If Not lEntityProperty.HasFeature(EntityPropertyFeature.InternalSecret) OrElse Not (pStructureProperty.Value Is Nothing OrElse String.Empty.Equals(pStructureProperty.Value)) Then
        pEntity.SetPropertyValue(lEntityProperty.Name, ConvertEntityPropertyValueFromInteropStructurePropertyValue(pStructureProperty.PropertyInfo.PropertyType, pStructureProperty.Value, lEntityProperty.Definition.ValueType))
      End If

    End Sub

    ''' <summary>
    '''  Converts a <see cref="NotificationStructure"/> to its matching
    '''  <see cref="Server.Data.Notification"/>.
    ''' </summary>
    ''' <param name="pNotification">The <see cref="NotificationStructure"/> to convert.</param>
    ''' <returns>
    '''  The converted <see cref="Server.Data.Notification"/>.
    ''' </returns>
    Private Shared Function ConvertNotificationFromInteropStructure(pNotification As NotificationStructure) As Server.Data.Notification
      Dim lResult As New Server.Data.Notification(pNotification.Type, ConvertLocalizableStringFromInteropStructure(pNotification.Title),
                                                                   ConvertLocalizableStringFromInteropStructure(pNotification.Message),
                                                                   pNotification.AdditionalInformation,
                                                                   pNotification.StackTrace)

      For Each lItem In pNotification.Items

        lResult.Items.Add(New Server.Data.NotificationItem(ConvertLocalizableStringFromInteropStructure(lItem.Message)))
      Next

      For Each lCategory In pNotification.Categories

        lResult.Categories.Add(New Server.Data.NotificationCategory(ConvertLocalizableStringFromInteropStructure(lCategory.Title)))

        ' This works on Last, which relies on Add having appended the new category at the end.
        With lResult.Categories.Last

          For Each lItem In lCategory.Items

            .Items.Add(New Server.Data.NotificationItem(ConvertLocalizableStringFromInteropStructure(lItem.Message)))
          Next
        End With
      Next

      Return lResult
    End Function

    ''' <summary>
    '''  Converts a <see cref="LocalizableStringStructure"/> to its matching
    '''  <see cref="LocalizableString"/>.
    ''' </summary>
    ''' <param name="pLocalizableString">The <see cref="LocalizableStringStructure"/> to convert.</param>
    ''' <returns>The converted <see cref="LocalizableString"/>.</returns>
    Private Shared Function ConvertLocalizableStringFromInteropStructure(pLocalizableString As LocalizableStringStructure) As LocalizableString
      Dim lResult As New LocalizableString

      lResult.Phrase = pLocalizableString.Phrase

      For Each lParameter In pLocalizableString.Parameters

        ' Parameters are converted recursively, the same way as the outbound direction.
        lResult.Parameters.Add(ConvertLocalizableStringFromInteropStructure(lParameter))
      Next

      Return lResult
    End Function

    ''' <summary>
    '''  Converts a <see cref="DeploymentResultStructure"/> to its matching
    '''  <see cref="DeploymentResult"/>.
    ''' </summary>
    ''' <param name="pResult">The <see cref="DeploymentResultStructure"/> to convert.</param>
    ''' <returns>The converted <see cref="DeploymentResult"/>.</returns>
    Private Shared Function ConvertDeploymentResultFromInteropStructure(pResult As DeploymentResultStructure) As DeploymentResult
      Dim lResult As New DeploymentResult

      'Add notifications to result
      For Each lNotification In pResult.Notifications
        lResult.Notifications.Add(ConvertNotificationFromInteropStructure(lNotification))
      Next

      Return lResult
    End Function

#End Region

#Region "Shared Functions"

    ''' <summary>Gets the interop structure type which matches to the specified entity type.</summary>
    ''' <param name="pType">The entity type to get its matching interop structure type.</param>
    ''' <returns>An <see cref="Type"/> instance of the matching interop structure type.</returns>
    Friend Shared Function GetMatchingInteropStructureType(pType As Type) As Type
      ' Only entity types have a structure type. Any other type throws instead of falling back.
      If EntityModel.IsEntityType(pType) Then

        Return InteropContext.GetInteropStructureType(pType.Name & "Structure")
      Else

        Throw New Exception("A matching interop structure type for type '" & pType.Name & "' could not be found.")
      End If
    End Function

    ''' <summary>Gets the internal entity type which matches to the specified interop structure type.</summary>
    ''' <param name="pInteropStructureType">The interop structure type to get its matching entity type.</param>
    ''' <returns>An <see cref="Type"/> instance of the matching entity type.</returns>
    Friend Shared Function GetMatchingInternalType(pInteropStructureType As Type) As Type
      If GetType(EntityStructure).IsAssignableFrom(pInteropStructureType) Then

        ' The entity name is the structure name minus its trailing "Structure" (9 characters). For
        ' example, "ReportDocumentStructure" (23) gives Substring(0, 14) = "ReportDocument". A
        ' structure name shorter than 9 characters makes Substring throw.
        Return EntityModel.GetEntityDefinition(pInteropStructureType.Name.Substring(0, pInteropStructureType.Name.Length - "Structure".Length)).EntityType
      Else

        Throw New Exception("A matching internal type for interop structure type '" & pInteropStructureType.Name & "' could not be found.")
      End If
    End Function

#End Region

#Region "PropertyConversionResult"

    ''' <summary>
    ''' This holds a target property name and a value. Both are set only in the constructor and are
    ''' read-only afterwards.
    ''' </summary>
    Protected Class PropertyConversionResult

      Private _TargetPropertyName As String = String.Empty
      Private _Value As Object = Nothing

      Friend ReadOnly Property TargetPropertyName As String
        Get
          Return _TargetPropertyName
        End Get
      End Property

      Friend ReadOnly Property Value As Object
        Get
          Return _Value
        End Get
      End Property

      Friend Sub New(pTargetPropertyName As String, pValue As Object)
        _TargetPropertyName = pTargetPropertyName
        _Value = pValue
      End Sub

    End Class

#End Region

  End Class

End Namespace
