''' <summary>
''' What the designer sends to check the syntax of an expression with the report's modules.
''' </summary>
Public Class ExpressionSyntaxValidationRequest
    Inherits InteropStructure

    <InteropStructureProperty(False)> Public Property Expression As ExpressionStructure = Nothing
    <InteropStructureProperty(False)> Public ReadOnly Property LocalModules As New InteropStructureCollection(Of LocalModuleStructure)
    <InteropStructureProperty(False)> Public ReadOnly Property GlobalModules As New InteropStructureCollection(Of GlobalModuleStructure)

End Class

''' <summary>
''' The server's answer: on failure the modules' code with the error messages and their lines.
''' </summary>
Public Class ExpressionSyntaxValidationResponse
    Inherits InteropStructure

    <InteropStructureProperty(False)> Public Property Success As Boolean = False
    <InteropStructureProperty(False)> Public Property ModulesCode As String = String.Empty
    <InteropStructureProperty(False)> Public Property ErrorMessages As String() = Nothing
    <InteropStructureProperty(False)> Public Property ErrorMessageLineNumbers As Integer() = Nothing

End Class

Public Class DoubleStructure
    Inherits InteropStructure

    <InteropStructureProperty(False)> Public Property Value As Double = 0

    Public Sub New()
    End Sub

    Public Sub New(pValue As Double)
        Me.Value = pValue
    End Sub

End Class

''' <summary>
''' A deployment result whose notifications are already localized.
''' </summary>
Public Class LocalizedDeploymentResultStructure
    Inherits InteropStructure

    <InteropStructureProperty(False)> Public Property Type As DeploymentResultType = DeploymentResultType.Success
    <InteropStructureProperty(False)> Public ReadOnly Property Notifications As New InteropStructureCollection(Of LocalizedNotificationStructure)

End Class
