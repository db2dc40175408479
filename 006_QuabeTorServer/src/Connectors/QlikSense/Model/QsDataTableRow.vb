' Holds one row's cells exactly as given, so if the sequence is deferred it is evaluated again
' each time Cells is enumerated.
Namespace Connectors.QlikSense.Model

  Friend Class QsDataTableRow

#Region "Instance Variables"

    Private _Cells As IEnumerable(Of QsDataTableCell)

#End Region

#Region "Instance Properties"

    Friend ReadOnly Property Cells As IEnumerable(Of QsDataTableCell)
      Get
        Return _Cells
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New(ByVal pCells As IEnumerable(Of QsDataTableCell))

      _Cells = pCells

    End Sub

#End Region

  End Class

End Namespace
