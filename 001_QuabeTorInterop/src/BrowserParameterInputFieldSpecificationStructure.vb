''' <summary>
''' Parameter input field specification that adds nothing to its expression-source base.
''' </summary>
Public Class BrowserParameterInputFieldSpecificationStructure
    Inherits ExpressionSourceParameterInputFieldSpecificationStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region
End Class
