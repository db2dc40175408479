' Base class for entities that run as steps of a task. Execute first rejects action types the
' current edition does not support. It then appends the subclass's start log entry, runs the
' subclass's ExecuteAction, and appends the finished log entry only when ExecuteAction returns
' True. Either log entry may be Nothing, in which case nothing is logged for it. The custom colour
' and caption values pair with flags, and validation demands a caption only while its flag is set.
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Data

Namespace Persistency.Entities
  Partial Friend MustInherit Class Action
    Inherits ComponentEntity

#Region "Private"
    ''' <summary>
    ''' Each Has… flag decides whether the value beside it counts; the values keep their defaults,
    ''' Color.Empty and an empty string, until set.
    ''' </summary>
    Private _HasCustomColor As Boolean = False
    Private _CustomColor As Drawing.Color = Drawing.Color.Empty
    Private _HasCustomCaption As Boolean = False
    Private _CustomCaption As String = String.Empty
#End Region

#Region "Interface"
    <EntityProperty()>
    Friend Property HasCustomColor As Boolean
      Get
        Return Me._HasCustomColor
      End Get
      Set(value As Boolean)
        Me._HasCustomColor = value
      End Set
    End Property

    <EntityProperty()>
    Friend Property CustomColor As Drawing.Color
      Get
        Return Me._CustomColor
      End Get
      Set(value As Drawing.Color)
        Me._CustomColor = value
      End Set
    End Property

    <EntityProperty()>
    Friend Property HasCustomCaption As Boolean
      Get
        Return Me._HasCustomCaption
      End Get
      Set(value As Boolean)
        Me._HasCustomCaption = value
      End Set
    End Property

    <EntityProperty()>
    Friend Property CustomCaption As String
      Get
        Return Me._CustomCaption
      End Get
      Set(value As String)
        Me._CustomCaption = value
      End Set
    End Property

    Friend MustOverride Function GetFormattedActionCaption() As Localization.LocalizableString

    Friend Overridable Sub Execute()
      Dim ExecutionLogEntry As ExecutionLogEntry = Nothing

      ' The edition check runs before anything is logged, so an unsupported action leaves no entry
      ' in the task log.
      If Not (EditionSupporter.SupportsEntity(Me)) Then Throw New Exception($"The current edition does not support actions of type '{Me.GetType.Name}'.")

      ' Needs a current task execution context; both log entries go to that context's log.
      With TaskExecutionContext.Current
        ExecutionLogEntry = Me.CreateStartExecutionLogEntry
        If ExecutionLogEntry IsNot Nothing Then .Log.AppendEntry(ExecutionLogEntry, False)

        ' If ExecuteAction returns False or throws, only the start entry is in the log and the
        ' finished entry is never created.
        If Me.ExecuteAction Then
          ExecutionLogEntry = Me.CreateFinishedExecutionLogEntry
          If ExecutionLogEntry IsNot Nothing Then .Log.AppendEntry(ExecutionLogEntry, False)
        End If
      End With
    End Sub
#End Region

#Region "Overrides"
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)
      ' VB string equality treats Nothing as equal to String.Empty, so a Nothing caption is also
      ' rejected; an empty caption with the flag off is valid.
      If Me.HasCustomCaption AndAlso Me.CustomCaption = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.CustomCaption)))
    End Sub
#End Region

#Region "Abstracts"
    ''' <summary>
    ''' The returned Boolean only decides whether Execute writes the finished log entry.
    ''' </summary>
    Friend MustOverride Function ExecuteAction() As Boolean
    Protected MustOverride Function CreateStartExecutionLogEntry() As ExecutionLogEntry
    Protected MustOverride Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
#End Region

  End Class
End Namespace
