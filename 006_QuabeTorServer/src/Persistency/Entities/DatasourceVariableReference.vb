' Entity pairing a datasource with a variable name, so other entities can point at one variable of
' that datasource. Without arguments the reference stays empty: Datasource is Nothing and the name
' is an empty string. The second constructor sets both through the properties.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class DatasourceVariableReference
    Inherits ComponentEntity

#Region "Private"
    Private _Datasource As Datasource = Nothing
    Private _VariableName As String = String.Empty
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
    Friend Property VariableName As String
      Get
        Return Me._VariableName
      End Get
      Set(value As String)
        Me._VariableName = value
      End Set
    End Property

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Values go in unchecked; nothing in this class validates either part.
    ''' </summary>
    Friend Sub New(pDatasource As Datasource,
                   pVariableName As String)
      Me.Datasource = pDatasource
      Me.VariableName = pVariableName
    End Sub
#End Region

  End Class
End Namespace
