' Holds process-wide feature switches read from key=value rows in feature-flags.config in the
' application base directory. The shared constructor builds Instance and loads the file once.
' RefreshFromFile reloads it later: it resets every switch to its default, applies the file, then
' runs an optional callback registered through RegisterPostParseFeatureFlagModifier. One shared
' lock serialises RefreshFromFile calls across all instances.
Imports System.IO
Imports QuabeTor.Server.Logging
Imports System.Text.RegularExpressions

Namespace FeatureFlags

	Friend Class FeatureFlagService

#Region "Construction and Destruction"

		Public Sub New()
		End Sub

#End Region

#Region "Properties"

		''' <summary>
		''' Assigned only by the shared constructor, after the first load has finished.
		''' </summary>
		Friend Shared ReadOnly Property Instance As FeatureFlagService

		Friend ReadOnly FeatureFlagFilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "feature-flags.config")

#Region "Run-Time Properties"

		''' <summary>
		''' Holds at most one callback; registering replaces the previous one.
		''' </summary>
		Private PostParseFeatureFlagModifier As Action(Of FeatureFlagService)

		''' <summary>
		''' These initial values must stay equal to those in ResetDefaults, because a refresh resets
		''' to that method's values, not to these.
		''' </summary>
		Friend ExampleFeatureFlag As ExampleFeatureFlagLevel = ExampleFeatureFlagLevel.None
		Friend EnhancedTaskExecutionLogging As Boolean = False
		Friend EnhancedTaskExecutionLoggingRpc As Boolean = False
		Friend EnhancedTaskExecutionLoggingRpcIncludeTraffic As Boolean = False
		Friend EnhancedImageCaptureLogging As Boolean = False
		Friend ExampleFeatureFlagValue As Double = 0
		Friend EnableDebugMode As Boolean = False
		Friend FailOnHyperCubeError As Boolean = True
		Friend DoNotEnabledDotNetBrowserDebugLogging As Boolean = False
		Friend EnableAutomaticQlikSenseReconnects As Boolean = False
		Friend AutomaticQlikSenseReconnectIntervalMinutes As Integer = 10
		Friend EnableDetailedHttpCallLogging As Boolean = False
		Friend EnableFastExecutorStatusCalculation As Boolean = True
		Friend EnableCsrfTokenCheckInLoginForm As Boolean = False
		Friend EnableElevatedCsp As Boolean = True
		Friend RemoveUnneededDataBeforePersist As Boolean = True

#End Region

		Private ReadOnly Property LogWriter As New RawLogWriter("FeatureFlagService")

		''' <summary>
		''' Shared, so a RefreshFromFile call on any instance waits for one running on any other.
		''' </summary>
		Private Shared ReadOnly Property LockObject As Object = Nothing

		Friend Enum ExampleFeatureFlagLevel
			None = 0
			Mode1 = 1
			Mode2 = 2
		End Enum

		''' <summary>
		''' LockObject is created before RefreshFromFile runs because SyncLock on Nothing throws;
		''' Instance is assigned last, so it is published only after the first load.
		''' </summary>
		Shared Sub New()
			_LockObject = New Object()
			Dim lInstance As New FeatureFlagService()
			lInstance.RefreshFromFile()
			_Instance = lInstance
		End Sub

#End Region

#Region "Methods"

		''' <summary>
		''' ParseFeatureFlags calls this first, so a flag removed from the file returns to its
		''' default on the next refresh.
		''' </summary>
		Private Sub ResetDefaults()
			Me.ExampleFeatureFlag = ExampleFeatureFlagLevel.None
			Me.ExampleFeatureFlagValue = 0
			Me.EnableDebugMode = False
			Me.EnhancedTaskExecutionLogging = False
			Me.EnhancedTaskExecutionLoggingRpc = False
			Me.EnhancedTaskExecutionLoggingRpcIncludeTraffic = False
			Me.EnableAutomaticQlikSenseReconnects = False
			Me.AutomaticQlikSenseReconnectIntervalMinutes = 10
			Me.EnableDetailedHttpCallLogging = False
			Me.DoNotEnabledDotNetBrowserDebugLogging = False
			Me.FailOnHyperCubeError = True
			Me.EnableFastExecutorStatusCalculation = True
			Me.EnhancedImageCaptureLogging = False
			Me.EnableCsrfTokenCheckInLoginForm = False
			Me.EnableElevatedCsp = True
			Me.RemoveUnneededDataBeforePersist = True
		End Sub

		''' <summary>
		''' Not invoked here; the callback first runs on the next RefreshFromFile call, and for
		''' Instance that is a later explicit refresh, since the first load happens in the shared
		''' constructor.
		''' </summary>
		Friend Sub RegisterPostParseFeatureFlagModifier(pPostParseFeatureFlagModifier As Action(Of FeatureFlagService))
			Me.PostParseFeatureFlagModifier = pPostParseFeatureFlagModifier
		End Sub

		''' <summary>
		''' A missing file resets every switch to its default. A read or parse error is logged, not
		''' thrown, and keeps whatever values the partial parse had set. The callback still runs
		''' afterwards in its own Try, so it can override file values even after a failure.
		''' </summary>
		Friend Sub RefreshFromFile()
			SyncLock LockObject
				Try
					If File.Exists(Me.FeatureFlagFilePath) Then
						Dim lContent = File.ReadAllLines(Me.FeatureFlagFilePath)

						Me.ParseFeatureFlags(lContent)
					Else
						Me.ResetDefaults()
					End If
				Catch ex As Exception
					Me.LogWriter.WriteException(ex, "")
				End Try

				Try
					If Me.PostParseFeatureFlagModifier IsNot Nothing Then
						Me.PostParseFeatureFlagModifier.Invoke(Me)
					End If
				Catch ex As Exception
					Me.LogWriter.WriteException(ex, "")
				End Try
			End SyncLock
		End Sub

		Friend Sub ParseFeatureFlags(pFeatureFlagsFileContents() As String)
			Me.ResetDefaults()

			For Each lRow In pFeatureFlagsFileContents
				' The pattern is not anchored, so it takes the first key=value pair anywhere in
				' the row: '  EnableDebugMode = True ' gives the name 'enabledebugmode' and the
				' value 'true'. Rows without such a pair, such as blank lines, are skipped.
				Dim lMatch = Regex.Match(lRow, "\s*([\w]+)\s*=\s*([\w\.\,]+)\s*")

				If lMatch.Success Then
					' Names are compared in lower case, so keys are case-insensitive; values are
					' lower-cased too, except where a parser reads the case-sensitive copy.
					Dim lPropertyName As String = lMatch.Groups(1).Value.Trim().ToLower()
					Dim lPropertyValueCaseSensitive As String = lMatch.Groups(2).Value.Trim()
					Dim lPropertyValue As String = lPropertyValueCaseSensitive.ToLower()

					' Any value other than mode1 or mode2 falls back to None.
					If lPropertyName = "ExampleFeatureFlag".ToLower() Then
						Select Case lPropertyValue
							Case "Mode1".ToLower()
								Me.ExampleFeatureFlag = ExampleFeatureFlagLevel.Mode1

							Case "Mode2".ToLower()
								Me.ExampleFeatureFlag = ExampleFeatureFlagLevel.Mode2

							Case Else
								Me.ExampleFeatureFlag = ExampleFeatureFlagLevel.None
						End Select
					ElseIf lPropertyName = "ExampleFeatureFlagValue".ToLower() Then
						' Double.Parse uses the current culture and throws on bad input; the
						' exception leaves this method, so later rows are not applied and
						' RefreshFromFile logs it.
						Me.ExampleFeatureFlagValue = Double.Parse(lPropertyValue)

					ElseIf lPropertyName = "EnhancedTaskExecutionLogging".ToLower() Then
						' Switches that default to False are only ever turned on here, so a later
						' 'false' row cannot undo an earlier 'true' for the same key; switches
						' that default to True are likewise only turned off by 'false'.
						If lPropertyValue = "true" Then
							Me.EnhancedTaskExecutionLogging = True
						End If

					ElseIf lPropertyName = "EnhancedTaskExecutionLoggingRpc".ToLower() Then
						If lPropertyValue = "true" Then
							Me.EnhancedTaskExecutionLoggingRpc = True
						End If

					ElseIf lPropertyName = "EnhancedTaskExecutionLoggingRpcIncludeTraffic".ToLower() Then
						If lPropertyValue = "true" Then
							Me.EnhancedTaskExecutionLoggingRpcIncludeTraffic = True
						End If

					ElseIf lPropertyName = "EnableDebugMode".ToLower() Then
						If lPropertyValue = "true" Then
							Me.EnableDebugMode = True
						End If

					ElseIf lPropertyName = "EnableAutomaticQlikSenseReconnects".ToLower() Then
						' This switch uses Boolean.Parse, so a later row can turn it back off; an
						' unparsable value is logged at debug level and the previous value stays.
						Try
							Me.EnableAutomaticQlikSenseReconnects = Boolean.Parse(lPropertyValueCaseSensitive)
						Catch ex As Exception
							Me.LogWriter.WriteDebugException(String.Format("Error parsing {0} value of {1}", "EnableAutomaticQlikSenseReconnects", lPropertyValue), ex)
						End Try

					ElseIf lPropertyName = "AutomaticQlikSenseReconnectIntervalMinutes".ToLower() Then
						Try
							Me.AutomaticQlikSenseReconnectIntervalMinutes = Integer.Parse(lPropertyValueCaseSensitive)
						Catch ex As Exception
							Me.LogWriter.WriteDebugException(String.Format("Error parsing {0} value of {1}", "AutomaticQlikSenseReconnectIntervalMinutes", lPropertyValue), ex)
						End Try

					ElseIf lPropertyName = "DoNotEnabledDotNetBrowserDebugLogging".ToLower() Then
						If lPropertyValue = "true" Then
							Me.DoNotEnabledDotNetBrowserDebugLogging = True
						End If

					ElseIf lPropertyName = "FailOnHyperCubeError".ToLower() Then
						If lPropertyValue = "false" Then
							Me.FailOnHyperCubeError = False
						End If

					ElseIf lPropertyName = "EnableDetailedHttpCallLogging".ToLower() Then
						If lPropertyValue = "true" Then
							Me.EnableDetailedHttpCallLogging = True
						End If

					ElseIf lPropertyName = "EnableFastExecutorStatusCalculation".ToLower() Then
						If lPropertyValue = "false" Then
							Me.EnableFastExecutorStatusCalculation = False
						End If

					ElseIf lPropertyName = "EnhancedImageCaptureLogging".ToLower() Then
						If lPropertyValue = "true" Then
							Me.EnhancedImageCaptureLogging = True
						End If

					ElseIf lPropertyName = "EnableCsrfTokenCheckInLoginForm".ToLower() Then
						If lPropertyValue = "true" Then
							Me.EnableCsrfTokenCheckInLoginForm = True
						End If

					ElseIf lPropertyName = "EnableElevatedCsp".ToLower() Then
						If lPropertyValue = "false" Then
							Me.EnableElevatedCsp = False
						End If

					ElseIf lPropertyName = "RemoveUnneededDataBeforePersist".ToLower() Then
						If lPropertyValue = "false" Then
							Me.RemoveUnneededDataBeforePersist = False
						End If
					End If
				End If
			Next
		End Sub

#End Region

	End Class

End Namespace
