Imports QuabeTor.Server.Threading

Namespace Printing
  ''' <summary>
  ''' A class used for providing the locking mechanism when using the PDF printer.
  ''' </summary>
  Friend Class PdfPrinterLock
    Implements IDisposable

#Region "Private Fields"
    ''' <summary>
    ''' Shared, so every PdfPrinterLock instance contends for this one Lockable.
    ''' </summary>
    Private Shared _Lock As New Lockable

    ''' <summary>
    ''' The lock taken by this instance, held until it is disposed.
    ''' </summary>
    Private ReadOnly _Handle As IDisposable
#End Region

#Region "Constructors"
    Friend Sub New()
      _Handle = Lock.CreateLock()
    End Sub

    Private Sub Dispose() Implements IDisposable.Dispose
      _Handle.Dispose()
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
