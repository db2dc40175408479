Imports QuabeTor.Designer.Ui
Imports QuabeTor.Designer.Connectors
Imports QuabeTor.Designer.Localization
Imports QuabeTor.Interop
Imports System.Threading
Imports System.Windows.Forms

Namespace Runtime

	''' <summary>
	''' Application-wide shared state; every member is Shared, so there is one copy per process.
	''' </summary>
	Friend Class RuntimeContext

		' Used to protect a one-time initialization.
		Private Shared m_MainThreadId As Integer = Integer.MinValue

		''' <summary>
		''' Context ID.
		''' </summary>
		Friend Shared ReadOnly Property RuntimeId As Guid = Guid.NewGuid

		''' <summary>
		''' Gets this product's version caption.
		''' </summary>
		Friend Shared ReadOnly Property VersionCaption As String
			Get

				Dim lAssembly As Reflection.Assembly = Nothing
				Dim lDisplayVersion As String = String.Empty
				Dim lAttribute As System.Reflection.AssemblyInformationalVersionAttribute = Nothing

				lAssembly = Reflection.Assembly.GetExecutingAssembly
				lAttribute = Reflection.CustomAttributeExtensions.GetCustomAttribute(Of System.Reflection.AssemblyInformationalVersionAttribute)(lAssembly)
				If Not lAttribute Is Nothing Then
					lDisplayVersion = lAttribute.InformationalVersion
				End If
				If lAssembly.GetName.Version.ToString = lDisplayVersion Then

					Dim lVersion As Version
					lVersion = lAssembly.GetName.Version
					If lVersion.Revision = 100 Then
						Return lVersion.Major.ToString & "." & lVersion.Minor.ToString & "." & lVersion.Build.ToString
					Else
						Return lVersion.Major.ToString & "." & lVersion.Minor.ToString & "." & lVersion.Build.ToString & " TP" & lVersion.Revision.ToString
					End If

				Else
					Return lDisplayVersion
				End If

			End Get
		End Property

		''' <summary>
		''' Gets this product's version number.
		''' </summary>
		Friend Shared ReadOnly Property VersionNumber As Long
			Get

				Dim lVersion As Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version
				Return (lVersion.Major * 1000000000L) + (lVersion.Minor * 1000000L) + (lVersion.Build * 1000L) + (lVersion.Revision)

			End Get
		End Property

		''' <summary>
		''' Gets the main thread's ID.
		''' </summary>
		Friend Shared Property MainThreadId As Integer
			Get
				Return m_MainThreadId
			End Get
			Private Set
				m_MainThreadId = Value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the current report's ID.
		''' </summary>
		Friend Shared Property ReportId As Guid = Guid.Empty

		''' <summary>
		''' Gets or sets the current workspace's ID.
		''' </summary>
		Friend Shared Property WorkspaceId As Guid = Guid.Empty

		''' <summary>
		''' Gets or sets the previously saved report.
		''' </summary>
		Friend Shared Property PreviouslySavedReport As ReportStructure = Nothing

		''' <summary>
		''' Gets or sets the language code.
		''' </summary>
		Friend Shared Property LanguageCode As String = String.Empty

		''' <summary>
		''' Gets or sets the primary language dictionary.
		''' </summary>
		Friend Shared Property LanguageDictionary As LanguageDictionary = Nothing

		''' <summary>
		''' Gets or sets the main form.
		''' </summary>
		Friend Shared Property MainForm As MainForm = Nothing

		''' <summary>
		''' Application processing status token counter.
		''' </summary>
		Private Shared Property ApplicationProcessingStatusTokenCount As Integer = 0

		''' <summary>
		''' Gets or sets the server connector.
		''' </summary>
		Friend Shared Property ServerConnector As ServerConnector = Nothing

		''' <summary>
		''' Initializes the application.
		''' </summary>
		Friend Shared Sub Initialize()
			' Records the calling thread, so this must be called from the UI thread.
			MainThreadId = Thread.CurrentThread.ManagedThreadId
		End Sub

		''' <summary>
		''' Returns a resource.
		''' </summary>
		Friend Shared Function GetResource(Of T)(pName As String) As T

			Dim lAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
			Dim lResourceManager As Resources.ResourceManager = Nothing

			' Searches every type whose name ends in "Resources", invariant culture only. The
			' first matching key wins, and Nothing is returned when none matches.
			For Each lType As Type In lAssembly.GetTypes
				If lType.Name.EndsWith("Resources") Then
					Dim lResourceSet As Resources.ResourceSet
					lResourceManager = CType(lType.GetProperty("ResourceManager", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing), Resources.ResourceManager)
					lResourceSet = lResourceManager.GetResourceSet(Globalization.CultureInfo.InvariantCulture, True, True)
					For Each lDictEntry As DictionaryEntry In lResourceSet
						If lDictEntry.Key = pName Then
							Return lDictEntry.Value
						End If
					Next
				End If
			Next

			Return Nothing

		End Function

		''' <summary>
		''' Returns the dynamic language phrase as a string.
		''' </summary>
		''' <param name="pExpression"> Expression that to convert. </param>
		''' <param name="pParameters"> Parameters to use if expression is an indirect. </param>
		Friend Shared Function Localize(pExpression As String, ParamArray pParameters() As String) As String
			' Before a dictionary is loaded, the expression comes back unchanged.
			If LanguageDictionary Is Nothing Then Return pExpression
			Return LanguageDictionary.Localize(pExpression, pParameters)
		End Function

		''' <summary>
		''' Sets the mouse cursor to processing.
		''' </summary>
		Friend Shared Sub SetApplicationStatusProcessing()

			' Calls nest: only the first call shows the wait cursor, and each call needs a
			' matching SetApplicationStatusReady.
			ApplicationProcessingStatusTokenCount += 1
			If ApplicationProcessingStatusTokenCount = 1 Then
				Cursor.Current = Cursors.WaitCursor
				Application.UseWaitCursor = True
				If Not MainForm Is Nothing Then
					MainForm.UseWaitCursor = True
					MainForm.StatusStp_StatusLbl.Text = LanguageDictionary.Localize("[@Designer.Ui.MainForm.StatusStp.Message.Processing@]")
				End If
				' Lets the cursor and status label repaint before the caller's blocking work
				' starts.
				Application.DoEvents()
			End If

		End Sub


		' Sets the mouse cursor to ready.
		Friend Shared Sub SetApplicationStatusReady()

			ApplicationProcessingStatusTokenCount -= 1
			If ApplicationProcessingStatusTokenCount = 0 Then
				Cursor.Current = Cursors.Default
				Application.UseWaitCursor = False
				' MainForm can be Nothing here, for example during startup or shutdown.
				If Not MainForm Is Nothing Then
					MainForm.UseWaitCursor = False
					MainForm.StatusStp_StatusLbl.Text = LanguageDictionary.Localize("[@Designer.Ui.MainForm.StatusStp.Message.Ready@]")
				End If
				Application.DoEvents()
			End If

		End Sub

		''' <summary>
		''' Forces application's status to ready.
		''' </summary>
		Friend Shared Sub ForceSetApplicationStatusReady()

			' Set to 1 so the next decrement reaches zero and resets the status however many calls
			' are still open.
			ApplicationProcessingStatusTokenCount = 1
			SetApplicationStatusReady()

		End Sub


	End Class

End Namespace
