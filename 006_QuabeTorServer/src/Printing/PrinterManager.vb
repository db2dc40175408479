' Drives a file-writing virtual printer: CreatePrinterRunOnceFile fills a resource template with
' per-job output and status paths and writes it as runonce.ini in the printer's folder under local
' application data, and GetPrintingResult waits for the status file, reads the output bytes and
' deletes both files. The two paths are shared static state set by the first call and read by the
' second, so calls must come in that order. CreatePrinterLock hands out locks from one shared
' Lockable that callers can hold across the pair.
Imports System.IO
Imports System.Threading

Imports QuabeTor.Server.Platform.Windows
Imports QuabeTor.Server.Threading
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Runtime

Namespace Printing
  ''' <summary>
  ''' A PrinterManager class.
  ''' </summary>
  Friend Class PrinterManager
#Region "Private Variables"
    Private Shared m_PrinterOutputFilePath As String = String.Empty
    Private Shared m_PrinterStatusFilePath As String = String.Empty
    Private Shared _PrinterLock As New Lockable
#End Region

#Region "Properties"
    Friend Shared ReadOnly Property PrinterName As String
      Get
        Return "QuabeTorPrinter"
      End Get
    End Property

    Private Shared ReadOnly Property PrinterLock As Lockable
      Get
        Return _PrinterLock
      End Get
    End Property

    Friend Shared Property PrinterOutputFilePath As String
      Get
        Return m_PrinterOutputFilePath
      End Get
      Private Set(value As String)
        m_PrinterOutputFilePath = value
      End Set
    End Property

    Friend Shared Property PrinterStatusFilePath As String
      Get
        Return m_PrinterStatusFilePath
      End Get
      Private Set(value As String)
        m_PrinterStatusFilePath = value
      End Set
    End Property
#End Region

#Region "Methods"
    Friend Shared Sub SetDefaultPrinter(pName As String)
      ' Delegates to the Win32 helper, passing the name unchanged.
      Win32Supporter.SetDefaultPrinterA(pName)
    End Sub

    ''' <summary>
    ''' Every call draws from the same shared Lockable, so all callers contend for one lock.
    ''' </summary>
    Friend Shared Function CreatePrinterLock() As QuabeTor.Server.Threading.Lock
      Return PrinterLock.CreateLock()
    End Function

    Friend Shared Sub CreatePrinterRunOnceFile(pFileType As FileType, pResolution As Integer)
      ' The RunOnce.ini is created in this method.
      Dim RandomGuid As Guid = Guid.NewGuid()
      Dim RunOnceSB As System.Text.StringBuilder = Nothing
      Dim PrinterListDirectory As String = String.Empty

      ' One new GUID per job gives both files the same unique base name: the GUID plus the
      ' extension for pFileType, and the GUID plus .printerstatus.
      PrinterOutputFilePath = RuntimeContext.TemporaryDataDirectoryPath & "\" & RandomGuid.ToString & IoSupporter.GetExtension(pFileType)
      PrinterStatusFilePath = RuntimeContext.TemporaryDataDirectoryPath & "\" & RandomGuid.ToString & ".printerstatus"

      ' The RunOnce.ini is located in %LOCALAPPDATA%\PDF Writer\
      PrinterListDirectory = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\PDF Writer\" & PrinterName

      If Directory.Exists(PrinterListDirectory) = False Then
        Directory.CreateDirectory(PrinterListDirectory)
      End If

      ' The template holds placeholders that the Replace calls below fill with this job's values.
      RunOnceSB = New System.Text.StringBuilder(My.Resources.BaseResources.Printer_RunonceTemplate_ini)

      With RunOnceSB
        .Replace("%%OutputFilePath%%", PrinterOutputFilePath)
        .Replace("%%StatusFilePath%%", PrinterStatusFilePath)
        .Replace("%%Resolution%%", pResolution.ToString)

        ' Only AdobePdfDocument is accepted, mapped to the pdfwrite device; any other type throws
        ' after the paths are set but before runonce.ini is written.
        Select Case pFileType
          Case FileType.AdobePdfDocument
            .Replace("%%Device%%", "pdfwrite")
          Case Else
            Throw New Exception($"The printer does not support file type '{pFileType.ToString}'.")
        End Select
      End With

      File.WriteAllText(PrinterListDirectory & "\runonce.ini", RunOnceSB.ToString)
    End Sub

    Friend Shared Function GetPrintingResult() As Byte()
      Dim PrinterOutput As Byte() = Nothing

      ' Spins without delay or time limit until the status file appears; the status file, not the
      ' output file, marks the job as done.
      Do
      Loop Until File.Exists(PrinterStatusFilePath)

      PrinterOutput = File.ReadAllBytes(PrinterOutputFilePath)

      ' Retries until both deletes succeed, swallowing each exception; if the output was deleted
      ' but the status delete failed, the next pass calls File.Delete on a missing file, which
      ' does not throw.
      Do
        Try
          File.Delete(PrinterOutputFilePath)
          File.Delete(PrinterStatusFilePath)

          Exit Do
        Catch ex As Exception
        End Try
      Loop

      Return PrinterOutput
    End Function
#End Region
  End Class
End Namespace
