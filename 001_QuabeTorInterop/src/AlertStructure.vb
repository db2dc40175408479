''' <summary>
''' SilencePeriod defaults to seven days. LastExecutionDateTimeUtc is a value type and starts at
''' DateTime.MaxValue rather than a null value; adding any positive span to it throws
''' ArgumentOutOfRangeException. CycleFieldName is set independently of the CycleOverField flag.
''' Filters is read-only and starts empty.
''' </summary>
Public Class AlertStructure
    Inherits WorkspaceEntityStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The name.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Name As String = String.Empty
    ''' <summary>
    ''' The user.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property User As UserStructure = Nothing
    ''' <summary>
    ''' The datasource.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Datasource As DatasourceStructure = Nothing
    ''' <summary>
    ''' Flag that indicates if the alert cycles over a field.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property CycleOverField As Boolean = False
    ''' <summary>
    ''' The name of the field to cycle over.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property CycleFieldName As String = String.Empty
    ''' <summary>
    ''' The condition code.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property ConditionCode As String = String.Empty
    ''' <summary>
    ''' The execution plan.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property ExecutionPlan As ExecutionPlanStructure = Nothing
    ''' <summary>
    ''' The silence period.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property SilencePeriod As TimeSpan = TimeSpan.FromDays(7)
    ''' <summary>
    ''' The date and time (UTC) of the last execution.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property LastExecutionDateTimeUtc As DateTime = DateTime.MaxValue
    ''' <summary>
    ''' The filters.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public ReadOnly Property Filters As New InteropStructureCollection(Of FilterStructure)
#End Region
End Class
