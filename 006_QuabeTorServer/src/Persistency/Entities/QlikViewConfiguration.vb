' Holds the single persisted configuration that lists the supported datasource object types, and
' finds one of them by its numeric type code.
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
  Friend Class QlikViewConfiguration
    Inherits SingletonEntity

#Region "Properties"

    <ChildEntityList()>
    Friend ReadOnly Property SupportedObjectTypes As New EntityList(Of QlikViewDatasourceObjectType)

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns the first stored configuration, or Nothing if none has been persisted.
    ''' </summary>
    Friend Shared Function Read() As QlikViewConfiguration
      Return RuntimeContext.Repository.QueryEntities(Of QlikViewConfiguration)().FirstOrDefault()
    End Function

    ''' <summary>
    ''' Linear scan returning the first match in list order, or Nothing when the code is not listed.
    ''' </summary>
    Friend Function FindObjectType(pQlikViewObjectType As Short) As QlikViewDatasourceObjectType
      For Each lDatasourceObjectType As QlikViewDatasourceObjectType In SupportedObjectTypes
        If lDatasourceObjectType.ObjectType = pQlikViewObjectType Then
          Return lDatasourceObjectType
        End If
      Next
      Return Nothing
    End Function

#End Region

  End Class
End Namespace
