' Stand-in for the licensing and logging members of the paid FTP/SFTP/zip library that the server
' calls (the library itself is not to be used here). Keys are kept as they are given; nothing here
' checks them, since the work is handed on to FluentFTP, SSH.NET and SharpZipLib.
Namespace Rebex

  Public NotInheritable Class Licensing

    Private Sub New()
    End Sub

    ''' <summary>The licence keys handed in by the server at start.</summary>
    Public Shared ReadOnly Property Keys As New List(Of String)

  End Class

  Public Enum LogLevel
    Debug = 10
    Info = 30
    [Error] = 50
    Off = 100
  End Enum

  ''' <summary>
  ''' A log writer that the FTP and SFTP sessions write their traffic to; messages below Level are
  ''' dropped.
  ''' </summary>
  Public MustInherit Class LogWriterBase

    Public Property Level As LogLevel = LogLevel.Info

    Public Sub Write(pLevel As LogLevel, pMessage As String)
      If pLevel >= Level AndAlso Level <> LogLevel.Off Then
        WriteMessage(pMessage)
      End If
    End Sub

    Protected MustOverride Sub WriteMessage(pMessage As String)

  End Class

End Namespace
