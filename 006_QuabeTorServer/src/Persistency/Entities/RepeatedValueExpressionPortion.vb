' Holds the name of a repeated value used inside an expression and turns it into bracketed code
' text.
Namespace Persistency.Entities
  ''' <exclude />
  Friend Class RepeatedValueExpressionPortion
    Inherits ExpressionPortion

#Region "Instance Members"
    Private _ValueName As String

    ''' <exclude />
    <Model.EntityProperty()>
    Friend Property ValueName As String
      Get
        Return _ValueName
      End Get
      Set(ByVal pValueName As String)
        _ValueName = pValueName
      End Set
    End Property
#End Region

#Region "Instance Constructors/Destructors"
    Friend Sub New()
      MyBase.New()

      Me.ValueName = String.Empty
    End Sub

    Friend Sub New(ByVal pValueName As String)
      MyBase.New()

      Me.ValueName = String.Empty
      Me.ValueName = pValueName
    End Sub
#End Region

#Region "Instance Methods"
    Friend Overrides Function ToCode() As String
      ' Both parts are wrapped in brackets exactly as stored, so ValueName "Price" yields
      ' [RepeatedValue].[Price].
      Return "[RepeatedValue].[" & Me.ValueName & "]"
    End Function
#End Region
  End Class
End Namespace
