' Datasource object type carrying a numeric ObjectType code, matched by FindObjectType; new
' instances start at Short.MinValue.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class QlikViewDatasourceObjectType
    Inherits DatasourceObjectType

#Region "Constructors"

    Public Sub New()
      Me.ObjectType = Short.MinValue
    End Sub

#End Region

#Region "Properties"

    <EntityProperty()>
    Friend Property ObjectType As Int16

#End Region

  End Class
End Namespace
