Imports QuabeTor.Server.Compilers
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Data.Notification
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents the action for setting variable values in the datasource.
  ''' </summary>
  <[Action]()>
  Friend Class SetDatasourceVariablesAction
    Inherits Action
#Region "CONSTUCTORS"
    ''' <summary>
    ''' Creates new action.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

#Region "PROPERTIES"
    ''' <summary>
    ''' Gets or sets the datasource.
    ''' </summary>
    <EntityProperty()>
    Friend Property Datasource As Datasource = Nothing

    ''' <summary>
    ''' Gets or sets the variable values.
    ''' </summary>
    <EntityProperty()>
    Friend Property VariableValues As JsonObject = Nothing

    ''' <summary>
    ''' Gets or sets the additional information that should be added in execution log entry finishing the execution of the action.
    ''' </summary>
    Private Property CachedExecutionLogEntryAdditionalInformation As String
      Get
        ' Kept in the current TaskExecutionContext under the same key that ActivateCultureAction
        ' uses. The value read is whatever was last written there in this context.
        Return TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation")
      End Get
      Set(value As String)
        TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
      End Set
    End Property
#End Region

#Region "METHODS"
    ''' <summary>
    ''' Gets formatted caption for action.
    ''' </summary>
    ''' <returns>Caption.</returns>
    Friend Overrides Function GetFormattedActionCaption() As LocalizableString
      ' Datasource.Name is read directly, so Datasource must be set.
      Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType(), "Action"), Me.Datasource.Name)
    End Function

    ''' <summary>
    ''' Executes the action.
    ''' </summary>
    ''' <returns>Flag indicating if the execution was successful.</returns>
    Friend Overrides Function ExecuteAction() As Boolean
      Dim lVariableValueText As String = String.Empty
      Dim lTaskExecutionContext As TaskExecutionContext = TaskExecutionContext.Current

      '  ---------------------------------------------------------------------------------------------------------------------------------------------------------

      Me.CachedExecutionLogEntryAdditionalInformation = "VALUE:"

      ' Each property name is a variable name, and its value is an object with qIsNumeric, qText
      ' and qNumber. VariableValues must be set. An empty object sets nothing and logs only
      ' "VALUE:".
      For Each lVariableValue As JsonProperty In VariableValues.GetProperties
        ' The connector is requested from the context again for every variable.
        With lTaskExecutionContext.GetDatasourceConnector(Datasource)
          ' A missing qIsNumeric counts as False, so the variable is set as plain text.
          If lVariableValue.Value.GetBoolean("qIsNumeric", False) Then
            ' Numeric variables get a Dual that holds both forms, e.g. qText "1.5" with qNumber
            ' 1.5. Missing fields default to "" and 0.
            Call .SetVariableValue(lVariableValue.Name, New ExpressionCompilerTypeProvider.Dual(lVariableValue.Value.GetString("qText", ""), lVariableValue.Value.GetDouble("qNumber", 0)))
          Else
            ' For text variables only qText is sent, and qNumber is ignored.
            Call .SetVariableValue(lVariableValue.Name, lVariableValue.Value.GetString("qText", ""))
          End If

          ' Appends a line such as "Region: Value 'North' (0)". The number is shown even for text
          ' variables, and the Double is turned into text with the current culture.
          Me.CachedExecutionLogEntryAdditionalInformation = Me.CachedExecutionLogEntryAdditionalInformation & Environment.NewLine & lVariableValue.Name & ": Value '" & lVariableValue.Value.GetString("qText", "") & "' (" & lVariableValue.Value.GetDouble("qNumber", 0) & ")"
        End With
      Next

      '  ---------------------------------------------------------------------------------------------------------------------------------------------------------

      Return True
    End Function

    ''' <summary>
    ''' Creates the start execution log entry.
    ''' </summary>
    ''' <returns>Start execution log entry.</returns>
    Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
      ' The datasource name is the only argument for the message placeholder.
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.SettingVariableValuesInDatasource.Message@]", {Me.Datasource.Name})
    End Function

    ''' <summary>
    ''' Creates the finished execution log entry.
    ''' </summary>
    ''' <returns>Finished execution log entry.</returns>
    Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
      Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, NotificationType.Information, "[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedSettingVariableValuesInDatasource.Message@]", {}, Me.CachedExecutionLogEntryAdditionalInformation)
    End Function
#End Region
  End Class
End Namespace
