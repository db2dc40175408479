Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

''' <summary>
''' Represents an expression portion that refers to a report parameter.
''' </summary>
Friend Class ReportParameterExpressionPortion
    Inherits ExpressionPortion

#Region "Properties"
    Private _ParameterName As String = String.Empty

    ''' <summary>
    ''' Leaves ParameterName as an empty string.
    ''' </summary>
    Friend Sub New()

    End Sub

    Friend Sub New(pParameterName As String)
        ParameterName = pParameterName
    End Sub

    ''' <summary>
    ''' The name of a parameter.
    ''' </summary>
    <EntityProperty>
    Friend Property ParameterName As String
        Get
            Return _ParameterName
        End Get
        Set
            _ParameterName = Value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Converts this expression portion to its code representation.
    ''' </summary>
    Friend Overrides Function ToCode() As String
        ' The name is inserted between brackets exactly as stored. For example, Year gives
        ' [ReportParameter].[Year].
        Return $"[ReportParameter].[{ParameterName}]"
    End Function
#End Region

End Class
End Namespace
