Namespace Connectors.PowerBi
	''' <summary>
	''' Validates the connection strings QuabeTor stores for Power BI and converts them into
	''' CData ADO.NET connection strings.
	''' </summary>
	Public Class PowerBiConnectionStringHelper

		''' <summary>
		''' Ensures that the connection string has a supplied set of parameters that are used by QuabeTor. Throws an Exception
		'''   if it's not valid (ex if required entries are omitted or an unexpected entry is included)
		''' </summary>
		''' <param name="pMadConnectionString"></param>
		Public Shared Function ValidateConnectionString(pMadConnectionString As String) As Dictionary(Of String, String)

			Dim tParams = ParseConnectionString(pMadConnectionString)

			' Key names are compared case-sensitively. For example, authscheme=... is rejected as
			' not permitted.
			Dim tAllowedKeys = {"AuthScheme", "AzureTenant", "OAuthClientId", "OAuthClientSecret", "Catalog", "Workspace", "Dataset", "LogLevel"}
			Dim tRequiredKeys = {"AzureTenant", "OAuthClientId", "OAuthClientSecret"}

			' Are there any invalid keys?
			Dim tInvalidKeys = tParams.Keys.Where(Function(key) tAllowedKeys.Contains(key) = False)
			If tInvalidKeys.Any = True Then
				Throw New Exception($"The following keys are not permitted in the connection string: {String.Join(", ", tInvalidKeys)}")
			End If

			' Are any required keys missing?
			Dim tMissingKeys = tRequiredKeys.Where(Function(key) tParams.Keys.Contains(key) = False)
			If tMissingKeys.Any = True Then
				Throw New Exception($"The following keys are required in the connection string: {String.Join(", ", tMissingKeys)}")
			End If

			' *** Make sure we have all of the correct parameters for the type of connection we're using
			Dim tCatalogForm = tParams.Keys.Contains("Catalog")
			' Exactly one form is accepted: Catalog alone, or both Workspace and Dataset. Catalog
			' combined with either of the others throws, and so does Workspace without Dataset.
			Dim tWorkspaceDatasetForm = tParams.Keys.Contains("Workspace") And tParams.Keys.Contains("Dataset")
			Dim tPartialWorkspaceDatasetForm = tParams.Keys.Contains("Workspace") Or tParams.Keys.Contains("Dataset")

			If (tCatalogForm = True And tPartialWorkspaceDatasetForm = True) Or (tCatalogForm = False And tWorkspaceDatasetForm = False) Then
				Throw New Exception("You must specify either a Catalog= value in the connection string OR a Workspace= and Dataset=")
			End If

			' *** Make sure the LogLevel is valid

			If tParams.ContainsKey("LogLevel") = True Then

				' LogLevel must parse as an integer from 0 to 5. For example, "3" passes, while
				' "6" and "high" both throw.
				Dim tLogLevel As Integer = -1

				If Integer.TryParse(tParams("LogLevel"), tLogLevel) = False Then
					Throw New Exception("LogLevel must be an integer value between 0 and 5")
				End If

				If tLogLevel < 0 Or tLogLevel > 5 Then
					Throw New Exception("LogLevel must be an integer value between 0 and 5")
				End If

			End If

			Return tParams

		End Function


		''' <summary>
		''' Returns the "catalog" value (used with CData string) given a QuabeTor-compliant connection string. The value is
		'''   a concatenated/encoded WorkspaceId_DatasetId (ex: xxxx_xxx).
		''' </summary>
		''' <param name="pMadConnectionString"></param>
		''' <returns></returns>
		Public Shared Function GetCatalogFromConnectionString(pMadConnectionString As String) As String

			Dim tParams = ParseConnectionString(pMadConnectionString)

			If tParams.ContainsKey("Catalog") = True Then
				Return tParams("Catalog")
			End If

			' Without Catalog, the value is built as Workspace_Dataset; for example,
			' Workspace=abc;Dataset=def gives abc_def. The string is not validated here, so a
			' missing Workspace or Dataset throws KeyNotFoundException.
			Return $"{tParams("Workspace")}_{tParams("Dataset")}"

		End Function


		''' <summary>
		''' Converts the supplied QuabeTor Connection string to a value that can be used as a CData ADO.NET string
		''' An Exception will be thrown if the supplied string can't be converted.
		''' </summary>
		''' <param name="pMadConnectionString"></param>
		''' <param name="pLogFileLocation"></param>
		''' <returns></returns>
		Public Shared Function ValidateAndConvertToCDataConnectionString(pMadConnectionString As String, Optional pLogFileLocation As String = Nothing) As String

			Dim tParams = ValidateConnectionString(pMadConnectionString)

			Dim tSegments As New List(Of String)

			For Each tKey In tParams.Keys

				' Segments follow the key order of the input. The exception is Dataset, which is
				' folded into Catalog together with Workspace.
				Select Case tKey
					Case "LogLevel"

						Dim tLogLevel As Integer

						' We already validated this above - we know it's an integer that falls into the proper range
						If Integer.TryParse(tParams("LogLevel"), tLogLevel) = False Then
							Continue For
						End If

						' Level 0, or a missing log location, adds no logging segments.
						tSegments.AddRange(GetLoggingSegmentsForCDataConnectionString(tLogLevel, pLogFileLocation))

					Case "Catalog" ' It's the workspace_dataset form

						tSegments.Add($"{tKey}={tParams(tKey)}")

					' Workspace emits the combined Catalog and Dataset is skipped, so the pair
					' yields one Catalog segment whichever key comes first.
					Case "Workspace" ' Only one of these 2 needs to be should (the other's name and value are ignored)
						tSegments.Add($"Catalog={tParams.Item("Workspace")}_{tParams("Dataset")}")

					Case "Dataset"
						Continue For

					Case Else
						tSegments.Add($"{tKey}={tParams(tKey)}")

				End Select

			Next

			Return String.Join(";", tSegments)

		End Function


		''' <summary>
		''' Converts the supplied QuabeTor ingredients to a value that can be used as a CData ADO.NET string
		''' </summary>
		''' <param name="pTenantId"></param>
		''' <param name="pClientId"></param>
		''' <param name="pClientSecret"></param>
		''' <param name="pWorkspace"></param>
		''' <param name="pDataset"></param>
		''' <param name="pLogFileLocation"></param>
		''' <returns></returns>
		Public Shared Function ValidateAndConvertToCDataConnectionString(pTenantId As String, pClientId As String,
																																		 pClientSecret As String, pWorkspace As String,
																																		 pDataset As String, Optional pLogFileLocation As String = Nothing) As String

			' This overload performs no validation. Values are inserted as given, and AuthScheme
			' is always AzureServicePrincipal.
			Dim tSegments As New List(Of String) From {$"Catalog={pWorkspace}_{pDataset}",
																								 "AuthScheme=AzureServicePrincipal",
																								 $"AzureTenant={pTenantId}",
																								 $"OAuthClientId={pClientId}",
																								 $"OAuthClientSecret={pClientSecret}"}

			' In debug mode, logging at verbosity 5 is added, but still only when a log location
			' is supplied.
			If FeatureFlags.FeatureFlagService.Instance.EnableDebugMode = True Then
				tSegments.AddRange(GetLoggingSegmentsForCDataConnectionString(5, pLogFileLocation))
			End If

			Return String.Join(";", tSegments)

		End Function


		Private Shared Function GetLoggingSegmentsForCDataConnectionString(pLogLevel As Integer, pLogFileLocation As String) As List(Of String)

			Dim tReturn As New List(Of String)

			If pLogLevel > 0 And pLogFileLocation Is Nothing = False Then

				' One log file per local day, named from the current date in yyyy-MM-dd form.
				Dim tLogFilePath = System.IO.Path.Combine(pLogFileLocation, $"{DateTime.Now.ToString("yyyy-MM-dd")}.txt")

				' Creates the log folder if it is missing, so the driver has somewhere to write.
				If System.IO.Directory.Exists(pLogFileLocation) = False Then
					System.IO.Directory.CreateDirectory(pLogFileLocation)
				End If

				tReturn.Add($"LogFile={tLogFilePath}")
				tReturn.Add("MaxLogFileCount=5")
				tReturn.Add($"Verbosity={pLogLevel}")

			End If

			Return tReturn

		End Function


		''' <summary>
		''' Splits on ';' and then on the first '=', trimming keys and values. Pairs without '=' or
		''' starting with '=' are dropped, and later duplicates overwrite earlier ones. Values may
		''' contain '=' but not ';'. A Nothing input throws.
		''' </summary>
		Private Shared Function ParseConnectionString(pConnectionString As String) As Dictionary(Of String, String)

			Dim tParams As New Dictionary(Of String, String)

			' Split into key-value pairs
			Dim tPairs = pConnectionString.Split(";"c)

			For Each tPair In tPairs

				If String.IsNullOrWhiteSpace(tPair) = True Then
					Continue For
				End If

				Dim tEq = tPair.IndexOf("="c)

				If tEq > 0 Then

					Dim tTrimmedKey = tPair.Substring(0, tEq).Trim()
					Dim tTrimmedValue = tPair.Substring(tEq + 1).Trim()

					' Set/overwrite a value in the results
					tParams(tTrimmedKey) = tTrimmedValue

				End If

			Next

			Return tParams

		End Function


	End Class
End Namespace
