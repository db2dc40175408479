Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

''' <summary>
''' Represents a group of report elements.
''' </summary>
Friend Class ReportElementGroup
    Inherits ComponentEntity

#Region "Properties"
    Private _Name As String = String.Empty
    Private _Condition As Expression = Nothing
    ''' <summary>
    ''' Both child lists are created once and exposed read-only, so callers change their contents
    ''' rather than replacing them.
    ''' </summary>
    Private _PreparationActions As New EntityList(Of Action)
    Private _Elements As New EntityList(Of ReportElement)

    ''' <summary>
    ''' The name of the group.
    ''' </summary>
    <EntityProperty>
    Friend Property Name As String
        Get
            Return _Name
        End Get
        Set
            _Name = Value
        End Set
    End Property

    ''' <summary>
    ''' The condition determining whether this group should be evaluated or not (if the condition is NULL, it means that the group will be always evaluated).
    ''' </summary>
    <EntityProperty>
    Friend Property Condition As Expression
        Get
            Return _Condition
        End Get
        Set
            _Condition = Value
        End Set
    End Property

    ''' <summary>
    ''' The list of actions that will be executed before this group is evaluated.
    ''' </summary>
    <ChildEntityList>
    Friend ReadOnly Property PreparationActions As EntityList(Of Action)
        Get
            Return _PreparationActions
        End Get
    End Property

    ''' <summary>
    ''' The list of elements.
    ''' </summary>
    <ChildEntityList>
    Friend ReadOnly Property Elements As EntityList(Of ReportElement)
        Get
            Return _Elements
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Gets a caption of this entity formatted using formatting attributes of its members.
    ''' </summary>
    Friend Overrides Function GetCaption() As LocalizableString
        ' Name defaults to an empty string, so a group that was never named still yields a
        ' caption.
        Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType()), Name)
    End Function

    ''' <summary>
    ''' Evaluates the condition of this element group and returns a value indicating whether this element group should be evaluated or not.
    ''' </summary>
    Friend Function EvaluateCondition() As Boolean
        ' A group with no condition is always evaluated. Otherwise the result comes from the
        ' current task execution context.
        If Condition Is Nothing Then
            Return True
        Else
            Return Execution.TaskExecutionContext.Current.EvaluateCondition(Condition)
        End If
    End Function
#End Region

End Class
End Namespace
