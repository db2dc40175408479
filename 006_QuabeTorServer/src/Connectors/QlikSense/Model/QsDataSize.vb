' Records a row count and a column count as a pair. Integer.MinValue is only the field default:
' the sole constructor always overwrites both fields with the values passed.
Namespace Connectors.QlikSense.Model

  Friend Class QsDataSize

#Region "Instance Variables"

    Private _Rows As Integer = Integer.MinValue
    Private _Columns As Integer = Integer.MinValue

#End Region

#Region "Instance Properties"

    Friend ReadOnly Property Rows As Integer
      Get
        Return _Rows
      End Get
    End Property

    Friend ReadOnly Property Columns As Integer
      Get
        Return _Columns
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New(ByVal pRows As Integer, ByVal pColumns As Integer)

      _Rows = pRows
      _Columns = pColumns

    End Sub

#End Region

  End Class
End Namespace
