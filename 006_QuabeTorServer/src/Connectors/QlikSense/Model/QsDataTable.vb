' Wraps a list of data rows without copying it, so changes to the caller's list show through Rows,
' and Rows itself can be modified.
Namespace Connectors.QlikSense.Model

  Friend Class QsDataTable

#Region "Instance Variables"

    Private _Rows As List(Of QsDataTableRow) = Nothing

#End Region

#Region "Instance Properties"

    Friend ReadOnly Property Rows As List(Of QsDataTableRow)
      Get
        Return _Rows
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New(ByVal pRows As List(Of QsDataTableRow))

      _Rows = pRows

    End Sub

#End Region

  End Class

End Namespace
