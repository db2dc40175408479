' Two entity types extend the shared parameter input field base, and each adds one property marked
' with EntityProperty; their constructors only call the base constructor.
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  Friend Class ExpressionSourceParameterInputFieldSpecification
    Inherits ParameterInputFieldSpecification


#Region "Construction"

    Public Sub New()

      MyBase.New()

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Starts as Nothing, so code reading a new instance must handle a missing source.
    ''' </summary>
    <EntityProperty>
    Friend Property Source As ExpressionSource = Nothing

#End Region

  End Class

  Friend Class DateTimeParameterInputFieldSpecification
    Inherits ParameterInputFieldSpecification


#Region "Construction"

    Public Sub New()

      MyBase.New()

    End Sub

#End Region

#Region "Properties"

    <EntityProperty>
    Friend Property AllowToSpecifyTime As Boolean = False

#End Region

  End Class
End Namespace
