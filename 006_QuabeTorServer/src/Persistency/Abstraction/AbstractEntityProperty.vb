#Region "Imports directives"
#End Region

Namespace Persistency.Abstraction
  ''' <summary>
  ''' Represents a property of an Entity.
  ''' </summary>
  Friend Class AbstractEntityProperty

    ''' <summary>
    ''' The name of the property.
    ''' </summary>
    Friend ReadOnly Property Name As String = String.Empty

    ''' <summary>
    ''' The value of the property.
    ''' </summary>
    Friend Property Value As Object = Nothing

    ''' <summary>
    ''' Creates a new AbstractEntityProperty instance.
    ''' </summary>
    Friend Sub New(ByVal pName As String)

      Me.Name = pName

    End Sub
    ''' <summary>
    ''' Name is fixed after construction and is the key the owning entity stores it under; Value
    ''' stays writable.
    ''' </summary>
    Friend Sub New(ByVal pName As String, ByVal pValue As Object)

      Me.Name = pName
      Me.Value = pValue

    End Sub

  End Class

End Namespace
