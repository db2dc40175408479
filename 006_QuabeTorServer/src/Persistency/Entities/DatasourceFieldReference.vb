' Entity pairing a datasource with a field name, so other entities can point at one field of that
' datasource. The parameterless constructor leaves Datasource as Nothing and FieldName empty. The
' other constructor fills both through the properties.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  <Entity(True, False)>
  Friend Class DatasourceFieldReference
    Inherits ComponentEntity

#Region "Private"
    Private _Datasource As Datasource = Nothing
    ''' <summary>
    ''' Defaults to an empty string rather than Nothing.
    ''' </summary>
    Private _FieldName As String = String.Empty
#End Region

#Region "Interface"
    <EntityProperty()>
    Friend Property Datasource As Datasource
      Get
        Return Me._Datasource
      End Get
      Set(value As Datasource)
        Me._Datasource = value
      End Set
    End Property
    <EntityProperty()>
    Friend Property FieldName As String
      Get
        Return Me._FieldName
      End Get
      Set(value As String)
        Me._FieldName = value
      End Set
    End Property

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Assigns through the properties without checks, so a Nothing datasource or an empty name is
    ''' accepted.
    ''' </summary>
    Friend Sub New(pDatasource As Datasource,
                     pFieldName As String)
      Me.Datasource = pDatasource
      Me.FieldName = pFieldName
    End Sub
#End Region

  End Class
End Namespace
