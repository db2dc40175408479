' Holds the name of one printer paper source, set at construction.
Namespace Printing
  Friend Class PrinterPaperSource
    Friend Property Name As String = String.Empty

    Friend Sub New(pName As String)
      Name = pName
    End Sub
  End Class
End Namespace
