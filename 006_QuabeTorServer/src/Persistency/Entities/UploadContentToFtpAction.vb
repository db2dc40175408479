' Uploads an action's content to a remote server over FTP or SFTP using the Rebex client
' libraries. ExecuteAction evaluates the remote path, names the file or files and hands them to
' UploadToFtp. UploadToFtp wraps one nested FtpClient in a Using block and calls it in order:
' connect, authenticate, then upload each file. FtpClient keeps a log of server responses and a
' list of uploaded paths. The list is stored in the current task execution context so the
' finishing log entry can report it.
Imports System.Text
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Debugging
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Web
Imports Rebex
Imports Rebex.Net

Namespace Persistency.Entities
	<Execution.Action(New Execution.ActionHierarchyType() {Execution.ActionHierarchyType.FullActionHierarchy})>
	Friend Class UploadContentToFtpAction
		Inherits Action

		Friend Enum UploadContentToFtpActionAuthenticationType As Byte
			Anonymous
			UsernamePassword
		End Enum

		Private Class RebexLogWriter
			Inherits LogWriterBase

			''' <summary>
			''' One shared writer serves every RebexLogWriter instance, so all detailed protocol
			''' messages end up in the same "FtpDetail" log.
			''' </summary>
			Friend Shared ReadOnly Property LogWriter As RawLogWriter = New RawLogWriter("FtpDetail")

			Friend Sub New()
				' Rebex passes messages at Info level and above to WriteMessage, which writes them
				' out at debug level.
				Level = LogLevel.Info
			End Sub

			Protected Overrides Sub WriteMessage(pMessage As String)
				LogWriter.WriteDebug(pMessage)
			End Sub
		End Class

		''' <summary>
		''' Holds exactly one of FtpSession or SftpClient, chosen by Protocol; each method switches
		''' on Protocol to reach the live one.
		''' </summary>
		Private Class FtpClient
			Implements IDisposable

			Private ReadOnly Property Protocol As WebProtocol = WebProtocol.Ftp
			Private ReadOnly Property FtpSession As Rebex.Net.Ftp = Nothing
			Private ReadOnly Property SftpClient As Sftp = Nothing
			''' <summary>
			''' Gathers every non-empty server response; the text is written to the debugging dump
			''' when the client is disposed.
			''' </summary>
			Private ReadOnly Property FtpLogBuilder As New StringBuilder
			''' <summary>
			''' Starts with a header line, and each successful upload adds its path, giving the text
			''' returned by GetLogEntryInformation.
			''' </summary>
			Private ReadOnly Property LogEntryInformationBuilder As New StringBuilder
			Private Property IsDisposed As Boolean = False

			Friend Sub New(pProtocol As WebProtocol)
				Me.Protocol = pProtocol

				Select Case Me.Protocol
					Case WebProtocol.Ftp
						FtpSession = New Rebex.Net.Ftp()

						If RuntimeContext.IsDebugModeEnabled Then
							FtpSession.LogWriter = New UploadContentToFtpAction.RebexLogWriter
						End If

						' Collects the server's replies so the whole conversation can be dumped
						' later, even when debug logging is off.
						AddHandler FtpSession.ResponseRead, Sub(pSender As Object, pArgs As FtpResponseReadEventArgs)
																If pArgs.Response IsNot Nothing AndAlso pArgs.Response <> String.Empty Then
																	FtpLogBuilder.AppendLine(pArgs.Response)
																End If
															End Sub
					Case WebProtocol.SFtp
						SftpClient = New Sftp()

						If RuntimeContext.IsDebugModeEnabled Then
							SftpClient.LogWriter = New UploadContentToFtpAction.RebexLogWriter
						End If

						AddHandler SftpClient.ResponseRead, Sub(pSender As Object, pArgs As Rebex.Net.SftpResponseReadEventArgs)
																If pArgs.Response IsNot Nothing AndAlso pArgs.Response <> String.Empty Then
																	FtpLogBuilder.AppendLine(pArgs.Response)
																End If
															End Sub
					Case Else
						' Only FTP and SFTP are accepted here, so later Select Case blocks without
						' a Case Else never meet another protocol.
						Throw New Exception("The web protocol '" & Me.Protocol.ToString & "' is not supported for FTP clients.")
				End Select

				LogEntryInformationBuilder.AppendLine("UPLOAD PATHS:")
			End Sub

			Friend Sub Connect(pHost As String, pPort As Short, pEncoding As Encoding)
				Select Case Protocol
					Case WebProtocol.Ftp
						FtpSession.Encoding = pEncoding

						FtpSession.Connect(pHost, pPort)
					Case WebProtocol.SFtp
						SftpClient.Encoding = pEncoding

						SftpClient.Connect(pHost, pPort)
				End Select
			End Sub

			Friend Sub AuthenticateAnonymous()
				Select Case Protocol
					Case WebProtocol.Ftp
						' Anonymous login sends fixed placeholder credentials under the user name
						' "anonymous".
						FtpSession.Login("anonymous", "anonymous@anonymous.com")
					Case WebProtocol.SFtp
						SftpClient.Login("anonymous", "anonymous@anonymous.com")
				End Select
			End Sub

			Friend Sub AuthenticateUsernamePassword(pUsername As String, pPassword As String)
				Select Case Protocol
					Case WebProtocol.Ftp
						FtpSession.Login(pUsername, pPassword)
					Case WebProtocol.SFtp
						SftpClient.Login(pUsername, pPassword)
				End Select
			End Sub

			''' <summary>
			''' pPrivateKey is the key's text, not a file path; it is encoded as UTF-8 bytes and
			''' read from a memory stream, with pPrivateKeyPassword as its passphrase.
			''' </summary>
			Friend Sub AuthenticatePrivateKey(pUsername As String, pPassword As String, pPrivateKey As String, pPrivateKeyPassword As String)
				Select Case Protocol
					Case WebProtocol.Ftp
						Throw New Exception("FTP connections do not allow authentication using a private key.")
					Case WebProtocol.SFtp
						' Thanks to https://www.rebex.net/kb/securing-ftp/#reading-a-private-key-from-file-or-other-stream

						Using vMemoryStream As New System.IO.MemoryStream(Encoding.UTF8.GetBytes(pPrivateKey))
							SftpClient.Login(pUsername, pPassword, New SshPrivateKey(vMemoryStream, pPrivateKeyPassword))
						End Using
				End Select
			End Sub

			Private Sub EnsureDirectory(pRemotePath As String)
				Dim vCurrentPath As String = String.Empty

				If pRemotePath <> String.Empty Then
					' Levels are built from the start of the path one at a time, parents before children,
					' because a create call needs its parent to exist. For example "exports/daily"
					' checks and creates "exports", then "exports/daily".
					For Each vPath In pRemotePath.Trim("/"c).Split("/"c)
						' Trim drops leading and trailing slashes before splitting, so this
						' restores a leading "/" for absolute paths: "/exports/daily" is handled
						' as "/exports" and then "/exports/daily".
						vCurrentPath = If(vCurrentPath = String.Empty AndAlso Not pRemotePath.StartsWith("/"), vPath, vCurrentPath & "/" & vPath)

						Select Case Protocol
							Case WebProtocol.Ftp
								If Not FtpSession.DirectoryExists(vCurrentPath) Then
									FtpSession.CreateDirectory(vCurrentPath)
								End If
							Case WebProtocol.SFtp
								If Not SftpClient.DirectoryExists(vCurrentPath) Then
									SftpClient.CreateDirectory(vCurrentPath)
								End If
							Case Else
								' No suitable client is defined for transmission.
						End Select
					Next
				End If
			End Sub

			''' <summary>
			''' Runs after Connect and one of the Authenticate methods. Missing directories are
			''' created first, because the upload needs its target directory to exist.
			''' </summary>
			Friend Sub UploadFile(pFile As MemoryFile, pRemoteDirectoryPath As String)
				' Start with ensuring the directory exists.
				EnsureDirectory(pRemoteDirectoryPath)

				' Write the contents to the remote path.
				Using vMemoryStream As New System.IO.MemoryStream(pFile.Content)
					Try
						Select Case Protocol
							Case WebProtocol.Ftp
								' An empty directory writes the file at the session's current
								' location; otherwise "out" and "report.csv" become
								' "out/report.csv".
								FtpSession.PutFile(vMemoryStream, If(pRemoteDirectoryPath = String.Empty, String.Empty, pRemoteDirectoryPath & "/") & pFile.Name)
							Case WebProtocol.SFtp
								SftpClient.PutFile(vMemoryStream, If(pRemoteDirectoryPath = String.Empty, String.Empty, pRemoteDirectoryPath & "/") & pFile.Name)
						End Select
					Catch ex As Exception
						' Any upload failure is rethrown with the target directory added, and the
						' path is then left out of the upload list.
						Throw New Exception(String.Format("The following error occurred when attempting to write to '{0}': {1}", pRemoteDirectoryPath, ex))
					End Try
				End Using

				LogEntryInformationBuilder.AppendLine(pRemoteDirectoryPath & "/" & pFile.Name)
			End Sub

			Friend Function GetLogEntryInformation() As String
				Return LogEntryInformationBuilder.ToString
			End Function

			''' <summary>
			''' IsDisposed makes repeated calls harmless, so the response log is dumped and the
			''' sessions are closed only once.
			''' </summary>
			Private Sub Dispose() Implements IDisposable.Dispose
				If Not (IsDisposed) Then
					DebuggingContext.DumpText("FtpLog", FtpLogBuilder.ToString)
					IsDisposed = True
					If FtpSession IsNot Nothing Then FtpSession.Dispose()
					If SftpClient IsNot Nothing Then SftpClient.Dispose()
				End If
				GC.SuppressFinalize(Me)
			End Sub
		End Class

		''' <summary>
		''' These defaults give FTP on port 21 with username and password login and UTF-8 text.
		''' RemotePath stays Nothing and must be set before ExecuteAction evaluates it.
		''' </summary>
		Public Sub New()
			Me.ContentReference = New ContentReference()
			Host = String.Empty
			Port = 21
			Protocol = WebProtocol.Ftp
			AuthenticationType = UploadContentToFtpActionAuthenticationType.UsernamePassword
			Username = String.Empty
			Password = EncryptedString.FromPlainText(String.Empty)
			CodePage = Encoding.UTF8.CodePage
			RemotePath = Nothing
			UsePrivateKey = False
			PrivateKey = String.Empty
			PrivateKeyPassword = EncryptedString.FromPlainText(String.Empty)
		End Sub

		<Model.EntityProperty(New Model.EntityPropertyFeature() {})>
		Friend Property ContentReference As ContentReference

		<Model.EntityProperty(New Model.EntityPropertyFeature() {})>
		Friend Property Host As String

		<Model.EntityProperty(New Model.EntityPropertyFeature() {})>
		Friend Property Port As Short

		<Model.EntityProperty(New Model.EntityPropertyFeature() {})>
		Friend Property Protocol As WebProtocol

		<Model.EntityProperty(New Model.EntityPropertyFeature() {})>
		Friend Property AuthenticationType As UploadContentToFtpActionAuthenticationType

		<Model.EntityProperty(New Model.EntityPropertyFeature() {})>
		Friend Property Username As String

		<Model.EntityProperty(New Model.EntityPropertyFeature() {Model.EntityPropertyFeature.InternalSecret})>
		Friend Property Password As EncryptedString

		<Model.EntityProperty(New Model.EntityPropertyFeature() {})>
		Friend Property CodePage As Integer

		<Model.EntityProperty(New Model.EntityPropertyFeature() {})>
		Friend Property RemotePath As Expression

		<Model.EntityProperty(New Model.EntityPropertyFeature() {})>
		Friend Property UsePrivateKey As Boolean

		<Model.EntityProperty(New Model.EntityPropertyFeature() {})>
		Friend Property PrivateKey As String

		<Model.EntityProperty(New Model.EntityPropertyFeature() {Model.EntityPropertyFeature.InternalSecret})>
		Friend Property PrivateKeyPassword As EncryptedString

		''' <summary>
		''' Stored in the current task execution context rather than in a field.
		''' CreateFinishedExecutionLogEntry reads it there, after UploadToFtp has written it.
		''' </summary>
		Private Property CachedExecutionLogEntryAdditionalInformation As String
			Get
				Return CType(TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation"), String)
			End Get
			Set(value As String)
				TaskExecutionContext.Current("CachedExecutionLogEntryAdditionalInformation") = value
			End Set
		End Property

		Friend Overrides Function GetFormattedActionCaption() As Localization.LocalizableString
			' The caption shows the target as host:port, for example "host:21".
			Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType, "Action"), Host & ":" & Port.ToString)
		End Function

		''' <summary>
		''' Any content structure other than the two handled matches no case, so nothing is uploaded
		''' and True is still returned.
		''' </summary>
		Friend Overrides Function ExecuteAction() As Boolean
			Dim vRemoteFilePath As String = String.Empty
			Dim vRemoteDirectoryPath As String = String.Empty
			Dim vMemoryFile As MemoryFile = Nothing

			Dim vFilesToWrite As New List(Of MemoryFile)

			Select Case ContentReference.GetContentStructure
				Case ContentReference.ContentReferenceContentStructure.SingleFileWithoutName
					' First throws if the reference has no files. The file object is renamed in
					' place, so its new name is the one uploaded.
					vMemoryFile = ContentReference.GetFiles.First      ' Takes the first file.

					' The expression gives the path without an extension. For "out/report", the
					' directory becomes "out" and the name becomes "report" plus the file's
					' extension.
					vRemoteFilePath = RemotePath.EvaluateScalar(Of String) & vMemoryFile.Extension

					If vRemoteFilePath.Contains("/") Then
						vRemoteDirectoryPath = vRemoteFilePath.Substring(0, vRemoteFilePath.LastIndexOf("/"))

						vMemoryFile.Name = vRemoteFilePath.Substring(vRemoteFilePath.LastIndexOf("/") + 1)
					Else
						vMemoryFile.Name = vRemoteFilePath
					End If

					UploadToFtp(vRemoteDirectoryPath, {vMemoryFile})
				Case ContentReference.ContentReferenceContentStructure.MultipleFilesWithName
					vFilesToWrite.AddRange(ContentReference.GetFiles)

					vRemoteDirectoryPath = RemotePath.EvaluateScalar(Of String)

					' Only one trailing slash is removed: "out/" becomes "out", so UploadFile's
					' join gives "out/name" rather than "out//name".
					If vRemoteDirectoryPath.EndsWith("/") Then
						' We need to remove the trailing /, in case it exists.
						vRemoteDirectoryPath = vRemoteDirectoryPath.Substring(0, vRemoteDirectoryPath.Length - 1)
					End If

					UploadToFtp(vRemoteDirectoryPath, vFilesToWrite)
			End Select

			Return True
		End Function

		Private Sub UploadToFtp(pRemoteDirectoryPath As String, pFiles As IEnumerable(Of MemoryFile))
			' Returning before the client is built means no connection is made and the cached
			' upload list is not updated.
			If pFiles.Count = 0 Then
				Exit Sub
			End If

			' Using ensures Dispose runs even when connecting, logging in or uploading throws, so
			' the response log is still dumped.
			Using vFtpClient As New FtpClient(Me.Protocol)
				' Initialize connection.
				vFtpClient.Connect(Host, Port, Encoding.GetEncoding(CodePage))

				' Send authentication.
				Select Case AuthenticationType
					' UsePrivateKey is checked only for UsernamePassword. With FTP as the protocol
					' it leads to the exception in AuthenticatePrivateKey.
					Case UploadContentToFtpActionAuthenticationType.Anonymous
						vFtpClient.AuthenticateAnonymous()
					Case UploadContentToFtpActionAuthenticationType.UsernamePassword
						If UsePrivateKey Then
							vFtpClient.AuthenticatePrivateKey(Username, Password.PlainText, PrivateKey, PrivateKeyPassword.PlainText)
						Else
							vFtpClient.AuthenticateUsernamePassword(Username, Password.PlainText)
						End If
				End Select

				For Each vFile In pFiles
					' Files are uploaded one after another over the same session; a failure stops
					' the loop and skips the ones that remain.
					vFtpClient.UploadFile(vFile, pRemoteDirectoryPath)
				Next

				' Populate caches.
				Me.CachedExecutionLogEntryAdditionalInformation = vFtpClient.GetLogEntryInformation()
			End Using
		End Sub

		Protected Overrides Function CreateStartExecutionLogEntry() As ExecutionLogEntry
			' Opens a log group for host:port, which the finishing entry later closes.
			Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.OpenGroup, Notification.NotificationType.Information, "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.UploadingContentToFtp.Message@]", {Me.Host & ":" & Me.Port.ToString}, String.Empty, String.Empty)
		End Function

		Protected Overrides Function CreateFinishedExecutionLogEntry() As ExecutionLogEntry
			' Closes the group opened by the start entry and attaches the uploaded-path list
			' cached by UploadToFtp.
			Return New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.CloseGroup, Notification.NotificationType.Information, "[@" & Localization.LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".Notification.FinishedUploadingContentToFtp.Message@]", New Localization.LocalizableString() {}, CachedExecutionLogEntryAdditionalInformation, String.Empty)
		End Function
	End Class
End Namespace
