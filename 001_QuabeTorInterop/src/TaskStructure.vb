''' <summary>
''' Named workspace task with a description, timeout, last execution time in UTC, and fixed
''' collections of parameters and execution plans.
''' </summary>
Public Class TaskStructure
	Inherits WorkspaceEntityStructure

	<InteropStructureProperty>
	Public Property Name As String = String.Empty

	<InteropStructureProperty>
	Public Property Description As String = String.Empty

	''' <summary>
	''' Defaults to TimeSpan.MinValue, a negative span rather than TimeSpan.Zero; likewise the last
	''' execution time below defaults to Date.MaxValue.
	''' </summary>
	<InteropStructureProperty>
	Public Property Timeout As TimeSpan = TimeSpan.MinValue

	<InteropStructureProperty>
	Public Property LastExecutionDateTimeUtc As Date = Date.MaxValue


	<InteropStructureProperty>
	Public ReadOnly Property Parameters As New InteropStructureCollection(Of ParameterStructure)

	<InteropStructureProperty>
	Public ReadOnly Property ExecutionPlans As New InteropStructureCollection(Of ExecutionPlanStructure)


End Class
