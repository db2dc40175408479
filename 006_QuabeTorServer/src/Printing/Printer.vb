' Describes each installed printer by its name and the names of its paper sources, and looks up a
' live PaperSource for a printer by name. GetInstalledPrinters reuses one PrinterSettings and one
' list for every printer, switching PrinterName so the settings report that printer's sources.
Imports System.Drawing.Printing

Namespace Printing
  Friend Class Printer
    Private _Name As String = String.Empty
    Private _PaperSources As PrinterPaperSource() = Nothing

    Friend ReadOnly Property Name As String
      Get
        Return _Name
      End Get
    End Property

    Friend ReadOnly Property PaperSources As PrinterPaperSource()
      Get
        Return _PaperSources
      End Get
    End Property

    ''' <summary>
    ''' Private, so Printer instances come only from GetInstalledPrinters.
    ''' </summary>
    Private Sub New(pName As String, pPaperSources As PrinterPaperSource())
      _Name = pName
      _PaperSources = pPaperSources
    End Sub

    Friend Shared Function GetInstalledPrinters() As IEnumerable(Of Printer)
      Dim Printers As New List(Of Printer)
      Dim PrinterSettings As New PrinterSettings
      Dim PaperSources As New List(Of PrinterPaperSource)

      For Each PrinterName As String In PrinterSettings.InstalledPrinters
        PrinterSettings.PrinterName = PrinterName
        ' The shared list is emptied for each printer, and ToArray below takes a separate copy, so
        ' each Printer keeps only its own sources.
        PaperSources.Clear()

        For Each PaperSource As PaperSource In PrinterSettings.PaperSources
          PaperSources.Add(New PrinterPaperSource(PaperSource.SourceName))
        Next

        Printers.Add(New Printer(PrinterName, PaperSources.ToArray))
      Next

      Return Printers
    End Function

    Friend Shared Function GetPaperSource(pPrinterName As String, pPaperSourceName As String) As PaperSource
      Dim PrinterSettings As New PrinterSettings
      PrinterSettings.PrinterName = pPrinterName

      For Each PaperSource As PaperSource In PrinterSettings.PaperSources
        ' The first source whose name matches is returned; if none matches, the method throws.
        If PaperSource.SourceName = pPaperSourceName Then
          Return PaperSource
        End If
      Next

      Throw New Exception($"A paper source '{pPaperSourceName}' does not exist for printer '{pPrinterName}'.")
    End Function
  End Class
End Namespace
