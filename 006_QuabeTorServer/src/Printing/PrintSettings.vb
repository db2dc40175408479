' Holds a target printer name, a paper-source choice and a page range, and turns them into
' settings for either System.Drawing printing or Aspose.Pdf printing. Both conversion methods
' build a new settings object, copy the printer name and map the range type in the same way,
' copying page numbers only for a page range.
Namespace Printing
  Friend Class PrintSettings
#Region "Private Variables"
    Private _PrinterName As String
    Private _UseCustomPaperSource As Boolean
    Private _PaperSourceName As String
    Private _RangeType As PrintRangeType
    Private _FromPageNumber As Integer
    Private _ToPageNumber As Integer
#End Region

#Region "Constructors"
    Public Sub New()
      PrinterName = String.Empty
      UseCustomPaperSource = False
      PaperSourceName = String.Empty
      RangeType = PrintRangeType.AllPages
      ' Integer.MinValue marks the page numbers as not set; since they are copied only when
      ' RangeType is PageRange, a caller choosing PageRange should set both, e.g. From 2 and To 5
      ' for pages 2 through 5.
      FromPageNumber = Integer.MinValue
      ToPageNumber = Integer.MinValue
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets or sets the name of the printer.
    ''' </summary>
    Friend Property PrinterName As String
      Get
        Return _PrinterName
      End Get
      Set(value As String)
        _PrinterName = value
      End Set
    End Property

    Friend Property UseCustomPaperSource As Boolean
      Get
        Return _UseCustomPaperSource
      End Get
      Set(value As Boolean)
        _UseCustomPaperSource = value
      End Set
    End Property

    Friend Property PaperSourceName As String
      Get
        Return _PaperSourceName
      End Get
      Set(value As String)
        _PaperSourceName = value
      End Set
    End Property

    Friend Property RangeType As PrintRangeType
      Get
        Return _RangeType
      End Get
      Set(value As PrintRangeType)
        _RangeType = value
      End Set
    End Property

    Friend Property FromPageNumber As Integer
      Get
        Return _FromPageNumber
      End Get
      Set(value As Integer)
        _FromPageNumber = value
      End Set
    End Property

    Friend Property ToPageNumber As Integer
      Get
        Return _ToPageNumber
      End Get
      Set(value As Integer)
        _ToPageNumber = value
      End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Builds a fresh System.Drawing PrinterSettings on each call, so changes made to the result do
    ''' not flow back into this object.
    ''' </summary>
    Friend Function ToPrinterSettings() As System.Drawing.Printing.PrinterSettings
      Dim PrinterSettings As New System.Drawing.Printing.PrinterSettings

      With PrinterSettings
        .PrinterName = PrinterName

        ' There is no Case Else, so a RangeType other than these two leaves the new settings with
        ' their default PrintRange and page numbers.
        Select Case RangeType
          Case PrintRangeType.AllPages
            .PrintRange = System.Drawing.Printing.PrintRange.AllPages
          Case PrintRangeType.PageRange
            .PrintRange = System.Drawing.Printing.PrintRange.SomePages
            .FromPage = FromPageNumber
            .ToPage = ToPageNumber
        End Select
      End With

      Return PrinterSettings
    End Function

    ''' <summary>
    ''' Same mapping as ToPrinterSettings but for Aspose.Pdf, so a change to range handling in one
    ''' method needs the same change in the other.
    ''' </summary>
    Friend Function ToAsposePdfPrinterSettings() As Aspose.Pdf.Printing.PrinterSettings
      Dim PrinterSettings As New Aspose.Pdf.Printing.PrinterSettings

      With PrinterSettings
        .PrinterName = PrinterName

        Select Case RangeType
          Case PrintRangeType.AllPages
            .PrintRange = Aspose.Pdf.Printing.PrintRange.AllPages
          Case PrintRangeType.PageRange
            .PrintRange = Aspose.Pdf.Printing.PrintRange.SomePages
            .FromPage = FromPageNumber
            .ToPage = ToPageNumber
        End Select
      End With

      Return PrinterSettings
    End Function
#End Region
  End Class
End Namespace
