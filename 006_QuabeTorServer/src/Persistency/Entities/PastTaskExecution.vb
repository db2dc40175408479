' Base record for a finished execution: its result, UTC start and end times, log, optional job
' number, the linked user, task, report and datasource, and a version caption. Derived classes set
' the links, and the linked entities are indexed and marked for cascaded deletion. OnBeforePersist
' overwrites MadVersion with the current runtime caption each time it runs, so an override should
' call the base first, as the requested-execution subclass does.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
    Friend MustInherit Class PastTaskExecution
        Inherits WorkspaceEntity

        ''' <summary>
        ''' Short.MinValue is the sentinel for "no job number" that HasJobNumber tests, so a real
        ''' job number cannot be Short.MinValue.
        ''' </summary>
        <EntityProperty()>
        Friend Property JobNumber As Short = Short.MinValue

        <EntityProperty(EntityPropertyFeature.Indexed)>
        Friend Property Result As PastTaskExecutionResult = PastTaskExecutionResult.Success

        ''' <summary>
        ''' Both times default to Date.MaxValue. Duration is therefore zero until both are set, and
        ''' it is a very large positive span if only the start has been set.
        ''' </summary>
        <EntityProperty(EntityPropertyFeature.Indexed)>
        Friend Property StartDateTimeUtc As DateTime = Date.MaxValue

        <EntityProperty(EntityPropertyFeature.Indexed)>
        Friend Property EndDateTimeUtc As DateTime = Date.MaxValue

        <EntityProperty()>
        Friend Property Log As ExecutionLog = Nothing

        <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
        Friend Property User As User = Nothing

        <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
        Friend Property Task As Task = Nothing

        <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
        Friend Property Report As Report = Nothing

        <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
        Friend Property Datasource As Datasource = Nothing

        <EntityProperty()>
        Friend Property MadVersion As String = String.Empty

        Friend ReadOnly Property HasJobNumber As Boolean
            Get
                Return If(Me.JobNumber = Short.MinValue, False, True)
            End Get
        End Property

        Friend ReadOnly Property Duration As TimeSpan
            Get
                ' Computed as end minus start. For example, a start of 10:00:00 and an end of
                ' 10:02:30 give 00:02:30, and a start later than the end gives a negative span.
                Return Me.EndDateTimeUtc.Subtract(Me.StartDateTimeUtc)
            End Get
        End Property

        Protected Overrides Sub OnBeforePersist()
            MyBase.OnBeforePersist()

            ' Set on every persist, so the caption reflects the runtime that last saved the
            ' record.
            MadVersion = RuntimeContext.VersionCaption
        End Sub

        ''' <summary>
        ''' Stored as a Byte with fixed values, so renumbering the members would change the meaning
        ''' of results already persisted.
        ''' </summary>
        Friend Enum PastTaskExecutionResult As Byte
            Success = 0
            Skipped = 1
            Aborted = 2
            Failed = 3
        End Enum

    End Class
End Namespace
