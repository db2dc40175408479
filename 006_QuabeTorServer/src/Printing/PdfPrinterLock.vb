Imports QuabeTor.Server.Threading

Namespace Printing
  ''' <summary>
  ''' A class used for providing the locking mechanism when using the PDF printer.
  ''' </summary>
  Friend Class PdfPrinterLock
#Region "Private Fields"
    ''' <summary>
    ''' Shared, so every PdfPrinterLock instance contends for this one Lockable.
    ''' </summary>
    Private Shared _Lock As New Lockable
#End Region

#Region "Constructors"
    Friend Sub New()
      Lock.CreateLock()
    End Sub
#End Region

#Region "Properties"
    Private Shared ReadOnly Property Lock As Lockable
      Get
        Return _Lock
      End Get
    End Property
#End Region
  End Class
End Namespace
