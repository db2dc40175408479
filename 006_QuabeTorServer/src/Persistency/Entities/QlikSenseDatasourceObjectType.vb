Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Text

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents an object type inside a Qlik Sense app, which is recognized by matching a
  ''' pattern against the type identifier of generic objects.
  ''' </summary>
  Friend Class QlikSenseDatasourceObjectType
    Inherits DatasourceObjectType

#Region "Public Constructors"

    Public Sub New()

    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' The pattern which the type identifier of a generic object must match.
    ''' </summary>
    <EntityProperty()>
    Friend Property Pattern As String = String.Empty

    ''' <summary>
    ''' Name of the generic object type handled by this object type.
    ''' </summary>
    <EntityProperty()>
    Friend Property GenericObjectTypeName As String = String.Empty

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Determines whether the given type identifier matches the pattern of this object type.
    ''' </summary>
    ''' <param name="pType">The type identifier to match.</param>
    ''' <returns>True if the type identifier matches the pattern, False otherwise.</returns>
    Friend Function Matches(pType As String) As Boolean

      ' Pattern is passed as-is as the regular expression and the type identifier as the input.
      ' The matching rules are those of RegularExpressionSupporter.
      Return RegularExpressionSupporter.Matches(Pattern, pType)

    End Function

#End Region

  End Class
End Namespace
