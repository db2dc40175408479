' Represents an expression portion that names a cycle value and renders it as code in the
' bracketed form, with the name persisted as an entity property.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class CycleValueExpressionPortion
    Inherits ExpressionPortion

#Region " Properties "

    Private _ValueName As String
    <EntityProperty()>
    Friend Property ValueName As String
      Get
        Return _ValueName
      End Get
      Set(value As String)
        _ValueName = value
      End Set
    End Property

#End Region

#Region " Constructors "

    Friend Sub New()
      ValueName = String.Empty
    End Sub

    Friend Sub New(pValueName As String)
      ValueName = String.Empty

      Me.ValueName = pValueName
    End Sub

#End Region

#Region " ToCode "

    ''' <summary>
    ''' For ValueName "Total" this returns [CycleValue].[Total], and the empty default gives
    ''' [CycleValue].[].
    ''' </summary>
    Friend Overrides Function ToCode() As String
      Return "[CycleValue].[" & ValueName & "]"
    End Function

#End Region

  End Class
End Namespace
