' Writes debugging artifacts (HTML, images, data tables, plain text and an RPC log) into a
' per-runtime folder under the debug directory, and does nothing unless debug mode is enabled.
' Each dump gets its own file whose name starts with a zero-padded precise timestamp, then the
' current task duty id if there is one, then the caller's title; the caller's method adds the
' extension. RPC traffic instead goes into a single shared RPC.txt file. One shared lock
' serializes folder creation and RPC appends.
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Json.Rpc
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Threading

Namespace Debugging
  Friend Class DebuggingContext

#Region "Properties"

    ''' <summary>
    ''' Shared by every caller in the process, so two threads creating folders or appending to
    ''' RPC.txt do not run at the same time.
    ''' </summary>
    Private Shared ReadOnly Property [Lock] As New Lockable

#End Region

#Region "Methods"

    ''' <summary>
    ''' Creates the debug folder, its Dumps subfolder and the subfolder named after the runtime id,
    ''' in that order; existing folders are left as they are.
    ''' </summary>
    Private Shared Sub EnsureDumpDirectory()

      Using [Lock].CreateLock

        ' Check if debug folder exists
        If Not System.IO.Directory.Exists(RuntimeContext.DebugDirectoryPath) Then

          ' Create directory
          System.IO.Directory.CreateDirectory(RuntimeContext.DebugDirectoryPath)

        End If

        ' Check if dumps folder exists
        If Not System.IO.Directory.Exists(RuntimeContext.DebugDirectoryPath & "\Dumps") Then

          ' Create directory
          System.IO.Directory.CreateDirectory(RuntimeContext.DebugDirectoryPath & "\Dumps")

        End If

        ' Check if runtime dumps folder exists
        If Not System.IO.Directory.Exists(RuntimeContext.DebugDirectoryPath & "\Dumps\" & RuntimeContext.Id.ToString) Then

          ' Create directory
          System.IO.Directory.CreateDirectory(RuntimeContext.DebugDirectoryPath & "\Dumps\" & RuntimeContext.Id.ToString)

        End If

      End Using

    End Sub
    ''' <summary>
    ''' Returns an empty string outside a task execution, which makes the file name leave out the
    ''' context segment.
    ''' </summary>
    Private Shared Function GetContext() As String

      ' Check parameters
      If TaskExecutionContext.Current Is Nothing Then Return String.Empty

      ' Return the context
      Return TaskExecutionContext.Current.Duty.Id.ToString

    End Function
    Private Shared Function GetTimestamp() As String
      ' The ticks are written with the invariant culture and left-padded to 18 digits, so every
      ' name prefix has the same length and sorts in time order as text.
      Return Platform.Windows.Win32Supporter.GetPreciseDateTime.Ticks.ToString(Globalization.CultureInfo.InvariantCulture).PadLeft(18, "0"c)
    End Function
    Private Shared Function GetTimestampedPath(pTitle As String) As String
      Dim lContext As String = String.Empty
      lContext = DebuggingContext.GetContext
      ' For example, with context "abc" and title "Page" the result is the Dumps folder, then the
      ' runtime id folder, then "<ticks>_abc_Page"; with no context it is "<ticks>_Page".
      Return RuntimeContext.DebugDirectoryPath & "\Dumps\" & RuntimeContext.Id.ToString & "\" & DebuggingContext.GetTimestamp & "_" & If(lContext = String.Empty, String.Empty, lContext & "_") & pTitle
    End Function


    Friend Shared Sub DumpHtml(pTitle As String, pHtmlCode As String)

      ' Check parameters
      If Not RuntimeContext.IsDebugModeEnabled Then Exit Sub

      ' Save html
      DebuggingContext.EnsureDumpDirectory()
      System.IO.File.WriteAllText(DebuggingContext.GetTimestampedPath(pTitle) & ".htm", pHtmlCode)

    End Sub
    Friend Shared Sub DumpImage(pTitle As String, pImage As System.Drawing.Image)

      ' Check parameters
      If Not RuntimeContext.IsDebugModeEnabled Then Exit Sub
      ' A missing image is skipped silently rather than producing an empty file.
      If pImage Is Nothing Then Exit Sub

      ' Save image
      DebuggingContext.EnsureDumpDirectory()
      pImage.Save(DebuggingContext.GetTimestampedPath(pTitle) & ".png", System.Drawing.Imaging.ImageFormat.Png)

    End Sub
    Friend Shared Sub DumpTable(pTitle As String, pTable As Server.Data.DataTable)

      ' Check parameters
      If Not RuntimeContext.IsDebugModeEnabled Then Exit Sub
      If pTable Is Nothing Then Exit Sub

      ' Save table
      DebuggingContext.EnsureDumpDirectory()
      ' The table renders itself to HTML at the timestamped path.
      pTable.DumpToHtml(DebuggingContext.GetTimestampedPath(pTitle) & ".htm")

    End Sub
    Friend Shared Sub DumpText(pTitle As String, pText As String)

      ' Check parameters
      If Not RuntimeContext.IsDebugModeEnabled Then Exit Sub

      ' Save text
      DebuggingContext.EnsureDumpDirectory()
      System.IO.File.WriteAllText(DebuggingContext.GetTimestampedPath(pTitle) & ".txt", pText)

    End Sub
    ''' <summary>
    ''' Appends one tab-separated line (context padded to 40, operation to 20, URL to 80, then the
    ''' message) to RPC.txt; PadRight never shortens longer values. Message text is produced only
    ''' for JsonNode or JsonRpcMessage, and any other object leaves the column empty.
    ''' </summary>
    Friend Shared Sub DumpRpc(pOperation As String, pUrl As String, pMessage As Object)
      Dim lContext As String = String.Empty
      Dim lMessage As String = String.Empty

      ' Check parameters
      If Not RuntimeContext.IsDebugModeEnabled Then Exit Sub

      ' Get the message
      If pMessage IsNot Nothing AndAlso TypeOf (pMessage) Is Json.JsonNode Then lMessage = CType(pMessage, Json.JsonNode).ToJsonString
      If pMessage IsNot Nothing AndAlso TypeOf (pMessage) Is JsonRpcMessage Then lMessage = CType(pMessage, JsonRpcMessage).ToString

      ' Dump Rpc
      Using [Lock].CreateLock

        ' Dump RPC
        DebuggingContext.EnsureDumpDirectory()
        lContext = DebuggingContext.GetContext
        System.IO.File.AppendAllText(RuntimeContext.DebugDirectoryPath & "\Dumps\" & RuntimeContext.Id.ToString & "\RPC.txt", lContext.PadRight(40) & vbTab & pOperation.PadRight(20) & vbTab & pUrl.PadRight(80) & vbTab & lMessage & System.Environment.NewLine)

      End Using

    End Sub

#End Region

  End Class
End Namespace
