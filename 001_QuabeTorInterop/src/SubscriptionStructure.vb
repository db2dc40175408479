''' <summary>
''' Abstract workspace entity for a subscription, carrying a name, a user and an execution plan.
''' </summary>
Public MustInherit Class SubscriptionStructure
	Inherits WorkspaceEntityStructure


	<InteropStructureProperty>
	Public Property Name As String = String.Empty

	<InteropStructureProperty>
	Public Property User As UserStructure = Nothing

	<InteropStructureProperty>
	Public Property ExecutionPlan As ExecutionPlanStructure = Nothing


End Class
