' Defines an abstract unit of work that pairs a task and its evaluated parameter values with a
' planned UTC run time and a continuation state, plus a record tying such a duty to its execution
' log and start time. Subclasses supply the owner, the associated user, whether an additional
' executor is used, and optionally a job number. Access checks go through the owner returned by
' the subclass. All state is set by the constructors and exposed read-only.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Security

Namespace Execution

  ''' <summary>
  '''   An object used to represent a duty to be executed.
  ''' </summary>
  Friend MustInherit Class ExecutionDuty
    Inherits BaseObject

    ''' <summary>
    ''' Byte-backed state kept with each duty and read through ContinuationType; nothing in this
    ''' class branches on it.
    ''' </summary>
    Friend Enum ExecutionDutyContinuationType As Byte
      Execute
      Skipped
      [Exception]
    End Enum

    ''' <summary>
    ''' Generated per instance at construction, so each duty gets a fresh identity that no
    ''' constructor argument can set.
    ''' </summary>
    Private _Id As Guid = Guid.NewGuid
    Private _Task As Task = Nothing
    Private _TaskParameterValues As IEnumerable(Of EvaluatedParameterValue) = Nothing
    ''' <summary>
    ''' The MaxValue default never survives, because the only constructor overwrites it.
    ''' </summary>
    Private _PlannedExecutionDateTimeUtc As DateTime = DateTime.MaxValue
    Private _ContinuationType As ExecutionDutyContinuationType = ExecutionDutyContinuationType.Execute
    Private _Exception As Exception = Nothing

    Friend MustOverride Function GetOwner() As User
    Friend MustOverride Function GetAssociatedUser() As User

    Friend ReadOnly Property Id As Guid
      Get
        Return Me._Id
      End Get
    End Property

    Friend ReadOnly Property Task As Task
      Get
        Return Me._Task
      End Get
    End Property
    Friend ReadOnly Property TaskParameterValues As IEnumerable(Of EvaluatedParameterValue)
      Get
        Return Me._TaskParameterValues
      End Get
    End Property

    Friend ReadOnly Property HasJobNumber As Boolean
      Get
        ' Short.MinValue acts as the "no job number" marker. The base JobNumber returns it, so
        ' this is False unless a subclass overrides JobNumber; an override returning 5 makes it
        ' True.
        If (Me.JobNumber = Short.MinValue) Then Return False
        Return True
      End Get
    End Property
    Friend Overridable ReadOnly Property JobNumber As Int16
      Get
        Return Short.MinValue
      End Get
    End Property

    Friend ReadOnly Property PlannedExecutionDateTimeUtc As DateTime
      Get
        Return Me._PlannedExecutionDateTimeUtc
      End Get
    End Property
    Friend ReadOnly Property ContinuationType As ExecutionDutyContinuationType
      Get
        Return Me._ContinuationType
      End Get
    End Property
    Friend ReadOnly Property Exception As Exception
      Get
        Return Me._Exception
      End Get
    End Property

    Friend MustOverride ReadOnly Property UsesAdditionalExecutor As Boolean

    Friend Sub New(pTask As Task, pTaskParameterValues As IEnumerable(Of EvaluatedParameterValue), pPlannedExecutionDateTimeUtc As DateTime, pContinuationType As ExecutionDutyContinuationType, Optional pException As Exception = Nothing)
      Me._Task = pTask
      Me._TaskParameterValues = pTaskParameterValues
      Me._PlannedExecutionDateTimeUtc = pPlannedExecutionDateTimeUtc
      Me._ContinuationType = pContinuationType
      Me._Exception = pException
    End Sub

    ''' <summary>
    ''' The administrator check runs first, so an administrator is granted access even when GetOwner
    ''' returns Nothing. Otherwise a missing owner denies access, and access is granted only when
    ''' the owner's Id equals the caller's Id.
    ''' </summary>
    Friend Function HasAccess(pUser As User) As Boolean
      Dim lDutyUser As User = Me.GetOwner()
      If (pUser.Type = (UserType.Administrator)) Then
        Return True
      ElseIf (lDutyUser Is Nothing) Then
        Return False
      ElseIf (lDutyUser.Id = pUser.Id) Then
        Return True
      Else
        Return False
      End If
    End Function

  End Class

  ''' <summary>
  '''   An object used to represent the status of an execution that is set to be executed.
  ''' </summary>
  Friend Class ExecutionDutyStatus

    Private _Duty As ExecutionDuty = Nothing
    Private _Log As ExecutionLog = Nothing
    ''' <summary>
    ''' The MaxValue default is always replaced by the constructor's argument.
    ''' </summary>
    Private _StartDateTimeUtc As DateTime = DateTime.MaxValue

    Friend ReadOnly Property Duty As ExecutionDuty
      Get
        Return Me._Duty
      End Get
    End Property
    Friend ReadOnly Property Log As ExecutionLog
      Get
        Return Me._Log
      End Get
    End Property
    Friend ReadOnly Property StartDateTimeUtc As DateTime
      Get
        Return Me._StartDateTimeUtc
      End Get
    End Property


    Friend Sub New(pDuty As ExecutionDuty, pLog As ExecutionLog, pStartDateTimeUtc As DateTime)
      Me._Duty = pDuty
      Me._Log = pLog
      Me._StartDateTimeUtc = pStartDateTimeUtc
    End Sub

  End Class

End Namespace
