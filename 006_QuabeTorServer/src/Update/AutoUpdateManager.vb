' Looks for and launches a newer installation, for the Saas edition only. It downloads a
' semicolon-separated rule file and takes the first rule whose first field is "*" or the license
' serial. An exclusion line for that serial stops the update if it comes first. The rule's second
' field is a timestamp compared with the installed build's timestamp; a newer one makes it
' download the installer at the rule's last field and start it silently. True means only that the
' installer process was started; any exception is logged and gives False.
Namespace Update

  Friend Class AutoUpdateManager

#Region "Properties"

#Region "Properties - Between"

    Private Shared ReadOnly Property LogWriter As New Logging.RawLogWriter("AutoUpdateManager")

#End Region

#End Region

#Region "Methods"

#Region "Methods - Public"

    Friend Shared Function InitiateAutoUpdate() As Boolean

      Dim lInstallationExecutableFilePath As String = String.Empty

      Dim lInstallationExecutableDownloadFilePath As String = String.Empty

      Dim lAutoUpdateRule As String = String.Empty

      ' Both timestamps start at Long.MinValue and are only compared once both have been parsed.
      Dim lAvailableTimestamp As Long = Long.MinValue
      Dim lInstalledTimestamp As Long = Long.MinValue

      Try

        If Runtime.RuntimeContext.InstanceConfiguration.Edition <> Data.Edition.Saas Then

          Return False

        End If

        lInstallationExecutableDownloadFilePath = Runtime.RuntimeContext.TemporaryDataDirectoryPath + "\" + Guid.NewGuid.ToString + ".dat"

        My.Computer.Network.DownloadFile("https://www.vendor.example/wp-content/downloads/R3/saas/autoupdate/Ruleset.txt", lInstallationExecutableDownloadFilePath)

        For Each lAutoUpdateRuleItem As String In System.IO.File.ReadAllLines(lInstallationExecutableDownloadFilePath)

          ' After trimming, blank lines and lines starting with "//" are comment lines in the rule
          ' file and are skipped.
          If lAutoUpdateRuleItem.Trim.Length = 0 OrElse lAutoUpdateRuleItem.Trim.StartsWith("//") = True Then Continue For

          ' Lines are read in order. For example, "exclusion;ABC" stops the update for serial ABC
          ' only if it appears before a line that matches ABC or "*".
          If lAutoUpdateRuleItem.Split(";"c).First = "exclusion" AndAlso lAutoUpdateRuleItem.Split(";"c).Last = Persistency.Entities.LicenseConfiguration.GetLicense.Serial Then

            LogWriter.WriteInformation("An auto-update exclusion rule has been found, so auto-update will not be performed.")

            Return False

          End If

          ' Example: with the rule "*;200;X" and an installed timestamp of 150, field 1 gives 200
          ' > 150, so an installer is downloaded from X.
          If lAutoUpdateRuleItem.Split(";"c).First = "*" OrElse lAutoUpdateRuleItem.Split(";"c).First = Persistency.Entities.LicenseConfiguration.GetLicense.Serial Then

            lAutoUpdateRule = lAutoUpdateRuleItem

            Exit For

          End If

        Next

        If lAutoUpdateRule = String.Empty Then

          LogWriter.WriteWarning("No matching auto-update rule has been found, so auto-update will not be performed.")

          Return False

        End If

        lInstalledTimestamp = Convert.ToInt64(My.Resources.BaseResources.Meta_Timestamp_txt)

        lAvailableTimestamp = Convert.ToInt64(lAutoUpdateRule.Split(";"c)(1))

        ' Equal timestamps count as already up to date.
        If lAvailableTimestamp <= lInstalledTimestamp Then Return False

        LogWriter.WriteInformation("A new version (" + lAvailableTimestamp.ToString + ") has been found and will be downloaded and installed.")

        lInstallationExecutableFilePath = Runtime.RuntimeContext.TemporaryDataDirectoryPath + "\" + Guid.NewGuid.ToString + ".exe"

        My.Computer.Network.DownloadFile(lAutoUpdateRule.Split(";"c).Last, lInstallationExecutableFilePath)

        Dim lProcessStartInfo As New ProcessStartInfo
        lProcessStartInfo.FileName = lInstallationExecutableFilePath
        lProcessStartInfo.Arguments = "extractinplace silent ignoresameversion edition=saas mode=update"
        lProcessStartInfo.WorkingDirectory = Runtime.RuntimeContext.TemporaryDataDirectoryPath
        lProcessStartInfo.UseShellExecute = False

        LogWriter.WriteInformation("Initiating update to version with timestamp '" + lAvailableTimestamp.ToString + "'.")

        Process.Start(lProcessStartInfo)

        Return True

      Catch lException As Exception

        LogWriter.WriteException(lException, "")

        Return False

      End Try

    End Function

#End Region

#End Region

  End Class

End Namespace
